<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.SelectOption" %>
<option value="<%= Server.HtmlEncode(Value) %>"<%= Selected ? " selected=\"selected\"" : "" %>><%= Server.HtmlEncode(Text) %></option>
