Option Strict On
Option Explicit On


Partial Public Class MessageList

    '''<summary>
    '''MessageListDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MessageListDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    '''<summary>
    '''MessageListPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MessageListPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''MessagesListView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MessagesListView As Global.System.Web.UI.WebControls.ListView

    '''<summary>
    '''MessagesSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MessagesSource As Global.System.Web.UI.WebControls.ObjectDataSource
End Class
