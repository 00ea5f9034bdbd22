Imports System.Web.UI

''' <summary>
''' One entry of a CheckBoxGroup, using the same "True"/"False" text convention as CheckBox.
''' </summary>
Public Class CheckBoxOption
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
End Class
