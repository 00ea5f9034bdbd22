Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Shares the site and its mailboxes with the other Site tests, which run one after another, so the
''' folder checks below also see messages left by other tests.
''' </summary>
<Collection("Site")>
Public Class ComposeTests
    Private ReadOnly _Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    ''' <summary>
    ''' Opens the compose page and posts its form with the given fields and the button caption.
    ''' </summary>
    Private Function Submit(ByVal Browser As Browser, ByVal Url As String, ByVal Button As String, ByVal ParamArray Fields() As String) As String
        ' The page is fetched first both for its form tokens and for its form action, which
        ' carries the Mode and message of a reply, forward or draft.
        Dim sPage As String = Browser.Get(Url)
        ' The action is HTML-encoded in the page, so &amp; is turned back into & before it is used
        ' as a URL.
        Dim sAction As String = Regex.Match(sPage, "action=""(Compose\.aspx\?Mode=[^""]*)""").Groups(1).Value.Replace("&amp;", "&")
        ' Submission names the pressed button, such as Send or Save; it goes after the tokens and
        ' before the caller's fields.
        Return Browser.Post(sAction, Browser.Tokens(sPage).Concat({"Submission", Button}).Concat(Fields).ToArray)
    End Function

    Private Function FolderText(ByVal Mailbox As String, ByVal Folder As String) As String
        ' Joins every message file in the folder with line feeds and skips the .flags files beside
        ' them. Checks therefore search the whole folder, including messages from earlier tests,
        ' which is why each test uses its own subjects.
        Return String.Join(vbLf, Directory.GetFiles(_Site.MailFolder(Mailbox, Folder)).Where(Function(f) Not f.EndsWith(".flags")).Select(Function(f) File.ReadAllText(f)))
    End Function

    Private Sub Deliver(ByVal Id As String, ByVal Headers As String)
        ' Drops a raw message file named Id into the alice Inbox. It contains the given header
        ' lines, a fixed Date header, the blank line that ends the headers, and a one-line body.
        File.WriteAllText(Path.Combine(_Site.MailFolder("alice", "Inbox"), Id), Headers & vbCrLf & "Date: Tue, 01 Dec 2026 08:00:00 +0000" & vbCrLf & vbCrLf & "Original text" & vbCrLf)
    End Sub

    <Fact>
    Public Sub SentMessageReachesTheRecipientAndSentItems()
        Using oAlice As New Browser(_Site), oBob As New Browser(_Site)
            oAlice.SignIn()
            ' The trailing comma and space after the only recipient must be tolerated. The body
            ' mixes umlauts, an en dash and the euro sign to show that text survives sending.
            Submit(oAlice, "Compose.aspx", "Send", "ToRecipients", "Bob Jones <bob@example.com>, ", "Subject", "Budget meeting", "Body", "Schöne Grüße aus Köln – 20 €")
            ' A send that goes through redirects to the message list.
            Assert.Equal("/MessageList.aspx", oAlice.LastLocation)
            ' %5C is a backslash, so the folder requested is \Sent Items.
            Assert.Contains("Budget meeting", oAlice.Get("MessageList.aspx?Folder=%5CSent%20Items"))
            oBob.SignIn("bob", "bob-pass")
            ' Bob's copy is found by its subject in his Inbox list, and the tempered pattern keeps
            ' the match within one link.
            Dim sId As String = Regex.Match(oBob.Get("MessageList.aspx?Folder=%5CInbox"), "Message=([^""]+)"">(?:(?!</a>).)*Budget meeting", RegexOptions.Singleline).Groups(1).Value
            ' The page may encode these characters as HTML entities, so it is decoded before the
            ' check.
            Assert.Contains("Schöne Grüße aus Köln – 20 €", WebUtility.HtmlDecode(oBob.Get("ReadMessage.aspx?Folder=%5CInbox&Message=" & sId)))
        End Using
    End Sub

    <Fact>
    Public Sub SendsWithoutKnownRecipientsAreRefusedButBccOnlySendsGoOut()
        Using oAlice As New Browser(_Site)
            oAlice.SignIn()
            ' One unresolvable address refuses the whole send, and the message names that address.
            Assert.Contains("Failed to resolve recipients: nobody@nowhere.example", Submit(oAlice, "Compose.aspx", "Send", "ToRecipients", "bob@example.com, nobody@nowhere.example", "Subject", "Refused one"))
            ' An empty To list fails the same way, with nothing after the colon.
            Assert.Contains("<div class=""feedback"">Failed to resolve recipients: </div>", Submit(oAlice, "Compose.aspx", "Send", "ToRecipients", "", "Subject", "Refused two"))
            ' Refused matches both subjects, so this shows that neither attempt reached bob or was
            ' filed in Sent Items.
            Assert.DoesNotContain("Refused", FolderText("bob", "Inbox"))
            Assert.DoesNotContain("Refused", FolderText("alice", "Sent Items"))
            ' A message whose only recipient is in Bcc still counts as addressed and is sent, but
            ' the copy bob receives carries no Bcc header.
            Submit(oAlice, "Compose.aspx", "Send", "BccRecipients", "bob@example.com", "Subject", "Hidden copy")
            Assert.Equal("/MessageList.aspx", oAlice.LastLocation)
            Assert.Contains("Subject: Hidden copy", FolderText("bob", "Inbox"))
            Assert.DoesNotContain("Bcc:", FolderText("bob", "Inbox"))
        End Using
    End Sub

    <Fact>
    Public Sub SavedDraftOpensAgainAndLeavesDraftsWhenSent()
        Using oAlice As New Browser(_Site)
            oAlice.SignIn()
            ' Save files the message in Drafts instead of sending it.
            Submit(oAlice, "Compose.aspx", "Save", "ToRecipients", "bob@example.com", "Subject", "Draft of the plan", "Body", "First lines")
            Dim sList As String = oAlice.Get("MessageList.aspx?Folder=%5CDrafts")
            ' The draft's id is the Message value of the list link whose subject span reads Draft
            ' of the plan, with the sender span before it.
            Dim sId As String = Regex.Match(sList, "Message=(\w+)"">\s*<span class=""sender"">[^<]*</span>\s*<span class=""subject"">Draft of the plan").Groups(1).Value
            Dim sDraftUrl As String = "Compose.aspx?Mode=ComposeDraft&Folder=%5CDrafts&Message=" & sId
            ' ComposeDraft mode reopens the draft with its recipients and subject as field values
            ' and its body as text.
            Dim sDraft As String = oAlice.Get(sDraftUrl)
            Assert.Contains("value=""Draft of the plan""", sDraft)
            Assert.Contains("value=""bob@example.com""", sDraft)
            Assert.Contains(">First lines", sDraft)
            ' Sending from the draft's own URL carries its Mode and Message in the form action, so
            ' the sent message replaces the draft and the draft's file must be gone.
            Submit(oAlice, sDraftUrl, "Send", "ToRecipients", "bob@example.com", "Subject", "Draft of the plan", "Body", "Final lines")
            Assert.False(File.Exists(Path.Combine(_Site.MailFolder("alice", "Drafts"), sId)))
            Assert.Contains("Final lines", FolderText("bob", "Inbox"))
        End Using
    End Sub

    <Fact>
    Public Sub ReplyReplyAllAndForwardFillRecipientsAndSubject()
        ' The test message has both From and Reply-To, alice in To, erin in Cc, and a subject
        ' already prefixed FW: with no space.
        Deliver("R0001", "From: Dave Brown <dave@partner.example>" & vbCrLf & "Reply-To: desk@partner.example" & vbCrLf &
                "To: alice@example.com" & vbCrLf & "Cc: erin@partner.example" & vbCrLf & "Subject: FW:Budget")
        Using oAlice As New Browser(_Site)
            oAlice.SignIn()
            Dim sReply As String = oAlice.Get("Compose.aspx?Mode=Reply&Folder=%5CInbox&Message=R0001")
            ' Reply addresses Reply-To, not From.
            Assert.Contains("name=""ToRecipients"" value=""desk@partner.example""", sReply)
            ' The FW: prefix is replaced rather than kept, and the new prefix has a space after
            ' the colon.
            Assert.Contains("name=""Subject"" value=""RE: Budget""", sReply)
            Assert.Contains("-----Original Message-----", sReply)
            Dim sReplyAll As String = oAlice.Get("Compose.aspx?Mode=ReplyAll&Folder=%5CInbox&Message=R0001")
            ' Reply all puts From and then Reply-To in To, joined by a bare comma, and leaves out
            ' alice, who was the To recipient.
            Assert.Contains("name=""ToRecipients"" value=""dave@partner.example,desk@partner.example""", sReplyAll)
            Assert.Contains("name=""CcRecipients"" value=""erin@partner.example""", sReplyAll)
            ' Forward copies the message to Drafts and lists its attachments.
            Dim sForward As String = oAlice.Get("Compose.aspx?Mode=Forward&Folder=%5CInbox&Message=S0005")
            ' Forward starts with no recipients.
            Assert.Contains("name=""ToRecipients"" value=""""", sForward)
            Assert.Contains("name=""Subject"" value=""FW: Travel plan""", sForward)
            Assert.Contains("<li>plan.txt <a href=""Compose.aspx?Cmd=REMOVE-ATTACHMENT", sForward)
            ' Submit reopens the forward URL and then sends the forward to bob.
            Submit(oAlice, "Compose.aspx?Mode=Forward&Folder=%5CInbox&Message=S0005", "Send", "ToRecipients", "bob@example.com", "Subject", "FW: Travel plan", "Body", "Forwarded")
            ' The attachment's filename parameter may be quoted or unquoted.
            Assert.Matches("filename=""?plan.txt", FolderText("bob", "Inbox"))
        End Using
    End Sub

    <Fact>
    Public Sub AttachedFilesTravelWithTheDraftUntilRemoved()
        Using oAlice As New Browser(_Site)
            oAlice.SignIn()
            Dim sPage As String = oAlice.Get("Compose.aspx")
            ' The compose page's attach link carries the new draft's ID, with the separator
            ' HTML-encoded there as &amp;.
            Dim sId As String = Regex.Match(sPage, "Cmd=ATTACH-FILES&amp;ID=(\w+)").Groups(1).Value
            ' Each upload answers with a result attribute, and both files go to the same draft ID.
            Assert.Contains("result=""Success""", oAlice.PostFile("Compose.aspx?Cmd=ATTACH-FILES&ID=" & sId, "Attachment", "agenda.txt", Text.Encoding.UTF8.GetBytes("1. Budget")))
            Assert.Contains("result=""Success""", oAlice.PostFile("Compose.aspx?Cmd=ATTACH-FILES&ID=" & sId, "Attachment", "minutes.txt", Text.Encoding.UTF8.GetBytes("None yet")))
            ' Attachment numbers follow upload order starting from 1, so 2 is minutes.txt, as the
            ' checks below confirm.
            oAlice.Get("Compose.aspx?Cmd=REMOVE-ATTACHMENT&ID=" & sId & "&Attachment=2")
            ' Compose.aspx?Message= reopens the same draft, so the remaining attachment goes out
            ' with the send.
            Submit(oAlice, "Compose.aspx?Message=" & sId, "Send", "ToRecipients", "bob@example.com", "Subject", "With agenda", "Body", "Attached.")
            Dim sDelivered As String = FolderText("bob", "Inbox")
            Assert.Matches("filename=""?agenda.txt", sDelivered)
            Assert.DoesNotContain("minutes.txt", sDelivered)
        End Using
    End Sub

    <Fact>
    Public Sub AttachmentPagesAnswerTheLicenceRefusal()
        Using oAlice As New Browser(_Site)
            oAlice.SignIn()
            ' S0005 has plan.txt attached, since the forward test sends it on, yet the attachment
            ' list shows none and the download answers only with the licence refusal text.
            Assert.Contains("No attachments.", oAlice.Get("Attachments.aspx?Folder=%5CInbox&Message=S0005"))
            Assert.Equal("The license for this software prevents access to attachments", oAlice.Get("GetAttachment.aspx?Folder=%5CInbox&Message=S0005&Seq=1&Attachment=plan.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub RecipientLimitAppliesWhenEnforced()
        ' The site's settings are kept in registry.ini in its data folder, and the original text
        ' is saved to be written back.
        Dim sRegistry As String = Path.Combine(_Site.DataFolder, "registry.ini")
        Dim sSaved As String = File.ReadAllText(sRegistry)
        ' The result allows one inbound recipient and enforces the limit. Replace only works if
        ' the file holds exactly these two lines; otherwise the text stays unchanged and the
        ' refusal check fails.
        File.WriteAllText(sRegistry, sSaved.Replace("Maximum Inbound Recipients=300", "Maximum Inbound Recipients=1").Replace("Enforce Inbound Recipient Limits=0", "Enforce Inbound Recipient Limits=1"))
        ' Finally restores the settings for the other Site tests even when an assertion fails.
        Try
            Using oAlice As New Browser(_Site)
                oAlice.SignIn()
                ' Two recipients separated by a semicolon exceed the limit of one.
                Assert.Contains("You are not permitted to send a message to this many recipients.", Submit(oAlice, "Compose.aspx", "Send", "ToRecipients", "bob@example.com; alice@example.com", "Subject", "Too many"))
                ' One recipient is within the limit and is sent.
                Submit(oAlice, "Compose.aspx", "Send", "ToRecipients", "bob@example.com", "Subject", "Just enough")
                Assert.Equal("/MessageList.aspx", oAlice.LastLocation)
            End Using
        Finally
            File.WriteAllText(sRegistry, sSaved)
        End Try
    End Sub

    <Fact>
    Public Sub PostWithFailedFormTokensSendsNothing()
        Using oAlice As New Browser(_Site)
            oAlice.SignIn()
            ' Posts straight to Compose.aspx with wrong ME_SID and ME_VALIDATIONTOKEN values
            ' instead of the page's tokens.
            Dim sPage As String = oAlice.Post("Compose.aspx", "ME_SID", "wrong", "ME_VALIDATIONTOKEN", "wrong", "Submission", "Send", "ToRecipients", "bob@example.com", "Subject", "Forged send")
            ' The refusal is quiet: an ordinary 200 page with no feedback message, and nothing is
            ' delivered.
            Assert.Equal(Net.HttpStatusCode.OK, oAlice.LastStatus)
            Assert.DoesNotContain("class=""feedback""", sPage)
            Assert.DoesNotContain("Forged send", FolderText("bob", "Inbox"))
        End Using
    End Sub
End Class
