Option Strict On
Option Explicit On

Partial Public Class ComposeSuggestions

    '''<summary>
    '''SuggestionsList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SuggestionsList As Global.System.Web.UI.WebControls.ListView

    '''<summary>
    '''ContactsSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactsSource As Global.System.Web.UI.WebControls.ObjectDataSource
End Class
