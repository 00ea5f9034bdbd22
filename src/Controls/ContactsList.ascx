<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Controls.ContactsList" %>
<asp:ListView ID="ContactsListView" runat="server" DataSourceID="ContactsSource">
<LayoutTemplate><ul data-role="listview"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li><a href="ContactDetails.aspx?Id=<%# Eval("Id") %>"><%# Server.HtmlEncode(Eval("DisplayName") + "") %></a> <span class="email"><%# Server.HtmlEncode(Eval("Email") + "") %></span></li></ItemTemplate>
<EmptyDataTemplate><p>No contacts.</p></EmptyDataTemplate>
</asp:ListView>
<asp:ObjectDataSource ID="ContactsSource" runat="server" TypeName="CylaTia.Clients.WebMail.Mobile.ContactsDataSource" SelectMethod="GetContacts">
<SelectParameters>
<asp:SessionParameter Name="AuthenticatedUser" SessionField="User" />
<asp:QueryStringParameter Name="Filter" QueryStringField="filter" DefaultValue="" ConvertEmptyStringToNull="false" />
</SelectParameters>
</asp:ObjectDataSource>
