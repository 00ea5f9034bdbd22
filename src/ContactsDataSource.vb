Imports System.Collections.ObjectModel
Imports CylaTia.Clients.Web
Imports CylaTia.MailboxContact
Imports CylaTia.MailboxSearching

''' <summary>
''' Contact listing for data binding: Nothing when no user is given or listing throws, an empty list
''' when no view comes back.
''' </summary>
Public Class ContactsDataSource

#Region "Public methods"

    ''' <summary>
    ''' List all contacts from the mailbox
    ''' </summary>
    ''' <param name="AuthenticatedUser"></param>
    ''' <param name="Filter"></param>
    ''' <returns>A collection of contacts</returns>
    ''' <remarks></remarks>
    Public Function ListContacts(ByVal AuthenticatedUser As User, Optional Filter As String = "", Optional RequireValidEMailAddress As Boolean = False) As ICollection

        If IsNothing(AuthenticatedUser) Then

            Return Nothing

        End If

        Try

            Dim conContacts As New Global.CylaTia.MailboxContact.Contacts
            conContacts.Postoffice = AuthenticatedUser.Postoffice
            conContacts.UserName = AuthenticatedUser.Mailbox
            conContacts.RelativeFolderPath = "\Contacts"
            conContacts.Password = AuthenticatedUser.GetPassword
            conContacts.Filter = Filter

            Dim dvContacts As DataView = conContacts.ListContacts(False)

            ' List of contacts to be returned
            Dim lstContacts As New List(Of ContactData)

            If dvContacts Is Nothing Then

                Return lstContacts
            End If

            ' Rows are sorted by full name ascending, and filtering keeps that order.
            dvContacts.Sort = "FullName Asc"

            For Each drvContact As DataRowView In dvContacts

                Dim conContact As New ContactData

                conContact.Email = drvContact("Email")

                ' With RequireValidEMailAddress, contacts whose e-mail is empty are skipped; only
                ' emptiness is checked.
                If (RequireValidEMailAddress = False) Or (RequireValidEMailAddress = True And Not String.IsNullOrEmpty(conContact.Email)) Then

                    conContact.Id = drvContact("MessageID")
                    conContact.DisplayName = drvContact("FullName")

                    lstContacts.Add(conContact)
                End If

            Next

            Return lstContacts

        Catch exError As Exception

            ' Any exception is reported as Nothing, the same result as a missing user.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' List all contacts from the mailbox
    ''' </summary>
    ''' <param name="AuthenticatedUser"></param>
    ''' <returns>A collection of contacts</returns>
    ''' <remarks></remarks>
    Public Function GetContacts(ByVal AuthenticatedUser As User, Optional Filter As String = "") As ICollection

        Return ListContacts(AuthenticatedUser, Filter)
    End Function

    ''' <summary>
    ''' List all contacts that have an address property (PR_EMAIL_ADDRESS) on them
    ''' </summary>
    ''' <param name="AuthenticatedUser"></param>
    ''' <returns>A collection of contacts</returns>
    ''' <remarks></remarks>
    Public Function GetEmailContacts(ByVal AuthenticatedUser As User, Optional Filter As String = "") As ICollection

        Return ListContacts(AuthenticatedUser, Filter, True)
    End Function

#End Region

End Class
