<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.ReadMessage" %>
<m:Document ID="ReadMessageDocument" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="ReadMessagePage" runat="server"><asp:PlaceHolder runat="server">
<m:FeedbackMessage ID="Feedback" runat="server" />
<dl class="headers">
<dt>From</dt><dd class="from"><%= Server.HtmlEncode(Message.FromRecipients) %></dd>
<dt>To</dt><dd class="to"><%= Server.HtmlEncode(Message.ToRecipients) %></dd>
<%= string.IsNullOrEmpty(Message.CCRecipients) ? "" : "<dt>Cc</dt><dd class=\"cc\">" + Server.HtmlEncode(Message.CCRecipients) + "</dd>" %>
<dt>Date</dt><dd class="date"><%= Message.MessageDate %></dd>
</dl>
<p class="actions">
<a href="Compose.aspx?Mode=<%= IsDraft ? "ComposeDraft" : "Reply" %>&amp;Folder=<%= Server.UrlEncode(RelativeFolderPath) %>&amp;Message=<%= MessageId %>"><%= IsDraft ? GetText("[ME_TXT-Compose]") : GetText("[ME_TXT-Reply]") %></a>
<a href="Compose.aspx?Mode=ReplyAll&amp;Folder=<%= Server.UrlEncode(RelativeFolderPath) %>&amp;Message=<%= MessageId %>"><%= GetText("[ME_TXT-ReplyAll]") %></a>
<a href="Compose.aspx?Mode=Forward&amp;Folder=<%= Server.UrlEncode(RelativeFolderPath) %>&amp;Message=<%= MessageId %>"><%= GetText("[ME_TXT-Forward]") %></a>
<a href="Attachments.aspx?Folder=<%= Server.UrlEncode(RelativeFolderPath) %>&amp;Message=<%= MessageId %>">Attachments</a>
<a href="ReadMessage.aspx?Op=Del&amp;Folder=<%= Server.UrlEncode(RelativeFolderPath) %>&amp;Message=<%= MessageId %>&amp;ME_SID=<%= Session["ME_SID"] %>&amp;ME_VALIDATIONTOKEN=<%= Session["ME_VALIDATIONTOKEN"] %>"><%= GetText("[ME_TXT-Delete]") %></a>
</p>
<asp:PlaceHolder ID="Body" runat="server"><div class="body"><%= ScopedMessageBody %></div></asp:PlaceHolder>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
