Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Every class in the Site collection shares one SiteFixture and, under xUnit, runs one after
''' another rather than in parallel. This matters because these tests change shared state, such as
''' the account's time zone, and leave appointments in the alice calendar.
''' </summary>
<Collection("Site")>
Public Class CalendarTests
    Private ReadOnly _Site As SiteFixture

    ''' <summary>
    ''' xUnit passes in the collection's fixture, which is kept so tests can read the site's mail
    ''' folders directly.
    ''' </summary>
    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    ''' <summary>
    ''' The details form's fields for an appointment from 10 to 11 AM on Day, with Changes
    ''' (name, value, ...) applied, and the tokens of the form page.
    ''' </summary>
    Private Shared Function Fields(ByVal Page As String, ByVal Description As String, ByVal Day As Date, ByVal ParamArray Changes() As String) As String()
        ' The defaults describe a one-time appointment from 10:00 to 11:00 AM on a single day. A
        ' change with a new key, such as AllDay, adds a field rather than replacing one.
        Dim oFields As New Dictionary(Of String, String) From {
            {"Description", Description}, {"Location", "Main St"}, {"StartDate", Day.ToString("yyyy-MM-dd")}, {"StartTime", "10:00 AM"},
            {"EndDate", Day.ToString("yyyy-MM-dd")}, {"EndTime", "11:00 AM"}, {"Recurrence", "onetime"}, {"BusyStatus", "1"},
            {"Sensitivity", "2"}, {"Reminder", "15"}, {"Notes", "Bring the card"}}
        ' Changes must come in name/value pairs; an odd count makes Changes(i + 1) run past the
        ' end and throw.
        For i As Integer = 0 To Changes.Length - 1 Step 2
            oFields(Changes(i)) = Changes(i + 1)
        Next
        ' The result is the page's form tokens followed by the fields flattened to name, value,
        ' name, value, which is the shape Browser.Post takes.
        Return Browser.Tokens(Page).Concat(oFields.SelectMany(Function(f) {f.Key, f.Value})).ToArray
    End Function

    Private Shared Function List(ByVal oBrowser As Browser, ByVal Day As String, ByVal Range As Integer) As String
        ' Range is a number of days counted from Day. The tests use 14 or 30, and Day is plain
        ' text, so an unparsable value can be sent as well.
        Return oBrowser.Get("AppointmentList.aspx?StartDate=" & Day & "&DateRange=" & Range)
    End Function

    ''' <summary>
    ''' Adds an appointment through the form and returns its id, read from the list.
    ''' </summary>
    Private Shared Function Add(ByVal oBrowser As Browser, ByVal Description As String, ByVal Day As Date, ByVal ParamArray Changes() As String) As String
        ' The add form is fetched only for its tokens; the same Op=Add address then receives the
        ' post.
        oBrowser.Post("AppointmentDetails.aspx?Op=Add", Fields(oBrowser.Get("AppointmentDetails.aspx?Op=Add"), Description, Day, Changes))
        ' A 302 redirect marks a saved appointment, whereas a refused one comes back as the form
        ' itself, as EndBeforeStartIsRefused shows.
        Assert.Equal(HttpStatusCode.Found, oBrowser.LastStatus)
        ' Searches the 14 days from Day for the link whose anchor text holds >Description<. The
        ' tempered (?:(?!</a>).)* keeps the match inside one link, so the Id belongs to that
        ' appointment. Description goes into the pattern as is, and an unmatched description
        ' yields an empty id.
        Return Regex.Match(List(oBrowser, Day.ToString("yyyy-MM-dd"), 14), "Id=([^""]+)"">(?:(?!</a>).)*>" & Description & "<", RegexOptions.Singleline).Groups(1).Value
    End Function

    Private Shared Function Selected(ByVal Page As String, ByVal Menu As String) As String
        ' Takes the value of the first option marked selected within the select that has this id,
        ' never reading past its </select>. With no selected option the result is empty.
        Return Regex.Match(Page, "<select id=""" & Menu & """(?:(?!</select>).)*<option value=""([^""]*)"" selected", RegexOptions.Singleline).Groups(1).Value
    End Function

    <Fact>
    Public Sub AddedAppointmentIsListedUnderItsDateAndOpensWithItsValues()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' Three days ahead keeps the day past Today and Tomorrow, so its heading is a weekday
            ' name. It also keeps the day inside both 14-day windows below, the one from dDay and
            ' the one from today.
            Dim dDay As Date = Date.Today.AddDays(3)
            Dim sId As String = Add(oBrowser, "Dentist", dDay)
            Dim sList As String = List(oBrowser, dDay.ToString("yyyy-MM-dd"), 14)
            ' Captures the divider heading nearest before the appointment's link, since no other
            ' list-divider may lie between them. DayOfWeek.ToString gives the English enum name,
            ' so the list is expected to name the day that way.
            Assert.Equal(dDay.DayOfWeek.ToString, Regex.Match(sList, "list-divider"">([^<]*)</li>(?:(?!list-divider).)*Id=" & sId, RegexOptions.Singleline).Groups(1).Value)
            ' A start date that does not parse lists from today.
            Assert.Contains("Id=" & sId, List(oBrowser, "not-a-date", 14))

            Dim sPage As String = oBrowser.Get("AppointmentDetails.aspx?Id=" & sId)
            ' BusyStatus, Sensitivity and Reminder are menus, so they are read from the selected
            ' option and must come back as the defaults 1, 2 and 15 that Fields posts.
            Assert.Equal({"Dentist", "Main St", "10:00 AM", "11:00 AM", "1", "2", "15"},
                         {Browser.FieldValue(sPage, "Description"), Browser.FieldValue(sPage, "Location"), Browser.FieldValue(sPage, "StartTime"),
                          Browser.FieldValue(sPage, "EndTime"), Selected(sPage, "BusyStatus"), Selected(sPage, "Sensitivity"), Selected(sPage, "Reminder")})
            ' Notes is a textarea, so its text is found before the closing tag rather than read as
            ' a field value.
            Assert.Contains("Bring the card</textarea>", sPage)
            ' The new appointment's vCalendar carries its location, notes and reminder.
            Dim sItem As String = File.ReadAllText(Path.Combine(_Site.MailFolder("alice", "Calendar"), sId))
            ' A Visual Basic string keeps backslashes, so this looks for the characters \r and \n
            ' written literally between the LOCATION and DESCRIPTION properties of the stored
            ' item, not for a line break.
            Assert.Contains("LOCATION:Main St\r\nDESCRIPTION:Bring the card\r\n", sItem)
            ' -PT15M is an iCalendar duration meaning 15 minutes before the start, which matches
            ' the posted Reminder of 15.
            Assert.Contains("TRIGGER:-PT15M", sItem)
        End Using
    End Sub

    <Fact>
    Public Sub WeeklyAppointmentAppearsOnceAWeekAtItsLocalTime()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' Berlin changes to summer time on 2030-03-31.
            Dim dDay As New Date(2030, 3, 4)
            ' A weekly meeting from 7 to 8 PM starting on 2030-03-04, 27 days before the switch to
            ' summer time.
            Dim sId As String = Add(oBrowser, "Weekly review", dDay, "Recurrence", "weekly", "StartTime", "7:00 PM", "EndTime", "8:00 PM")
            ' Collects the time shown beside each listed occurrence of this appointment in the 30
            ' days from dDay.
            Dim oTimes = Regex.Matches(List(oBrowser, dDay.ToString("yyyy-MM-dd"), 30), "Id=" & sId & """>\s*<span class=""time"">([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value)
            ' Those 30 days hold five weekly occurrences: 4, 11, 18 and 25 March and 1 April. The
            ' last falls after the clock change and must still read 7:00 PM, so the series keeps
            ' its local time rather than a fixed UTC offset, which would show 8:00 PM.
            Assert.Equal(Enumerable.Repeat("7:00 PM", 5), oTimes)
        End Using
    End Sub

    <Fact>
    Public Sub EditChangesAppointment()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim dDay As Date = Date.Today.AddDays(50)
            ' The appointment is created as weekly so the edit can be seen to drop the recurrence.
            Dim sId As String = Add(oBrowser, "Team call", dDay, "Recurrence", "weekly")
            ' The edit posts the Fields defaults, so besides the new description and times it sets
            ' Recurrence back to onetime.
            oBrowser.Post("AppointmentDetails.aspx?Id=" & sId, Fields(oBrowser.Get("AppointmentDetails.aspx?Id=" & sId), "Team lunch", dDay, "StartTime", "1:00 PM", "EndTime", "2:00 PM"))
            Assert.Equal(HttpStatusCode.Found, oBrowser.LastStatus)

            Dim sPage As String = oBrowser.Get("AppointmentDetails.aspx?Id=" & sId)
            Assert.Equal({"Team lunch", "1:00 PM", "onetime"}, {Browser.FieldValue(sPage, "Description"), Browser.FieldValue(sPage, "StartTime"), Selected(sPage, "Recurrence")})
            ' A single link in 30 days shows the weekly series is gone; had it stayed weekly, it
            ' would appear on days 0, 7, 14, 21 and 28 from dDay.
            Assert.Equal(1, Regex.Matches(List(oBrowser, dDay.ToString("yyyy-MM-dd"), 30), "Id=" & sId).Count)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesAppointment()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim dDay As Date = Date.Today.AddDays(60)
            Dim sId As String = Add(oBrowser, "Cancelled", dDay)
            ' The delete link is taken from the details page, where its query string is
            ' HTML-encoded, so it is decoded before being requested.
            Dim sLink As String = Regex.Match(oBrowser.Get("AppointmentDetails.aspx?Id=" & sId), "href=""(AppointmentDetails.aspx\?Op=Del[^""]*)""").Groups(1).Value
            oBrowser.Get(WebUtility.HtmlDecode(sLink))
            ' Delete, like add, answers with a redirect.
            Assert.Equal(HttpStatusCode.Found, oBrowser.LastStatus)
            Assert.DoesNotContain("Id=" & sId, List(oBrowser, dDay.ToString("yyyy-MM-dd"), 14))
        End Using
    End Sub

    <Fact>
    Public Sub EndBeforeStartIsRefused()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim dDay As Date = Date.Today.AddDays(70)
            ' Only the end time changes, to 9:00 AM on the same day, which is one hour before the
            ' default 10:00 AM start.
            Dim sPage As String = oBrowser.Post("AppointmentDetails.aspx?Op=Add", Fields(oBrowser.Get("AppointmentDetails.aspx?Op=Add"), "Backwards", dDay, "EndTime", "9:00 AM"))
            Assert.Contains("An appointment cannot end before it begins.", sPage)
            ' The form comes back with what was posted, menus included.
            Assert.Equal({"9:00 AM", "2"}, {Browser.FieldValue(sPage, "EndTime"), Selected(sPage, "Sensitivity")})
            ' Nothing was saved, so the description is absent from the 14 days listed from dDay.
            Assert.DoesNotContain("Backwards", List(oBrowser, dDay.ToString("yyyy-MM-dd"), 14))
        End Using
    End Sub

    <Fact>
    Public Sub RecurrenceMenuShowsStoredPattern()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim dDay As Date = Date.Today.AddDays(80)
            ' Each pattern the form offers gets its own appointment on the same day, and its menu
            ' must reopen on that pattern.
            For Each sPattern As String In {"weekdays", "weekly", "monthly", "yearly"}
                Dim sId As String = Add(oBrowser, "Pattern " & sPattern, dDay, "Recurrence", sPattern)
                Assert.Equal(sPattern, Selected(oBrowser.Get("AppointmentDetails.aspx?Id=" & sId), "Recurrence"))
            Next

            ' Every second week cannot be chosen on the form: it reads as "other".
            Dim sOther As String = "OTHER" & Guid.NewGuid.ToString("N")
            ' Writes a store item straight into the calendar folder, with the file name serving as
            ' its id. The day mask sets one bit per weekday, counting Sunday as bit 0, so a
            ' Wednesday dDay gives 1 << 3 = 8. The interval of 2 is the part the menu cannot show.
            File.WriteAllText(Path.Combine(_Site.MailFolder("alice", "Calendar"), sOther), String.Join(vbLf, {"[StoreItem]", "PR_SUBJECT=Fortnightly",
                "PR_START_DATE=" & dDay.ToString("yyyy-MM-dd") & "T09:00:00", "PR_END_DATE=" & dDay.ToString("yyyy-MM-dd") & "T10:00:00", "PR_BNP_IsRecurring=True",
                "PR_BNP_RecurrenceType=1", "PR_BNP_RecurrenceInterval=2", "PR_BNP_NoEndDate=True", "PR_BNP_RecurrenceDayOfWeekMask=" & (1 << CInt(dDay.DayOfWeek))}))
            ' The details page must open the hand-written item and select other rather than
            ' weekly.
            Assert.Equal("other", Selected(oBrowser.Get("AppointmentDetails.aspx?Id=" & sOther), "Recurrence"))
        End Using
    End Sub

    <Fact>
    Public Sub AllDayAppointmentEndingOnItsStartDaySpansOneDay()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim dDay As Date = Date.Today.AddDays(90)
            ' AllDay is added on top of the defaults, so times of 10:00 and 11:00 AM are still
            ' posted and must be overridden.
            Dim sPage As String = oBrowser.Get("AppointmentDetails.aspx?Id=" & Add(oBrowser, "Holiday", dDay, "AllDay", "on"))
            ' An all-day appointment ending on its start day is stored as running from midnight to
            ' midnight of the next day.
            Assert.Equal({dDay.ToString("yyyy-MM-dd"), "12:00 AM", dDay.AddDays(1).ToString("yyyy-MM-dd"), "12:00 AM"},
                         {Browser.FieldValue(sPage, "StartDate"), Browser.FieldValue(sPage, "StartTime"), Browser.FieldValue(sPage, "EndDate"), Browser.FieldValue(sPage, "EndTime")})

            ' West of UTC a weekly all-day appointment keeps its weekday.
            Dim sTokens As String() = Browser.Tokens(oBrowser.Get("Options.aspx"))
            ' The time zone belongs to the shared account. The Finally branch therefore restores
            ' Europe/Berlin, which the weekly summer-time test relies on, even when an assertion
            ' fails.
            Try
                ' The Options form is posted whole, with an empty culture and sender address, and
                ' the same tokens are reused for the restoring post.
                oBrowser.Post("Options.aspx", sTokens.Concat({"DisplayName", "Alice Smith", "Timezone", "America/New_York", "dlCulture", "", "SenderAddress", ""}).ToArray)
                Dim sId As String = Add(oBrowser, "Weekly holiday", dDay, "AllDay", "on", "Recurrence", "weekly")
                ' Only the recurrence menu is checked; it must read weekly rather than other.
                Assert.Equal("weekly", Selected(oBrowser.Get("AppointmentDetails.aspx?Id=" & sId), "Recurrence"))
            Finally
                oBrowser.Post("Options.aspx", sTokens.Concat({"DisplayName", "Alice Smith", "Timezone", "Europe/Berlin", "dlCulture", "", "SenderAddress", ""}).ToArray)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DateDisplayNamesNearDays()
        ' Calls AppointmentData directly, without the site, and uses Date.Now, so the names follow
        ' the current date and culture.
        Assert.Equal("Today", AppointmentData.GetDateDisplay(Date.Now))
        Assert.Equal("Tomorrow", AppointmentData.GetDateDisplay(Date.Now.AddDays(1)))
        Dim dDay As Date = Date.Now.AddDays(4)
        ' Four days ahead is past Tomorrow, so the expected name is the weekday in the current
        ' culture, unlike the English enum name that the list heading check expects.
        Assert.Equal(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(dDay.DayOfWeek), AppointmentData.GetDateDisplay(dDay))
    End Sub
End Class
