Imports CylaTia.Clients.Web
Imports CylaTia.MailboxSearching
Imports System.Linq
Imports System.Collections.Generic
Imports System.Web.UI.WebControls

Public Class SearchDataSource

    ''' <summary>
    ''' Perform search against messages in user mailboxes
    ''' </summary>
    ''' <param name="SearchText">user-entered search text</param>
    ''' <param name="AuthenticatedUser">mailbox context</param>
    ''' <returns>list of search results</returns>
    Public Function Search(ByVal SearchText As String, ByVal AuthenticatedUser As User, ByVal UserUtcOffset As Integer) As ICollection
        Dim SearchResults As List(Of MailboxItemId)

        ' Empty text returns an empty list without calling the search service.
        If String.IsNullOrEmpty(SearchText) Then
            SearchResults = New List(Of MailboxItemId)()
        Else
            ' Passed on joined by a tab: "Body" & vbTab & "Subject".
            Dim SearchPropertyList As String() = {"Body", "Subject"}

            ' At most 1000 relevance-ordered hits are fetched before Notes are removed, so fewer
            ' than 1000 can come back even when more items matched.
            SearchResults = CylaTia.MailboxSearching.MailboxSearch.SearchMailbox(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox, String.Join(vbTab, SearchPropertyList), SearchText, 1000, "Relevance", "").Where(Function(searchResult) searchResult.FolderPath <> "\Notes").ToList()
        End If

        Return SearchResults
    End Function


End Class
