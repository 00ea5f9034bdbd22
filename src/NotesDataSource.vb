' Lists every note in the user's Notes folder as NoteData objects for binding. GetNotes asks a
' NoteList for the folder's rows and copies them only when IndexResult is non-zero. When a column
' is missing or cannot be parsed, it falls back to an "[Empty]" subject, the current local time,
' or a size of 0.
Imports CylaTia.Clients.Web
Imports CylaTia.Messages
Imports System.Collections.Generic
Imports CylaTia.Administration
Imports CylaTia.MailboxNoteList
Imports CylaTia.Clients.WebMail.Mobile.MessageList

Public Class NotesDataSource

    Public Function GetNotes(ByVal AuthenticatedUser As User, ByVal UserUtcOffset As Integer) As ICollection

        Dim lst As New List(Of NoteData)

        Dim NoteList As New Global.CylaTia.MailboxNoteList.NoteList()


        NoteList.Postoffice = AuthenticatedUser.Postoffice
        NoteList.UserName = AuthenticatedUser.Mailbox

        NoteList.RelativeFolderPath = "\Notes"
        Dim Notes As System.Data.DataView = NoteList.ListNotes(0)

        ' When IndexResult is zero the rows are ignored and an empty list is returned.
        If NoteList.IndexResult <> 0 Then
            For Each Row As System.Data.DataRowView In Notes
                Dim NewNote As New NoteData
                ' MessageID is read outside any Try, so a row without it ends the whole listing
                ' with an exception.
                NewNote.Id = Row.Item("MessageID")

                Try
                    NewNote.Subject = MailMessages.WebPrep_Subject(Row.Item("Subject"))
                    PriraTo.TransferEncoding.EncodeXMLString(NewNote.Subject)
                Catch ex As Exception
                    NewNote.Subject = "[Empty]"
                End Try
                Try
                    If Row.Item("MessageDate") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(Row.Item("MessageDate")) Then
                        NewNote.MessageDate = CDate(Row.Item("MessageDate"))
                        ' The offset is subtracted in minutes; for example, an offset of 60 moves
                        ' 14:00 back to 13:00.
                        NewNote.MessageDate = NewNote.MessageDate.AddMinutes(UserUtcOffset * -1)
                    Else
                        NewNote.MessageDate = Now
                    End If

                Catch ex As Exception
                    NewNote.MessageDate = Now
                End Try

                Try
                    ' Empty or non-numeric sizes, such as "abc", give 0.
                    If Not String.IsNullOrEmpty(Row.Item("Size")) AndAlso IsNumeric(Row.Item("Size")) Then
                        NewNote.Size = CInt(MailMessages.WebPrep_Subject(Row.Item("Size")))
                    Else
                        NewNote.Size = 0
                    End If

                Catch ex As Exception
                    NewNote.Size = 0
                End Try


                lst.Add(NewNote)

            Next
        End If

        Return lst

    End Function


End Class
