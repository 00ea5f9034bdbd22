' Handles the mobile sign-in page. On each load it does one of three things: it signs the visitor
' out, it answers an access-token check, or it processes a login request. It then fills the
' language picker and the localised field labels. Logout expires the session cookies and discards
' the session state. A TOKEN-VERIFY request turns a verified token into the authenticated user and
' ends the response at once. A normal login reads AuthenticatedUser; if it is set, the page may
' store a provider token, resets per-session values and redirects to MessageList.aspx, otherwise a
' failed POST shows a key prompt or an error.
Imports System.Web
Imports Microsoft.VisualBasic
Imports CylaTia.Clients.Web
Imports CylaTia.Messages
Imports CylaTia.Clients.WebMail
Imports CylaTia.Clients.Web.WebRequest
Public Class Login
    Inherits CylaTia.Clients.Web.Page

    ''' <summary>
    ''' Filled from the site's settings during each page load; stays empty when the site has no
    ''' default postoffice, which makes TOKEN-VERIFY fall back to the Account argument.
    ''' </summary>
    Private SiteDefaultPostoffice As String = ""

    ''' <summary>
    ''' Returns the site's default postoffice or an empty string; only meaningful after
    ''' PageLoadHandler has set SiteDefaultPostoffice.
    ''' </summary>
    Public Function GetSitePostoffice() As String
        Dim SitePostoffice As String = ""

        If Not String.IsNullOrEmpty(SiteDefaultPostoffice) Then
            SitePostoffice = SiteDefaultPostoffice
        End If

        Return SitePostoffice
    End Function

    Public Function FaceBookLoginMode() As Integer
        Dim LoginMode As Integer = CylaTia.Administration.RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Providers\Authentication", "FacebookLoginMode", 0, "")
        Return LoginMode
    End Function

    Protected Sub PageLoadHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoginPage.ShowNavPanel = False
        SiteDefaultPostoffice = Features.GetSitePostoffice(SiteName)

        If Me.Request("Logout") = "1" Then
            Logoff()

            Dim dCookie As HttpCookie = Nothing
            dCookie = New HttpCookie("CylaTia-SessionId")
            dCookie.Value = ""
            ' An expiry 20 months in the past tells the browser to delete the cookie, and the
            ' empty value leaves nothing usable if it is sent again.
            dCookie.Expires = Date.Now.AddMonths(-20)
            Response.Cookies.Add(dCookie)

            ' A session cookie name configured at application level is emptied and expired the
            ' same way.
            If Not String.IsNullOrEmpty(Application("SessionCookieName")) Then
                Response.Cookies.Item(Application("SessionCookieName")).Value = String.Empty
                Response.Cookies.Item(Application("SessionCookieName")).Expires = Date.Now.AddMonths(-20)
            End If

            ' Ends the server session and empties its contents, so no values from the signed-out
            ' user reach the next request.
            Session.Abandon()
            Session.Clear()
            Session.RemoveAll()

            Feedback.Message = "Logged out."
            Key.Visible = False
        Else

            SetClientOffset(Request, Session)

            ' The verification key field stays hidden unless a failed POST below asks for it.
            Key.Visible = False

            Dim User As User = Nothing

            Dim Command As String
            Command = ParseRequestArgument("Cmd", SessionValidation.ArgumentShape.None, "")

            Select Case Command
                Case "TOKEN-VERIFY"

                    Dim SitePostoffice As String
                    SitePostoffice = GetSitePostoffice()
                    ' A site default postoffice takes precedence; only without one is the
                    ' postoffice taken from the request's Account argument.
                    If String.IsNullOrEmpty(SitePostoffice) Then
                        SitePostoffice = ParseRequestArgument("Account", SessionValidation.ArgumentShape.Account, "")
                    End If

                    Dim result As String
                    result = VerifyAccessToken(Request, Response, SitePostoffice, Session)
                    ' A non-empty result is read as mailbox@postoffice, for example "sales@main"
                    ' gives Mailbox "sales" and Postoffice "main"; an empty result leaves the
                    ' authenticated user unset.
                    If Not String.IsNullOrEmpty(result) Then
                        Dim parts As String() = Split(result, "@")
                        Dim TokenUser As New User
                        TokenUser.AuthenticatedSource = User.AuthenticatedSources.AccessToken
                        TokenUser.Mailbox = parts(0)
                        TokenUser.Postoffice = parts(1)
                        AuthenticatedUser = TokenUser
                    End If
                    ' Ends the response here, so the language list and labels below are not built
                    ' for token requests.
                    Response.End()

                Case Else

                    Dim Login As String
                    Login = ParseRequestArgument("Login", SessionValidation.ArgumentShape.Login, "")

                    ' Without a Login argument nothing is authenticated; the request only stores
                    ' the requested language in the session.
                    If Not String.IsNullOrEmpty(Login) Then
                        User = AuthenticatedUser

                        ' With no authenticated user, only a POST gets feedback: either a prompt
                        ' for the verification key with the username kept, or an authentication
                        ' failure message.
                        If User Is Nothing Then
                            If Me.Request.HttpMethod = "POST" Then
                                If PromptForKey() Then
                                    Username.Value = ParseRequestArgument("Username", SessionValidation.ArgumentShape.Login, "")
                                    Key.Visible = True
                                    Feedback.Message = "Please enter credentials and verification key."
                                Else
                                    Feedback.Message = GetText("[ME_TXT-AuthenticationFailed].", True)
                                End If
                            End If
                        Else

                            ' A token and its ID arriving with the login are stored for the user
                            ' under the provider name given; any error here is ignored so the
                            ' login still completes.
                            Try
                                Dim Token As String
                                Dim AuthID As String
                                Token = Request.Item("Token")
                                AuthID = Request.Item("AuthId")

                                If (Not String.IsNullOrEmpty(Token) And (Not String.IsNullOrEmpty(AuthID))) Then
                                    CylaTia.Clients.Web.WebRequest.GrantAccessToken(User.Postoffice, User.Mailbox, AuthID, "Facebook", Token, "")
                                End If
                            Catch oEx As Exception
                            End Try

                            ' A posted login that did not ask to stay signed in drops the security
                            ' token.
                            If Me.Request.HttpMethod = "POST" And Not LoginPersistenceRequested Then
                                DiscardSecurityToken()
                            End If
                            ' Clearing the cached list makes MessageList.aspx build a new cache
                            ' for this user, and the fresh GUIDs replace any earlier validation
                            ' and session identifiers.
                            Session("MessageListCache") = Nothing
                            UpdateUserUtcOffset(Nothing)
                            Session("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString()
                            Session("ME_SID") = Guid.NewGuid().ToString()
                            ' Response.Redirect ends the response by default, so the code below
                            ' runs only when the sign-in page is actually shown.
                            Response.Redirect("MessageList.aspx")
                        End If
                    Else
                        Session("lang") = ParseRequestArgument("lang", SessionValidation.ArgumentShape.Culture, "")
                    End If
            End Select
        End If

        ' Falls back to English when no language is stored; the picker entry whose key matches is
        ' marked selected.
        Dim sLang As String = Session("lang")
        if (string.IsNullOrEmpty(sLang)) then sLang = "en"

        Dim AvailableLanguages As Collections.SortedList = Features.GetAvailableLangData("", "")

        ' Each language becomes one option, with the list key as value and the list value as
        ' display text; an option whose control fails to load is skipped.
        For Each lang In AvailableLanguages
            Try
                Dim oOption As SelectOption = LoadControl("Controls/SelectOption.ascx")
                oOption.Text = lang.Value
                oOption.Value = lang.Key
                oOption.Selected = (lang.Key = sLang)
                ClientLanguage.Options.Add(oOption)
            Catch oEx As Exception
            End Try
        Next


        Username.Placeholder = GetText("[ME_TXT-Username]", True)
        Password.Placeholder = GetText("[ME_TXT-Password]", True)
        PersistentLogin.Label = GetText("[ME_TXT-KeepMeLoggedIn]", True)
        Key.Label = GetText("[ME_TXT-Key]", True)
        LoginPage.Title = GetText("[ME_TXT-CylaTiaWebMail]", True) + " (Mobile)"
    End Sub
    ''' <summary>
    ''' Each of these three options is true only when the registry value read equals 1.
    ''' </summary>
    Public ReadOnly Property AllowLanguages() As Boolean
        Get
            Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Mobile-Allow Languages", 1, "") = 1
        End Get
    End Property
    Public ReadOnly Property AllowPersistentLogins() As Boolean
        Get
            Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Mobile-Allow Persistent Logins", 1, "") = 1
        End Get
    End Property
    Public ReadOnly Property AllowOSXPayload() As Boolean
        Get
            Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Mobile-OSX Payload", 0, "") = 1
        End Get
    End Property

    ''' <summary>
    ''' User agents naming iPhone or iPad count, matched case-insensitively; other Mac OS X agents
    ''' count only when the OSX payload option is on, and a missing user agent gives false. An iPad
    ''' agent that also names Mac OS X returns true at the first test.
    ''' </summary>
    Public ReadOnly Property iPhoneClient() As Boolean
        Get

            If Not Me.Request.UserAgent Is Nothing Then
                If (Me.Request.UserAgent.IndexOf("iPhone", StringComparison.OrdinalIgnoreCase) >= 0 OrElse Me.Request.UserAgent.IndexOf("iPad", StringComparison.OrdinalIgnoreCase) >= 0) Then
                    Return True
                ElseIf Me.Request.UserAgent.IndexOf("Mac OS X", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return AllowOSXPayload
                End If
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property iPhoneAutomaticConfigurationEnabled() As Boolean
        Get
            ' Needs both the configuration switch and a product version of 8 or higher; version 7
            ' gives false.
            If ((Not Global.iPhoneConfiguration.iPhoneConfigurationEnabled) OrElse _
                (CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0, "") < 8)) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property VirtualDirectoryRootPath() As String
        Get
            Return CylaTia.Clients.Web.WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", Application("MEWebPath"))
        End Get
    End Property
End Class
