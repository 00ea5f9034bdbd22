<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.FeedbackMessage" %>
<div class="feedback"><%= Message %></div>
