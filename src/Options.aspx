<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.MobileOptionsPage" %>
<m:Document runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="Options" runat="server"><asp:PlaceHolder runat="server">
<form method="post">
<input type="hidden" name="ME_SID" value="<%= Session["ME_SID"] %>" />
<input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
<m:TextBox ID="DisplayName" runat="server" />
<m:SelectMenu ID="SenderAddress" runat="server" />
<m:SelectMenu ID="Timezone" runat="server" />
<m:SelectMenu ID="dlCulture" runat="server" />
<m:CheckBox ID="AlwaysUseMobileWebMail" runat="server" Label="Always use mobile web mail" />
<button type="submit"><%= GetText("[ME_TXT-Save]") %></button>
</form>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
