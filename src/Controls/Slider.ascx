<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Slider" %>
<div class="field">
<%= string.IsNullOrEmpty(Label) ? "" : "<label for=\"" + ID + "\">" + Label + "</label>" %>
<input type="range" id="<%= ID %>" name="<%= ID %>" min="<%= MinimumValue %>" max="<%= MaximumValue %>" value="<%= Value %>"<%= Enabled ? "" : " disabled=\"disabled\"" %> />
</div>
