<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.TaskDetails" %>
<m:Document ID="TaskDetailsDocument" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="TaskDetailsPage" runat="server"><asp:PlaceHolder runat="server">
<form method="post">
<input type="hidden" name="ME_SID" value="<%= Session["ME_SID"] %>" />
<input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
<m:TextBox ID="DisplayName" runat="server" />
<m:DatePicker ID="StartDate" runat="server" />
<m:DatePicker ID="DueDate" runat="server" />
<label for="Progress"><%= GetText("[ME_TXT-Progress]") %></label>
<m:Slider ID="Progress" runat="server" />
<m:SelectMenu ID="Importance" runat="server" />
<m:SelectMenu ID="Status" runat="server" />
<m:SelectMenu ID="Sensitivity" runat="server" />
<button type="submit"><%= GetText("[ME_TXT-Save]") %></button>
</form>
<%= CreationMode ? "" : "<p><a href=\"TaskDetails.aspx?Op=Del&amp;Id=" + ItemId + "&amp;ME_SID=" + Session["ME_SID"] + "&amp;ME_VALIDATIONTOKEN=" + Session["ME_VALIDATIONTOKEN"] + "\">" + GetText("[ME_TXT-Delete]") + "</a></p>" %>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
