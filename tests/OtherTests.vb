Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Settings changed here persist for every later test in the shared run, hence the restore in the
''' options test.
''' </summary>
<Collection("Site")>
Public Class OtherTests
    Private ReadOnly _Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    <Fact>
    Public Sub SearchFindsSeedMessageByBodyAndSubject()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' The link ends in &amp; because further arguments follow the message id.
            Dim sLink As String = "href=""ReadMessage.aspx?Folder=%5cInbox&amp;Message=S0001&amp;"
            ' The first search uses a word of the body, the next the subject with + for spaces,
            ' and an empty search must list nothing.
            Assert.Contains(sLink, oBrowser.Get("Search.aspx?SearchText=noon"))
            Assert.Contains(sLink, oBrowser.Get("Search.aspx?SearchText=Lunch+on+Friday"))
            Assert.DoesNotContain("ReadMessage.aspx", oBrowser.Get("Search.aspx?SearchText="))
        End Using
    End Sub

    <Fact>
    Public Sub SearchResultLinksIntoFolderWithAmpersandInItsName()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' The first ReadMessage link of the results is taken; its folder name holds an
            ' ampersand, so it must survive URL escaping in the link and the &amp; decoding before
            ' the request.
            Dim sLink As String = Regex.Match(oBrowser.Get("Search.aspx?SearchText=documents+you+asked"), "href=""(ReadMessage[^""]*)""").Groups(1).Value
            Assert.Contains("Here are the documents", oBrowser.Get(WebUtility.HtmlDecode(sLink)))
        End Using
    End Sub

    <Fact>
    Public Sub OptionsSaveDisplayNameTimeZoneAndCultureButNotWithFailedTokens()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sPage As String = oBrowser.Get("Options.aspx")
            Assert.Contains("<option value=""Europe/Berlin"" selected=""selected"">", sPage)
            ' Tokens gives the form tokens as name and value pairs; index 1 is the ME_SID value
            ' and index 3 the validation token.
            Dim sTokens As String() = Browser.Tokens(sPage)
            Try
                ' With a wrong validation token the post answers 200 with the form again instead
                ' of redirecting, and the stored display name stays as before.
                oBrowser.Post("Options.aspx", "ME_SID", sTokens(1), "ME_VALIDATIONTOKEN", "wrong", "DisplayName", "Mallory", "Timezone", "Asia/Tokyo", "dlCulture", "fr-FR")
                Assert.Equal(HttpStatusCode.OK, oBrowser.LastStatus)
                Assert.Contains("value=""Alice Smith""", oBrowser.Get("Options.aspx"))

                ' The same tokens with valid values save the settings, answered by a 302 redirect.
                oBrowser.Post("Options.aspx", sTokens.Concat({"DisplayName", "Alice Tokyo", "Timezone", "Asia/Tokyo", "dlCulture", "fr-FR", "SenderAddress", "a.smith@example.com"}).ToArray)
                Assert.Equal(HttpStatusCode.Found, oBrowser.LastStatus)
                sPage = oBrowser.Get("Options.aspx")
                Assert.Contains("value=""Alice Tokyo""", sPage)
                Assert.Contains("<option value=""Asia/Tokyo"" selected=""selected"">", sPage)
                Assert.Contains("<option value=""fr-FR"" selected=""selected"">", sPage)
                Assert.Contains("<option value=""a.smith@example.com"" selected=""selected"">", sPage)
            Finally
                ' Restores the seed values whether or not the asserts pass, since other tests
                ' expect this time zone and the default culture; it reuses the tokens of the first
                ' page.
                oBrowser.Post("Options.aspx", sTokens.Concat({"DisplayName", "Alice Smith", "Timezone", "Europe/Berlin", "dlCulture", "", "SenderAddress", ""}).ToArray)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ChatAnswersJidAndSessionTokenWithItsRecord()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sPage As String = oBrowser.Get("Chat.aspx")
            ' The jid is the mailbox address followed by a resource after the slash.
            Assert.Contains("jid: 'alice@example.com/", sPage)
            ' The session token is lower-case hex digits and dashes; each token has its own XML
            ' record in the data copy naming mailbox and postoffice.
            Dim sToken As String = Regex.Match(sPage, "sid: '([0-9a-f-]+)'").Groups(1).Value
            Dim sRecord As String = Path.Combine(_Site.DataFolder, "Config", "Auth", "Chat", "Sessions", sToken & ".xml")
            ' The length is checked first so that an empty match cannot pass through a file named
            ' only ".xml".
            Assert.True(sToken.Length > 0 AndAlso File.Exists(sRecord))
            Assert.Contains("mailbox=""alice"" postoffice=""Example""", File.ReadAllText(sRecord))
            ' A conference gets the password of the settings, none in the seed.
            Assert.Contains("jsxc.start('guest@example.com/{conf:room1}', '');", oBrowser.Get("Chat.aspx?ConfId=room1&email=guest@example.com"))
        End Using
    End Sub

    <Fact>
    Public Sub ClientsAnswersFormAndItsPostTheProfile()
        Using oBrowser As New Browser(_Site)
            ' Without sign-in the page answers a form; only the right password gives the plist
            ' profile with the address.
            Assert.Contains("name=""Password""", oBrowser.Get("Clients.aspx"))
            Assert.DoesNotContain("<plist", oBrowser.Post("Clients.aspx", "Username", "bob", "Password", "wrong"))
            Assert.Contains("<key>EmailAddress</key><string>bob@example.com</string>", oBrowser.Post("Clients.aspx", "Username", "bob", "Password", "bob-pass"))
        End Using
    End Sub

    <Fact>
    Public Sub TokenGrantedAtSignInLetsTokenVerifySignIn()
        ' A fresh AuthId keeps this grant apart from any other stored in the shared data.
        Dim sAuthId As String = "fb" & Guid.NewGuid.ToString("N")
        Using oGrant As New Browser(_Site), oBrowser As New Browser(_Site)
            ' Signing in with Token and AuthId stores the token for that AuthId; this browser is
            ' not used afterwards.
            oGrant.Post("Login.aspx", "Login", "1", "Username", "bob", "Password", "bob-pass", "Token", "secret-1", "AuthId", sAuthId)
            Dim sVerify As String = "Login.aspx?Cmd=TOKEN-VERIFY&Account=Example&AuthId=" & sAuthId & "&Token="
            ' The second browser has its own cookie jar: a wrong token fails and leaves it signed
            ' out, so the folder list redirects.
            Assert.Contains("result=""Failure""", oBrowser.Get(sVerify & "secret-2"))
            oBrowser.Get("FolderList.aspx")
            Assert.Equal(HttpStatusCode.Found, oBrowser.LastStatus)
            ' The granted token signs this browser in, so the folder list answers 200 and pages
            ' carry a session id.
            Assert.Contains("result=""Success""", oBrowser.Get(sVerify & "secret-1"))
            oBrowser.Get("FolderList.aspx")
            Assert.Equal(HttpStatusCode.OK, oBrowser.LastStatus)
            Assert.NotEmpty(Browser.Tokens(oBrowser.Get("Options.aspx"))(1))
        End Using
    End Sub
End Class
