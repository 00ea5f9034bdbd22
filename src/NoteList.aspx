<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.NoteList" %>
<m:Document ID="NoteListDocument" runat="server" Title="Notes"><asp:PlaceHolder runat="server">
<m:Page ID="NoteListPage" runat="server" Title="Notes"><asp:PlaceHolder runat="server">
<p><a href="NoteDetails.aspx?Op=Add"><%= GetText("[ME_TXT-New]") %></a></p>
<asp:ListView ID="NoteListView" runat="server" DataSourceID="NotesSource">
<LayoutTemplate><ul data-role="listview" class="notes"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li><a href="NoteDetails.aspx?Id=<%# Eval("Id") %>">
<span class="subject"><%# Server.HtmlEncode(Eval("Subject") + "") %></span>
<span class="date"><%# Eval("NoteDateDisplay") %></span>
<span class="size"><%# Eval("SizeDisplay") %></span>
</a></li></ItemTemplate>
<EmptyDataTemplate><p>No notes.</p></EmptyDataTemplate>
</asp:ListView>
<asp:ObjectDataSource ID="NotesSource" runat="server" TypeName="CylaTia.Clients.WebMail.Mobile.NotesDataSource" SelectMethod="GetNotes">
<SelectParameters>
<asp:SessionParameter Name="AuthenticatedUser" SessionField="User" />
<asp:SessionParameter Name="UserUtcOffset" SessionField="Offset" Type="Int32" DefaultValue="0" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
