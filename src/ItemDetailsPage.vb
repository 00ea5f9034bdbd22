' Base page for viewing, adding, editing and deleting one item in a mailbox store folder.
' Subclasses supply the folder name, item class and list page, plus the Populate,
' PopulateFromPostBack, ValidateDetails and SetItemProperties steps. Page_Load chooses among these
' steps: a POST that passes form validation either saves or refills the form, Op=Del deletes, and
' any other request populates. Save and Delete work through the lazily opened Item, close the
' folder, notify the mailbox's connected clients and redirect to the list page. Nothing runs when
' Item comes back Nothing.
Imports System.IO
Imports System.Web
Imports CylaTia.Clients
Imports CylaTia.Clients.WebMail

Public MustInherit Class ItemDetailsPage
    Inherits Web.MobilePage


    Protected MustOverride ReadOnly Property FolderName As String
    Protected MustOverride ReadOnly Property ItemClass As Long

    Protected MustOverride ReadOnly Property ListPage As String

    Private _Id As String

    Public Property ItemId As String
        Get
            ' Only a non-empty parsed Id is cached, so an empty result is parsed again on the next
            ' read. Assigning ItemId replaces the request value for the rest of the request.
            If String.IsNullOrEmpty(_Id) Then _Id = ParseArgument(Request("Id"), SessionValidation.ArgumentShape.Identifier)
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property


    Public ReadOnly Property CreationMode As Boolean
        Get
            ' A request with Op=Add, or with no usable Id, counts as creation, so Item and Save
            ' treat it as a new item.
            Return Request("Op") = "Add" Or String.IsNullOrEmpty(Me.ItemId)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Item is Nothing when the folder cannot be opened or an existing item cannot be selected,
        ' and the page then renders without loading or changing anything.
        If Not Me.Item Is Nothing Then
            If Me.Request.HttpMethod = "POST" Then
                ' The posted form is checked against the session's ME_SID and ME_VALIDATIONTOKEN
                ' values; a failed check skips saving silently.
                If Not WebRequest.FormValidationFailed(Request, Me.Session("ME_SID"), Me.Session("ME_VALIDATIONTOKEN")) Then
                    If Me.ValidateDetails Then
                        Me.Save()
                    Else
                        ' When the details are invalid, the subclass refills its controls from the
                        ' posted values so the user's input is kept.
                        Me.PopulateFromPostBack()
                    End If
                End If
            ElseIf Request("Op") = "Del" Then
                ' A delete request must pass the same form validation as a save before the item is
                ' removed.
                If Not WebRequest.FormValidationFailed(Request, Me.Session("ME_SID"), Me.Session("ME_VALIDATIONTOKEN")) Then
                    Me.Delete()
                End If
            Else
                Me.Populate()
            End If

        End If
    End Sub


    Private Sub Save()
        ' A new item gets its UID before any property is written, so ME_ITEM_ID below matches the
        ' item's key. CreationMode is read first, as setting ItemId turns it off without Op=Add.
        Dim bCreationMode As Boolean = Me.CreationMode
        If bCreationMode Then
            Me.ItemId = Me.Item.GenerateUID
            Me.Item.CreateItem(Me.ItemId)
        End If

        Me.Item.SetProperty(Me.ItemId, "ME_ITEM_ID", Me.ItemId, -1)

        SetItemProperties()

        Me.Item.Save(1)
        Me.Item.CloseFolder()

        'Send notification
        Dim oNotifier As Connections.Notify
        ' A new item is announced as "ADD" and an edited one as "MOD". The header carries the
        ' folder name and the item ID, and it is sent to every WEBMAIL client of this mailbox
        ' together with its length.
        Dim sAction As String = IIf(bCreationMode, "ADD", "MOD")
        oNotifier = New Connections.Notify
        Dim sRes As String = oNotifier.BuildGenericResponseHeader(sAction, "MSG", Me.AuthenticatedUser.Postoffice, _
                                                          Me.AuthenticatedUser.Mailbox, Me.FolderName, _
                                                          "", oNotifier.FormatDelimitedMessageList(Me.ItemId, ","))
        oNotifier.SendToAllClients(Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox, Me.FolderName, _
                                             "WEBMAIL", _
                                             sRes, sRes.Length)

        ' Redirect ends the request here, so the detail page itself is not rendered after a save.
        Me.Response.Redirect(Me.ListPage)
    End Sub

    ''' <summary>
    ''' Removes the item, commits and closes the folder, then announces "DEL" for its ID in the same
    ''' way Save announces changes, before returning to the list.
    ''' </summary>
    Private Sub Delete()

        Me.Item.DeleteItem(Me.ItemId)
        Me.Item.Save(1)
        Me.Item.CloseFolder()

        'Send notification
        Dim oNotifier As Connections.Notify
        Dim sAction As String = "DEL"
        oNotifier = New Connections.Notify
        Dim sRes As String = oNotifier.BuildGenericResponseHeader(sAction, "MSG", Me.AuthenticatedUser.Postoffice, _
                                                          Me.AuthenticatedUser.Mailbox, Me.FolderName, _
                                                          "", oNotifier.FormatDelimitedMessageList(Me.ItemId, ","))
        oNotifier.SendToAllClients(Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox, Me.FolderName, _
                                             "WEBMAIL", _
                                             sRes, sRes.Length)

        Me.Response.Redirect(Me.ListPage)
    End Sub

    Protected MustOverride Sub Populate()

    Protected MustOverride Sub PopulateFromPostBack()


    Protected MustOverride Function ValidateDetails() As Boolean


    Protected MustOverride Sub SetItemProperties()

    Private _Item As StoreItem
    Public ReadOnly Property Item As StoreItem
        Get
            If _Item Is Nothing Then
                If Me.CreationMode Then
                    Dim oInfo As New DirectoryInfo(String.Format("{0}\MAILROOT\{1}\{2}", Common.GetPostofficeRoot(Me.AuthenticatedUser.Postoffice), Me.AuthenticatedUser.Mailbox, Me.FolderName))
                    If Not oInfo.Exists Then oInfo.Create()
                End If

                _Item = New StoreItem
                _Item.Postoffice = Me.AuthenticatedUser.Postoffice
                _Item.Mailbox = Me.AuthenticatedUser.Mailbox
                _Item.Folder = Me.FolderName
                _Item.MessageClass = Me.ItemClass
                If _Item.OpenFolder(1) = 0 Then
                    _Item = Nothing
                Else
                    ' In edit mode the item must be selected here so later reads, writes and
                    ' deletes act on ItemId.
                    If Not Me.CreationMode AndAlso _Item.SelectItem(Me.ItemId) = 0 Then _Item = Nothing
                End If
            End If

            Return _Item
        End Get
    End Property
End Class
