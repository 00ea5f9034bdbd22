<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Contacts" %>
<m:Document runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="ContactsPage" runat="server"><asp:PlaceHolder runat="server">
<p><a href="ContactDetails.aspx?Op=Add"><%= GetText("[ME_TXT-New]") %></a></p>
<form method="get" action="Contacts.aspx" onsubmit="this.filter.value = this.SearchFilter.value">
<input type="hidden" name="filter" />
<m:TextBox ID="SearchFilter" runat="server" Type="search" />
<button type="submit"><%= GetText("[ME_TXT-Search]") %></button>
</form>
<m:ContactsList ID="ContactsList" runat="server" />
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
