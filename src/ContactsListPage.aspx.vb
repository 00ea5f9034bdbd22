''' <summary>
''' Page holding an event-bound ContactsList control; its Load handler does nothing.
''' </summary>
Public Class ContactsListPage
    Inherits System.Web.UI.Page

    Protected WithEvents ContactsList As Global.CylaTia.Clients.WebMail.Mobile.Controls.ContactsList

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class
