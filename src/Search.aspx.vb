Imports CylaTia.Clients.Web
Imports CylaTia.MailboxSearching
Imports System.Web.UI

Public Class MobileSearchPage
    Inherits CylaTia.Clients.Web.MobilePage

#Region " UI Handlers "

    ''' <summary>
    ''' A missing index hides the search panel and explains why; an outdated index keeps the search
    ''' and adds a warning.
    ''' </summary>
    Protected Sub PageControlLoadHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Update navigation tags
        SearchPage.Title = GetText("[ME_TXT-Search]", True)

        ' Only display the search facility if the mailbox has been indexed
        SearchPanel.Visible = SearchIndexExists

        ' Display index status messages
        IndexUpdateRequiredMessagePanel.Visible = Not SearchIndexExists OrElse SearchIndexUpdateRequired

        ' Populate the index status messages
        Dim IndexStatusMessage As String = String.Empty

        If Not SearchIndexExists Then

            ' Display appropriate message
            IndexStatusMessage = "Unable to search, because your mailbox has not yet been indexed."
        ElseIf SearchIndexUpdateRequired Then
            IndexStatusMessage = "Warning: Recent items may not be found."
        End If

        ' The literal is added even when the text is empty, which happens when the index exists
        ' and is current and the panel is hidden.
        IndexUpdateRequiredMessagePanel.Controls.Add(New System.Web.UI.LiteralControl(IndexStatusMessage))

        ' Populate the search text box
        SearchText.Value = ParseRequestArgument("SearchText", Session_KeyStringSingleLine, "")
        SearchText.Label = GetText("[ME_TXT-Search]", True)

        ' The placeholder is the localized search label with "..." appended.
        SearchText.Placeholder = GetText("[ME_TXT-Search]", True) + "..."

    End Sub

#End Region

#Region " Data Helpers "

    ''' <summary>
    ''' Nullable, so Nothing means the index has not yet been queried; the answer is then kept for
    ''' the rest of this page instance.
    ''' </summary>
    Dim _SearchIndexExists As Boolean?

    Public ReadOnly Property SearchIndexExists As Boolean
        Get
            If Not _SearchIndexExists.HasValue
                ' Runs at most once per page instance, although the Load handler reads the
                ' property several times.
                _SearchIndexExists = MailboxSearch.MailboxIsIndexedForSearching(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox)
            End If

            Return _SearchIndexExists
        End Get
    End Property


    Dim _SearchIndexUpdateRequired As Boolean?

    Public ReadOnly Property SearchIndexUpdateRequired As Boolean
        Get
            If Not _SearchIndexUpdateRequired.HasValue Then
                _SearchIndexUpdateRequired = MailboxSearch.IndexUpdateRequired(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox)
            End If

            Return _SearchIndexUpdateRequired
        End Get
    End Property


    ''' <summary>
    ''' Matches the folder path exactly and case-sensitively, so "\Contacts\Work" or "\contacts" is
    ''' reported as "message".
    ''' </summary>
    Public Function GetItemType(ByVal Item As MailboxItemId) As String
        Dim ItemType = String.Empty

        Select Case Item.FolderPath
            Case "\Contacts"
                ItemType = "contact"

            Case "\Calendar"
                ItemType = "appointment"

            Case "\Tasks"
                ItemType = "task"

            Case "\Notes"
                ItemType = "note"

            Case Else
                ItemType = "message"
        End Select

        Return ItemType
    End Function

    ''' <summary>
    ''' The TS tick value makes each link unique; Notes get no link, and only the message link
    ''' URL-encodes its folder.
    ''' </summary>
    Public Function GetItemDetailsUrl(ByVal Item As MailboxItemId) As String
        Dim ItemDetailsUrl = String.Empty

        Select Case Item.FolderPath
            Case "\Contacts"
                ItemDetailsUrl = String.Format("ContactDetails.aspx?Id={0}&TS={1}", Item.ItemId, Now.Ticks)

            Case "\Calendar"
                ItemDetailsUrl = String.Format("AppointmentDetails.aspx?Id={0}&TS={1}", Item.ItemId, Now.Ticks)

            Case "\Tasks"
                ItemDetailsUrl = String.Format("TaskDetails.aspx?Id={0}&TS={1}", Item.ItemId, Now.Ticks)

            Case "\Notes"
                ItemDetailsUrl = String.Empty

            Case Else
                ItemDetailsUrl = String.Format("ReadMessage.aspx?Folder={0}&Message={1}&TS={2}", Server.UrlEncode(Item.FolderPath), Item.ItemId, Now.Ticks)
        End Select

        Return ItemDetailsUrl
    End Function

#End Region

End Class
