Option Strict On
Option Explicit On

Partial Class Document

    '''<summary>
    '''_ContentPlaceholder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents _ContentPlaceholder As Global.System.Web.UI.WebControls.PlaceHolder
End Class
