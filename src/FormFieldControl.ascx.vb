' Base for form fields: a string value plus label, label visibility, focus and enabled settings.
Imports System.Web.UI

Public Class FormFieldControl
    Inherits UserControl


    Public Overridable Property Value As String

    Public Property Label As String
    Public Property LabelVisible As Boolean = True
    Public Property Focused As Boolean = False
    Public Property Enabled As Boolean = True

End Class
