<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Attachments" %>
<m:Document runat="server" Title="Attachments"><asp:PlaceHolder runat="server">
<m:Page runat="server" Title="Attachments"><asp:PlaceHolder runat="server">
<asp:ListView ID="AttachmentsListView" runat="server">
<LayoutTemplate><ul data-role="listview" class="attachments"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li><a href="GetAttachment.aspx?Folder=<%# Server.UrlEncode(RelativeFolderPath) %>&amp;Message=<%# MessageId %>&amp;Seq=<%# DataBinder.Eval(Container.DataItem, "ID") %>&amp;Attachment=<%# Server.UrlEncode(DataBinder.Eval(Container.DataItem, "FileName") + "") %>"><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "FileName") + "") %></a> (<%# DataBinder.Eval(Container.DataItem, "Size") %> B)</li></ItemTemplate>
<EmptyDataTemplate><p>No attachments.</p></EmptyDataTemplate>
</asp:ListView>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
