<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.SelectMenu" %>
<div class="field">
<%= string.IsNullOrEmpty(Label) || !LabelVisible ? "" : "<label for=\"" + ID + "\">" + Label + "</label>" %>
<select id="<%= ID %>" name="<%= ID %>"<%= Enabled ? "" : " disabled=\"disabled\"" %>><asp:PlaceHolder ID="_OptionsPlaceholder" runat="server" /></select>
</div>
