Option Strict On
Option Explicit On


Partial Public Class TaskDetails

    '''<summary>
    '''TaskDetailsDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TaskDetailsDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    '''<summary>
    '''TaskDetailsPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TaskDetailsPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''DisplayName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DisplayName As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''StartDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartDate As Global.CylaTia.Clients.WebMail.Mobile.DatePicker

    '''<summary>
    '''DueDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DueDate As Global.CylaTia.Clients.WebMail.Mobile.DatePicker

    '''<summary>
    '''Progress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Progress As Global.CylaTia.Clients.WebMail.Mobile.Slider

    '''<summary>
    '''Importance control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Importance As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''Status control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Status As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''Sensitivity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Sensitivity As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu
End Class
