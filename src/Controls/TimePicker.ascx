<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.TimePicker" %>
<div class="field">
<%= string.IsNullOrEmpty(Label) ? "" : "<label for=\"" + ID + "\">" + Label + "</label>" %>
<input type="text" id="<%= ID %>" name="<%= ID %>" value="<%= Value %>" data-role="datebox" data-options='<%= Options %>'<%= Enabled ? "" : " disabled=\"disabled\"" %> />
</div>
