' Sends one message attachment to the browser as a download. The read-only properties take
' Message, Folder, Seq and Attachment from the request through ParseRequestArgument; only Folder
' is checked as a folder path. Page_Load copies these values, together with the user's post office
' and mailbox, onto an attachment object. It then sets the download headers and has the attachment
' write its bytes into the response, which is then ended. If the license check does not pass, a
' plain text refusal is written instead.
Imports System.Web

Public Class GetAttachment
    Inherits Web.MobilePage

    Public ReadOnly Property MessageId As String
        Get
            Return ParseRequestArgument("Message", SessionValidation.ArgumentShape.None, "")
        End Get

    End Property
    Public ReadOnly Property RelativeFolderPath As String
        Get
            Return ParseRequestArgument("Folder", SessionValidation.ArgumentShape.FolderPath, "")
        End Get
    End Property

    Public ReadOnly Property SequenceId As String
        Get
            Return ParseRequestArgument("Seq", SessionValidation.ArgumentShape.None, "")
        End Get
    End Property

    Public ReadOnly Property AttachmentName As String
        Get
            Return ParseRequestArgument("Attachment", SessionValidation.ArgumentShape.None, "")
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oAttachment As New Messages.Message.Attachment
        Dim oLicensing As New Administration.Licensing


        ' Attachments are served only when GrantedLicense returns exactly 1 for the code passed
        ' here; any other result gets the text refusal.
        If Administration.Licensing.GrantedLicense(10101) = 1 Then
            oAttachment.Postoffice = Me.AuthenticatedUser.Postoffice
            oAttachment.UserName = Me.AuthenticatedUser.Mailbox
            oAttachment.MessageID = MessageId
            oAttachment.SequenceID = SequenceId
            oAttachment.RelativeFolderPath = RelativeFolderPath
            oAttachment.AttachmentFileName = AttachmentName

            ' The headers are set before GetAttachment writes the body so they go out with it.
            Me.Response.ContentType = "application/binary"
            ' IndexOf returns 0 only when the browser name starts with "IE"; "Firefox" gives -1
            ' and takes this branch. Here "my file.pdf" is URL-encoded to "my+file.pdf" and then
            ' becomes "my%20file.pdf".
            If Me.Request.Browser.Browser.IndexOf("IE", StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                'litmus test found that if FF and IE had same behaviour,
                'IE would not show the file name, use .Net encoding which % encodes space, so replace with %20
                'litmus test did show FF correctly decoded %20 back to space
                Me.Response.AddHeader("Content-Disposition", "attachment; filename=" & ChrW(34) & Me.Server.UrlEncode(oAttachment.AttachmentFileName).Replace("+", "%20") & ChrW(34))
            Else
                'litmus test found that IE did not like %20 encoding.
                Me.Response.AddHeader("Content-Disposition", "attachment; filename=" & ChrW(34) & AttachmentName & ChrW(34))

            End If
            oAttachment.GetAttachment(Me.Page.Response, Nothing, Nothing)

            ' Ending the response stops the page lifecycle, so no page markup is appended after
            ' the attachment bytes.
            Me.Response.End()
        Else
            Me.Response.Write("The license for this software prevents access to attachments")
            Me.Response.End()
        End If
    End Sub

End Class
