<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.CheckBox" %>
<div class="field">
<%= string.IsNullOrEmpty(Legend) ? "" : "<p>" + Legend + "</p>" %>
<label><input type="checkbox" id="<%= ID %>" name="<%= ID %>"<%= Checked ? " checked=\"checked\"" : "" %><%= Enabled ? "" : " disabled=\"disabled\"" %> /> <%= Label %></label>
</div>
