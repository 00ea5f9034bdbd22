' A form field built from SelectOption controls. AddOption loads each option from
' SelectOption.ascx and appends it to Options. Setting Value marks as selected the options whose
' value matches and clears the rest. On load, every option in the list is moved into
' _OptionsPlaceholder.
Imports System.Web.UI.WebControls

Public Class SelectMenu
    Inherits FormFieldControl
    Private _Options As New List(Of SelectOption)
    Protected WithEvents _OptionsPlaceholder As PlaceHolder

    Public Overrides Property Value As String
        Get
            Return MyBase.Value
        End Get
        Set(value As String)
            MyBase.Value = value

            For Each oOption As SelectOption In Me.Options
                ' With options "a" and "b", setting "b" selects only b; if two options share a
                ' value, both end up selected.
                oOption.Selected = oOption.Value = value
            Next

        End Set
    End Property

    Public Property Options As List(Of SelectOption)
        Get
            Return _Options
        End Get
        Set(value As List(Of SelectOption))
            _Options = value
        End Set
    End Property

    Public Sub AddOption(ByVal sLabel As String, ByVal sValue As String, Optional ByVal bSelected As Boolean = False)
        ' Loading from the .ascx file, rather than calling New, attaches the user control's markup
        ' to the option.
        Dim oOption As SelectOption = LoadControl("SelectOption.ascx")
        oOption.Text = sLabel
        oOption.Value = sValue
        oOption.Selected = bSelected
        Me.Options.Add(oOption)
    End Sub

    Protected Sub LoadHandler(sender As Object, e As EventArgs) Handles Me.Load
        For Each oOption As SelectOption In Me.Options
            ' Only options present in the list at Load are rendered; options added later stay out
            ' of the placeholder.
            Me._OptionsPlaceholder.Controls.Add(oOption)
        Next
    End Sub
End Class
