Imports CylaTia.Messages

Public Class Attachments
    Inherits Web.MobilePage

    ''' <summary>
    ''' Empty when the "Message" argument is absent.
    ''' </summary>
    Public ReadOnly Property MessageId() As String
        Get
            Return ParseRequestArgument("Message", SessionValidation.ArgumentShape.Any, "")
        End Get
    End Property

    Public ReadOnly Property RelativeFolderPath() As String
        Get
            Return ParseRequestArgument("Folder", SessionValidation.ArgumentShape.Any, "")
        End Get
    End Property

    Public ReadOnly Property LicensedForAttachments() As Boolean
        Get
            Dim ME_License As New Administration.Licensing

            ' The license counts as granted only when the lookup returns exactly 1.
            Return (Administration.Licensing.GrantedLicense(10101) = 1)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim BindList As Boolean = False

        ' Attachments are read only when the license is granted and a message id is present.
        If (LicensedForAttachments AndAlso (MessageId IsNot Nothing)) Then
            'get attachment info
            Dim ds As DataSet
            Dim msg As New MailMessage()

            msg.Postoffice = AuthenticatedUser.Postoffice
            msg.UserName = AuthenticatedUser.Mailbox
            msg.Password = AuthenticatedUser.GetPassword()
            msg.MessageID = MessageId
            msg.RelativeFolderPath = RelativeFolderPath

            ds = msg.GetAttachments(True, False)
            ' A null DataSet or an empty first table falls through to the empty binding below.
            If ((Not ds Is Nothing) AndAlso (ds.Tables(0).Rows.Count > 0)) Then
                AttachmentsListView.DataSource = ds
                AttachmentsListView.DataBind()
                BindList = True
            End If
        End If
        ' Binding an empty list keeps the list view data-bound with no rows.
        If Not (BindList) Then
            Dim Instance As New List(Of Integer)
            AttachmentsListView.DataSource = Instance
            AttachmentsListView.DataBind()
        End If
    End Sub
End Class
