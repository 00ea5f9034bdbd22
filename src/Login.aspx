<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Login" %>
<m:Document runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="LoginPage" runat="server" BackButton="false" MenuButton="false"><asp:PlaceHolder runat="server">
<form method="get" action="Login.aspx" onchange="location.href = 'Login.aspx?lang=' + encodeURIComponent(event.target.value)"<%= AllowLanguages ? "" : " hidden=\"hidden\"" %>>
<m:SelectMenu ID="ClientLanguage" runat="server" />
</form>
<form method="post" action="Login.aspx">
<input type="hidden" name="Login" value="1" />
<m:TextBox ID="Username" runat="server" />
<m:TextBox ID="Password" runat="server" Type="password" />
<m:TextBox ID="Key" runat="server" />
<div<%= AllowPersistentLogins ? "" : " hidden=\"hidden\"" %>><m:CheckBox ID="PersistentLogin" runat="server" /></div>
<m:FeedbackMessage ID="Feedback" runat="server" />
<button type="submit"><%= GetText("[ME_TXT-Login]") %></button>
</form>
<%= iPhoneClient && iPhoneAutomaticConfigurationEnabled ? "<p><a href=\"Clients.aspx\">iPhone configuration</a></p>" : "" %>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
