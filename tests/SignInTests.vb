Imports Xunit

''' <summary>
''' Shares the single server and data copy of the "Site" collection.
''' </summary>
<Collection("Site")>
Public Class SignInTests
    Private ReadOnly _Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    <Fact>
    Public Sub SeedSignInGoesToMessageList()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' A successful sign-in redirects to the message list, which shows the Inbox when no
            ' folder is given.
            Assert.Equal("/MessageList.aspx", oBrowser.LastLocation)
            Assert.Contains("<h1>Inbox</h1>", oBrowser.Get("MessageList.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordOrEmptyUsernameShowsTheFailureText()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn("alice", "wrong")
            ' A failed sign-in answers 200 with the login page instead of a redirect.
            Assert.Equal(Net.HttpStatusCode.OK, oBrowser.LastStatus)
            Assert.Contains("<div class=""feedback"">Authentication failed.</div>", oBrowser.Post("Login.aspx", "Login", "1", "Username", "alice", "Password", "wrong"))
            ' An empty username fails even with the right password.
            Assert.Contains("Authentication failed.", oBrowser.Post("Login.aspx", "Login", "1", "Username", "", "Password", "alice-pass"))
            ' Still signed out, so the list redirects to the login page.
            oBrowser.Get("MessageList.aspx")
            Assert.Equal("/Login.aspx", oBrowser.LastLocation)
        End Using
    End Sub

    <Fact>
    Public Sub LogoutSendsTheNextPageToSignIn()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Assert.Contains("Logged out.", oBrowser.Get("Login.aspx?Logout=1"))
            oBrowser.Get("FolderList.aspx")
            Assert.Equal("/Login.aspx", oBrowser.LastLocation)
            ' After logout, background requests are redirected to the login page as well.
            oBrowser.Get("Servlet/Request.aspx?Cmd=CHECK-NEW-MAIL")
            Assert.Equal("/Login.aspx", oBrowser.LastLocation)
        End Using
    End Sub

    <Fact>
    Public Sub LanguageListOffersTheSeedLanguagesAndChangesTheTexts()
        Using oBrowser As New Browser(_Site)
            Dim sPage As String = oBrowser.Get("Login.aspx")
            Assert.Contains("<option value=""de"">Deutsch</option>", sPage)
            ' English is preselected when no language has been chosen.
            Assert.Contains("<option value=""en"" selected=""selected"">English</option>", sPage)
            sPage = oBrowser.Get("Login.aspx?lang=de")
            ' The German label shows the texts switched, and the choice still holds after the
            ' sign-in below.
            Assert.Contains("Angemeldet bleiben", sPage)
            Assert.Contains("<option value=""de"" selected=""selected"">Deutsch</option>", sPage)
            oBrowser.SignIn()
            Assert.Contains("<h1>Posteingang</h1>", oBrowser.Get("MessageList.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub ArgumentsOfTheWrongShapeAreNotTaken()
        Using oBrowser As New Browser(_Site)
            ' German is chosen first so that the fall back to English is visible.
            oBrowser.Get("Login.aspx?lang=de")
            ' A language that is no culture code is stored as none, which reads as English.
            Assert.Contains("Keep me logged in", oBrowser.Get("Login.aspx?lang=..%2Fde"))
            oBrowser.SignIn()
            ' A message id with a slash names nothing.
            Assert.Contains("(no subject)", oBrowser.Get("ReadMessage.aspx?Folder=%5CInbox&Message=..%2FS0001"))
            ' The same id without the slash opens the seed message, so the empty result above
            ' comes from the slash.
            Assert.Contains("Lunch on Friday?", oBrowser.Get("ReadMessage.aspx?Folder=%5CInbox&Message=S0001"))
        End Using
    End Sub
End Class
