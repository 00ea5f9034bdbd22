<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Compose" %>
<%@ Import Namespace="System.Linq" %>
<m:Document ID="Document1" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="ComposePage" runat="server"><asp:PlaceHolder runat="server">
<m:FeedbackMessage ID="Feedback" runat="server" />
<form method="post" action="Compose.aspx?Mode=<%= Mode %>&amp;Message=<%= MessageId %>">
<input type="hidden" name="ME_SID" value="<%= Session["ME_SID"] %>" />
<input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
<m:TextBox ID="ToRecipients" runat="server" />
<p><a href="ComposeSuggestions.aspx"><%= GetText("[ME_TXT-Contacts]") %></a></p>
<m:TextBox ID="CcRecipients" runat="server" Label="Cc" />
<m:TextBox ID="BccRecipients" runat="server" Label="Bcc" />
<m:TextBox ID="Subject" runat="server" />
<m:TextBox ID="Body" runat="server" Multiline="True" />
<input type="submit" name="Submission" value="<%= GetText("[ME_TXT-Send]") %>" />
<input type="submit" name="Submission" value="<%= GetText("[ME_TXT-Save]") %>" />
</form>
<%= !HasAttachments() ? "" : "<ul class=\"attachments\">" + string.Join("", dsAttachments.Tables[0].Rows.Cast<System.Data.DataRow>().Select(r =>
    "<li>" + Server.HtmlEncode(r["FileName"] + "") + " <a href=\"Compose.aspx?Cmd=REMOVE-ATTACHMENT&amp;ID=" + MessageId + "&amp;Attachment=" + r["ID"] + "\">Remove</a></li>")) + "</ul>" %>
<form method="post" enctype="multipart/form-data" action="Compose.aspx?Cmd=ATTACH-FILES&amp;ID=<%= MessageId %>"<%= AllowAttachments() ? "" : " hidden=\"hidden\"" %>>
<input type="file" name="Attachment" multiple="multiple" />
<button type="submit">Attach</button>
</form>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
