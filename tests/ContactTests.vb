Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Shares the alice Contacts folder with the other Site tests, which run one after another.
''' Contacts therefore accumulate, and each test gives its own names a random suffix.
''' </summary>
<Collection("Site")>
Public Class ContactTests
    Private ReadOnly _Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    ''' <summary>
    ''' Appends the first 8 hex digits of a new GUID, as in Added3f2a91c0, so names from different
    ''' tests and runs do not match each other in lists and filters.
    ''' </summary>
    Private Shared Function Unique(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Posts the given fields on a page's form with the page's form tokens.
    ''' </summary>
    Private Shared Function Submit(ByVal Browser As Browser, ByVal Url As String, ByVal ParamArray Fields() As String) As String
        ' Fetches the page for its form tokens and posts back to the same Url, with the tokens
        ' first.
        Dim sPage As String = Browser.Get(Url)
        Return Browser.Post(Url, Browser.Tokens(sPage).Concat(Fields).ToArray)
    End Function

    ''' <summary>
    ''' Adds a contact through the add form and returns its id from the filtered list.
    ''' </summary>
    Private Shared Function AddContact(ByVal Browser As Browser, ByVal Name As String, ByVal Email As String) As String
        ' A successful add redirects to Contacts.aspx.
        Submit(Browser, "ContactDetails.aspx?Op=Add", "DisplayName", Name, "EmailAddress", Email)
        Assert.Equal("/Contacts.aspx", Browser.LastLocation)
        ' The list is filtered by the new name, percent-encoded in the query, so the contact can
        ' be found among those left by other tests.
        Dim sList As String = Browser.Get("Contacts.aspx?filter=" & Uri.EscapeDataString(Name))
        ' The name is regex-escaped because it is matched as the link text, and an unmatched name
        ' yields an empty id.
        Return Regex.Match(sList, "ContactDetails.aspx\?Id=([^""]+)"">" & Regex.Escape(Name) & "<").Groups(1).Value
    End Function

    <Fact>
    Public Sub AddedContactAppearsInTheList()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sName As String = Unique("Added")
            Dim sId As String = AddContact(oBrowser, sName, sName & "@example.org")
            ' An empty id means the contact was not found under its name in the filtered list.
            Assert.NotEqual("", sId)
            ' ContactsListPage.aspx is a second listing, which is expected to show the address.
            Assert.Contains(sName & "@example.org", oBrowser.Get("ContactsListPage.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub EditingChangesTheFields()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' Starts with a unique name and no address; the post below then replaces the name and
            ' sets the other fields.
            Dim sId As String = AddContact(oBrowser, Unique("Edit"), "")
            Dim sName As String = Unique("Edited")
            ' Notes holds a line feed, to check that multi-line text is kept.
            Submit(oBrowser, "ContactDetails.aspx?Id=" & sId, "DisplayName", sName, "EmailAddress", "new@example.org", "MobilePhone", "+1 555 0100", "Notes", "first" & vbLf & "second")
            Dim sPage As String = oBrowser.Get("ContactDetails.aspx?Id=" & sId)
            Assert.Equal(sName, Browser.FieldValue(sPage, "DisplayName"))
            Assert.Equal("new@example.org", Browser.FieldValue(sPage, "EmailAddress"))
            Assert.Equal("+1 555 0100", Browser.FieldValue(sPage, "MobilePhone"))
            ' The textarea must give back the line feed unchanged.
            Assert.Contains(">first" & vbLf & "second</textarea>", sPage)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingRemovesTheContact()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sName As String = Unique("Deleted")
            Dim sId As String = AddContact(oBrowser, sName, "")
            Dim sPage As String = oBrowser.Get("ContactDetails.aspx?Id=" & sId)
            ' The delete link comes from the details page with its & encoded as &amp;, which is
            ' decoded before the link is requested.
            Dim sLink As String = Regex.Match(sPage, "href=""(ContactDetails.aspx\?Op=Del[^""]+)""").Groups(1).Value.Replace("&amp;", "&")
            oBrowser.Get(sLink)
            Assert.Equal("/Contacts.aspx", oBrowser.LastLocation)
            Assert.DoesNotContain(sName, oBrowser.Get("Contacts.aspx"))
            ' A contact's id is its file name in the alice Contacts folder, so deleting the
            ' contact removes the file.
            Assert.False(File.Exists(Path.Combine(_Site.MailFolder("alice", "Contacts"), sId)))
        End Using
    End Sub

    <Fact>
    Public Sub FilterKeepsOnlyMatchingContacts()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sKept As String = Unique("Kept")
            Dim sOther As String = Unique("Other")
            AddContact(oBrowser, sKept, "")
            AddContact(oBrowser, sOther, "")
            ' Dropping the first two characters, as in Kept1a2b3c4d becoming pt1a2b3c4d, makes the
            ' filter match inside the name rather than at its start.
            Dim sList As String = oBrowser.Get("Contacts.aspx?filter=" & sKept.Substring(2))
            Assert.Contains(sKept, sList)
            Assert.DoesNotContain(sOther, sList)
            ' The filter box shows the filter text back.
            Assert.Contains("value=""" & sKept.Substring(2) & """", sList)
        End Using
    End Sub

    <Fact>
    Public Sub SetContactStoresAPhotoThatGetContactReturns()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sId As String = AddContact(oBrowser, Unique("Photo"), "")
            Dim oPhoto As Byte() = {&H89, &H50, &H4E, &H47, 13, 10, 26, 10, 1, 2, 3, 250, 251, 252}
            ' The photo is sent to the servlet as a file upload in the Photo field, naming the
            ' contact by ID and folder.
            Dim sResult As String = oBrowser.PostFile("Servlet/Request.aspx?Cmd=SET-CONTACT&Options=PHOTO&ID=" & sId & "&Folder=/Contacts", "Photo", "me.png", oPhoto)
            Assert.Contains("result=""Success""", sResult)
            ' The details page links the stored photo, and the link's URL is HTML-encoded there.
            Dim sImage As String = Regex.Match(oBrowser.Get("ContactDetails.aspx?Id=" & sId), "<img class=""photo"" src=""([^""]+)""").Groups(1).Value
            ' Every byte must come back unchanged.
            Assert.Equal(oPhoto, oBrowser.GetBytes(sImage.Replace("&amp;", "&")))
            ' A form sent without a file leaves no photo.
            oBrowser.PostFile("Servlet/Request.aspx?Cmd=SET-CONTACT&Options=PHOTO&ID=" & sId & "&Folder=/Contacts", "Photo", "none.png", {})
            oBrowser.GetBytes(sImage.Replace("&amp;", "&"))
            ' The same image URL now answers 404.
            Assert.Equal(HttpStatusCode.NotFound, oBrowser.LastStatus)
        End Using
    End Sub

    <Fact>
    Public Sub SuggestionsListOnlyContactsWithAnAddress()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sStem As String = Unique("Suggest")
            ' Two contacts share the stem, but only the first has an address.
            AddContact(oBrowser, sStem & "Mail", sStem & "@example.org")
            AddContact(oBrowser, sStem & "None", "")
            Dim sList As String = oBrowser.Get("ComposeSuggestions.aspx?filter=" & sStem)
            ' Each suggestion links to a compose page with its address, the @ percent-encoded as
            ' %40.
            Assert.Contains("Compose.aspx?To=" & sStem & "%40example.org", sList)
            Assert.DoesNotContain(sStem & "None", sList)
        End Using
    End Sub

    <Fact>
    Public Sub PostsWithFailingTokensChangeNothing()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sName As String = Unique("Kept")
            Dim sId As String = AddContact(oBrowser, sName, "")
            Dim sFile As String = Path.Combine(_Site.MailFolder("alice", "Contacts"), sId)
            Dim sBefore As String = File.ReadAllText(sFile)
            Dim iCount As Integer = Directory.GetFiles(_Site.MailFolder("alice", "Contacts")).Length
            ' sTokens(1) is taken as the ME_SID value, so the first post has the right session id
            ' but a wrong validation token.
            Dim sTokens As String() = Browser.Tokens(oBrowser.Get("ContactDetails.aspx?Id=" & sId))
            oBrowser.Post("ContactDetails.aspx?Id=" & sId, "ME_SID", sTokens(1), "ME_VALIDATIONTOKEN", "wrong", "DisplayName", "Changed")
            ' An add is posted without any tokens.
            oBrowser.Post("ContactDetails.aspx?Op=Add", "DisplayName", "Changed")
            ' The delete link is requested with the session id but no validation token.
            oBrowser.Get("ContactDetails.aspx?Op=Del&Id=" & sId & "&ME_SID=" & sTokens(1))
            ' None of the three requests changed the contact's file or the number of contacts.
            Assert.Equal(sBefore, File.ReadAllText(sFile))
            Assert.Equal(iCount, Directory.GetFiles(_Site.MailFolder("alice", "Contacts")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub ContactWithEveryFieldEmptyReopensEmpty()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sFolder As String = _Site.MailFolder("alice", "Contacts")
            Dim oBefore As String() = Directory.GetFiles(sFolder)
            Submit(oBrowser, "ContactDetails.aspx?Op=Add", "DisplayName", "")
            ' A contact with an empty name cannot be found by name, so its id is taken from the
            ' one new file in the folder; Single fails unless exactly one file appeared.
            Dim sId As String = Path.GetFileName(Directory.GetFiles(sFolder).Except(oBefore).Single)
            ' The list still links the contact even though it has no name.
            Assert.Contains("Id=" & sId, oBrowser.Get("Contacts.aspx"))
            Assert.Equal("", Browser.FieldValue(oBrowser.Get("ContactDetails.aspx?Id=" & sId), "DisplayName"))
        End Using
    End Sub

    <Fact>
    Public Sub NameAndAddressSurviveNonAsciiText()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sId As String = AddContact(oBrowser, Unique("Plain"), "")
            ' Mixes a diaeresis, a ring, Polish letters and CJK characters, with a unique suffix.
            Dim sName As String = "Zoë Ångström-Łukasz 日本 " & Unique("")
            Dim oFields As String() = {"StreetAddress", "Rue de l'Église 12, Ça va", "Locality", "Kraków", "StateOrProvince", "Małopolskie",
                                       "PostalCode", "30-001", "Country", "Polska", "Company", "Société Générale", "Department", "Über  two  spaces"}
            ' The name and all address fields go in one post.
            Submit(oBrowser, "ContactDetails.aspx?Id=" & sId, {"DisplayName", sName}.Concat(oFields).ToArray)
            Dim sPage As String = oBrowser.Get("ContactDetails.aspx?Id=" & sId)
            ' The heading shows the name as literal characters, not as HTML entities.
            Assert.Contains("<h1>" & sName & "</h1>", sPage)
            Assert.Equal(sName, Browser.FieldValue(sPage, "DisplayName"))
            For i As Integer = 0 To oFields.Length - 1 Step 2
                Assert.Equal(oFields(i + 1), Browser.FieldValue(sPage, oFields(i)))
            Next
            ' A lower-case ångström must find the name written Ångström, so filtering is expected
            ' to ignore case for non-ASCII letters too; the filter is sent percent-encoded as
            ' UTF-8.
            Assert.Contains(sId, oBrowser.Get("Contacts.aspx?filter=" & Uri.EscapeDataString("ångström")))
        End Using
    End Sub
End Class
