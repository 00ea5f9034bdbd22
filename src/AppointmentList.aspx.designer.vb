Option Strict On
Option Explicit On

Partial Public Class AppointmentList

    '''<summary>
    '''AppointmentListDocument control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentListDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    '''<summary>
    '''AppointmentListPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentListPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    '''<summary>
    '''DateRange control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DateRange As Global.CylaTia.Clients.WebMail.Mobile.SelectMenu

    '''<summary>
    '''StartDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartDate As Global.CylaTia.Clients.WebMail.Mobile.DatePicker

    '''<summary>
    '''AppointmentListView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentListView As Global.System.Web.UI.WebControls.ListView

    '''<summary>
    '''AppointmentsSource control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentsSource As Global.System.Web.UI.WebControls.ObjectDataSource
End Class
