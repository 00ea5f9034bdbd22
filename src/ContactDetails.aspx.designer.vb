Option Strict On
Option Explicit On

Partial Public Class ContactDetails

    '''<summary>
    '''ContactDetailsDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactDetailsDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    '''<summary>
    '''ContactDetailsPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactDetailsPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''DisplayName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DisplayName As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''EmailAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EmailAddress As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''MobilePhone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MobilePhone As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''WorkPhone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WorkPhone As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''HomePhone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HomePhone As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''StreetAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StreetAddress As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Locality control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Locality As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''StateOrProvince control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StateOrProvince As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''PostalCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PostalCode As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Country control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Country As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Company control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Company As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Department control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Department As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Notes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Notes As Global.CylaTia.Clients.WebMail.Mobile.TextBox
End Class
