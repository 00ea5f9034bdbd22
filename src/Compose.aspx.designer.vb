Option Strict On
Option Explicit On

Partial Public Class Compose

    '''<summary>
    '''Document1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Document1 As Global.CylaTia.Clients.WebMail.Mobile.Document

    '''<summary>
    '''ComposePage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ComposePage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''ToRecipients control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ToRecipients As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Subject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Subject As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''CcRecipients control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CcRecipients As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''BccRecipients control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BccRecipients As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Body control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Body As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Feedback As Global.CylaTia.Clients.WebMail.Mobile.FeedbackMessage
End Class
