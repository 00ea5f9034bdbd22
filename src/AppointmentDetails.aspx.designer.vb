Partial Public Class AppointmentDetails

    '''<summary>
    '''AppointmentDetailsDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentDetailsDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    '''<summary>
    '''AppointmentDetailsPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentDetailsPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''Description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Description As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Location control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Location As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''StartDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartDate As Global.CylaTia.Clients.WebMail.Mobile.DatePicker

    '''<summary>
    '''StartTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartTime As Global.CylaTia.Clients.WebMail.Mobile.TimePicker

    '''<summary>
    '''EndDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EndDate As Global.CylaTia.Clients.WebMail.Mobile.DatePicker

    '''<summary>
    '''EndTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EndTime As Global.CylaTia.Clients.WebMail.Mobile.TimePicker

    '''<summary>
    '''AllDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AllDay As Global.CylaTia.Clients.WebMail.Mobile.CheckBox

    '''<summary>
    '''Recurrence control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Recurrence As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''BusyStatus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BusyStatus As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''Sensitivity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Sensitivity As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''Reminder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Reminder As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''Notes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Notes As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    '''<summary>
    '''Feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Feedback As Global.CylaTia.Clients.WebMail.Mobile.FeedbackMessage
End Class
