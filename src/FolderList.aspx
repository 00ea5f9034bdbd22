<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.FolderList" %>
<m:Document runat="server" Title="Folders"><asp:PlaceHolder runat="server">
<m:Page ID="FoldersPage" runat="server"><asp:PlaceHolder runat="server">
<asp:ListView ID="FoldersListView" runat="server">
<LayoutTemplate><ul data-role="listview" class="folders"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li style="padding-left: <%# DataBinder.Eval(Container.DataItem, "Level") %>em"><a href="MessageList.aspx?Folder=<%# Server.UrlEncode((string)DataBinder.Eval(Container.DataItem, "RelativeFolderPath")) %>"><%# Server.HtmlEncode((string)DataBinder.Eval(Container.DataItem, "Name")) %></a></li></ItemTemplate>
<EmptyDataTemplate><p>No folders.</p></EmptyDataTemplate>
</asp:ListView>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
