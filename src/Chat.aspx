<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.Chat" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>Chat</title>
<%= WriteCSSIncludes() %>
<script src="<%= LibRoot + "/" + JSXCLIB %>"></script>
<script>
<%= JSXCBeginOptions() %>
</script>
</head>
<body></body>
</html>
