<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.DatePicker" %>
<div class="field">
<%= string.IsNullOrEmpty(Label) ? "" : "<label for=\"" + ID + "\">" + Label + "</label>" %>
<input type="date" id="<%= ID %>" name="<%= ID %>" value="<%= Server.HtmlEncode(Value) %>" data-role="datebox" data-options='<%= Server.HtmlEncode(Options) %>'<%= Enabled ? "" : " disabled=\"disabled\"" %> />
</div>
