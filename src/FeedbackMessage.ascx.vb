''' <summary>
''' Holds a message and shows itself only when that message is non-empty; it stays hidden until a
''' message is set.
''' </summary>
Public Class FeedbackMessage
    Inherits System.Web.UI.UserControl


    Private _Message As String
    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
            Me.Visible = Not String.IsNullOrEmpty(value)
        End Set
    End Property

    Public Sub New()
        Me.Visible = False

    End Sub

End Class
