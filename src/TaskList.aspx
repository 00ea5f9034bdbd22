<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.TaskList" %>
<m:Document ID="TaskListDocument" runat="server" Title="Tasks"><asp:PlaceHolder runat="server">
<m:Page ID="TaskListPage" runat="server" Title="Tasks"><asp:PlaceHolder runat="server">
<p><a href="TaskDetails.aspx?Op=Add"><%= GetText("[ME_TXT-New]") %></a></p>
<asp:ListView ID="TaskListView" runat="server" DataSourceID="TasksSource">
<LayoutTemplate><ul data-role="listview" class="tasks"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><li><a href="TaskDetails.aspx?Id=<%# Eval("Id") %>">
<span class="subject"><%# Server.HtmlEncode(Eval("DisplayName") + "") %></span>
<span class="status"><%# Eval("Status") %></span>
<span class="progress"><%# Eval("Progress", "{0:0%}") %></span>
<span class="due"><%# Eval("DueDateDisplay") %></span>
</a></li></ItemTemplate>
<EmptyDataTemplate><p>No tasks.</p></EmptyDataTemplate>
</asp:ListView>
<asp:ObjectDataSource ID="TasksSource" runat="server" TypeName="CylaTia.Clients.WebMail.Mobile.TasksDataSource" SelectMethod="GetTasks">
<SelectParameters>
<asp:SessionParameter Name="AuthenticatedUser" SessionField="User" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
