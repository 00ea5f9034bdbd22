<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.CheckBoxGroup" %>
<fieldset><legend><%= Legend %></legend><asp:PlaceHolder ID="_OptionsPlaceholder" runat="server" /></fieldset>
