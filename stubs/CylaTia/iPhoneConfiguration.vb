' Stands in for the mail server's iPhone configuration helper: a form that offers the signed-in
' account's mail settings as a configuration profile, and the profile it answers on post.
Imports System.Web
Imports CylaTia.Clients.Web

Public Class iPhoneConfiguration

    Public Shared ReadOnly Property iPhoneConfigurationEnabled As Boolean
        Get
            Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "iPhone Configuration", 0, "") = 1
        End Get
    End Property

    ''' <summary>
    ''' The form; without a signed-in account it asks for the mailbox and its password.
    ''' </summary>
    Public Shared Function GetWebForm(ByVal Skin As String, ByVal Title As String, ByVal Message As String) As String
        Dim sSignIn As String = If(HttpContext.Current.Session(CylaTia.Clients.Web.Page.UserSessionKey) IsNot Nothing, "",
            "<p><input type=""text"" name=""Username"" placeholder=""Mailbox"" /> <input type=""password"" name=""Password"" placeholder=""Password"" /></p>")
        Return "<!DOCTYPE html><html><head><meta charset=""utf-8"" /><title>iPhone configuration</title></head><body>" &
               "<form method=""post""><p>Install the mail account of this sign-in on your iPhone or iPad.</p>" & sSignIn &
               "<input type=""hidden"" name=""Profile"" value=""Mail"" /><button type=""submit"">Install profile</button></form></body></html>"
    End Function

    ''' <summary>
    ''' Answers the configuration profile of the session's signed-in account, else of the posted
    ''' Username and Password, and ends the response; without a matching account it writes nothing.
    ''' </summary>
    Public Shared Sub HandleWebFormPostBack(ByVal Skin As String, ByVal Request As HttpRequest, ByVal Response As HttpResponse)
        Dim oUser As User = TryCast(HttpContext.Current.Session(CylaTia.Clients.Web.Page.UserSessionKey), User)
        If oUser Is Nothing Then oUser = User.SignIn(Request.Form("Username"), Request.Form("Password"), Request.Url.Host)
        If oUser Is Nothing Then Return
        Dim sAddress As String = CylaTia.Administration.Mailbox.GetDefaultAddress(oUser.Postoffice, oUser.Mailbox)
        Dim sLogin As String = oUser.Mailbox & "@" & oUser.Postoffice
        Dim sHost As String = Request.Url.Host
        Dim oValues As New List(Of String) From {
            "EmailAccountDescription", sAddress, "EmailAccountType", "EmailTypeIMAP", "EmailAddress", sAddress,
            "IncomingMailServerAuthentication", "EmailAuthPassword", "IncomingMailServerHostName", sHost,
            "IncomingMailServerPortNumber", "143", "IncomingMailServerUsername", sLogin,
            "OutgoingMailServerAuthentication", "EmailAuthPassword", "OutgoingMailServerHostName", sHost,
            "OutgoingMailServerPortNumber", "25", "OutgoingMailServerUsername", sLogin,
            "PayloadIdentifier", "com.cylatia.mail." & sLogin, "PayloadType", "com.apple.mail.managed",
            "PayloadUUID", Guid.NewGuid.ToString.ToUpperInvariant, "PayloadVersion", "1"}
        Dim oPayload As New Text.StringBuilder
        For i As Integer = 0 To oValues.Count - 1 Step 2
            oPayload.AppendFormat("<key>{0}</key><string>{1}</string>", oValues(i), HttpUtility.HtmlEncode(oValues(i + 1)))
        Next
        Response.Clear()
        Response.ContentType = "application/x-apple-aspen-config"
        Response.AddHeader("Content-Disposition", "attachment; filename=""mail.mobileconfig""")
        Response.Write("<?xml version=""1.0"" encoding=""UTF-8""?><!DOCTYPE plist PUBLIC ""-//Apple//DTD PLIST 1.0//EN"" ""http://www.apple.com/DTDs/PropertyList-1.0.dtd"">" &
                       "<plist version=""1.0""><dict><key>PayloadContent</key><array><dict>" & oPayload.ToString & "</dict></array>" &
                       "<key>PayloadDisplayName</key><string>" & HttpUtility.HtmlEncode(sAddress) & "</string>" &
                       "<key>PayloadIdentifier</key><string>com.cylatia.profile." & HttpUtility.HtmlEncode(sLogin) & "</string>" &
                       "<key>PayloadType</key><string>Configuration</string>" &
                       "<key>PayloadUUID</key><string>" & Guid.NewGuid.ToString.ToUpperInvariant & "</string>" &
                       "<key>PayloadVersion</key><integer>1</integer></dict></plist>")
        Response.End()
    End Sub

End Class
