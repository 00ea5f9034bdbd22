''' <summary>
''' Page whose load handler is empty, so loading it does nothing.
''' </summary>
Public Class ComposeSuggestions
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub


End Class
