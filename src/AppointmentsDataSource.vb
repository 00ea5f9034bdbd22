Imports CylaTia.Appointments

Public Class AppointmentsDataSource

    Public Function GetAppointments(ByVal AuthenticatedUser As CylaTia.Clients.Web.User, ByVal UserUtcOffset As Integer, ByVal StartDate As DateTime, ByVal NumDays As Integer) As ICollection

        Dim items As New List(Of AppointmentData)
        Dim startDateTime As DateTime = If(DateTime.Compare(StartDate, DateTime.MinValue) <> 0, StartDate, DateTime.Now)
        Dim endDateTime As DateTime

        If NumDays = 0 Then
            endDateTime = DateTime.MaxValue
        Else
            endDateTime = startDateTime.Add(TimeSpan.FromDays(NumDays))
        End If

        Dim startDateUTC = DateTime.SpecifyKind(startDateTime, DateTimeKind.Utc)
        startDateTime = New DateTime(startDateUTC.Year, startDateUTC.Month, startDateUTC.Day, 0, 0, 0)
        Dim startDateLocal = startDateTime.ToUniversalTime()

        Dim endDateUTC = DateTime.SpecifyKind(endDateTime, DateTimeKind.Utc)
        endDateTime = New DateTime(endDateUTC.Year, endDateUTC.Month, endDateUTC.Day, 0, 0, 0)
        Dim endDateLocal = endDateTime.ToUniversalTime()

        Dim fb As New FreeBusy()
        Dim appointments = fb.GetAppointmentOccurrencesForRange(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox, startDateLocal, endDateLocal, 0, "Calendar")

        Dim mailboxTimeZone As String
        Using mailbox As New Administration.Mailbox()
            mailbox.Postoffice = AuthenticatedUser.Postoffice
            mailbox.Mailbox = AuthenticatedUser.Mailbox
            mailboxTimeZone = mailbox.GetTimeZone()
        End Using

        Dim timeZone = Administration.modTimeZone.GetTimeZonebyID(mailboxTimeZone)
        Dim offset = UserUtcOffset

        For Each fbItem In appointments

            Dim obj As New AppointmentData()

            obj.Id = fbItem.Id
            obj.DisplayName = fbItem.Subject
            obj.Location = fbItem.Location

            If (timeZone IsNot Nothing) Then
                offset = -1.0 * timeZone.GetUtcOffset(fbItem.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes
            End If

            obj.StartTime = modTime.ApplyTimeZoneOffsetToDate(fbItem.AppointmentStartDate, "", offset)

            If (timeZone IsNot Nothing) Then
                offset = -1.0 * timeZone.GetUtcOffset(fbItem.AppointmentEndDate, DateTimeKind.Utc).TotalMinutes
            End If

            obj.EndTime = modTime.ApplyTimeZoneOffsetToDate(fbItem.AppointmentEndDate, "", offset)
            obj.AllDay = fbItem.AllDayEvent

            items.Add(obj)
        Next

        Return items
    End Function
End Class
