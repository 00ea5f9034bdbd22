<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.AppointmentList" %>
<m:Document ID="AppointmentListDocument" runat="server" Title="Calendar"><asp:PlaceHolder runat="server">
<m:Page ID="AppointmentListPage" runat="server" Title="Calendar"><asp:PlaceHolder runat="server">
<form method="get" action="AppointmentList.aspx">
<m:DatePicker ID="StartDate" runat="server" />
<m:SelectMenu ID="DateRange" runat="server" />
<button type="submit">Show</button>
</form>
<p><a href="AppointmentDetails.aspx?Op=Add"><%= GetText("[ME_TXT-New]") %></a></p>
<asp:ListView ID="AppointmentListView" runat="server" DataSourceID="AppointmentsSource">
<LayoutTemplate><ul data-role="listview" class="appointments"><asp:PlaceHolder ID="itemPlaceholder" runat="server" /></ul></LayoutTemplate>
<ItemTemplate><%# GroupByDate((string)Eval("StartDateDisplay")) %><li class="appointment"><a href="AppointmentDetails.aspx?Id=<%# Eval("Id") %>">
<span class="time"><%# Eval("StartTimeDisplay") %></span>
<span class="subject"><%# Server.HtmlEncode(Eval("DisplayName") + "") %></span>
<span class="location"><%# Server.HtmlEncode(Eval("Location") + "") %></span>
</a></li></ItemTemplate>
<EmptyDataTemplate><p>No appointments.</p></EmptyDataTemplate>
</asp:ListView>
<asp:ObjectDataSource ID="AppointmentsSource" runat="server" TypeName="CylaTia.Clients.WebMail.Mobile.AppointmentsDataSource" SelectMethod="GetAppointments">
<SelectParameters>
<asp:SessionParameter Name="AuthenticatedUser" SessionField="User" />
<asp:SessionParameter Name="UserUtcOffset" SessionField="Offset" Type="Int32" DefaultValue="0" />
<asp:ControlParameter Name="StartDate" ControlID="StartDate" PropertyName="DateValue" Type="DateTime" />
<asp:ControlParameter Name="NumDays" ControlID="DateRange" PropertyName="Value" Type="Int32" DefaultValue="30" />
</SelectParameters>
</asp:ObjectDataSource>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
