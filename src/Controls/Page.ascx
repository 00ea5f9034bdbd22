<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Page" %>
<div data-role="page"<%= EmitUrl ? " data-url=\"" + Url + "\"" : "" %>>
<div data-role="header">
<%= BackButton ? "<a href=\"javascript:history.back()\" data-rel=\"back\" data-icon=\"back\">" + GetText("[ME_TXT-Back]") + "</a>" : "" %>
<asp:PlaceHolder ID="_HeaderLeftPlaceholder" runat="server" />
<h1><%= Title %></h1>
<%= MenuButton && ShowNavPanel ? "<a href=\"#nav\" data-icon=\"bars\">Menu</a>" : "" %>
<asp:PlaceHolder ID="_HeaderRightPlaceholder" runat="server" />
</div>
<div data-role="content"><asp:PlaceHolder ID="_ContentPlaceholder" runat="server" /></div>
<%= !ShowNavPanel ? "" : "<ul id=\"nav\" data-role=\"listview\">"
    + "<li><a href=\"MessageList.aspx?Folder=%5CInbox\">" + GetText("[ME_TXT-Inbox]") + "</a></li>"
    + "<li><a href=\"FolderList.aspx\">" + GetText("[ME_TXT-Folders]") + "</a></li>"
    + "<li><a href=\"Contacts.aspx\">" + GetText("[ME_TXT-Contacts]") + "</a></li>"
    + (CalendarAvailable ? "<li><a href=\"AppointmentList.aspx\">" + GetText("[ME_TXT-Calendar]") + "</a></li>" : "")
    + "<li><a href=\"TaskList.aspx\">" + GetText("[ME_TXT-Tasks]") + "</a></li>"
    + (NotesEnabled() ? "<li><a href=\"NoteList.aspx\">" + GetText("[ME_TXT-Notes]") + "</a></li>" : "")
    + (MailboxSearchingAvailable ? "<li><a href=\"Search.aspx\">" + GetText("[ME_TXT-Search]") + "</a></li>" : "")
    + "<li><a href=\"Options.aspx\">" + GetText("[ME_TXT-Options]") + "</a></li>"
    + (ChatEnabled() ? "<li><a href=\"Chat.aspx\">" + GetText("[ME_TXT-Chat]") + "</a></li>" : "")
    + "<li><a href=\"Login.aspx?Logout=1\">" + GetText("[ME_TXT-Logout]") + "</a></li></ul>" %>
<div data-role="footer"><asp:PlaceHolder ID="_FooterPlaceholder" runat="server" /></div>
</div>
