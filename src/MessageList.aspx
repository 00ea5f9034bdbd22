<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.MessageList" %>
<m:Document ID="MessageListDocument" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="MessageListPage" runat="server" BackButton="false"><asp:PlaceHolder runat="server">
<p><a href="Compose.aspx"><%= GetText("[ME_TXT-Compose]") %></a></p>
<asp:ListView ID="MessagesListView" runat="server" DataSourceID="MessagesSource">
<LayoutTemplate><ul data-role="listview" class="messages"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li class="message<%# (bool)Eval("Read") ? " read" : " unread" %><%# (bool)Eval("Flagged") ? " flagged" : "" %><%# (bool)Eval("HasAttachments") ? " attachments" : "" %>"><a href="ReadMessage.aspx?Folder=<%# Server.UrlEncode(CurrentFolderRelativePath) %>&amp;Message=<%# Eval("Id") %>">
<span class="sender"><%# Server.HtmlEncode(Eval("Sender") + "") %></span>
<span class="subject"><%# Eval("Subject") %></span>
<span class="date"><%# Eval("ReceivedDate") %></span>
<span class="size"><%# Eval("SizeDisplay") %></span>
<%# (bool)Eval("Read") ? "" : "<span class=\"mark\">[unread]</span>" %><%# (bool)Eval("Flagged") ? "<span class=\"mark\">[flagged]</span>" : "" %><%# (bool)Eval("HasAttachments") ? "<span class=\"mark\">[attachment]</span>" : "" %>
</a></li></ItemTemplate>
<EmptyDataTemplate><p>No messages.</p></EmptyDataTemplate>
</asp:ListView>
<asp:DataPager ID="MessagesPager" runat="server" PagedControlID="MessagesListView" PageSize="10" QueryStringField="Page">
<Fields><cw:NextPreviousPagerField ButtonType="Link" PreviousPageText="Newer" NextPageText="Older" ShowFirstPageButton="false" ShowLastPageButton="false" /></Fields>
</asp:DataPager>
<asp:ObjectDataSource ID="MessagesSource" runat="server" TypeName="CylaTia.Clients.WebMail.Mobile.MessagesDataSource" SelectMethod="GetMessages">
<SelectParameters>
<asp:SessionParameter Name="AuthenticatedUser" SessionField="User" />
<asp:SessionParameter Name="FolderRelativePath" SessionField="CurrentFolder" />
<asp:SessionParameter Name="UserUtcOffset" SessionField="Offset" Type="Int32" DefaultValue="0" />
<asp:SessionParameter Name="Cache" SessionField="MessageListCache" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
