<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.ComposeSuggestions" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>CylaTia Mobile Webmail</title></head>
<body>
<form method="get" action="ComposeSuggestions.aspx"><input type="search" name="filter" value="<%= Server.HtmlEncode(Request.QueryString["filter"] + "") %>" /></form>
<asp:ListView ID="SuggestionsList" runat="server" DataSourceID="ContactsSource">
<LayoutTemplate><ul data-role="listview" class="suggestions"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li><a href="Compose.aspx?To=<%# Server.UrlEncode(Eval("Email") + "") %>"><%# Server.HtmlEncode(Eval("DisplayName") + "") %> <span class="email">&lt;<%# Server.HtmlEncode(Eval("Email") + "") %>&gt;</span></a></li></ItemTemplate>
<EmptyDataTemplate><p>No contacts.</p></EmptyDataTemplate>
</asp:ListView>
<asp:ObjectDataSource ID="ContactsSource" runat="server" TypeName="CylaTia.Clients.WebMail.Mobile.ContactsDataSource" SelectMethod="GetEmailContacts">
<SelectParameters>
<asp:SessionParameter Name="AuthenticatedUser" SessionField="User" />
<asp:QueryStringParameter Name="Filter" QueryStringField="filter" DefaultValue="" ConvertEmptyStringToNull="false" />
</SelectParameters>
</asp:ObjectDataSource>
</body>
</html>
