' Groups checkbox options under a legend, and on Load adds each option in Options to the
' _OptionsPlaceholder control so they render together.
Imports System.Web.UI


Public Class CheckBoxGroup
    Inherits UserControl


    Public Property Legend As String

    Private _Options As New List(Of CheckBoxOption)

    ''' <summary>
    ''' Array of options
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Options As List(Of CheckBoxOption)
        Get
            Return _Options
        End Get
        Set(value As List(Of CheckBoxOption))
            _Options = value
        End Set
    End Property

    Protected Sub LoadHandler(sender As Object, e As EventArgs) Handles Me.Load

        For Each objOption As CheckBoxOption In Options

            ' Options must be filled before Load runs; options added after that are never placed.
            _OptionsPlaceholder.Controls.Add(objOption)
        Next

    End Sub


End Class
