<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.DatePicker" %>
<div class="field">
<%= string.IsNullOrEmpty(Label) ? "" : "<label for=\"" + ID + "\">" + Label + "</label>" %>
<input type="date" id="<%= ID %>" name="<%= ID %>" value="<%= Value %>" data-role="datebox" data-options='<%= Options %>'<%= Enabled ? "" : " disabled=\"disabled\"" %> />
</div>
