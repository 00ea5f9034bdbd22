<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.MobileSearchPage" %>
<m:Document ID="Search" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="SearchPage" runat="server"><asp:PlaceHolder runat="server">
<asp:Panel ID="IndexUpdateRequiredMessagePanel" runat="server" CssClass="feedback" />
<asp:Panel ID="SearchPanel" runat="server">
<form method="get" action="Search.aspx">
<m:TextBox ID="SearchText" runat="server" Type="search" />
<button type="submit"><%= GetText("[ME_TXT-Search]") %></button>
</form>
<asp:ListView ID="SearchResultsListView" runat="server" DataSourceID="SearchResultsSource">
<LayoutTemplate><ul data-role="listview" class="results"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li class="<%# GetItemType((CylaTia.MailboxSearching.MailboxItemId)Container.DataItem) %>"><a href="<%# Server.HtmlEncode(GetItemDetailsUrl((CylaTia.MailboxSearching.MailboxItemId)Container.DataItem)) %>"><%# GetItemType((CylaTia.MailboxSearching.MailboxItemId)Container.DataItem) %> <%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "ItemId") + "") %></a></li></ItemTemplate>
<EmptyDataTemplate><p>No results.</p></EmptyDataTemplate>
</asp:ListView>
<asp:ObjectDataSource ID="SearchResultsSource" runat="server" TypeName="CylaTia.Clients.WebMail.Mobile.SearchDataSource" SelectMethod="Search">
<SelectParameters>
<asp:ControlParameter Name="SearchText" ControlID="SearchText" PropertyName="Value" />
<asp:SessionParameter Name="AuthenticatedUser" SessionField="User" />
<asp:SessionParameter Name="UserUtcOffset" SessionField="Offset" Type="Int32" DefaultValue="0" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:Panel>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
