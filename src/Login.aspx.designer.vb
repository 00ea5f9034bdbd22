Option Strict On
Option Explicit On

Partial Public Class Login

    '''<summary>
    '''LoginPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LoginPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''ClientLanguage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ClientLanguage As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''Username control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Username As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Password control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Password As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Key control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Key As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''PersistentLogin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PersistentLogin As Global.CylaTia.Clients.WebMail.Mobile.CheckBox

    '''<summary>
    '''Feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Feedback As Global.CylaTia.Clients.WebMail.Mobile.FeedbackMessage
End Class
