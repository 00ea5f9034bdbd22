' Code-behind for the note list page, declaring its document, page, list view and object data
' source controls. Its load handler is empty, so no code runs here on load.
Imports CylaTia.Clients.WebMail.Mobile.MessageList

Public Class NoteList
    Inherits CylaTia.Clients.Web.MobilePage

    Protected WithEvents NoteListDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    Protected WithEvents NoteListPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    Protected WithEvents NoteListView As Global.System.Web.UI.WebControls.ListView

    Protected WithEvents NotesSource As Global.System.Web.UI.WebControls.ObjectDataSource

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub
End Class
