' Builds the message list for one mailbox folder as MessageData objects, using a MessageListCache
' so that rows are not listed from the store again when that can be avoided. GetMessages sets up a
' MailMessages object from the authenticated user with a fixed page size, sort order and UTC
' offset. It then hands that object to ListMessagesCache. ListMessagesCache uses the index mode,
' the cache's owner and folder, HasSearchChanged and the index timestamp to decide whether to
' reuse the cached DataView or list again. The resulting view is sorted and copied row by row,
' with a fallback value for each column that is missing or malformed.
Imports CylaTia.Clients.Web
Imports CylaTia.Messages
Imports System.Collections.Generic
Imports CylaTia.Administration
Imports CylaTia.Clients.WebMail.Mobile.MessageList

Public Class MessagesDataSource

    ''' <summary>
    ''' Returns an empty list when no view is produced. A row whose MessageId cannot be read is
    ''' skipped entirely, because the outer Try swallows the exception.
    ''' </summary>
    Public Function GetMessages(ByVal AuthenticatedUser As User, ByVal FolderRelativePath As String, ByVal UserUtcOffset As Integer, ByVal Cache As MessageListCache) As ICollection
        Dim NewMailbox As New MailMessages
        NewMailbox.Postoffice = AuthenticatedUser.Postoffice
        NewMailbox.UserName = AuthenticatedUser.Mailbox

        NewMailbox.RelativeFolderPath = FolderRelativePath
        NewMailbox.Password = AuthenticatedUser.GetPassword()

        'We initialise using defaults
        NewMailbox.RecordsPerPage = 10
        NewMailbox.TimezoneOffset = CStr(UserUtcOffset)
        NewMailbox.SortOrder = "Received Desc"

        Dim ItemData As System.Data.DataView = Nothing

        ' ItemData is filled by reference and the returned flag is ignored. The search arguments
        ' keep their defaults (-1 and empty), so this path always lists unfiltered.
        ListMessagesCache(Cache, AuthenticatedUser, NewMailbox, ItemData, NewMailbox.SortOrder)


        Dim lst As New List(Of MessageData)

        If Not ItemData Is Nothing Then
            ' The sort is applied again even when the view came from the cache, so a reused view
            ' comes back in received-descending order.
            ItemData.Sort = NewMailbox.SortOrder

            For Each Row As System.Data.DataRowView In ItemData
                Dim Msg As New MessageData
                Try
                    Msg.Id = Row.Item("MessageId")


                    Try
                        ' A missing column or a value that cannot be compared throws, and the
                        ' message is then treated as unread.
                        Msg.Read = (Row.Item("Read Status") = "1")
                    Catch ex As Exception
                        Msg.Read = False
                    End Try

                    Try
                        Dim flags As String = Row.Item("Flags Status")
                        If Not String.IsNullOrEmpty(flags) Then
                            Msg.Flagged = (flags.IndexOf("\FLAGGED", StringComparison.OrdinalIgnoreCase) >= 0)
                            ' \SEEN can only turn an unread status into read. For example, Read
                            ' Status "0" with flags "\Seen \Flagged" gives Read and Flagged both
                            ' true.
                            If Not Msg.Read Then
                                Msg.Read = (flags.IndexOf("\SEEN", StringComparison.OrdinalIgnoreCase) >= 0)
                            End If
                        Else
                            Msg.Flagged = False
                        End If
                    Catch ex As Exception
                        Msg.Flagged = False
                    End Try

                    Try
                        Msg.Subject = Row.Item("Subject")
                    Catch ex As Exception
                        Msg.Subject = ""
                    End Try

                    Try
                        Msg.ReceivedDate = Row.Item("RECEIVED")
                    Catch ex As Exception
                        Msg.ReceivedDate = ""
                    End Try

                    Try
                        Msg.Sender = Row.Item("From")
                    Catch ex As Exception
                        Msg.Sender = ""
                    End Try

                    Try
                        Msg.Size = Row.Item("Size")
                    Catch ex As Exception
                        Msg.Size = 0
                    End Try

                    Try
                        ' Any value other than "0" counts as having attachments, for example "2".
                        Msg.HasAttachments = (Row.Item("Attachments") <> "0")
                    Catch ex As Exception
                        Msg.HasAttachments = False
                    End Try

                    Try
                        Msg.UserUtcOffset = UserUtcOffset
                    Catch ex As Exception
                        Msg.UserUtcOffset = 0
                    End Try

                    ' Only reached when MessageId was read; a failure on that column drops the row
                    ' silently.
                    lst.Add(Msg)

                Catch ex As Exception

                End Try

            Next
        End If

        Return lst

    End Function

    ''' <summary>
    ''' Fills ItemData and returns 1 when the data was listed from the store. It returns 0 when the
    ''' cached view was reused or, with indexing off, when the store returned nothing.
    ''' </summary>
    Private Function ListMessagesCache(ByVal Cache As MessageListCache, ByVal AuthenticatedUser As User, ByRef Mailbox As MailMessages, ByRef ItemData As System.Data.DataView, Optional ByVal SortColumn As String = "", Optional ByVal SearchFieldInt As Integer = -1, Optional ByVal SearchCriteria As String = "") As Long
        Dim IndexMode As Integer = Mailbox.GetIndexMode

        Dim bSearchChanged As Boolean
        Dim lListedFromStore As Long = 0

        ' Computed before any cache clearing, so it compares against whatever search the cache
        ' held, even if that search belonged to another user.
        bSearchChanged = HasSearchChanged(Cache, SearchFieldInt, SearchCriteria)

        ' With an index mode of zero or less, the cache is neither read nor updated.
        If IndexMode > 0 Then

            ' A cache that holds another postoffice or mailbox, or a postoffice with no mailbox,
            ' is cleared so one user's list is not reused for another. A cache with an empty
            ' postoffice is left as it is.
            If Not String.IsNullOrEmpty(Cache.Postoffice) Then
                If Not String.IsNullOrEmpty(Cache.Mailbox) Then
                    If Cache.Postoffice.Equals(AuthenticatedUser.Postoffice, StringComparison.CurrentCultureIgnoreCase) Then
                        If Cache.Mailbox.Equals(AuthenticatedUser.Mailbox, StringComparison.CurrentCultureIgnoreCase) Then
                            'Valid cached item
                        Else
                            'Cached item is different from the logged in user
                            Cache.Clear()
                        End If
                    Else
                        'Cached item is different from the logged in user
                        Cache.Clear()
                    End If
                Else
                    'Cached item is different from the logged in user
                    Cache.Clear()
                End If
            End If

            ' Read after the ownership check, so a cleared cache is not handed back as the
            ' previous user's view.
            Dim Data As System.Data.DataView = Cache.GetDataView

            'Do we need to relist data from the store.
            Dim IndexTimestamp As Long = 0
            'Updates may populate the cache
            If String.IsNullOrEmpty(Cache.FolderPath) Then
                ' Turns Nothing into an empty string so the Equals call below has a string to call
                ' on.
                Cache.FolderPath = ""
            End If

            ' In every other case IndexTimestamp stays 0 when it is passed to IndexNeedsUpdating.
            If Cache.FolderPath.Equals(Mailbox.RelativeFolderPath, StringComparison.CurrentCultureIgnoreCase) OrElse bSearchChanged = True Then
                'If folder changes, reset time stamp  to reload folder
                IndexTimestamp = Cache.IndexTimeStamp
            End If

            ' On a relist, the new view, timestamp, folder and search are all stored in the cache
            ' so the next call can compare against them.
            If Mailbox.IndexNeedsUpdating(IndexTimestamp) Then
                ItemData = Nothing
                ' A search field of -1 means no filter.
                If SearchFieldInt <> -1 Then
                    ItemData = Mailbox.ListFilteredMessages(SearchCriteria, SearchFieldInt)
                Else
                    ItemData = Mailbox.ListMessages(SortColumn)
                End If

                Cache.SetDataView(ItemData)
                Cache.IndexTimeStamp = Mailbox.GetIndexTimeStamp
                Cache.FolderPath = Mailbox.RelativeFolderPath
                Cache.SearchCriteria = SearchCriteria
                Cache.SearchField = SearchFieldInt

                lListedFromStore = 1
            Else
                ' Even when the index is current, the view is listed again if no view is cached,
                ' the sort column contains "Size" or the search changed. The text compare means
                ' "size desc" also matches.
                If Data Is Nothing OrElse InStr(1, SortColumn, "Size", CompareMethod.Text) > 0 _
                    OrElse bSearchChanged = True Then
                    ItemData = Nothing
                    If SearchFieldInt <> -1 Then
                        ItemData = Mailbox.ListFilteredMessages(SearchCriteria, SearchFieldInt)
                    Else
                        ItemData = Mailbox.ListMessages(SortColumn)
                    End If

                    Cache.SetDataView(ItemData)
                    Cache.IndexTimeStamp = Mailbox.GetIndexTimeStamp
                    Cache.FolderPath = Mailbox.RelativeFolderPath
                    Cache.SearchCriteria = SearchCriteria
                    Cache.SearchField = SearchFieldInt


                    'UserInfo, we just call this to reestimate the mailbox size
                    Mailbox.ListMessages("")
                    lListedFromStore = 1
                Else
                    'If we don't need to reload it's because we've already gone to the trouble of sorting it
                    ' return the copy now sorted in the cache
                    ItemData = Data
                    lListedFromStore = 0
                End If
            End If

            ' The owner is stamped only after a store listing; a reused view keeps the owner it
            ' already has.
            If lListedFromStore = 1 Then
                Cache.Postoffice = AuthenticatedUser.Postoffice
                Cache.Mailbox = AuthenticatedUser.Mailbox
            End If
        Else
            ' Without indexing, every call lists from the store.
            If SearchFieldInt <> -1 Then
                ItemData = Mailbox.ListFilteredMessages(SearchCriteria, SearchFieldInt)
            Else
                ItemData = Mailbox.ListMessages(SortColumn)
            End If

            If ItemData Is Nothing Then
                lListedFromStore = 0
            Else
                lListedFromStore = 1
            End If
        End If

        Return lListedFromStore
    End Function

    ''' <summary>
    ''' True when either the criteria text or the field differs from what the cache last stored. For
    ''' example, a cached field of 2 against -1 reports a change.
    ''' </summary>
    Private Function HasSearchChanged(ByVal Cache As MessageListCache, ByVal SearchFieldInt As Integer, ByVal SearchCriteria As String) As Boolean
        Dim Changed As Boolean

        Changed = (Cache.SearchCriteria <> SearchCriteria) Or (CDbl(Cache.SearchField) <> SearchFieldInt)

        Return Changed
    End Function

End Class
