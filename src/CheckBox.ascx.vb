Imports System.Web.UI

''' <summary>
''' State lives in Value as "True" or "False"; "true" in any case reads as checked, any other text
''' or empty as unchecked.
''' </summary>
Public Class CheckBox
    Inherits FormFieldControl

    ''' <summary>
    ''' Parse the element's value as a boolean and get/set accordingly
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Checked As Boolean
        Get

            ' Used by the grid
            If String.IsNullOrEmpty(Me.Value) OrElse Not Me.Value.Equals("True", StringComparison.CurrentCultureIgnoreCase) Then

                Return False

            End If

            Return True

        End Get
        Set(value As Boolean)
            Me.Value = IIf(value, "True", "False")
        End Set
    End Property

    Private _Legend As String
    Public Property Legend As String
        Get
            Return _Legend
        End Get
        Set(value As String)
            _Legend = value
        End Set
    End Property

End Class
