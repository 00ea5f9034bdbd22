Option Strict On
Option Explicit On


Partial Public Class Contacts

    '''<summary>
    '''ContactsPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactsPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''SearchFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchFilter As Global.CylaTia.Clients.WebMail.Mobile.TextBox
End Class
