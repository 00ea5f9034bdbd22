Imports System.IO
Imports CylaTia.Clients.Web
Imports CylaTia.Clients.WebMail.Mobile
Imports Xunit

''' <summary>
''' Joins the "Site" collection, so xUnit gives every class in it the same SiteFixture and runs
''' those classes one after another against one server and one data copy.
''' </summary>
<Collection("Site")>
Public Class MailTests
    ''' <summary>
    ''' Files written through this fixture land in the data copy that the server reads, and they
    ''' stay there for the rest of the run.
    ''' </summary>
    Private ReadOnly _Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    ''' <summary>
    ''' Stores a plain message in a folder of the data copy, as the mail server would deliver it.
    ''' </summary>
    Private Sub Deliver(ByVal Mailbox As String, ByVal Folder As String, ByVal Id As String, ByVal Subject As String, ByVal Sent As Date)
        ' The folder is created first because File.WriteAllText fails on a missing directory; the
        ' id becomes the file name, and an existing file of that name is overwritten.
        Directory.CreateDirectory(_Site.MailFolder(Mailbox, Folder))
        ' The "r" format writes the date as given, with a GMT suffix, so callers pass values meant
        ' as UTC; the empty line ends the headers.
        File.WriteAllText(Path.Combine(_Site.MailFolder(Mailbox, Folder), Id),
            "From: Dave Brown <dave@partner.example>" & vbCrLf & "To: " & Mailbox & "@example.com" & vbCrLf & "Subject: " & Subject & vbCrLf &
            "Date: " & Sent.ToString("r") & vbCrLf & vbCrLf & "Body of " & Subject & vbCrLf)
    End Sub

    <Fact>
    Public Sub FolderListShowsMailFoldersOnly()
        ' These three folders sit on disk beside the mail folders, and the list must leave them
        ' out while still showing Inbox and the seed folder with a non-ASCII name.
        Directory.CreateDirectory(_Site.MailFolder("alice", "Calendar"))
        Directory.CreateDirectory(_Site.MailFolder("alice", "Tasks"))
        Directory.CreateDirectory(_Site.MailFolder("alice", "Contacts"))
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sPage As String = oBrowser.Get("FolderList.aspx")
            Assert.Contains("<a href=""MessageList.aspx?Folder=%5cInbox"">Inbox</a>", sPage)
            ' The link carries the folder's stored name, URL-escaped after an escaped backslash,
            ' while the link text shows the display name with numeric character references.
            Assert.Contains("<a href=""MessageList.aspx?Folder=%5cR%26AOk-sum%26AOk-s"">R&#233;sum&#233;s</a>", sPage)
            Assert.DoesNotContain("Folder=%5cCalendar", sPage)
            Assert.DoesNotContain("Folder=%5cTasks", sPage)
            Assert.DoesNotContain("Folder=%5cContacts", sPage)
        End Using
    End Sub

    <Fact>
    Public Sub MessageListShowsNewestFirstAndPages()
        ' Eleven messages on consecutive days; the two-digit numbers keep "Paged message 01" from
        ' matching inside "Paged message 10" or "11".
        For i As Integer = 1 To 11
            Deliver("alice", "Paging", "P" & i.ToString("00"), "Paged message " & i.ToString("00"), New Date(2026, 10, i, 8, 0, 0))
        Next
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sFirst As String = oBrowser.Get("MessageList.aspx?Folder=Paging")
            ' Message 11 has the latest date, so newest-first puts it above message 10.
            Assert.True(sFirst.IndexOf("Paged message 11") < sFirst.IndexOf("Paged message 10"))
            ' Eleven messages split as ten on the first page, 11 down to 02, and message 01 alone
            ' on page two.
            Assert.Contains("Paged message 02", sFirst)
            Assert.DoesNotContain("Paged message 01", sFirst)
            Assert.Contains("Page=2", sFirst)
            ' The folder is kept in the session, so the second page needs no Folder argument.
            Dim sSecond As String = oBrowser.Get("MessageList.aspx?Page=2")
            Assert.Contains("Paged message 01", sSecond)
            Assert.DoesNotContain("Paged message 02", sSecond)
        End Using
    End Sub

    <Fact>
    Public Sub MessageListMarksReadFlaggedAndAttachments()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' The request escapes the backslash as %5C, while the page's links use %5c and write
            ' the ampersand between arguments as &amp;.
            Dim sPage As String = oBrowser.Get("MessageList.aspx?Folder=%5CInbox")
            ' Seed messages S0003 to S0005 differ in read, flagged and attachment state, and each
            ' state adds its word to the class attribute in this order.
            Assert.Contains("<li class=""message unread flagged""><a href=""ReadMessage.aspx?Folder=%5cInbox&amp;Message=S0003"">", sPage)
            Assert.Contains("<li class=""message read""><a href=""ReadMessage.aspx?Folder=%5cInbox&amp;Message=S0004"">", sPage)
            Assert.Contains("class=""message unread attachments""><a href=""ReadMessage.aspx?Folder=%5cInbox&amp;Message=S0005"">", sPage)
        End Using
    End Sub

    <Fact>
    Public Sub ReadingAnHtmlMessageScopesItsStylesAndMarksItRead()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sPage As String = oBrowser.Get("ReadMessage.aspx?Folder=%5CInbox&Message=S0002")
            Assert.Contains("<h1>Quarterly report</h1>", sPage)
            ' The message's own style element is kept but marked scoped, and the image named by
            ' content id is pointed at GetContent.aspx with message id, folder and content id.
            Assert.Contains("<style scoped=""scoped"">p { color: #336; }</style>", sPage)
            Assert.Contains("<img src="""" alt=""logo"">", sPage)
            Assert.Contains("<img src=""GetContent.aspx?ID=S0002&amp;FLD=%5cInbox&amp;CID=chart%40partner.example""", sPage)
            ' Opening the message above marks it read, which the folder listing then shows.
            Assert.Contains("class=""message read""><a href=""ReadMessage.aspx?Folder=%5cInbox&amp;Message=S0002""", oBrowser.Get("MessageList.aspx?Folder=%5CInbox"))
            ' GetBytes is used because the content is binary and reading it as text could alter
            ' it.
            Dim oImage As Byte() = oBrowser.GetBytes("GetContent.aspx?ID=S0002&FLD=%5cInbox&CID=chart%40partner.example")
            Assert.Equal({&H89, &H50, &H4E, &H47}, oImage.Take(4).Select(Function(b) CInt(b)).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteMovesToDeletedItems()
        Deliver("alice", "Inbox", "D0001", "To be deleted", New Date(2026, 9, 1))
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' Reading first marks the message read, and the Deleted Items listing below expects
            ' that state to move with it.
            oBrowser.Get("ReadMessage.aspx?Folder=%5CInbox&Message=D0001")
            oBrowser.Get("ReadMessage.aspx?Op=Del&Folder=%5CInbox&Message=D0001")
            ' Deletion answers with a redirect; Browser does not follow it, so the Location header
            ' is checked.
            Assert.Equal("/MessageList.aspx", oBrowser.LastLocation)
            Assert.False(File.Exists(Path.Combine(_Site.MailFolder("alice", "Inbox"), "D0001")))
            ' The folder's .flags file keeps per-message state, and the deleted id must be gone
            ' from it.
            Assert.DoesNotContain("D0001", File.ReadAllText(Path.Combine(_Site.MailFolder("alice", "Inbox"), ".flags")))
            ' A regular expression is used because only the id part of the link is fixed, not its
            ' folder part.
            Assert.Matches("<li class=""message read""><a href=""[^""]*Message=D0001"">", oBrowser.Get("MessageList.aspx?Folder=%5CDeleted%20Items"))
            Assert.Contains("Failed to delete message.", oBrowser.Get("ReadMessage.aspx?Op=Del&Folder=%5CInbox&Message=NOSUCHID"))
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundRequestsCheckNewMailAndDelete()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn("bob", "bob-pass")
            ' This first check sets the baseline, so the message delivered next is the only new
            ' one.
            oBrowser.Get("Servlet/Request.aspx?Cmd=CHECK-NEW-MAIL")
            Deliver("bob", "Inbox", "N0001", "Fresh news", Date.UtcNow)
            ' One new message is reported once; the immediate second check finds none since the
            ' previous one.
            Assert.Contains("<newmail>1</newmail>", oBrowser.Get("Servlet/Request.aspx?Cmd=CHECK-NEW-MAIL"))
            Assert.Contains("<newmail>0</newmail>", oBrowser.Get("Servlet/Request.aspx?Cmd=CHECK-NEW-MAIL"))
            ' The background command takes the folder with a forward slash and the message as ID,
            ' and removes the file from disk.
            Assert.Contains("result=""Success""", oBrowser.Get("Servlet/Request.aspx?Cmd=DELETE-MESSAGE&Folder=/Inbox&ID=N0001"))
            Assert.False(File.Exists(Path.Combine(_Site.MailFolder("bob", "Inbox"), "N0001")))
            Assert.Contains("result=""Failure""", oBrowser.Get("Servlet/Request.aspx?Cmd=NO-SUCH-COMMAND"))
        End Using
    End Sub

    <Fact>
    Public Sub MessageListCacheIsReusedForItsUserAndClearedForAnother()
        ' MessagesDataSource is called inside the test process without HTTP; the Postoffice value
        ' matches the segment MailFolder uses.
        Dim oAlice As New User With {.Postoffice = "Example", .Mailbox = "alice"}
        Dim oCache As New MessageListCache
        Dim oSource As New MessagesDataSource
        oSource.GetMessages(oAlice, "\Inbox", 0, oCache)
        ' A listing changed in the cache is used while the folder stays unchanged.
        Dim oRow As DataRow = oCache.DataTable.Rows(0)
        oRow("Subject") = "Cached subject"
        ' Read Status says unread while the flags text holds \seen, yet Read is expected true, so
        ' the flags text decides it here; an attachment count of 2 should give HasAttachments.
        oRow("Read Status") = "0"
        oRow("Flags Status") = "\seen \Flagged"
        oRow("Attachments") = "2"
        ' Single needs exactly one listed message with the edited subject, which only happens when
        ' the cached rows are reused.
        Dim oData As MessageData = oSource.GetMessages(oAlice, "\Inbox", 0, oCache).Cast(Of MessageData).Single(Function(m) m.Subject = "Cached subject")
        Assert.True(oData.Read)
        Assert.True(oData.Flagged)
        Assert.True(oData.HasAttachments)
        ' Another user's listing replaces it.
        oSource.GetMessages(New User With {.Postoffice = "Example", .Mailbox = "bob"}, "\Inbox", 0, oCache)
        Assert.Equal("bob", oCache.Mailbox)
        ' Listing for the first user again reads from disk, so the edited subject is gone.
        Assert.DoesNotContain(oSource.GetMessages(oAlice, "\Inbox", 0, oCache).Cast(Of MessageData), Function(m) m.Subject = "Cached subject")
    End Sub

    <Fact>
    Public Sub FolderArgumentIsMadeARelativeStorePath()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' With no leading backslash the argument still resolves to the seed folder, and the
            ' message links get the backslash added.
            Dim sPage As String = oBrowser.Get("MessageList.aspx?Folder=R%26AOk-sum%26AOk-s")
            Assert.Contains("<h1>Résumés</h1>", sPage)
            Assert.Contains("ReadMessage.aspx?Folder=%5cR%26AOk-sum%26AOk-s&amp;Message=S0006", sPage)
            ' A missing folder gives an empty list, not an error.
            Assert.Contains("No messages.", oBrowser.Get("MessageList.aspx?Folder=%5CNo%20such%20folder"))
        End Using
    End Sub
End Class
