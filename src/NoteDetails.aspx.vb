' Backs the note details page, showing one note from the /Notes folder for viewing or editing, or
' a new note in creation mode. It uses Item, ItemId and CreationMode from ItemDetailsPage and
' overrides its Populate, PopulateFromPostBack, ValidateDetails and SetItemProperties hooks.
' Subject and body are fetched lazily and kept in fields, so the first read in a request fixes
' their value. Setting either property also writes it onto Item. Setting the body additionally
' stamps the current UTC time as the message and received dates.
Imports CylaTia.Administration
Imports CylaTia.Messages
Imports System.Globalization
Imports CylaTia.Clients.Web
Imports System.Web

Public Class NoteDetails
    Inherits ItemDetailsPage

    Protected WithEvents NoteDetailsDocument As Global.CylaTia.Clients.WebMail.Mobile.Document

    Protected WithEvents NoteDetailsPage As Global.CylaTia.Clients.WebMail.Mobile.Page

    Protected WithEvents Description As Global.CylaTia.Clients.WebMail.Mobile.TextBox

    Private _NotePropertiesLoaded As Boolean = False
    Private _NoteProperties As NoteItems.NoteItemProps

    Private _NoteSubject As String
    Private _NoteBody As String

    Protected Sub PageLoadHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Reading NoteSubject here triggers its lazy load, so the titles show the stored subject,
        ' or "New Note" in creation mode.
        NoteDetailsDocument.Title = MailMessages.WebPrep_Subject(NoteSubject)

        NoteDetailsPage.Title = MailMessages.WebPrep_Subject(NoteSubject)

        Description.Label = Me.GetText("[ME_TXT-Notes]", True)

    End Sub

    ''' <summary>
    ''' The flag ensures the properties are loaded at most once per page instance.
    ''' </summary>
    Private ReadOnly Property NoteProperties() As NoteItems.NoteItemProps
        Get
            If Not _NotePropertiesLoaded Then
                _NoteProperties = New NoteItems.NoteItemProps

                Dim NoteItems As New CylaTia.Administration.NoteItems
                'Populates the NoteItemProps data structure with it's contents
                _NoteProperties.ID = ItemId
                NoteItems.GetNoteItemProps(_NoteProperties, Item)

                _NotePropertiesLoaded = True
            End If

            Return _NoteProperties
        End Get
    End Property

    Public Property NoteSubject() As String
        Get
            ' An empty cached subject is fetched again on each read, so a note whose stored
            ' subject is empty is looked up every time.
            If String.IsNullOrEmpty(_NoteSubject) Then
                If Me.CreationMode Then
                    _NoteSubject = "New Note"
                Else
                    If Not Item Is Nothing Then
                        ' When Item is Nothing outside creation mode, the subject stays empty.
                        _NoteSubject = MessageList.WebPrep_Subject(Item.GetProperty(ItemId, "PR_SUBJECT"))
                    End If
                End If
            End If

            Return _NoteSubject
        End Get
        Set(ByVal value As String)
            _NoteSubject = value
            If Not Item Is Nothing Then
                ' The subject is MIME-header encoded as UTF-8 before it is stored on Item.
                Item.SetProperty(ItemId, "PR_SUBJECT", PriraTo.TransferEncoding.EncodeMIMEHeader(value, "UTF-8", False, False), -1)
            End If
        End Set
    End Property

    Public Property NoteBody() As String
        Get
            If String.IsNullOrEmpty(_NoteBody) Then
                If Me.CreationMode Then
                    _NoteBody = "New Note"
                Else
                    'get note body
                    If Not Item Is Nothing Then
                        ' The body is read through a separate MailMessage bound to the user's
                        ' /Notes folder and the note's ID.
                        Dim Message As New MailMessage
                        Message.Postoffice = AuthenticatedUser.Postoffice
                        Message.UserName = AuthenticatedUser.Mailbox
                        Message.RelativeFolderPath = "/Notes"
                        Message.MessageID = ItemId
                        Message.MarkAsRead = 0
                        ' A failed fetch leaves an empty body, which the next read will try to
                        ' fetch again.
                        If Message.GetMessage(True, True, False, False, True, False, True, "") Then
                            _NoteBody = Message.Body
                        Else
                            _NoteBody = ""
                        End If

                    End If
                End If
            End If

            Return _NoteBody
        End Get
        Set(ByVal value As String)
            _NoteBody = value
            If Not Item Is Nothing Then
                Item.SetProperty(ItemId, "PR_BODY", value, 16)
                ' The "o" format yields yyyy-MM-ddTHH:mm:ss.fffffffZ. Splitting on "." keeps only
                ' the part before the fractional seconds, dropping the fraction and the trailing
                ' Z.
                Dim GMT As String = System.DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
                GMT = (GMT.Split(New Char() {"."c}))(0)
                Item.SetProperty(ItemId, "PR_ME_MESSAGEDATE", GMT, -1)
                Item.SetProperty(ItemId, "PR_ME_RECEIVED", GMT, -1)

            End If
        End Set
    End Property

    Protected Overrides ReadOnly Property FolderName() As String
        Get
            Return "/Notes"
        End Get
    End Property

    Protected Overrides ReadOnly Property ItemClass() As Long
        Get
            Return 23
        End Get
    End Property

    Protected Overrides ReadOnly Property ListPage() As String
        Get
            Return "NoteList.aspx"
        End Get
    End Property

    Protected Overrides Sub Populate()
        ' Reading NoteBody may fetch the message. Focus is set only for a new note.
        Description.Value = MailMessages.WebPrep_Body(NoteBody)
        Description.Focused = Me.CreationMode
    End Sub

    'Repopulate from Post Data
    Protected Overrides Sub PopulateFromPostBack()

        ' On postback the posted text is shown again instead of reloading from the store, so
        ' unsaved edits stay in the box.
        Description.Value = ParseRequestArgument("Description", SessionValidation.ArgumentShape.EnumPrintableString, "")
    End Sub

    'Validates Data On Form
    Protected Overrides Function ValidateDetails() As Boolean
        ' Every submission passes validation.
        Return True
    End Function


    Protected Overrides Sub SetItemProperties()
        ' Subject and body both come from the single Description field, so the stored subject is
        ' the note's full text. Each setter also writes its value to Item.
        NoteSubject = ParseRequestArgument("Description", SessionValidation.ArgumentShape.EnumPrintableString, "")
        NoteBody = ParseRequestArgument("Description", SessionValidation.ArgumentShape.EnumPrintableString, "")
    End Sub
End Class
