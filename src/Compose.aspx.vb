' Runs the mobile compose screen. On a GET it fills the form for a new message, a reply, a
' reply-all, a forward or a reopened draft. On a validated POST it saves or sends the message. A
' non-empty Cmd argument turns the request into an attachment add or remove that writes its own
' response. Mode, Message and Folder request arguments pick the stored message to load, and a
' forward first copies the original into Drafts under a fresh ID. PrepareMessage builds a message
' from the posted form fields, which SaveMessage and SendMessage then persist, redirecting to the
' message list on success.
Imports CylaTia.Administration
Imports PriraTo

Public Class Compose
    Inherits CylaTia.Clients.Web.MobilePage

    ''' <summary>
    ''' Contains the attachments of the currently loaded messages
    ''' </summary>
    Public dsAttachments As DataSet = Nothing

    ''' <summary>
    ''' Cached message ID; stays empty until the setter fills it or the MessageId getter reads the
    ''' Message request argument into it.
    ''' </summary>
    Private _MessageId As String

    ''' <summary>
    ''' Returns the attribute text with its leading space included, so a False state splices nothing
    ''' into the tag.
    ''' </summary>
    Public Function GetDisabledAttribute(ByVal bState As Boolean) As String
        If bState Then Return " disabled=disabled"
        Return ""
    End Function

    ''' <summary>
    ''' A missing or empty Mode argument falls back to Compose. Page_Load and PrepareMessage compare
    ''' the result case-sensitively with Compose, Reply, ReplyAll, Forward and ComposeDraft.
    ''' </summary>
    Protected ReadOnly Property Mode() As String
        Get
            Dim sMode As String = ParseRequestArgument("Mode", SessionValidation.ArgumentShape.AlphaNumeric, "")

            If String.IsNullOrEmpty(sMode) Then
                sMode = "Compose"
            End If

            Return sMode
        End Get
    End Property

    ''' <summary>
    ''' Page_Load compares this value with the localized Save and Send texts, so it must carry that
    ''' text in the user's language rather than a fixed key.
    ''' </summary>
    Protected ReadOnly Property Operation() As String
        Get
            Return ParseRequestArgument("Submission", SessionValidation.ArgumentShape.AlphaNumeric, "")
        End Get
    End Property

    ''' <summary>
    ''' Once a non-empty value is set, as Page_Load does for new and forwarded messages, the getter
    ''' returns it. The request argument is read only while the field is empty, so setting an empty
    ''' string makes the next read fall back to the Message argument.
    ''' </summary>
    Protected Property MessageId() As String
        Set(ByVal value As String)
            _MessageId = value
        End Set
        Get
            If String.IsNullOrEmpty(_MessageId) Then
                _MessageId = ParseRequestArgument("Message", SessionValidation.ArgumentShape.AlphaNumeric, "")
            End If

            Return _MessageId
        End Get
    End Property

    ''' <summary>
    ''' Folder of the loaded message, relative to the mailbox root; it is used both to load the
    ''' message and to build the forward source path.
    ''' </summary>
    Protected ReadOnly Property RelativeFolderPath() As String
        Get
            Return ParseRequestArgument("Folder", SessionValidation.ArgumentShape.AlphaNumeric, "")
        End Get
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Attachment commands are handled before any form work and end the response, so the page
        ' markup is never rendered for them.
        Dim sCmd As String = ParseRequestArgument("Cmd", SessionValidation.ArgumentShape.AlphaNumeric, "")

        If Len(sCmd) > 0 Then
            Dim sId As String = ParseRequestArgument("ID", SessionValidation.ArgumentShape.AlphaNumeric, "")

            Select Case sCmd
                Case "ATTACH-FILES"
                    Dim rootPath As String = ""

                    ' The postoffice root comes from session when one is stored there; otherwise
                    ' an empty path is passed on.
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        rootPath = CType(Session("POSTOFFICE_ROOT_PATH"), String)
                    End If

                    CylaTia.Clients.WebMail.Attachments.AddUploadedAttachments(AuthenticatedUser.Mailbox, AuthenticatedUser.Postoffice,
                                        sId, Request, Response, rootPath)
                Case "REMOVE-ATTACHMENT"
                    Dim sAttachment As String = ParseRequestArgument("Attachment", SessionValidation.ArgumentShape.AlphaNumeric, "")
                    Dim sFolder As String = ParseRequestArgument("Folder", SessionValidation.ArgumentShape.AlphaNumeric, "")

                    ' Attachment may hold several comma-separated IDs, e.g. "a1,a2" gives two
                    ' entries removed in one call; removal is aimed at the Drafts folder.
                    Dim sIds As String() = sAttachment.Split(","c)
                    Dim rootPath As String = ""

                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        rootPath = CType(Session("POSTOFFICE_ROOT_PATH"), String)
                    End If

                    CylaTia.Clients.WebMail.Attachments.RemoveAttachment(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox,
                                                     "\Drafts", sId, sIds, Response, rootPath)
                Case Else
                    Response.Write("Bad Command")
            End Select

            ' Ending the response here means only the command's own output (or "Bad Command")
            ' reaches the client.
            Response.End()
            Return

        End If

        ' Labels and title are set on every request, so a POST that redisplays the form, e.g.
        ' after a send error, still shows them.
        Me.ToRecipients.Label = GetText("[ME_TXT-To]", True)
        Me.Subject.Label = GetText("[ME_TXT-Subject]", True)
        Me.ComposePage.Title = GetText("[ME_TXT-Compose]", True)

        If Request.HttpMethod = "POST" Then
            ' Save or send happens only when form validation against the session's ID and
            ' validation token passes; a failed check just redisplays the form.
            If Not WebRequest.FormValidationFailed(Request, CStr(Session("ME_SID")), CStr(Session("ME_VALIDATIONTOKEN"))) Then
                If Operation = GetText("[ME_TXT-Save]", True) Then
                    SaveMessage()
                ElseIf Operation = GetText("[ME_TXT-Send]", True) Then
                    ' Send always passes Drafts as the source folder. Outside Forward and
                    ' ComposeDraft modes, PrepareMessage then reloads the draft with this ID, and
                    ' a successful send deletes it.
                    Dim sId As String = ParseRequestArgument("Message", SessionValidation.ArgumentShape.AlphaNumeric, "")

                    SendMessage(sId, "\Drafts")
                End If
            End If
        Else
            ' New message: a prefilled To moves focus to Subject, a missing Message argument gets
            ' a fresh unique ID, and the body starts with the signature.
            If Mode = "Compose" Then
                Me.ToRecipients.Value = ParseRequestArgument("To", SessionValidation.ArgumentShape.AlphaNumeric, "")
                If Not String.IsNullOrEmpty(Me.ToRecipients.Value) Then
                    Me.ToRecipients.Focused = False
                    Me.Subject.Focused = True
                End If

                Me.MessageId = ParseRequestArgument("Message", SessionValidation.ArgumentShape.AlphaNumeric, "")
                If String.IsNullOrEmpty(Me.MessageId) Then Me.MessageId = Messages.MailMessage.GetUniqueMessageID
                Me.Body.Value = GetSignature()
            Else
                ' Every other mode loads the stored message as plain text in compose mode, marking
                ' it read, and fills the form from it.
                Dim oMessage As New Messages.MailMessage
                Dim sBccList As String
                Dim sCcList As String
                Dim sToList As String
                Dim sBody As String
                Dim sSubject As String


                oMessage.Postoffice = Me.AuthenticatedUser.Postoffice
                oMessage.UserName = Me.AuthenticatedUser.Mailbox
                oMessage.Password = Me.AuthenticatedUser.GetPassword()
                oMessage.MessageID = Me.MessageId
                oMessage.RelativeFolderPath = Me.RelativeFolderPath

                oMessage.MarkAsRead = True
                oMessage.FlagStatus = CStr(MailStoreMessageFlag.Read)

                oMessage.HTMLFormattingEnabled = False
                oMessage.ComposeMode = True

                ' If loading fails, the form stays empty apart from its labels.
                If oMessage.GetMessage(True, False, False, True, False, True, True, "") Then
                    If Mode = "Forward" Then
                        ' For Folder "\Inbox" the source is the postoffice root plus \MAILROOT\,
                        ' the mailbox name, \Inbox\ and the old ID. The copy gets a new ID under
                        ' Drafts, and MessageId now names it; PrepareMessage keeps MessageId
                        ' unchanged in Forward mode.
                        Dim sMailboxPath As String = oMessage.GetPostofficeRootPath() & "\MAILROOT\" & Me.AuthenticatedUser.Mailbox
                        Dim sSourcePath As String


                        sSourcePath = sMailboxPath & Me.RelativeFolderPath & "\" & Me.MessageId

                        Me.MessageId = Messages.MailMessage.GetUniqueMessageID
                        Dim sTargetPath As String = sMailboxPath & "\Drafts\" & Me.MessageId

                        oMessage.CopyForwardFile(sSourcePath, sTargetPath, "\Drafts")

                        ' Only forwards load attachments here, so HasAttachments stays False for
                        ' the other modes.
                        dsAttachments = oMessage.GetAttachments(True, False)

                    End If

                    ' The address lists are HTML-decoded before stripping. They feed the reply
                    ' prefix below and the Cc and Bcc fields.
                    sToList = oMessage.StripAddressList(Me.Server.HtmlDecode(oMessage.ToRecipients))
                    sCcList = oMessage.StripAddressList(Me.Server.HtmlDecode(oMessage.CCRecipients))
                    sBccList = oMessage.StripAddressList(Me.Server.HtmlDecode(oMessage.BCCRecipients))

                    ' Drafts keep their body as stored; every other mode prepends the signature
                    ' and a reply header built from sender, recipients and date.
                    If Mode = "ComposeDraft" Then
                        ' Do not modify the original text or subject line
                        sBody = oMessage.Body
                    Else
                        ' Provide a prefix back line, with relevant details
                        sBody = GetSignature() & vbCrLf & oMessage.GetReplyPrefix("TEXT", oMessage.FromRecipients, sToList, sCcList, oMessage.MessageDate) & oMessage.Body
                    End If

                    Me.Body.Value = sBody
                    ' Reply addresses only the Reply-To value. ReplyAll addresses the sender plus
                    ' any Reply-To address and copies the original Cc list. A draft restores its
                    ' own recipient, and Forward leaves To empty.
                    If Mode = "Reply" Then
                        Me.ToRecipients.Value = oMessage.ReplyTo
                    ElseIf Mode = "ReplyAll" Then
                        Me.ToRecipients.Value = oMessage.FromRecipientsEmail
                        If Not String.IsNullOrEmpty(oMessage.ReplyToEmail) Then
                            Me.ToRecipients.Value &= "," & oMessage.ReplyToEmail
                        End If
                    ElseIf Mode = "ComposeDraft" Then
                        Me.ToRecipients.Value = oMessage.Recipient
                    End If

                    If Mode = "ReplyAll" Or Mode = "ComposeDraft" Then
                        Me.CcRecipients.Value = sCcList
                    End If

                    If Mode = "ComposeDraft" Then
                        Me.BccRecipients.Value = sBccList
                    End If

                    sSubject = oMessage.Subject

                    If Mode <> "ComposeDraft" Then
                        ' Outside drafts, one leading RE: or FW: in any case is cut before the new
                        ' prefix is added. For example, forwarding "Fw:Plan" gives "Plan" and then
                        ' "FW: Plan", so prefixes do not stack.
                        If sSubject.StartsWith("RE:", StringComparison.CurrentCultureIgnoreCase) Or sSubject.StartsWith("FW:", StringComparison.CurrentCultureIgnoreCase) Then sSubject = sSubject.Substring(3)

                        If Mode = "Reply" Or Mode = "ReplyAll" Then sSubject = "RE: " & sSubject Else If Mode = "Forward" Then sSubject = "FW: " & sSubject
                    End If

                    ' Double quotes also become &#34;, so a subject like Say "hi" is stored as Say
                    ' &#34;hi&#34;.
                    Me.Subject.Value = PriraTo.TransferEncoding.EncodeXMLString(sSubject).Replace("""", "&#34;")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any failure while reading the first table, e.g. a DataSet with no tables, counts as no
    ''' attachments.
    ''' </summary>
    Function HasAttachments() As Boolean

        Dim bHasAttachments As Boolean = False

        Try
            If Not dsAttachments Is Nothing AndAlso dsAttachments.Tables(0).Rows.Count > 0 Then
                bHasAttachments = True
            Else
                bHasAttachments = False
            End If
        Catch ex As Exception
            bHasAttachments = False
        End Try

        Return bHasAttachments
    End Function

    ''' <summary>
    ''' Attachments are offered only when the mobile options registry value is exactly 1; a missing
    ''' value reads as the default 0.
    ''' </summary>
    Function AllowAttachments() As Boolean
        Dim bAllowAttachments As Boolean = (CylaTia.Administration.RegistryAccess.GetRegistryLong(
            "SOFTWARE\cylatia\cylatia\services\mobile\options", "attachments", 0, "") = 1)
        Return bAllowAttachments
    End Function

    ' Send mail message
    Private Sub SendMessage(Optional ByVal sMessageId As String = "", Optional ByVal sFolder As String = "")
        ' Demo accounts and mailboxes without send rights only get a feedback message; nothing is
        ' saved or sent.
        If Options.IsDemoAccount(Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox) Or Not Options.CanSend(Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox) Then
            Me.Feedback.Message = "Not authorised to send mail."
        Else
            Dim oMessage As Messages.MailMessage
            Dim sToList As String
            Dim sCcList As String
            Dim sBccList As String
            Dim sFromList As String

            ' The posted content is saved before any recipient check, and saved again after the
            ' formatted headers replace the raw ones below.
            oMessage = PrepareMessage(sMessageId, sFolder)
            oMessage.Compose_SaveMessageDetails(True, False, 0)

            ' To and Cc are also passed through FormatAddressHeader; From and Bcc keep the
            ' recipient-header formatting only.
            sFromList = oMessage.FormatRecipientHeader(oMessage.FromRecipients, True, True)
            sToList = FormatAddressHeader(oMessage.FormatRecipientHeader(oMessage.ToRecipients, True, True))
            sCcList = FormatAddressHeader(oMessage.FormatRecipientHeader(oMessage.CCRecipients, True, True))
            sBccList = oMessage.FormatRecipientHeader(oMessage.BCCRecipients, True, True)

            ' Invalid messages can arise if to headers are invalid - for example bcc to a group
            If String.IsNullOrEmpty(sToList) And String.IsNullOrEmpty(sCcList) And Not String.IsNullOrEmpty(sBccList) Then sToList = "undisclosed-recipients"

            ' An all-empty address set and a failed resolution both end in the
            ' unresolved-recipients message.
            If oMessage.ToRecipients Is Nothing Then
                Me.Feedback.Message = "You must enter valid recipients."
            ElseIf Len(sToList & sCcList & sBccList) > 0 And oMessage.ResolveRecipients(True) Then
                ' The recipient cap, 300 by default, applies only when enforcement is set to 1. It
                ' counts the ';'-separated resolved addresses, so 301 resolved recipients are
                ' refused under the default cap.
                Dim iMaxemails As Integer = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp",
                                                     "Maximum Inbound Recipients", 300, "")
                Dim bEnforceInboundLimits As Boolean = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp",
       "Enforce Inbound Recipient Limits", 0, "") = 1
                If bEnforceInboundLimits = True AndAlso modStrings.GetFieldCount(oMessage.ResolvedRecipients, ";") > iMaxemails Then
                    Me.Feedback.Message = "You are not permitted to send a message to this many recipients."
                Else
                    ' The display name and Reply-To come from per-mailbox system options keyed as
                    ' "postoffice/mailbox".
                    oMessage.FromRecipientsAlias = Administration.SystemOption.GetSystemOption(2,
                               Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox, "DisplayName", "", "", Nothing)
                    oMessage.ClientIP = Request.ServerVariables("REMOTE_ADDR")
                    oMessage.SaveToSentItems = True
                    oMessage.ReplyTo = Administration.SystemOption.GetSystemOption(2,
                       oMessage.Postoffice & "/" & oMessage.UserName, "WebMail-ReplyTo", "", "", Nothing)


                    oMessage.FromRecipients = sFromList
                    oMessage.CCRecipients = sCcList
                    oMessage.ToRecipients = sToList
                    oMessage.BCCRecipients = sBccList
                    oMessage.Compose_SaveMessageDetails(True, False, 0)
                    ' A return of 1 means sent. Only then is the draft deleted, when the source
                    ' folder name contains "drafts" in any case, and the user redirected. A failed
                    ' delete is swallowed so that a sent message still redirects.
                    If oMessage.SendMessage(True) = 1 Then
                        Try
                            If (sFolder.ToLower().Contains("drafts")) Then
                                oMessage.DeleteMessage(False, True)
                            End If
                        Catch ex As Exception
                        End Try

                        Response.Redirect("MessageList.aspx")
                    Else
                        Me.Feedback.Message = "Failed to send message."
                    End If
                End If
            Else
                    Me.Feedback.Message = "Failed to resolve recipients: " & oMessage.UnResolvedRecipients
            End If
        End If
    End Sub

    ' Save mail message
    Private Sub SaveMessage()
        ' PrepareMessage gets no ID or folder here, so outside Forward and ComposeDraft modes each
        ' save stores the draft under a fresh unique ID.
        Dim oMessage As Messages.MailMessage

        oMessage = PrepareMessage()
        oMessage.Compose_SaveMessageDetails(True, True, 0)

        Response.Redirect("MessageList.aspx")
    End Sub


    ''' <summary>
    ''' When auto-signature status is 1, returns the signature with HTML tags stripped and two
    ''' leading line breaks, so it sits below the typing area; otherwise returns an empty string.
    ''' </summary>
    Private Function GetSignature() As String
        Dim sSignature As String

        If Me.Mailbox.GetAutoSignatureStatus(Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox) = 1 Then
            sSignature = vbCrLf & vbCrLf & StripTags(Me.Mailbox.GetSignature(Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox), True)
        Else
            sSignature = ""
        End If

        Return sSignature
    End Function

    ''' <summary>
    ''' Builds an unsent message from the posted form fields. An existing draft is loaded first only
    ''' when an ID is given outside Forward and ComposeDraft modes, and the posted body, recipients
    ''' and subject then overwrite it.
    ''' </summary>
    Private Function PrepareMessage(Optional ByVal sMessageId As String = "", Optional ByVal sFolder As String = "") As Messages.MailMessage
        Dim oMsg As New Messages.MailMessage

        oMsg.HTMLFormattingEnabled = False
        oMsg.ComposeMode = True
        oMsg.Postoffice = Me.AuthenticatedUser.Postoffice
        oMsg.UserName = Me.AuthenticatedUser.Mailbox

        If Mode = "Forward" Or Mode = "ComposeDraft" Then
            ' Messageid is unchanged as message already copied to drafts folder

            oMsg.MessageID = MessageId
        Else
            If String.IsNullOrEmpty(sMessageId) Then
                oMsg.MessageID = Messages.MailMessage.GetUniqueMessageID
            Else
                ' If there is an existing draft file
                oMsg.MessageID = MessageId
                oMsg.RelativeFolderPath = sFolder
                ' The load result is ignored, so a missing draft still yields a message built from
                ' the form.
                Call oMsg.GetMessage(True, False, False, True, False, True, True, "")
            End If
        End If


        oMsg.Body = ParseRequestArgument("Body", SessionValidation.ArgumentShape.MultiLine, "")
        ' From is always the user's default sender in angle brackets, whatever a loaded draft
        ' held.
        oMsg.FromRecipients = "<" & DefaultSender & ">"
        oMsg.ToRecipients = ParseRequestArgument("ToRecipients", SessionValidation.ArgumentShape.AlphaNumeric, "")
        oMsg.CCRecipients = ParseRequestArgument("CcRecipients", SessionValidation.ArgumentShape.AlphaNumeric, "")
        oMsg.BCCRecipients = ParseRequestArgument("BccRecipients", SessionValidation.ArgumentShape.AlphaNumeric, "")
        oMsg.Subject = ParseRequestArgument("Subject", SessionValidation.ArgumentShape.AlphaNumeric, "")
        ' Flags are reset, and the timezone offset and charset are taken from the current user on
        ' every save or send.
        oMsg.FlagStatus = CStr(MailStoreMessageFlag.None)
        oMsg.TimezoneOffset = CStr(Me.UserUtcOffset)
        oMsg.CharSet = Me.Mailbox.GetCharset()

        Return oMsg
    End Function

End Class
