' User control for the contacts list; its Load handler is empty.
Imports System.Web.UI

Namespace Controls
Partial Public Class ContactsList
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class
End Namespace
