Imports CylaTia.Appointments

Public Class AppointmentsDataSource

    ''' <summary>
    ''' Builds one AppointmentData per calendar occurrence in the range, shifting each start and end
    ''' into the mailbox's time zone.
    ''' </summary>
    Public Function GetAppointments(ByVal AuthenticatedUser As CylaTia.Clients.Web.User, ByVal UserUtcOffset As Integer, ByVal StartDate As DateTime, ByVal NumDays As Integer) As ICollection

        Dim items As New List(Of AppointmentData)
        ' DateTime.MinValue means no start was given, so the current time is used.
        Dim startDateTime As DateTime = If(DateTime.Compare(StartDate, DateTime.MinValue) <> 0, StartDate, DateTime.Now)
        Dim endDateTime As DateTime

        ' Zero days gives an open-ended range. Otherwise, for example, 30 days from the 10th of a
        ' 31-day month ends on the 9th of the next month.
        If NumDays = 0 Then
            endDateTime = DateTime.MaxValue
        Else
            endDateTime = startDateTime.Add(TimeSpan.FromDays(NumDays))
        End If

        Dim startDateUTC = DateTime.SpecifyKind(startDateTime, DateTimeKind.Utc)
        ' SpecifyKind only relabels the value. The new midnight DateTime has Unspecified kind, so
        ' ToUniversalTime converts it as local server time.
        startDateTime = New DateTime(startDateUTC.Year, startDateUTC.Month, startDateUTC.Day, 0, 0, 0)
        Dim rangeStart = startDateTime.ToUniversalTime()

        Dim endDateUTC = DateTime.SpecifyKind(endDateTime, DateTimeKind.Utc)
        endDateTime = New DateTime(endDateUTC.Year, endDateUTC.Month, endDateUTC.Day, 0, 0, 0)
        Dim rangeEnd = endDateTime.ToUniversalTime()

        Dim fb As New FreeBusy()
        Dim appointments = fb.GetAppointmentOccurrencesForRange(AuthenticatedUser.Postoffice, AuthenticatedUser.Mailbox, rangeStart, rangeEnd, 0, "Calendar")

        Dim mailboxTimeZone As String
        Using mailbox As New Administration.Mailbox()
            mailbox.Postoffice = AuthenticatedUser.Postoffice
            mailbox.Mailbox = AuthenticatedUser.Mailbox
            mailboxTimeZone = mailbox.GetTimeZone()
        End Using

        Dim timeZone = Administration.modTimeZone.GetTimeZonebyID(mailboxTimeZone)
        ' This caller-supplied offset is used unchanged for every item when the mailbox time zone
        ' lookup returns Nothing.
        Dim offset = UserUtcOffset

        For Each fbItem In appointments

            Dim appointment As New AppointmentData()

            appointment.Id = fbItem.Id
            appointment.DisplayName = fbItem.Subject
            appointment.Location = fbItem.Location

            If (timeZone IsNot Nothing) Then
                ' The sign is flipped, so a zone two hours ahead of UTC gives -120. It is computed
                ' separately for start and end so that a daylight-saving change between them is
                ' honoured.
                offset = -1.0 * timeZone.GetUtcOffset(fbItem.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes
            End If

            appointment.StartTime = modTime.ApplyTimeZoneOffsetToDate(fbItem.AppointmentStartDate, "", offset)

            If (timeZone IsNot Nothing) Then
                offset = -1.0 * timeZone.GetUtcOffset(fbItem.AppointmentEndDate, DateTimeKind.Utc).TotalMinutes
            End If

            appointment.EndTime = modTime.ApplyTimeZoneOffsetToDate(fbItem.AppointmentEndDate, "", offset)
            appointment.AllDay = fbItem.AllDayEvent

            items.Add(appointment)
        Next

        Return items
    End Function
End Class
