' Stands in for the mail server's library CylaTia.Clients.WebMail: mail folders, store items
' (contacts, appointments, tasks, notes, each a file of named properties), the change
' notifications for a mailbox's other clients, and the attachment upload of the web client.
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports CylaTia.Messages
Imports MimeKit

Namespace CylaTia.Clients.WebMail

    Public Module modStore
        ''' <summary>
        ''' Applies a flag change such as "+SEEN" or "-FLAGGED" to a message of a folder.
        ''' </summary>
        Public Sub UpdateIndexCache(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Password As String, ByVal RelativeFolderPath As String, ByVal Action As String, ByVal MessageId As String, ByVal FlagChange As String, ByVal Client As String)
            If Not MailboxExists(Postoffice, Mailbox) OrElse Not ValidId(MessageId) Then Return
            Dim sFolder As String = FolderPath(Postoffice, Mailbox, StoreFolderPath(RelativeFolderPath))
            If File.Exists(LocalPath(sFolder, MessageId)) Then ChangeFlag(sFolder, MessageId, FlagChange)
        End Sub
    End Module

    Public Module modTime
        ''' <summary>
        ''' Turns a UTC date into local time for an offset of UTC minus local time in minutes.
        ''' </summary>
        Public Function ApplyTimeZoneOffsetToDate(ByVal UtcDate As Date, ByVal TimeZone As String, ByVal Offset As Double) As Date
            Return UtcDate.AddMinutes(-Offset)
        End Function
    End Module

    Public Class StoreLibrary
        Public Shared Function getGUID() As String
            Return Guid.NewGuid.ToString
        End Function
    End Class

    Public Class StoreUtilities
        Public Function GetFieldCount(ByVal Text As String, ByVal Delimiter As String) As Integer
            Return Administration.modStrings.GetFieldCount(Text, Delimiter)
        End Function
    End Class

    Public Class Common
        Public Shared Function GetPostofficeRoot(ByVal Postoffice As String) As String
            Return PostofficeRoot(Postoffice)
        End Function
    End Class

    ''' <summary>
    ''' The folder tree of a mailbox. Folder names are stored in the modified UTF-7 of RFC 3501.
    ''' </summary>
    Public Class MailFolders
        Private _Postoffice, _Mailbox As String

        ''' <summary>
        ''' One row a folder, parents before children: FolderName, FolderParentRelativePath (such
        ''' as "\" or "\Inbox\"), FolderType ("IPF.Note" for mail) and the encoded forms of the name
        ''' and the parent path.
        ''' </summary>
        Public Function GetFolders(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Password As String, ByVal RootFolder As String, ByVal Recursive As Boolean) As DataSet
            _Postoffice = Postoffice
            _Mailbox = Mailbox
            Dim oSet As New DataSet
            Dim oTable As DataTable = oSet.Tables.Add("Folders")
            For Each sColumn As String In {"FolderName", "FolderParentRelativePath", "FolderType", "FolderParentRelativePathEncoded", "FolderNameEncoded"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            If MailboxExists(Postoffice, Mailbox) Then AddFolders(oTable, MailboxRoot(Postoffice, Mailbox), "\", "\", Recursive)
            Return oSet
        End Function

        Private Shared Sub AddFolders(ByVal Table As DataTable, ByVal Folder As String, ByVal ParentEncoded As String, ByVal Parent As String, ByVal Recursive As Boolean)
            If Not Directory.Exists(Folder) Then Return
            Dim oFolders As String() = Directory.GetDirectories(Folder)
            Array.Sort(oFolders, StringComparer.OrdinalIgnoreCase)
            For Each sFolder As String In oFolders
                Dim sEncoded As String = Path.GetFileName(sFolder)
                Dim sName As String = CylaTia.Mailbox.RFC3501_DecodeMailbox(sEncoded)
                Dim sType As String = "IPF.Note"
                If Parent = "\" Then
                    Select Case sEncoded.ToLowerInvariant
                        Case "calendar" : sType = "IPF.Appointment"
                        Case "contacts" : sType = "IPF.Contact"
                        Case "tasks" : sType = "IPF.Task"
                        Case "notes" : sType = "IPF.StickyNote"
                    End Select
                End If
                Table.Rows.Add(sName, Parent, sType, ParentEncoded, sEncoded)
                If Recursive Then AddFolders(Table, sFolder, ParentEncoded & sEncoded & "\", Parent & sName & "\", True)
            Next
        End Sub

        ''' <summary>
        ''' Whether the folder (an encoded relative path) exists in the mailbox last listed.
        ''' </summary>
        Public Function IsFolderAvailable(ByVal RelativeFolderPath As String) As Boolean
            Return MailboxExists(_Postoffice, _Mailbox) AndAlso Directory.Exists(FolderPath(_Postoffice, _Mailbox, RelativeFolderPath))
        End Function
    End Class

    ''' <summary>
    ''' The store items of one folder of a mailbox. Items are read and changed in memory and
    ''' written by Save; values are kept as text (dates as yyyy-MM-ddTHH:mm:ss).
    ''' </summary>
    Public Class StoreItem
        Public Property Postoffice As String
        Public Property Mailbox As String
        Public Property Folder As String
        Public Property MessageClass As Long

        Private ReadOnly _Items As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly Property FolderDirectory As String
            Get
                Return FolderPath(Postoffice, Mailbox, Folder)
            End Get
        End Property

        Private Function ItemFile(ByVal Id As String) As String
            Return LocalPath(FolderDirectory, Id)
        End Function

        ''' <summary>
        ''' Returns 1 when the folder exists, else 0.
        ''' </summary>
        Public Function OpenFolder(ByVal Mode As Integer) As Integer
            Return If(MailboxExists(Postoffice, Mailbox) AndAlso Directory.Exists(FolderDirectory), 1, 0)
        End Function

        ''' <summary>
        ''' Returns 1 when the folder holds the item, else 0.
        ''' </summary>
        Public Function SelectItem(ByVal Id As String) As Integer
            If Not ValidId(Id) OrElse Not File.Exists(ItemFile(Id)) OrElse Not IsItemFile(ItemFile(Id)) Then Return 0
            _Items(Id) = IniSection(ItemFile(Id), ItemSection)
            Return 1
        End Function

        Public Sub CreateItem(ByVal Id As String)
            _Items(Id) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Function GenerateUID() As String
            Return UniqueId()
        End Function

        ''' <summary>
        ''' The text of a property, or Nothing when the item lacks it.
        ''' </summary>
        Public Function GetProperty(ByVal Id As String, ByVal Name As String) As Object
            Dim oItem As Dictionary(Of String, String) = Nothing
            Dim sValue As String = Nothing
            If _Items.TryGetValue(Id, oItem) AndAlso oItem.TryGetValue(Name, sValue) Then Return sValue
            Return Nothing
        End Function

        Public Function SetProperty(ByVal Id As String, ByVal Name As String, ByVal Value As Object, ByVal PropertyType As Integer) As Long
            If Not _Items.ContainsKey(Id) AndAlso SelectItem(Id) = 0 Then CreateItem(Id)
            Dim sValue As String
            If TypeOf Value Is Date Then
                sValue = CDate(Value).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
            ElseIf TypeOf Value Is IFormattable Then
                sValue = CType(Value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Else
                sValue = If(Value Is Nothing, "", Value.ToString)
            End If
            _Items(Id)(Name) = sValue
            Return 1
        End Function

        ''' <summary>
        ''' Writes every item read or changed since the folder was opened.
        ''' </summary>
        Public Function Save(ByVal Mode As Integer) As Integer
            If OpenFolder(1) = 0 Then Return 0
            For Each oItem As KeyValuePair(Of String, Dictionary(Of String, String)) In _Items
                If Not ValidId(oItem.Key) Then Continue For
                Dim oSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
                oSections(ItemSection) = oItem.Value
                IniSave(ItemFile(oItem.Key), oSections)
            Next
            Return 1
        End Function

        Public Function DeleteItem(ByVal Id As String) As Integer
            _Items.Remove(Id)
            If Not ValidId(Id) OrElse Not File.Exists(ItemFile(Id)) Then Return 0
            File.Delete(ItemFile(Id))
            Return 1
        End Function

        Public Sub CloseFolder()
            _Items.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Uploaded files kept on a draft in \Drafts, so that they are sent with it.
    ''' </summary>
    Public Class Attachments
        Private Shared Function DraftFile(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageId As String, ByVal RootPath As String) As String
            If Not MailboxExists(Postoffice, Mailbox) OrElse Not ValidId(MessageId) Then Return Nothing
            Dim sRoot As String = If(String.IsNullOrEmpty(RootPath), PostofficeRoot(Postoffice), RootPath)
            Return LocalPath(sRoot, "MAILROOT", Mailbox, StoreFolderPath(Folder), MessageId)
        End Function

        Private Shared Function LoadDraft(ByVal FileName As String) As MimeMessage
            If File.Exists(FileName) Then Return MimeMessage.Load(FileName)
            Return New MimeMessage With {.Body = New TextPart("plain") With {.Text = ""}}
        End Function

        ''' <summary>
        ''' Adds every file of the request to the draft, creating the draft when there is none.
        ''' </summary>
        Public Shared Sub AddUploadedAttachments(ByVal Mailbox As String, ByVal Postoffice As String, ByVal MessageId As String, ByVal Request As HttpRequest, ByVal Response As HttpResponse, ByVal RootPath As String)
            Dim sFile As String = DraftFile(Postoffice, Mailbox, "\Drafts", MessageId, RootPath)
            If sFile Is Nothing OrElse Request.Files.Count = 0 Then
                Web.WebRequest.WriteStatusResponse(Response, Web.WebRequest.RequestResult.Failure, "ATTACH-FILES", "")
                Return
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(sFile))
            Dim oDraft As MimeMessage = LoadDraft(sFile)
            Dim oAttachments As List(Of MimeEntity) = oDraft.Attachments.ToList
            For i As Integer = 0 To Request.Files.Count - 1
                Dim oUpload As HttpPostedFile = Request.Files(i)
                Dim oContent As New MemoryStream
                oUpload.InputStream.CopyTo(oContent)
                oContent.Position = 0
                Dim oPart As New MimePart(If(String.IsNullOrEmpty(oUpload.ContentType), "application/octet-stream", oUpload.ContentType)) With {
                    .Content = New MimeContent(oContent),
                    .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment),
                    .ContentTransferEncoding = ContentEncoding.Base64,
                    .FileName = Path.GetFileName(oUpload.FileName)}
                oAttachments.Add(oPart)
            Next
            SetAttachments(oDraft, oAttachments)
            oDraft.WriteTo(sFile)
            Web.WebRequest.WriteStatusResponse(Response, Web.WebRequest.RequestResult.Success, "ATTACH-FILES", CStr(oAttachments.Count))
        End Sub

        ''' <summary>
        ''' Takes the attachments with the given IDs (1, 2, ... in message order) off the draft.
        ''' </summary>
        Public Shared Sub RemoveAttachment(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal MessageId As String, ByVal AttachmentIds As String(), ByVal Response As HttpResponse, ByVal RootPath As String)
            Dim sFile As String = DraftFile(Postoffice, Mailbox, Folder, MessageId, RootPath)
            If sFile Is Nothing OrElse Not File.Exists(sFile) Then
                Web.WebRequest.WriteStatusResponse(Response, Web.WebRequest.RequestResult.Failure, "REMOVE-ATTACHMENT", "")
                Return
            End If
            Dim oDraft As MimeMessage = MimeMessage.Load(sFile)
            Dim oAttachments As List(Of MimeEntity) = oDraft.Attachments.ToList
            Dim oKept As New List(Of MimeEntity)
            For i As Integer = 0 To oAttachments.Count - 1
                If Not AttachmentIds.Contains(CStr(i + 1)) Then oKept.Add(oAttachments(i))
            Next
            SetAttachments(oDraft, oKept)
            oDraft.WriteTo(sFile)
            Web.WebRequest.WriteStatusResponse(Response, Web.WebRequest.RequestResult.Success, "REMOVE-ATTACHMENT", CStr(oKept.Count))
        End Sub
    End Class

End Namespace

Namespace CylaTia.Clients.WebMail.Connections

    ''' <summary>
    ''' Records each change of a mailbox's items in the mailbox's ".notifications" file, where its
    ''' other clients pick it up.
    ''' </summary>
    Public Class Notify
        Public Function FormatDelimitedMessageList(ByVal Ids As String, ByVal Delimiter As String) As String
            Return String.Join(Delimiter, Ids.Split(","c).Where(Function(s) s.Length > 0))
        End Function

        Public Function BuildGenericResponseHeader(ByVal Action As String, ByVal ItemType As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal Extra As String, ByVal Ids As String) As String
            Return String.Join(vbTab, {Action, ItemType, Postoffice, Mailbox, StoreFolderPath(Folder), Ids})
        End Function

        Public Function SendToAllClients(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal Client As String, ByVal Message As String, ByVal Length As Integer) As Integer
            If Not MailboxExists(Postoffice, Mailbox) Then Return 0
            Directory.CreateDirectory(MailboxRoot(Postoffice, Mailbox))
            File.AppendAllText(LocalPath(MailboxRoot(Postoffice, Mailbox), ".notifications"), Message.Substring(0, Length) & vbLf)
            Return 1
        End Function
    End Class

End Namespace

Namespace CylaTia.Mailbox

    Public Module modMailbox
        ''' <summary>
        ''' Decodes a folder name from the modified UTF-7 of RFC 3501: "&amp;AOk-" is "é",
        ''' "&amp;-" is "&amp;".
        ''' </summary>
        Public Function RFC3501_DecodeMailbox(ByVal Name As String) As String
            If String.IsNullOrEmpty(Name) Then Return Name
            Return System.Text.RegularExpressions.Regex.Replace(Name, "&([A-Za-z0-9+,]*)-",
                Function(m)
                    If m.Groups(1).Value.Length = 0 Then Return "&"
                    Dim sBase64 As String = m.Groups(1).Value.Replace(","c, "/"c)
                    sBase64 = sBase64.PadRight(sBase64.Length + (4 - sBase64.Length Mod 4) Mod 4, "="c)
                    Dim oBytes As Byte() = Convert.FromBase64String(sBase64)
                    Return System.Text.Encoding.BigEndianUnicode.GetString(oBytes, 0, oBytes.Length - oBytes.Length Mod 2)
                End Function)
        End Function
    End Module

End Namespace

Namespace PriraTo

    Public Class TransferEncoding
        ''' <summary>
        ''' Escapes &amp;, &lt; and &gt; for XML and HTML text; quotes are left as they are.
        ''' </summary>
        Public Shared Function EncodeXMLString(ByVal Text As String) As String
            If Text Is Nothing Then Return ""
            Return Text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

        ''' <summary>
        ''' Text that is not plain printable ASCII becomes RFC 2047 encoded words of the charset.
        ''' </summary>
        Public Shared Function EncodeMIMEHeader(ByVal Text As String, ByVal Charset As String, ByVal Fold As Boolean, ByVal Quote As Boolean) As String
            If String.IsNullOrEmpty(Text) OrElse System.Text.RegularExpressions.Regex.IsMatch(Text, "^[\x20-\x7E]*$") Then Return Text
            Return System.Text.Encoding.ASCII.GetString(MimeKit.Utils.Rfc2047.EncodeText(System.Text.Encoding.GetEncoding(Charset), Text))
        End Function
    End Class

End Namespace
