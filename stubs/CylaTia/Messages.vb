' Stands in for the mail server's library CylaTia.Messages: the message store, mail kept as MIME
' files under <postoffice root>\MAILROOT\<mailbox>\<folder>, read and written with MimeKit. The
' flags of a folder's messages are kept in its ".flags" file; sending delivers to the mailboxes of
' the data folder, with no SMTP.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports MimeKit

Namespace CylaTia.Messages

    Friend Module MessageStore

        Friend Function FlagsFile(ByVal Folder As String) As String
            Return LocalPath(Folder, ".flags")
        End Function

        Friend Function GetFlags(ByVal Folder As String, ByVal MessageId As String) As String
            Return If(IniRead(FlagsFile(Folder), "Flags", MessageId), "")
        End Function

        ''' <summary>
        ''' Adds ("+SEEN") or removes ("-SEEN") one flag of a message.
        ''' </summary>
        Friend Sub ChangeFlag(ByVal Folder As String, ByVal MessageId As String, ByVal Change As String)
            Dim sFlag As String = "\" & Change.Substring(1).TrimStart("\"c).ToUpperInvariant
            Dim oFlags As List(Of String) = GetFlags(Folder, MessageId).Split(" "c).Where(Function(f) f.Length > 0 AndAlso f <> sFlag).ToList
            If Change.StartsWith("+") Then oFlags.Add(sFlag)
            IniWrite(FlagsFile(Folder), "Flags", MessageId, String.Join(" ", oFlags))
        End Sub

        ''' <summary>
        ''' Changes whenever a message of the folder is added, removed or flagged.
        ''' </summary>
        Friend Function FolderStamp(ByVal Folder As String) As Long
            If Not Directory.Exists(Folder) Then Return -1
            Dim lStamp As Long = Directory.GetLastWriteTimeUtc(Folder).Ticks
            If File.Exists(FlagsFile(Folder)) Then lStamp = Math.Max(lStamp, File.GetLastWriteTimeUtc(FlagsFile(Folder)).Ticks)
            Return lStamp
        End Function

        Friend Function ValidId(ByVal MessageId As String) As Boolean
            Return Not String.IsNullOrEmpty(MessageId) AndAlso Regex.IsMatch(MessageId, "^[A-Za-z0-9._\-{}]+$") AndAlso Not MessageId.Contains("..")
        End Function

        ''' <summary>
        ''' Writes a message into a folder of a mailbox under a new id and returns the id.
        ''' </summary>
        Friend Function StoreMessage(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RelativeFolderPath As String, ByVal Message As MimeMessage, Optional ByVal Flags As String = "") As String
            Dim sFolder As String = FolderPath(Postoffice, Mailbox, RelativeFolderPath)
            Directory.CreateDirectory(sFolder)
            Dim sId As String = UniqueId()
            If Flags.Length > 0 Then ChangeFlag(sFolder, sId, "+" & Flags)
            Message.WriteTo(LocalPath(sFolder, sId))
            Return sId
        End Function

        ''' <summary>
        ''' Parses an address list leniently: commas and semicolons separate, empty entries are
        ''' skipped and entries that are no address are returned in Invalid.
        ''' </summary>
        Friend Function ParseAddresses(ByVal Addresses As String, Optional ByRef Invalid As List(Of String) = Nothing) As List(Of MailboxAddress)
            Dim oList As New List(Of MailboxAddress)
            Invalid = New List(Of String)
            If String.IsNullOrEmpty(Addresses) Then Return oList
            Dim oParsed As InternetAddressList = Nothing
            If InternetAddressList.TryParse(Addresses.Replace(";", ","), oParsed) Then
                For Each oAddress As MailboxAddress In oParsed.Mailboxes
                    If oAddress.Address.Contains("@") Then oList.Add(oAddress) Else Invalid.Add(oAddress.Address)
                Next
            Else
                For Each sPart As String In Addresses.Split(","c, ";"c)
                    Dim oAddress As MailboxAddress = Nothing
                    If sPart.Trim.Length = 0 Then Continue For
                    If MailboxAddress.TryParse(sPart.Trim, oAddress) AndAlso oAddress.Address.Contains("@") Then oList.Add(oAddress) Else Invalid.Add(sPart.Trim)
                Next
            End If
            Return oList
        End Function

        Friend Function AddressText(ByVal Addresses As InternetAddressList) As String
            Return String.Join(", ", Addresses.Mailboxes.Select(Function(a) If(String.IsNullOrEmpty(a.Name), a.Address, a.Name & " <" & a.Address & ">")))
        End Function

        ''' <summary>
        ''' Makes the body the message's text followed by the given attachments.
        ''' </summary>
        Friend Sub SetAttachments(ByVal Message As MimeMessage, ByVal Attachments As List(Of MimeEntity))
            Dim oText As MimeEntity = Message.BodyParts.FirstOrDefault(Function(p) TypeOf p Is TextPart AndAlso Not p.IsAttachment)
            If oText Is Nothing Then oText = New TextPart("plain") With {.Text = ""}
            If Attachments.Count = 0 Then
                Message.Body = oText
                Return
            End If
            Dim oMixed As New Multipart("mixed")
            oMixed.Add(oText)
            For Each oAttachment As MimeEntity In Attachments
                oMixed.Add(oAttachment)
            Next
            Message.Body = oMixed
        End Sub

        Friend Function ItemDate(ByVal Value As String) As Date
            Dim dValue As Date
            If Date.TryParse(Value, CultureInfo.InvariantCulture, DateTimeStyles.None, dValue) Then Return dValue
            Return Date.MinValue
        End Function

    End Module

    ''' <summary>
    ''' The messages of one folder of a mailbox.
    ''' </summary>
    Public Class MailMessages
        Public Property Postoffice As String
        Public Property UserName As String
        Public Property Password As String
        Public Property RelativeFolderPath As String
        Public Property RecordsPerPage As Integer
        Public Property TimezoneOffset As String
        Public Property SortOrder As String

        Private ReadOnly Property Folder As String
            Get
                Return FolderPath(Postoffice, UserName, StoreFolderPath(RelativeFolderPath))
            End Get
        End Property

        ''' <summary>
        ''' The folder index is always kept, so listings may be cached against its time stamp.
        ''' </summary>
        Public Function GetIndexMode() As Integer
            Return 1
        End Function

        Public Function GetIndexTimeStamp() As Long
            Return FolderStamp(Folder)
        End Function

        Public Function IndexNeedsUpdating(ByVal TimeStamp As Long) As Boolean
            Return GetIndexTimeStamp() <> TimeStamp
        End Function

        ''' <summary>
        ''' Lists the folder with the columns MessageId, Read Status, Flags Status, Subject,
        ''' RECEIVED (UTC, yyyy-MM-dd HH:mm:ss), From, Size and Attachments (their count).
        ''' </summary>
        Public Function ListMessages(ByVal SortColumn As String) As DataView
            Dim oTable As New DataTable("Messages")
            For Each sColumn As String In {"MessageId", "Read Status", "Flags Status", "Subject", "RECEIVED", "From"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            oTable.Columns.Add("Size", GetType(Integer))
            oTable.Columns.Add("Attachments", GetType(String))
            If Not MailboxExists(Postoffice, UserName) Then Return Nothing
            For Each sFile As String In FolderFiles(Folder)
                If IsItemFile(sFile) Then Continue For
                Dim sId As String = Path.GetFileName(sFile)
                Dim oMessage As MimeMessage = MimeMessage.Load(sFile)
                Dim sFlags As String = GetFlags(Folder, sId)
                Dim dReceived As DateTimeOffset = If(oMessage.Date = DateTimeOffset.MinValue, New DateTimeOffset(File.GetLastWriteTimeUtc(sFile)), oMessage.Date)
                oTable.Rows.Add(sId, If(sFlags.Contains("\SEEN"), "1", "0"), sFlags, oMessage.Subject,
                                dReceived.UtcDateTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                                AddressText(oMessage.From), CInt(New FileInfo(sFile).Length), CStr(oMessage.Attachments.Count))
            Next
            Dim oView As New DataView(oTable)
            If Not String.IsNullOrEmpty(SortColumn) Then oView.Sort = SortColumn
            Return oView
        End Function

        ''' <summary>
        ''' Lists the messages whose subject (field 0) or sender (field 1) contains the criteria.
        ''' </summary>
        Public Function ListFilteredMessages(ByVal SearchCriteria As String, ByVal SearchField As Integer) As DataView
            Dim oView As DataView = ListMessages(SortOrder)
            If oView IsNot Nothing Then
                oView.RowFilter = String.Format("[{0}] LIKE '%{1}%'", If(SearchField = 1, "From", "Subject"), SearchCriteria.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]"))
            End If
            Return oView
        End Function

        ''' <summary>
        ''' Decodes MIME encoded words, such as "=?UTF-8?B?...?=", into text.
        ''' </summary>
        Public Shared Function WebPrep_Subject(ByVal Subject As String) As String
            If String.IsNullOrEmpty(Subject) OrElse Not Subject.Contains("=?") Then Return Subject
            Return MimeKit.Utils.Rfc2047.DecodeText(Encoding.UTF8.GetBytes(Subject))
        End Function

        Public Shared Function WebPrep_Body(ByVal Body As String) As String
            Return HttpUtility.HtmlEncode(Body)
        End Function

        ''' <summary>
        ''' The date of a listing (UTC) in the user's local time, formatted for the culture.
        ''' </summary>
        Public Function WebPrep_ReceivedDate(ByVal ReceivedDate As Object, ByVal Culture As String, ByVal Context As Object) As String
            Dim dReceived As Date
            If Not Date.TryParse(CStr(ReceivedDate), CultureInfo.InvariantCulture, DateTimeStyles.None, dReceived) Then Return ""
            Dim iOffset As Integer
            Integer.TryParse(TimezoneOffset, iOffset)
            Dim oCulture As CultureInfo = CultureInfo.InvariantCulture
            Try
                oCulture = New CultureInfo(Culture)
            Catch ex As CultureNotFoundException
            End Try
            Return dReceived.AddMinutes(-iOffset).ToString("g", oCulture)
        End Function

        ''' <summary>
        ''' The display name of the first address of a list, else the address itself.
        ''' </summary>
        Public Function WebPrep_AddressAlias(ByVal Addresses As String, ByVal Index As Integer) As String
            Dim oAddresses As List(Of MailboxAddress) = ParseAddresses(Addresses)
            If oAddresses.Count = 0 Then Return Addresses
            Return If(String.IsNullOrEmpty(oAddresses(0).Name), oAddresses(0).Address, oAddresses(0).Name)
        End Function

        Public Function WebPrep_Size(ByVal Size As String) As String
            Dim lSize As Long
            Long.TryParse(Size, lSize)
            If lSize < 1024 Then Return lSize & " B"
            If lSize < 1024 * 1024 Then Return Math.Ceiling(lSize / 1024) & " KB"
            Return (lSize / (1024 * 1024)).ToString("0.0", CultureInfo.InvariantCulture) & " MB"
        End Function
    End Class

    ''' <summary>
    ''' One message of a folder, for reading, composing and sending; a store item (such as a note)
    ''' reads with its subject and body.
    ''' </summary>
    Public Class MailMessage
        Public Property Postoffice As String
        Public Property UserName As String
        Public Property Password As String
        Public Property MessageID As String
        Public Property RelativeFolderPath As String
        Public Property MarkAsRead As Integer
        Public Property ApplicationPath As String
        Public Property HTMLFormattingEnabled As Boolean
        Public Property gGetContentPagePath As String
        Public Property ComposeMode As Boolean
        Public Property FlagStatus As String
        Public Property CharSet As String
        Public Property TimezoneOffset As String
        Public Property FromRecipientsAlias As String
        Public Property ClientIP As String
        Public Property SaveToSentItems As Boolean

        Public Property Subject As String
        Public Property Body As String = ""
        Public Property FromRecipients As String
        Public Property ToRecipients As String
        Public Property CCRecipients As String
        Public Property BCCRecipients As String
        Public Property MessageDate As String
        Public Property ResolvedRecipients As String = ""
        Public Property UnResolvedRecipients As String = ""

        Private _ReplyTo As String

        ''' <summary>
        ''' Where a reply goes: the Reply-To addresses, else the sender.
        ''' </summary>
        Public Property ReplyTo As String
            Get
                Return If(String.IsNullOrEmpty(_ReplyTo), FromRecipients, _ReplyTo)
            End Get
            Set(value As String)
                _ReplyTo = value
            End Set
        End Property

        Public ReadOnly Property ReplyToEmail As String
            Get
                Return String.Join(",", ParseAddresses(_ReplyTo).Select(Function(a) a.Address))
            End Get
        End Property

        Public ReadOnly Property FromRecipientsEmail As String
            Get
                Return String.Join(",", ParseAddresses(FromRecipients).Select(Function(a) a.Address))
            End Get
        End Property

        Public ReadOnly Property Recipient As String
            Get
                Return ToRecipients
            End Get
        End Property

        Private ReadOnly Property Folder As String
            Get
                Return FolderPath(Postoffice, UserName, StoreFolderPath(RelativeFolderPath))
            End Get
        End Property

        Private ReadOnly Property MessageFile As String
            Get
                If Not ValidId(MessageID) OrElse Not MailboxExists(Postoffice, UserName) Then Return Nothing
                Return LocalPath(Folder, MessageID)
            End Get
        End Property

        Public Shared Function GetUniqueMessageID() As String
            Return UniqueId()
        End Function

        Public Function GetPostofficeRootPath() As String
            Return PostofficeRoot(Postoffice)
        End Function

        Private Function LoadMime() As MimeMessage
            Dim sFile As String = MessageFile
            If sFile Is Nothing OrElse Not File.Exists(sFile) OrElse IsItemFile(sFile) Then Return Nothing
            Return MimeMessage.Load(sFile)
        End Function

        ''' <summary>
        ''' Loads the message named by MessageID from its folder; returns False when there is none.
        ''' With HTML formatting the body is HTML, its cid: images pointing at the content page and
        ''' its remote images left out when BlockRemoteImages is set; otherwise it is plain text.
        ''' </summary>
        Public Function GetMessage(ByVal GetHeaders As Boolean, ByVal GetBody As Boolean, ByVal RawBody As Boolean, ByVal GetAttachments As Boolean, ByVal ItemBody As Boolean, ByVal GetRecipients As Boolean, ByVal BlockRemoteImages As Boolean, ByVal Charset As String) As Boolean
            Dim sFile As String = MessageFile
            If sFile Is Nothing OrElse Not File.Exists(sFile) Then Return False
            If IsItemFile(sFile) Then
                Dim oItem = IniSection(sFile, ItemSection)
                Subject = MailMessages.WebPrep_Subject(If(oItem.ContainsKey("PR_SUBJECT"), oItem("PR_SUBJECT"), ""))
                Body = If(oItem.ContainsKey("PR_BODY"), oItem("PR_BODY"), "")
                MessageDate = If(oItem.ContainsKey("PR_ME_MESSAGEDATE"), oItem("PR_ME_MESSAGEDATE"), "")
                Return True
            End If
            Dim oMessage As MimeMessage = MimeMessage.Load(sFile)
            Subject = oMessage.Subject
            FromRecipients = AddressText(oMessage.From)
            ToRecipients = AddressText(oMessage.To)
            CCRecipients = AddressText(oMessage.Cc)
            BCCRecipients = AddressText(oMessage.Bcc)
            _ReplyTo = AddressText(oMessage.ReplyTo)
            MessageDate = oMessage.Date.ToString("ddd, d MMM yyyy HH:mm zzz", CultureInfo.InvariantCulture)
            If HTMLFormattingEnabled Then
                If oMessage.HtmlBody IsNot Nothing Then
                    Dim sContentPath As String = String.Format("{0}ID={1}&amp;FLD={2}&amp;CID=", gGetContentPagePath, MessageID, HttpUtility.UrlEncode(StoreFolderPath(RelativeFolderPath)))
                    Body = Regex.Replace(oMessage.HtmlBody, "([""'])cid:([^""']+)\1", Function(m) m.Groups(1).Value & sContentPath & HttpUtility.UrlEncode(m.Groups(2).Value) & m.Groups(1).Value, RegexOptions.IgnoreCase)
                    If BlockRemoteImages Then
                        Body = Regex.Replace(Body, "(<img\b[^>]*?\bsrc\s*=\s*)([""'])https?:[^""']*\2", "$1$2$2", RegexOptions.IgnoreCase)
                    End If
                Else
                    Body = Regex.Replace(HttpUtility.HtmlEncode(If(oMessage.TextBody, "")), "\r?\n", "<br />")
                End If
            Else
                Body = If(oMessage.TextBody, Regex.Replace(If(oMessage.HtmlBody, ""), "<[^>]*>", ""))
            End If
            If MarkAsRead <> 0 Then ChangeFlag(Folder, MessageID, "+SEEN")
            Return True
        End Function

        ''' <summary>
        ''' Moves the message with its flags to Deleted Items when asked to and it is not there
        ''' already, else removes it. Returns 1 when done, 0 when there was no such message.
        ''' </summary>
        Public Function DeleteMessage(ByVal UseDeletedItemsFolder As Boolean, ByVal Silent As Boolean) As Integer
            Dim sFile As String = MessageFile
            If sFile Is Nothing OrElse Not File.Exists(sFile) Then Return 0
            Dim sFlags As String = GetFlags(Folder, MessageID)
            IniRemove(FlagsFile(Folder), "Flags", MessageID)
            If UseDeletedItemsFolder AndAlso StoreFolderPath(RelativeFolderPath) <> "\Deleted Items" Then
                Dim sTarget As String = FolderPath(Postoffice, UserName, "\Deleted Items")
                Directory.CreateDirectory(sTarget)
                File.Move(sFile, LocalPath(sTarget, MessageID))
                If sFlags.Length > 0 Then IniWrite(FlagsFile(sTarget), "Flags", MessageID, sFlags)
            Else
                File.Delete(sFile)
            End If
            Return 1
        End Function

        Public Sub CopyForwardFile(ByVal SourcePath As String, ByVal TargetPath As String, ByVal TargetFolder As String)
            Dim sTarget As String = LocalPath(TargetPath)
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(LocalPath(SourcePath), sTarget, True)
        End Sub

        ''' <summary>
        ''' The message's attachments in table 0: ID (1, 2, ... in message order), FileName,
        ''' ContentType and Size.
        ''' </summary>
        Public Function GetAttachments(ByVal GetDetails As Boolean, ByVal IncludeInline As Boolean) As DataSet
            Dim oSet As New DataSet
            Dim oTable As DataTable = oSet.Tables.Add("Attachments")
            oTable.Columns.Add("ID", GetType(Integer))
            oTable.Columns.Add("FileName", GetType(String))
            oTable.Columns.Add("ContentType", GetType(String))
            oTable.Columns.Add("Size", GetType(Long))
            Dim oMessage As MimeMessage = LoadMime()
            If oMessage IsNot Nothing Then
                Dim iId As Integer = 0
                For Each oPart As MimePart In oMessage.Attachments.OfType(Of MimePart)()
                    iId += 1
                    Using oStream As New MemoryStream
                        oPart.Content.DecodeTo(oStream)
                        oTable.Rows.Add(iId, oPart.FileName, oPart.ContentType.MimeType, oStream.Length)
                    End Using
                Next
            End If
            Return oSet
        End Function

        ''' <summary>
        ''' The addresses of a list without their display names, such as "a@x.com, b@y.com".
        ''' </summary>
        Public Function StripAddressList(ByVal Addresses As String) As String
            Return String.Join(", ", ParseAddresses(Addresses).Select(Function(a) a.Address))
        End Function

        Public Function GetReplyPrefix(ByVal Format As String, ByVal FromList As String, ByVal ToList As String, ByVal CcList As String, ByVal SentDate As String) As String
            Dim oPrefix As New StringBuilder
            oPrefix.Append(vbCrLf & "-----Original Message-----" & vbCrLf)
            oPrefix.Append("From: " & FromList & vbCrLf)
            oPrefix.Append("Sent: " & SentDate & vbCrLf)
            oPrefix.Append("To: " & ToList & vbCrLf)
            If Not String.IsNullOrEmpty(CcList) Then oPrefix.Append("Cc: " & CcList & vbCrLf)
            oPrefix.Append(vbCrLf)
            Return oPrefix.ToString
        End Function

        ''' <summary>
        ''' An address list in header form, "Name &lt;address&gt;, address", without empty entries.
        ''' </summary>
        Public Function FormatRecipientHeader(ByVal Addresses As String, ByVal Encode As Boolean, ByVal Validate As Boolean) As String
            Return String.Join(", ", ParseAddresses(Addresses).Select(Function(a) If(String.IsNullOrEmpty(a.Name), a.Address, a.Name & " <" & a.Address & ">")))
        End Function

        ''' <summary>
        ''' Writes the message as the draft MessageID in \Drafts, keeping the attachments of a draft
        ''' already stored under that id.
        ''' </summary>
        Public Sub Compose_SaveMessageDetails(ByVal SaveHeaders As Boolean, ByVal SaveAsDraft As Boolean, ByVal Priority As Integer)
            If Not ValidId(MessageID) OrElse Not MailboxExists(Postoffice, UserName) Then Return
            RelativeFolderPath = "\Drafts"
            Directory.CreateDirectory(Folder)
            Dim oDraft As MimeMessage = LoadMime()
            Dim oAttachments As New List(Of MimeEntity)
            If oDraft IsNot Nothing Then oAttachments.AddRange(oDraft.Attachments)
            Dim oMessage As New MimeMessage
            For Each oAddress As MailboxAddress In ParseAddresses(FromRecipients)
                If Not String.IsNullOrEmpty(FromRecipientsAlias) Then oAddress.Name = FromRecipientsAlias
                oMessage.From.Add(oAddress)
            Next
            oMessage.To.AddRange(ParseAddresses(ToRecipients))
            oMessage.Cc.AddRange(ParseAddresses(CCRecipients))
            oMessage.Bcc.AddRange(ParseAddresses(BCCRecipients))
            oMessage.ReplyTo.AddRange(ParseAddresses(_ReplyTo))
            oMessage.Subject = If(Subject, "")
            oMessage.Date = DateTimeOffset.Now
            Dim oText As New TextPart("plain")
            oText.SetText(If(String.IsNullOrEmpty(CharSet), "utf-8", CharSet), If(Body, ""))
            oMessage.Body = oText
            SetAttachments(oMessage, oAttachments)
            oMessage.WriteTo(MessageFile)
        End Sub

        ''' <summary>
        ''' The placeholder that Compose writes into To when there are only Bcc recipients.
        ''' </summary>
        Private Const UndisclosedRecipients As String = "undisclosed-recipients"

        ''' <summary>
        ''' Checks every address of To, Cc and Bcc against the mailboxes of the data folder. True
        ''' when there is at least one and all are known; ResolvedRecipients lists the known ones
        ''' separated by semicolons, UnResolvedRecipients the others. The undisclosed-recipients
        ''' placeholder names nobody and is passed over.
        ''' </summary>
        Public Function ResolveRecipients(ByVal Expand As Boolean) As Boolean
            Dim oResolved As New List(Of String)
            Dim oUnresolved As New List(Of String)
            For Each sList As String In {ToRecipients, CCRecipients, BCCRecipients}
                Dim oInvalid As List(Of String) = Nothing
                For Each oAddress As MailboxAddress In ParseAddresses(sList, oInvalid)
                    If FindAddress(oAddress.Address, Nothing, Nothing) Then oResolved.Add(oAddress.Address) Else oUnresolved.Add(oAddress.Address)
                Next
                oUnresolved.AddRange(oInvalid.Where(Function(s) Not s.Equals(UndisclosedRecipients, StringComparison.OrdinalIgnoreCase)))
            Next
            ResolvedRecipients = String.Join(";", oResolved)
            UnResolvedRecipients = String.Join(", ", oUnresolved)
            Return oResolved.Count > 0 AndAlso oUnresolved.Count = 0
        End Function

        ''' <summary>
        ''' Sends the stored draft: each local recipient's Inbox gets a copy without Bcc, and Sent
        ''' Items one when SaveToSentItems is set. Returns 1 when sent.
        ''' </summary>
        Public Function SendMessage(ByVal Resolve As Boolean) As Integer
            Dim oMessage As MimeMessage = LoadMime()
            If oMessage Is Nothing OrElse Not ResolveRecipients(True) Then Return 0
            oMessage.MessageId = MimeKit.Utils.MimeUtils.GenerateMessageId()
            oMessage.Date = DateTimeOffset.Now
            Dim oDelivered As New List(Of String)
            For Each sAddress As String In ResolvedRecipients.Split(";"c)
                Dim sPostoffice As String = Nothing
                Dim sMailbox As String = Nothing
                FindAddress(sAddress, sPostoffice, sMailbox)
                If oDelivered.Contains(sPostoffice & "/" & sMailbox) Then Continue For
                oDelivered.Add(sPostoffice & "/" & sMailbox)
                Dim oBytes As New MemoryStream
                oMessage.WriteTo(oBytes)
                oBytes.Position = 0
                Dim oCopy As MimeMessage = MimeMessage.Load(oBytes)
                oCopy.Bcc.Clear()
                StoreMessage(sPostoffice, sMailbox, "\Inbox", oCopy)
            Next
            If SaveToSentItems Then StoreMessage(Postoffice, UserName, "\Sent Items", oMessage, "SEEN")
            Return 1
        End Function
    End Class

End Namespace

Namespace CylaTia.Messages.Message

    ''' <summary>
    ''' A part of a stored message: inline content found by content id or location, or an
    ''' attachment found by its sequence number or file name.
    ''' </summary>
    Public Class Attachment
        Public Property Postoffice As String
        Public Property UserName As String
        Public Property MessageID As String
        Public Property RelativeFolderPath As String
        Public Property ContentID As String
        Public Property ContentLocation As String
        Public Property SequenceID As String
        Public Property AttachmentFileName As String

        Private Function LoadMime() As MimeMessage
            If Not ValidId(MessageID) OrElse Not MailboxExists(Postoffice, UserName) Then Return Nothing
            Dim sFile As String = LocalPath(FolderPath(Postoffice, UserName, StoreFolderPath(RelativeFolderPath)), MessageID)
            If Not File.Exists(sFile) OrElse IsItemFile(sFile) Then Return Nothing
            Return MimeMessage.Load(sFile)
        End Function

        Private Shared Sub WritePart(ByVal Part As MimePart, ByVal Response As HttpResponse)
            If Part Is Nothing Then
                Response.StatusCode = 404
                Return
            End If
            Response.ContentType = Part.ContentType.MimeType
            Part.Content.DecodeTo(Response.OutputStream)
        End Sub

        Public Sub GetContent(ByVal Response As HttpResponse)
            Dim oMessage As MimeMessage = LoadMime()
            Dim oPart As MimePart = Nothing
            If oMessage IsNot Nothing Then
                oPart = oMessage.BodyParts.OfType(Of MimePart).FirstOrDefault(
                    Function(p) (Not String.IsNullOrEmpty(ContentID) AndAlso String.Equals(p.ContentId, ContentID.Trim("<"c, ">"c), StringComparison.OrdinalIgnoreCase)) OrElse
                                (Not String.IsNullOrEmpty(ContentLocation) AndAlso p.ContentLocation IsNot Nothing AndAlso p.ContentLocation.ToString = ContentLocation))
            End If
            WritePart(oPart, Response)
        End Sub

        Public Sub GetAttachment(ByVal Response As HttpResponse, ByVal Range As Object, ByVal Context As Object)
            Dim oMessage As MimeMessage = LoadMime()
            Dim oPart As MimePart = Nothing
            If oMessage IsNot Nothing Then
                Dim oParts As List(Of MimePart) = oMessage.Attachments.OfType(Of MimePart).ToList
                Dim iSequence As Integer
                If Integer.TryParse(SequenceID, iSequence) AndAlso iSequence >= 1 AndAlso iSequence <= oParts.Count Then
                    oPart = oParts(iSequence - 1)
                Else
                    oPart = oParts.FirstOrDefault(Function(p) p.FileName = AttachmentFileName)
                End If
            End If
            WritePart(oPart, Response)
        End Sub
    End Class

End Namespace
