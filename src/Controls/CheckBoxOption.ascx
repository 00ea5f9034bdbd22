<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.CheckBoxOption" %>
<label><input type="checkbox" id="<%= ID %>" name="<%= ID %>"<%= Checked ? " checked=\"checked\"" : "" %><%= Enabled ? "" : " disabled=\"disabled\"" %> /> <%= Label %></label>
