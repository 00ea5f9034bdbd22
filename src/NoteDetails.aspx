<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.NoteDetails" %>
<m:Document ID="NoteDetailsDocument" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="NoteDetailsPage" runat="server"><asp:PlaceHolder runat="server">
<form method="post">
<input type="hidden" name="ME_SID" value="<%= Session["ME_SID"] %>" />
<input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
<m:TextBox ID="Description" runat="server" Multiline="True" />
<button type="submit"><%= GetText("[ME_TXT-Save]") %></button>
</form>
<%= CreationMode ? "" : "<p><a href=\"NoteDetails.aspx?Op=Del&amp;Id=" + ItemId + "&amp;ME_SID=" + Session["ME_SID"] + "&amp;ME_VALIDATIONTOKEN=" + Session["ME_VALIDATIONTOKEN"] + "\">" + GetText("[ME_TXT-Delete]") + "</a></p>" %>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
