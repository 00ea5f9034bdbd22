' Holds one task row for display: its due date, its status text and its progress as a fraction.
' DueDateDisplay turns the due date into display text or an empty string.
Option Strict On
Option Explicit On
Imports CylaTia.Shared
Imports Microsoft.VisualBasic
Imports PriraTo.TransferEncoding
Imports PriraTo.WebHelper
Imports CylaTia.Clients.Web
Imports CylaTia.Messages
Imports System.Web.UI.WebControls
Imports CylaTia.MailboxTaskList

Public Class TaskData
    Public Property Id As String
    Public Property DisplayName As String
    Public Property DueDate As Date

    Public ReadOnly Property DueDateDisplay As String
        Get
            Dim Result As String = String.Empty
            ' These four dates count as no due date and show as empty. They include Date.MinValue,
            ' which is what a DBNull due date leaves in place.
            Select Case DueDate
                Case #1/1/1970#, #1/1/4501#, Date.MinValue, Date.MaxValue
                    Result = String.Empty
                Case Else
                    Result = AppointmentData.GetDateDisplay(DueDate)
            End Select
            Return Result
        End Get
    End Property

    Public Property Status As String
    Public Property Progress As Double
End Class
