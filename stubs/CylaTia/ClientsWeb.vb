' Stands in for the mail server's library CylaTia.Clients.Web: the signed-in user, the base pages
' with their argument checks, and the site's features. The sign-in service's key prompt and
' persistent logins are plain stand-ins.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.SessionState
Imports CylaTia.Administration

Namespace CylaTia.Clients.Web

    <Serializable()>
    Public Class User
        Public Enum AuthenticatedSources
            Password
            AccessToken
        End Enum

        Public Property Postoffice As String
        Public Property Mailbox As String
        Public Property AuthenticatedSource As AuthenticatedSources

        Public Function GetPassword() As String
            Return MailboxValue(Postoffice, Mailbox, "Mailbox", "Password")
        End Function

        ''' <summary>
        ''' Checks a sign-in: the user name is an address of a mailbox, "mailbox@postoffice", or a
        ''' mailbox of the site's postoffice (else of the first postoffice that has it).
        ''' </summary>
        Friend Shared Function SignIn(ByVal Username As String, ByVal Password As String, ByVal SiteName As String) As User
            If String.IsNullOrEmpty(Username) OrElse String.IsNullOrEmpty(Password) Then Return Nothing
            Dim sPostoffice As String = Nothing
            Dim sMailbox As String = Nothing
            If Username.Contains("@") Then
                If Not FindAddress(Username, sPostoffice, sMailbox) Then
                    sMailbox = Username.Substring(0, Username.IndexOf("@"c))
                    sPostoffice = Username.Substring(Username.IndexOf("@"c) + 1)
                End If
            Else
                sMailbox = Username
                sPostoffice = Features.GetSitePostoffice(SiteName)
                If String.IsNullOrEmpty(sPostoffice) Then sPostoffice = Postoffices.Find(Function(p) MailboxExists(p, Username))
            End If
            If Not MailboxExists(sPostoffice, sMailbox) Then Return Nothing
            If MailboxValue(sPostoffice, sMailbox, "Mailbox", "Password") <> Password Then Return Nothing
            Return New User With {.Postoffice = sPostoffice, .Mailbox = sMailbox, .AuthenticatedSource = AuthenticatedSources.Password}
        End Function
    End Class

    ''' <summary>
    ''' Reads request arguments through a check of their shape; a value of the wrong shape reads
    ''' as the default.
    ''' </summary>
    Public Class SessionValidation
        Inherits System.Web.UI.Page

        Public Enum ArgumentShape
            ''' <summary>No check.</summary>
            None
            Any
            [Nothing]
            ''' <summary>One line of text: no control characters.</summary>
            AlphaNumeric
            Login
            URIField
            DateField
            ValidPrintableString
            ''' <summary>Text over several lines: no control characters but tab and line breaks.</summary>
            MultiLine
            FormattedText
            EnumPrintableString
            ''' <summary>An item or message id: letters, digits and . _ - { }.</summary>
            Identifier
            MsgField
            ''' <summary>A folder path: one line with no ".." in it.</summary>
            FolderPath
            FileField
            ''' <summary>A postoffice name: one line with no slashes and no "..".</summary>
            Account
            ''' <summary>A command: letters, digits and hyphens.</summary>
            CmdField
            ''' <summary>A language or culture code such as "en" or "de-DE".</summary>
            Culture
            ''' <summary>A whole number.</summary>
            Flag
        End Enum

        Public Const Session_KeyStringId As ArgumentShape = ArgumentShape.Identifier
        Public Const Session_KeyStringPath As ArgumentShape = ArgumentShape.FolderPath
        Public Const Session_KeyStringSingleLine As ArgumentShape = ArgumentShape.AlphaNumeric
        Public Const Session_Flag As ArgumentShape = ArgumentShape.Flag

        Public Shared Function HasShape(ByVal Value As String, ByVal Shape As ArgumentShape) As Boolean
            Select Case Shape
                Case ArgumentShape.None, ArgumentShape.Any, ArgumentShape.Nothing
                    Return True
                Case ArgumentShape.MultiLine, ArgumentShape.FormattedText, ArgumentShape.EnumPrintableString
                    Return Not Regex.IsMatch(Value, "[\x00-\x08\x0B\x0C\x0E-\x1F\x7F]")
                Case ArgumentShape.Identifier, ArgumentShape.MsgField
                    Return Regex.IsMatch(Value, "^[A-Za-z0-9._\-{}]*$") AndAlso Not Value.Contains("..")
                Case ArgumentShape.FolderPath, ArgumentShape.FileField
                    Return SingleLine(Value) AndAlso Not Value.Contains("..")
                Case ArgumentShape.Account
                    Return SingleLine(Value) AndAlso SafeName(Value)
                Case ArgumentShape.CmdField
                    Return Regex.IsMatch(Value, "^[A-Za-z0-9\-]*$")
                Case ArgumentShape.Culture
                    Return Regex.IsMatch(Value, "^([A-Za-z]{1,8}(-[A-Za-z0-9]{1,8})*)?$")
                Case ArgumentShape.Flag
                    Return Regex.IsMatch(Value, "^-?[0-9]*$")
                Case Else
                    Return SingleLine(Value)
            End Select
        End Function

        Private Shared Function SingleLine(ByVal Value As String) As Boolean
            Return Not Regex.IsMatch(Value, "[\x00-\x1F\x7F]")
        End Function

        Public Function ParseArgument(ByVal Value As String, ByVal Shape As ArgumentShape) As String
            If Value Is Nothing OrElse Not HasShape(Value, Shape) Then Return ""
            Return Value
        End Function

        Public Function ParseRequestArgument(ByVal Name As String, ByVal Shape As ArgumentShape, ByVal DefaultValue As String) As String
            Dim sValue As String = Request.Item(Name)
            If sValue Is Nothing OrElse Not HasShape(sValue, Shape) Then Return DefaultValue
            Return sValue
        End Function
    End Class

    ''' <summary>
    ''' Base page: the signed-in user, localized text and the user's offset from UTC in minutes
    ''' (UTC minus local time, as browsers count it).
    ''' </summary>
    Public Class Page
        Inherits SessionValidation

        Friend Const UserSessionKey As String = "User"
        Private Const SecurityTokenCookie As String = "CylaTia-SecurityToken"

        ''' <summary>
        ''' The user of the session; without one, a POST that carries Username and Password signs
        ''' in when they match a mailbox.
        ''' </summary>
        Public Property AuthenticatedUser As User
            Get
                Dim oUser As User = TryCast(Session(UserSessionKey), User)
                If oUser Is Nothing AndAlso Request.HttpMethod = "POST" Then
                    oUser = CylaTia.Clients.Web.User.SignIn(Request.Form("Username"), Request.Form("Password"), SiteName)
                    If oUser IsNot Nothing Then Session(UserSessionKey) = oUser
                End If
                Return oUser
            End Get
            Set(value As User)
                Session(UserSessionKey) = value
            End Set
        End Property

        Public ReadOnly Property SiteName As String
            Get
                Return Request.Url.Host
            End Get
        End Property

        Public Function GetText(ByVal Token As String, Optional ByVal UseDefault As Boolean = True) As String
            Dim sLanguage As String = CStr(Session("lang"))
            Dim oTokens As New LanguageTokens("Webmail", If(String.IsNullOrEmpty(sLanguage), "en", sLanguage), True)
            oTokens.LanguageManager = TryCast(Application("LanguageManager"), LanguageManager)
            Return oTokens.GetTokenValue(Token, UseDefault)
        End Function

        Public ReadOnly Property UserUtcOffset As Integer
            Get
                If Session("UserUtcOffset") Is Nothing Then UpdateUserUtcOffset(Nothing)
                Return CInt(Session("UserUtcOffset"))
            End Get
        End Property

        ''' <summary>
        ''' Keeps the offset that the browser reports in ClientOffset, used where the mailbox has no
        ''' time zone.
        ''' </summary>
        Public Sub SetClientOffset(ByVal Request As HttpRequest, ByVal Session As HttpSessionState)
            Dim iOffset As Integer
            If Integer.TryParse(Request.Item("ClientOffset"), iOffset) Then Session("ClientOffset") = iOffset
        End Sub

        ''' <summary>
        ''' Sets the user's offset from the named time zone, or from the mailbox's when none is
        ''' given; without a known zone the browser's offset, else 0.
        ''' </summary>
        Public Sub UpdateUserUtcOffset(ByVal TimeZoneName As String)
            Dim iOffset As Integer = If(Session("ClientOffset") Is Nothing, 0, CInt(Session("ClientOffset")))
            If String.IsNullOrEmpty(TimeZoneName) AndAlso AuthenticatedUser IsNot Nothing Then
                TimeZoneName = MailboxValue(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox, "Mailbox", "TimeZone")
            End If
            Dim oZone As TimeZoneItem = modTimeZone.GetTimeZonebyID(TimeZoneName)
            If oZone IsNot Nothing Then iOffset = -CInt(oZone.GetUtcOffset(DateTime.UtcNow, DateTimeKind.Utc).TotalMinutes)
            Session("UserUtcOffset") = iOffset
        End Sub

        Public Sub Logoff()
            Session.Remove(UserSessionKey)
        End Sub

        ''' <summary>
        ''' Plain stand-in of the sign-in service's verification key prompt: no key is asked for.
        ''' </summary>
        Public Function PromptForKey() As Boolean
            Return False
        End Function

        Public ReadOnly Property LoginPersistenceRequested As Boolean
            Get
                Dim sValue As String = Request.Item("PersistentLogin")
                Return sValue = "on" OrElse String.Equals(sValue, "True", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Plain stand-in of persistent logins: drops the browser's security token cookie.
        ''' </summary>
        Public Sub DiscardSecurityToken()
            If Request.Cookies(SecurityTokenCookie) IsNot Nothing Then
                Response.Cookies(SecurityTokenCookie).Expires = DateTime.Now.AddDays(-1)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Page of a signed-in user: a visitor without one is sent to the sign-in page.
    ''' </summary>
    Public Class MobilePage
        Inherits Page

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            If AuthenticatedUser Is Nothing Then Response.Redirect(ResolveUrl("~/Login.aspx"), True)
            MyBase.OnInit(e)
        End Sub

        Private _Mailbox As Administration.Mailbox

        Public ReadOnly Property Mailbox As Administration.Mailbox
            Get
                If _Mailbox Is Nothing Then
                    _Mailbox = New Administration.Mailbox With {.Postoffice = AuthenticatedUser.Postoffice, .Mailbox = AuthenticatedUser.Mailbox}
                End If
                Return _Mailbox
            End Get
        End Property

        ''' <summary>
        ''' The address that mail is sent from: the one chosen in the options, else the mailbox's
        ''' default address.
        ''' </summary>
        Public Property DefaultSender As String
            Get
                Dim sSender As String = SystemOption.GetSystemOption(2, AuthenticatedUser.Postoffice & "/" & AuthenticatedUser.Mailbox, "DefaultSender", "", "", Nothing)
                If String.IsNullOrEmpty(sSender) Then sSender = Administration.Mailbox.GetDefaultAddress(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox)
                Return sSender
            End Get
            Set(value As String)
                SystemOption.SetSystemOption(2, AuthenticatedUser.Postoffice & "/" & AuthenticatedUser.Mailbox, "DefaultSender", value, "")
            End Set
        End Property

        Public Property MailboxTimeZoneName As String
            Get
                Return Mailbox.GetTimeZone()
            End Get
            Set(value As String)
                Mailbox.SetTimeZone(value)
            End Set
        End Property

        Public ReadOnly Property UserTimeZoneName As String
            Get
                Return MailboxTimeZoneName
            End Get
        End Property

        ''' <summary>
        ''' Removes HTML tags; with LineBreaks, line and paragraph breaks become new lines first.
        ''' </summary>
        Public Function StripTags(ByVal Html As String, ByVal LineBreaks As Boolean) As String
            If String.IsNullOrEmpty(Html) Then Return ""
            If LineBreaks Then Html = Regex.Replace(Html, "<br\s*/?>|</p>", vbCrLf, RegexOptions.IgnoreCase)
            Return HttpUtility.HtmlDecode(Regex.Replace(Html, "<[^>]*>", ""))
        End Function

        ''' <summary>
        ''' An address list as "a, b": semicolons become commas and empty entries are dropped.
        ''' </summary>
        Public Function FormatAddressHeader(ByVal Addresses As String) As String
            If String.IsNullOrEmpty(Addresses) Then Return ""
            Return String.Join(", ", Addresses.Split(","c, ";"c).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0))
        End Function

        ''' <summary>
        ''' The time zones of this machine, by offset and id such as "(UTC+01:00) Europe/Berlin":
        ''' display names are not unique on every machine.
        ''' </summary>
        Public Function GetTimeZoneList(ByVal Context As Object) As Dictionary(Of String, String)
            Dim oList As New Dictionary(Of String, String)
            For Each oZone As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
                oList(String.Format("(UTC{0}{1:hh\:mm}) {2}", If(oZone.BaseUtcOffset < TimeSpan.Zero, "-", "+"), oZone.BaseUtcOffset, oZone.Id)) = oZone.Id
            Next
            Return oList
        End Function

        ''' <summary>
        ''' The specific cultures, by display name.
        ''' </summary>
        Public Function GetCultureList() As SortedDictionary(Of String, String)
            Dim oList As New SortedDictionary(Of String, String)
            For Each oCulture As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                oList(oCulture.DisplayName & " (" & oCulture.Name & ")") = oCulture.Name
            Next
            Return oList
        End Function
    End Class

    Public Class WebPath
        ''' <summary>
        ''' The root-relative path of a web application of the site: the configured path when one
        ''' is given, else the current application's.
        ''' </summary>
        Public Shared Function GetVirtualDirectoryName(ByVal Request As HttpRequest, ByVal Application As String, ByVal ConfiguredPath As String) As String
            Dim sPath As String = If(String.IsNullOrEmpty(ConfiguredPath), Request.ApplicationPath, ConfiguredPath)
            Return "/" & sPath.Trim("/"c)
        End Function
    End Class

    Public Class Features
        Private Const WebMailKey As String = "SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL"

        ''' <summary>
        ''' The languages that the site offers, by code, from the registry key Languages.
        ''' </summary>
        Public Shared Function GetAvailableLangData(ByVal Machine As String, ByVal Application As String) As SortedList
            Dim oList As New SortedList
            For Each oLanguage As KeyValuePair(Of String, String) In IniSection(RegistryFile, WebMailKey & "\Languages")
                oList(oLanguage.Key) = oLanguage.Value
            Next
            Return oList
        End Function

        ''' <summary>
        ''' The postoffice that a site signs in to by default, from the registry key Sites; "" when
        ''' the site has none.
        ''' </summary>
        Public Shared Function GetSitePostoffice(ByVal SiteName As String) As String
            Return RegistryAccess.GetRegistryString(WebMailKey & "\Sites", SiteName, "", "")
        End Function
    End Class

End Namespace
