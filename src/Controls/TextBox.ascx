<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.TextBox" %>
<div class="field <%= CssClass %>">
<%= string.IsNullOrEmpty(Label) ? "" : "<label for=\"" + ID + "\">" + Label + "</label>" %>
<%= Multiline == "True"
    ? "<textarea id=\"" + ID + "\" name=\"" + ID + "\" placeholder=\"" + Placeholder + "\"" + (Focused ? " autofocus=\"autofocus\"" : "") + (Enabled ? "" : " disabled=\"disabled\"") + ">" + Value + "</textarea>"
    : "<input type=\"" + Type + "\" id=\"" + ID + "\" name=\"" + ID + "\" value=\"" + (Value ?? "").Replace("\"", "&quot;") + "\" placeholder=\"" + Placeholder + "\"" + (Focused ? " autofocus=\"autofocus\"" : "") + (Enabled ? "" : " disabled=\"disabled\"") + (Multiple ? " multiple=\"multiple\"" : "") + " />" %>
<asp:PlaceHolder ID="_AssociatedContentPlaceholder" runat="server" />
</div>
