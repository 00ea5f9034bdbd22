<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.AppointmentDetails" %>
<m:Document ID="AppointmentDetailsDocument" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="AppointmentDetailsPage" runat="server"><asp:PlaceHolder runat="server">
<form method="post">
<input type="hidden" name="ME_SID" value="<%= Session["ME_SID"] %>" />
<input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
<m:FeedbackMessage ID="Feedback" runat="server" />
<m:TextBox ID="Description" runat="server" />
<m:TextBox ID="Location" runat="server" />
<m:DatePicker ID="StartDate" runat="server" />
<m:TimePicker ID="StartTime" runat="server" />
<m:DatePicker ID="EndDate" runat="server" />
<m:TimePicker ID="EndTime" runat="server" />
<m:CheckBox ID="AllDay" runat="server" />
<m:SelectMenu ID="Recurrence" runat="server" />
<m:SelectMenu ID="BusyStatus" runat="server" />
<m:SelectMenu ID="Sensitivity" runat="server" />
<m:SelectMenu ID="Reminder" runat="server" />
<m:TextBox ID="Notes" runat="server" Multiline="True" />
<button type="submit"><%= GetText("[ME_TXT-Save]") %></button>
</form>
<%= CreationMode ? "" : "<p><a href=\"AppointmentDetails.aspx?Op=Del&amp;Id=" + ItemId + "&amp;ME_SID=" + Session["ME_SID"] + "&amp;ME_VALIDATIONTOKEN=" + Session["ME_VALIDATIONTOKEN"] + "\">" + GetText("[ME_TXT-Delete]") + "</a></p>" %>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
