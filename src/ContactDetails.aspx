<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.ContactDetails" %>
<m:Document ID="ContactDetailsDocument" runat="server"><asp:PlaceHolder runat="server">
<m:Page ID="ContactDetailsPage" runat="server"><asp:PlaceHolder runat="server">
<%= AllowPhoto() && ShowPhoto() ? "<p><img class=\"photo\" src=\"" + Server.HtmlEncode(ImageURL) + "\" alt=\"\" /></p>" : "" %>
<form method="post" enctype="multipart/form-data" action="<%= GetScriptProcessorPath() %>?Cmd=SET-CONTACT&amp;Options=PHOTO&amp;ID=<%= ItemId %>&amp;Folder=/Contacts"<%= AllowPhoto() && ShowPhoto() && bAllowPictureEdit ? "" : " hidden=\"hidden\"" %>>
<input type="file" name="Photo" accept="image/*" />
<button type="submit"><%= GetText("[ME_TXT-Photo]") %></button>
</form>
<form method="post">
<input type="hidden" name="ME_SID" value="<%= Session["ME_SID"] %>" />
<input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
<m:TextBox ID="DisplayName" runat="server" />
<m:TextBox ID="EmailAddress" runat="server" />
<m:TextBox ID="MobilePhone" runat="server" Type="tel" />
<m:TextBox ID="WorkPhone" runat="server" Type="tel" />
<m:TextBox ID="HomePhone" runat="server" Type="tel" />
<m:TextBox ID="StreetAddress" runat="server" />
<m:TextBox ID="Locality" runat="server" />
<m:TextBox ID="StateOrProvince" runat="server" />
<m:TextBox ID="PostalCode" runat="server" />
<m:TextBox ID="Country" runat="server" />
<m:TextBox ID="Company" runat="server" />
<m:TextBox ID="Department" runat="server" />
<m:TextBox ID="Notes" runat="server" Multiline="True" />
<button type="submit"><%= GetText("[ME_TXT-Save]") %></button>
</form>
<%= CreationMode ? "" : "<p><a href=\"ContactDetails.aspx?Op=Del&amp;Id=" + ItemId + "&amp;ME_SID=" + Session["ME_SID"] + "&amp;ME_VALIDATIONTOKEN=" + Session["ME_VALIDATIONTOKEN"] + "\">" + GetText("[ME_TXT-Delete]") + "</a></p>" %>
</asp:PlaceHolder></m:Page>
</asp:PlaceHolder></m:Document>
