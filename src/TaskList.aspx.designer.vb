Option Strict On
Option Explicit On


Partial Public Class TaskList

    '''<summary>
    '''TaskListDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TaskListDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    '''<summary>
    '''TaskListPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TaskListPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''TaskListView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TaskListView As Global.System.Web.UI.WebControls.ListView

    '''<summary>
    '''TasksSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TasksSource As Global.System.Web.UI.WebControls.ObjectDataSource
End Class
