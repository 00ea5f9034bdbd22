<%@ Application Language="C#" Inherits="CylaTia.Clients.WebMail.Mobile.GlobalApplication" %>
