<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile._default" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>CylaTia Mobile Webmail</title></head>
<body><h1>CylaTia Mobile Webmail</h1><p><a href="Login.aspx">Sign in</a></p></body></html>
