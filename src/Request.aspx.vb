' Handles an XML command request for the signed-in user's mailbox. The Cmd argument picks an
' action, which runs on a WebRequest object that is bound to the current context and to the user's
' post office and mailbox. A missing post office or mailbox, or an unknown command, gets a Failure
' status reply. SET-CONTACT with the PHOTO option opens the contact folder and selects the item by
' ID. It then stores an uploaded or posted image in the contact's photo property, saves, and
' reports Success or Failure.
Option Explicit On
Imports CylaTia.Clients.Web
Imports PriraTo.WebHelper
Imports CylaTia.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class Request
    Inherits MobilePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When Cmd is empty, this handler writes nothing, because every branch below sits inside
        ' this check.
        Dim RequestArg As String = Me.ParseRequestArgument("Cmd", SessionValidation.ArgumentShape.CmdField, "")
        If Not String.IsNullOrEmpty(RequestArg) Then
            Dim WebService As New WebRequest(Context)
            WebService.ConfigureContext(Context, False)

            ' The post office and the mailbox must both be non-empty; otherwise the Else branch
            ' replies Failure and echoes the command name.
            If Not String.IsNullOrEmpty(Me.AuthenticatedUser.Postoffice) AndAlso Not String.IsNullOrEmpty(Me.AuthenticatedUser.Mailbox) Then
                WebService.gPostoffice = Me.AuthenticatedUser.Postoffice
                WebService.gUserName = Me.AuthenticatedUser.Mailbox

                WebService.SelectedUser.Mailbox = WebService.gUserName
                WebService.SelectedUser.Postoffice = WebService.gPostoffice
                ' The XML content type is set only after the mailbox check passes.
                Me.Response.ContentType = "text/xml"
                ' Folder is read twice: once without a shape to test that it is present, then with
                ' the file-field shape for the stored value. Forward slashes become backslashes,
                ' so "Inbox/Sub" becomes "Inbox\Sub".
                If WebService.GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.None) <> "" Then
                    WebService.RelativeFolderPath = Replace(CStr(WebService.GetWebVar("Folder", "", SessionValidation.ArgumentShape.FileField)), "/", "\")
                End If
                ' Any path with two dots in a row is reset to empty, for example "a\..\b" and also
                ' "a..b".
                If WebService.RelativeFolderPath.Contains("..") Then
                    WebService.RelativeFolderPath = ""
                End If
                Select Case RequestArg
                    ' CHECK-NEW-MAIL and DELETE-MESSAGE do not call Response.End here, unlike the
                    ' other commands.
                    Case "CHECK-NEW-MAIL"
                        WebService.CheckNewMail(WebService.gPostoffice, WebService.gUserName, Me.Session)
                    Case "DELETE-MESSAGE"
                        WebService.DeleteMessage()
                    Case "GET-CONTACT"
                        ' This call reads ID, Folder and URI straight from the request instead of
                        ' using RelativeFolderPath.
                        WebService.GetContact("GET-CONTACT", Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox, Me.ParseRequestArgument("ID", SessionValidation.ArgumentShape.MsgField, ""), Me.ParseRequestArgument("Folder", SessionValidation.ArgumentShape.FileField, ""), Me.ParseRequestArgument("URI", SessionValidation.ArgumentShape.URIField, ""), Me.Session)
                        Me.Response.End()
                    Case "SET-CONTACT"
                        ' Result changes to Failure only when an exception is caught. An unknown
                        ' Options value, an empty ID, a folder that fails to open or an item that
                        ' is not found all still reply Success.
                        Dim Result As WebRequest.RequestResult = WebRequest.RequestResult.Success

                        Dim ContactId As String
                        Dim RequestOptions As String

                        RequestOptions = Me.ParseRequestArgument("Options", SessionValidation.ArgumentShape.None, "")
                        If Not String.IsNullOrEmpty(RequestOptions) Then
                            ' Options is compared after upper-casing, so matching ignores case;
                            ' PHOTO is the only option handled.
                            Select Case RequestOptions.ToUpper
                                Case "PHOTO"
                                    ContactId = Me.ParseRequestArgument("ID", SessionValidation.ArgumentShape.MsgField, "")
                                    If Not String.IsNullOrEmpty(ContactId) Then
                                        Dim Contact As New StoreItem
                                        Contact.Postoffice = Me.AuthenticatedUser.Postoffice
                                        Contact.Mailbox = Me.AuthenticatedUser.Mailbox
                                        Contact.Folder = Me.ParseRequestArgument("Folder", SessionValidation.ArgumentShape.FileField, "")
                                        If String.IsNullOrEmpty(Contact.Folder) Then
                                            Contact.Folder = "\Contacts"
                                        End If
                                        Contact.MessageClass = 1
                                        Dim ItemResult As Integer = 0
                                        ' Work goes on only when OpenFolder returns non-zero, and
                                        ' the photo is written only when SelectItem returns 1.
                                        ItemResult = Contact.OpenFolder(1)
                                        If ItemResult <> 0 Then
                                            Try
                                                ItemResult = Contact.SelectItem(ContactId)
                                            Catch ex As Exception
                                                ' If SelectItem throws, ContactId becomes "0" and no
                                                ' photo is written: the reply is Failure.
                                                ContactId = "0"
                                                ItemResult = 0
                                                Result = WebRequest.RequestResult.Failure
                                            End Try
                                            If ItemResult = 1 Then
                                                ' An uploaded file takes precedence and only the
                                                ' first one is used; imageData is read only when no
                                                ' file was posted.
                                                If Me.Request.Files.Count > 0 Then
                                                    Try
                                                        Using br As New System.IO.BinaryReader(Me.Request.Files(0).InputStream)
                                                            Dim intFileSize As Int64 = Me.Request.Files(0).ContentLength
                                                            ' The whole upload is read into memory and
                                                            ' Base64-encoded with a line break every 76
                                                            ' characters.
                                                            Dim strImage As String = Convert.ToBase64String(br.ReadBytes(intFileSize), Base64FormattingOptions.InsertLineBreaks)
                                                            ' Each line is indented by one space and the value
                                                            ' is framed by CRLFs. A 100-byte image gives 136
                                                            ' characters, which become CRLF, space, 76 chars,
                                                            ' CRLF, space, 60 chars, CRLF.
                                                            strImage = String.Concat(vbCrLf, " ", Replace(strImage, vbCrLf, vbCrLf & " "), vbCrLf)

                                                            Contact.SetProperty(ContactId, "PR_ATTACHMENT_CONTACTPHOTO", strImage, -1)
                                                        End Using
                                                    Catch ex As Exception
                                                        Result = WebRequest.RequestResult.Failure
                                                    End Try
                                                    ' Save runs after the Try whether or not the read
                                                    ' and write succeeded.
                                                    Contact.Save(1)
                                                Else
                                                    ' The posted value must split at commas into exactly
                                                    ' two parts, as in "header,payload". The part after
                                                    ' the comma is stored without the line folding used
                                                    ' for uploads. Any other shape, including empty,
                                                    ' writes no photo but still saves.
                                                    Dim imageData As String = Me.ParseRequestArgument("imageData", SessionValidation.ArgumentShape.None, "")
                                                    Dim imageDataParts() As String = imageData.Split(",")
                                                    If imageDataParts.Length() = 2 Then
                                                        Dim strImage As String = imageDataParts(1)
                                                        Contact.SetProperty(ContactId, "PR_ATTACHMENT_CONTACTPHOTO", strImage, -1)
                                                    End If
                                                    Contact.Save(1)
                                                End If
                                            End If
                                            Contact.CloseFolder()
                                        End If
                                    End If
                            End Select
                        End If

                        WebRequest.WriteStatusResponse(Me.Response, Result, RequestArg, "")
                        Me.Response.End()
                    Case Else
                        WebRequest.WriteStatusResponse(Me.Response, WebRequest.RequestResult.Failure, RequestArg, "")
                        Me.Response.End()
                End Select
            Else
                WebRequest.WriteStatusResponse(Me.Response, WebRequest.RequestResult.Failure, RequestArg, "")
                Me.Response.End()
            End If
        End If

    End Sub

End Class
