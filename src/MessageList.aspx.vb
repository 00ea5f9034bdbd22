' Code-behind for the mobile message list. It works out the current folder from the Folder
' argument, the session, or a default of Inbox, and titles the page. It also remembers the folder,
' the time offset and a list cache in the session. Its shared WebPrep functions wrap MailMessages
' formatting with fallback text for empty results, and MessageData's property getters use them
' too.
Imports CylaTia.Administration.RegistryAccess
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports CylaTia.Clients.Web.MobilePage
Imports CylaTia.Clients.WebMail.MessageList
Partial Public Class MessageList
    Inherits CylaTia.Clients.Web.MobilePage

    Public ReadOnly Property CurrentFolder() As String
        Get
            Dim sFolder As String = CurrentFolderRelativePath

            If String.IsNullOrEmpty(sFolder) Then
                sFolder = "Inbox"
            Else
                ' Only the last path segment is returned, for example "\Work\Projects" gives
                ' "Projects".
                sFolder = System.IO.Path.GetFileName(sFolder)
            End If

            Return sFolder
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when the argument is missing or reading it throws; decoding is
    ''' applied only to non-empty values.
    ''' </summary>
    Private Function GetParameter(ByVal Key As String, Optional ByVal URLDecode As Boolean = False) As String
        Dim value As String = ""
        Try
            value = Request.Item(Key)
            If Not String.IsNullOrEmpty(value) Then
                If URLDecode Then value = HttpUtility.UrlDecode(value)
            End If
        Catch oEx As Exception
            value = ""
        End Try
        Return value
    End Function

    Public ReadOnly Property CurrentFolderRelativePath() As String
        Get

            ' Lookup order is the Folder request argument, then the folder stored by the last
            ' Page_Load, then "\Inbox". A backslash is prepended when neither slash leads, then
            ' forward slashes become backslashes, so "Work/Projects" becomes "\Work\Projects".
            Dim sFolder As String = GetParameter("Folder", False)

            If String.IsNullOrEmpty(sFolder) Then sFolder = Session("CurrentFolder")
            If String.IsNullOrEmpty(sFolder) Then sFolder = "\Inbox"
            If ((Not sFolder.StartsWith("/")) And (Not sFolder.StartsWith("\"))) Then sFolder = "\" + sFolder

            sFolder = sFolder.Replace("/", "\")

            Return sFolder
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The document title shows the decoded folder name, while known system folders get
        ' localised page titles below.
        MessageListDocument.Title = CylaTia.Mailbox.RFC3501_DecodeMailbox(CurrentFolder)

        Select Case CurrentFolder
            Case "Inbox", "\Inbox"
                MessageListPage.Title = GetText("[ME_TXT-Inbox]", True)
            Case "Drafts", "\Drafts"
                MessageListPage.Title = GetText("[ME_TXT-Drafts]", True)
            Case "Deleted Items", "\Deleted Items"
                MessageListPage.Title = GetText("[ME_TXT-DeletedItems]", True)
            Case "Sent Items", "\Sent Items"
                MessageListPage.Title = GetText("[ME_TXT-SentItems]", True)
            Case "Junk E-Mail", "\Junk E-Mail"
                MessageListPage.Title = GetText("[ME_TXT-JunkEmail]", True)
            Case Else
                MessageListPage.Title = CylaTia.Mailbox.RFC3501_DecodeMailbox(CurrentFolder)
        End Select

        ' Storing the folder lets later requests without a Folder argument stay in the same
        ' folder.
        Session("CurrentFolder") = CurrentFolderRelativePath

        Session("Offset") = UserUtcOffset


        Dim MessageListCache As MessageListCache = Session("MessageListCache")

        ' Creates an empty cache when none exists, for example right after Login set it to
        ' Nothing.
        If MessageListCache Is Nothing Then
            Session("MessageListCache") = New MessageListCache
        End If

    End Sub

    Public Shared Function WebPrep_String(ByVal sValue As String) As String
        Dim Msgs As New CylaTia.Messages.MailMessages

        sValue = Msgs.WebPrep_Subject(sValue)
        ' An empty prepared value is returned as an empty string rather than Nothing.
        If String.IsNullOrEmpty(sValue) Then sValue = ""

        Return sValue
    End Function

    Public Shared Function WebPrep_Subject(ByVal Subject As String) As String
        Dim Msgs As New CylaTia.Messages.MailMessages

        Subject = Msgs.WebPrep_Subject(Subject)
        ' Unlike WebPrep_String, an empty result becomes "(no subject)".
        If String.IsNullOrEmpty(Subject) Then Subject = "(no subject)"

        Return Subject
    End Function

    Public Shared Function WebPrep_ReceivedDate(ByVal sDate As Object, ByVal UserUtcOffset As Integer, Optional ByVal sCulture As String = "EN") As String
        Dim Msgs As New CylaTia.Messages.MailMessages
        ' The offset is set on a new MailMessages instance before formatting, so each call uses
        ' only the offset passed in.
        Msgs.TimezoneOffset = UserUtcOffset
        Return Msgs.WebPrep_ReceivedDate(sDate, sCulture, Nothing)
    End Function

    Public Shared Function WebPrep_EMailAddress(ByVal AddressDetails As String) As String
        Dim Msgs As New CylaTia.Messages.MailMessages
        Dim sAdd As String

        sAdd = Msgs.WebPrep_AddressAlias(AddressDetails, -1)
        ' An empty alias is shown as "(unspecified sender)"; WebPrep_AddressAlias below applies
        ' the same rule.
        If String.IsNullOrEmpty(sAdd) Then sAdd = "(unspecified sender)"

        Return sAdd
    End Function

    Public Shared Function WebPrep_AddressAlias(ByVal AddressDetails As String) As String
        Dim Msgs As New CylaTia.Messages.MailMessages
        Dim sAdd As String

        sAdd = Msgs.WebPrep_AddressAlias(AddressDetails, -1)
        If String.IsNullOrEmpty(sAdd) Then sAdd = "(unspecified sender)"

        Return sAdd
    End Function

    ''' <summary>
    ''' Formatting is left to MailMessages; MessageData passes its integer Size here, which converts
    ''' to a string.
    ''' </summary>
    Public Shared Function WebPrep_Size(ByVal sSize As String) As String
        Dim Msgs As New CylaTia.Messages.MailMessages

        Return Msgs.WebPrep_Size(sSize)
    End Function

End Class
