' Supplies the task list. The TaskList page does no work in its Load handler, and
' TasksDataSource.GetTasks reads the user's \Tasks folder into TaskData rows with status text,
' fractional progress and due date.
Option Strict On
Option Explicit On
Imports CylaTia.MailboxTaskList
Imports CylaTia.Shared
Imports Microsoft.VisualBasic
Imports PriraTo.TransferEncoding
Imports PriraTo.WebHelper
Imports CylaTia.Messages
Imports System.Web.UI.WebControls
Imports CylaTia.Clients.Web

Public Class TaskList
    Inherits MobilePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class

Public Class TasksDataSource
    Public Function GetTasks(ByVal AuthenticatedUser As User) As System.Collections.ICollection
        Dim Tasks As New List(Of TaskData)
        ' Global. is needed here because the TaskList page class in this file would otherwise hide
        ' the MailboxTaskList type of the same name.
        Dim aTaskList As New Global.CylaTia.MailboxTaskList.TaskList
        aTaskList.Postoffice = AuthenticatedUser.Postoffice
        aTaskList.UserName = AuthenticatedUser.Mailbox
        aTaskList.RelativeFolderPath = "\Tasks"

        Dim TaskView As DataView = aTaskList.ListTasks(0)
        Dim StatusCode As Integer
        Dim DetailSet As TaskData
        ' When IndexResult is 0, the view is not read and an empty list is returned.
        If aTaskList.IndexResult <> 0 Then

            For Each Data As DataRowView In TaskView
                DetailSet = New TaskData
                DetailSet.Id = CStr(Data("MessageID"))
                DetailSet.DisplayName = CylaTia.Messages.MailMessages.WebPrep_Subject(CStr(Data("Subject")))
                StatusCode = CInt(Data("Status"))
                ' Codes outside 0 to 4 leave Status as Nothing.
                Select Case StatusCode
                    Case 0
                        DetailSet.Status = "Not Started"
                    Case 1
                        DetailSet.Status = "In Progress"
                    Case 2
                        DetailSet.Status = "Completed"
                    Case 3
                        DetailSet.Status = "Waiting on Someone Else"
                    Case 4
                        DetailSet.Status = "Deferred"
                End Select
                ' PercentComplete is a whole percentage, so 50 becomes 0.5.
                DetailSet.Progress = CDbl(Data("PercentComplete")) / 100
                ' A DBNull due date leaves DueDate at Date.MinValue, which DueDateDisplay shows as
                ' empty.
                If Not IsDBNull(Data("DueDate")) Then DetailSet.DueDate = CDate(Data("DueDate"))
                Tasks.Add(DetailSet)
            Next
        End If
        Return Tasks
    End Function
End Class
