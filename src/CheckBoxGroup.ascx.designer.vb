Option Strict On
Option Explicit On


Partial Public Class CheckBoxGroup

    '''<summary>
    '''_OptionsPlaceholder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents _OptionsPlaceholder As Global.System.Web.UI.WebControls.PlaceHolder
End Class
