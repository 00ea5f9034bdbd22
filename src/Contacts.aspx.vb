Imports CylaTia.Administration
Imports CylaTia.Clients.Web

Public Class Contacts
    Inherits MobilePage

    ''' <summary>
    ''' Prefills the search box from the "filter" argument, empty when absent.
    ''' </summary>
    Protected Sub PageControlLoadHandler(sender As Object, e As EventArgs) Handles Me.Load

        SearchFilter.Value = ParseRequestArgument("filter", ArgumentShape.Nothing, "")

        ' Dynamic labels from translation file from here on:
        ContactsPage.Title = GetText("[ME_TXT-Contacts]", True)

    End Sub
End Class
