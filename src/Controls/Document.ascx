<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Document" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title><%= Title %></title></head>
<body><asp:PlaceHolder ID="_ContentPlaceholder" runat="server" /></body>
</html>
