' Serves one piece of message content found by Content-ID or Content-Location. ID, FLD, CID, CLOC
' and Seq are read from the request and passed, with the user's post office and mailbox, to the
' attachment object's GetContent, which writes to the response. Unlike the attachment download,
' this page has no license check, sets no headers itself and does not end the response.
Imports System.Web

Public Class GetContent
    Inherits Web.MobilePage


    Public ReadOnly Property RelativeFolderPath As String
        Get
            Return ParseRequestArgument("FLD", SessionValidation.ArgumentShape.FolderPath, "")
        End Get
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oAttachment As New Messages.Message.Attachment
        oAttachment.Postoffice = Me.AuthenticatedUser.Postoffice
        oAttachment.UserName = Me.AuthenticatedUser.Mailbox
        ' Only the message ID is checked as an identifier and the folder as a path; CID, CLOC and
        ' Seq are passed with no shape check.
        oAttachment.MessageID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.Identifier, "")
        oAttachment.RelativeFolderPath = RelativeFolderPath
        oAttachment.ContentID = ParseRequestArgument("CID", SessionValidation.ArgumentShape.None, "")
        oAttachment.ContentLocation = ParseRequestArgument("CLOC", SessionValidation.ArgumentShape.None, "")
        oAttachment.SequenceID = ParseRequestArgument("Seq", SessionValidation.ArgumentShape.None, "")
        oAttachment.GetContent(Me.Page.Response)

    End Sub

End Class
