''' <summary>
''' Holds one option's label, value and selected flag as a user control for SelectMenu. The
''' constructor sets Text and Value, both defaulting to empty, and Selected starts as False until a
''' caller or the menu's Value setter changes it.
''' </summary>
Public Class SelectOption
    Inherits System.Web.UI.UserControl
    Private _Value, _Text As String
    Private _Selected As Boolean = False

    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
        End Set
    End Property

    Public Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
        End Set
    End Property

    Public Property Selected As Boolean
        Get
            Return _Selected
        End Get
        Set(value As Boolean)
            _Selected = value
        End Set
    End Property

    Public Sub New(Optional Text As String = "", Optional Value As String = "")
        Me.Text = Text
        Me.Value = Value
    End Sub
End Class
