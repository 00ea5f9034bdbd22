Imports System.Web
Imports System.Web.UI.WebControls
Imports CylaTia.Clients.Web
Imports CylaTia.Administration
Imports System.Text.RegularExpressions
Imports CylaTia.MailboxSearching
Imports HtmlAgilityPack
Imports CylaTia.Messages

Partial Public Class ReadMessage
    Inherits CylaTia.Clients.Web.MobilePage

    ''' <summary>
    ''' Holds the message loaded by the Message property so the store is queried only once per page
    ''' instance.
    ''' </summary>
    Private _Message As CylaTia.Messages.MailMessage

    Public ReadOnly Property MessageId As String
        Get
            ' Empty when the request has no "Message" argument.
            Return Me.ParseRequestArgument("Message", Session_KeyStringId, "")
        End Get
    End Property

    Public ReadOnly Property RelativeFolderPath As String
        Get
            Return Me.ParseRequestArgument("Folder", Session_KeyStringPath, "")
        End Get
    End Property

    Public ReadOnly Property IsDraft As Boolean
        Get
            ' Matches a "/Drafts" or "\Drafts" anywhere in the path, ignoring case: "\drafts\old"
            ' matches, while "Drafts" with no leading separator does not.
            Return Regex.IsMatch(RelativeFolderPath, "[/\\]Drafts", RegexOptions.IgnoreCase)
        End Get
    End Property

    Public ReadOnly Property Message As CylaTia.Messages.MailMessage
        Get
            ' The first access loads the message and marks it seen; later accesses in the same
            ' request reuse it.
            If _Message Is Nothing Then

                Dim UseInternetPolicy As Integer = 1

                ' Get the system option
                UseInternetPolicy = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Block remote images", 0, "")

                Try

                    ' A zero registry value leaves the policy at 0, so images are not blocked; a
                    ' nonzero value lets the request's BlockImages argument decide, defaulting to
                    ' "1".
                    If UseInternetPolicy Then
                        UseInternetPolicy = Integer.Parse(Me.ParseRequestArgument("BlockImages", Session_Flag, "1"))
                    End If

                Catch ex As Exception
                    ' An unparsable BlockImages value falls back to blocking.
                    UseInternetPolicy = 1
                End Try

                _Message = New CylaTia.Messages.MailMessage()

                ' Get the details to get the message
                _Message.Postoffice = Me.AuthenticatedUser.Postoffice
                _Message.UserName = Me.AuthenticatedUser.Mailbox
                _Message.Password = AuthenticatedUser.GetPassword()

                _Message.MessageID = Me.MessageId
                _Message.RelativeFolderPath = Me.RelativeFolderPath
                _Message.MarkAsRead = -1 ' Unsigned unset

                ' Builds the compose link beside this page: a RawUrl of "/m/ReadMessage.aspx"
                ' gives "/m" + "/Compose.aspx".
                _Message.ApplicationPath = Me.Request.RawUrl.Substring(0, Me.Request.RawUrl.LastIndexOfAny("/\")) + "/Compose.aspx"

                ' Enable HTML
                _Message.HTMLFormattingEnabled = True

                _Message.gGetContentPagePath = "GetContent.aspx?"

                ' The policy flag passed here is true only when the policy value is exactly 1.
                _Message.GetMessage(True, True, False, True, False, True, UseInternetPolicy = 1, "")

                ' Mark message as read
                CylaTia.Clients.WebMail.modStore.UpdateIndexCache(_Message.Postoffice, _Message.UserName, _Message.Password, RelativeFolderPath, "ITEM-MOD", MessageId, "+SEEN", "WEBMAIL")

            End If

            Return _Message
        End Get
    End Property


    ''' <summary>
    ''' Get the body of the message, with scoping top styles
    ''' </summary>
    ''' <returns>html string</returns>
    Public ReadOnly Property ScopedMessageBody As String
        Get

            ' Parses the body again on every access, so callers that need it twice should keep the
            ' result.
            Dim HtmlDoc As New HtmlDocument()
            HtmlDoc.LoadHtml(Me.Message.Body)

            ' Important to scope all styles in the head of the message so as to not mess up the parent document
            If (HtmlDoc.DocumentNode IsNot Nothing) Then
                Dim StyleTags As HtmlNodeCollection = HtmlDoc.DocumentNode.SelectNodes("//style")

                If (StyleTags IsNot Nothing) Then
                    For Each styletag As HtmlNode In StyleTags
                        styletag.SetAttributeValue("scoped", "scoped")
                    Next
                End If
            End If

            ' Returns the re-serialized document, so the markup may differ in form from the stored
            ' body even when there are no style tags.
            Return HtmlDoc.DocumentNode.OuterHtml
        End Get
    End Property

#Region "Event Handlers"

    ''' <summary>
    ''' Reading the subject loads the message and marks it seen before any delete request is
    ''' handled.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If String.IsNullOrEmpty(Me.Message.Subject) Then
            Me.ReadMessageDocument.Title = "(no subject)"
            Me.ReadMessagePage.Title = "(no subject)"
        Else
            Me.ReadMessageDocument.Title = PriraTo.TransferEncoding.EncodeXMLString(Me.Message.Subject)
            Me.ReadMessagePage.Title = PriraTo.TransferEncoding.EncodeXMLString(Me.Message.Subject)
        End If

        ' Op is read straight from the request, unlike the parsed Message and Folder arguments.
        If (Me.Request.Item("Op") = "Del") Then
            DeleteMessage(Me.ParseRequestArgument("Message", Session_KeyStringId, ""), Me.ParseRequestArgument("Folder", Session_KeyStringPath, ""))
        End If

    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Works on a fresh message object rather than the cached one; any result other than 1 shows
    ''' the failure text and keeps the page, while success redirects to the list.
    ''' </summary>
    Protected Sub DeleteMessage(ByVal MessageID As String, ByVal RelativeFolderPath As String)

        Dim oMailMessage As New CylaTia.Messages.MailMessage

        ' Get the details to get the message
        oMailMessage.Postoffice = Me.AuthenticatedUser.Postoffice
        oMailMessage.UserName = Me.AuthenticatedUser.Mailbox
        oMailMessage.RelativeFolderPath = RelativeFolderPath
        oMailMessage.Password = AuthenticatedUser.GetPassword()

        oMailMessage.MessageID = MessageID

        If oMailMessage.DeleteMessage(Options.UseDeletedItemsFolder(oMailMessage.Postoffice, oMailMessage.UserName), False) <> 1 Then
            Me.Feedback.Message = "Failed to delete message."
            Return
        End If

        ' Back to message list
        Me.Response.Redirect("MessageList.aspx")

    End Sub

#End Region
End Class
