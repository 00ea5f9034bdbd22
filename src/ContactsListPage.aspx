<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mobile.ContactsListPage" %>
<m:ContactsList ID="ContactsList" runat="server" />
