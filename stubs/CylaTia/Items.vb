' Stands in for the mail server's libraries of store items: contacts, appointments with their
' recurrence, tasks, notes and the mailbox search, all read from the item files of the data folder.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CylaTia.Clients.WebMail
Imports CylaTia.Messages

Namespace CylaTia

    Friend Module ItemFolders
        ''' <summary>
        ''' The items of a folder of a mailbox, by id.
        ''' </summary>
        Friend Function ReadItems(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RelativeFolderPath As String) As Dictionary(Of String, Dictionary(Of String, String))
            Dim oItems As New Dictionary(Of String, Dictionary(Of String, String))
            If Not MailboxExists(Postoffice, Mailbox) Then Return oItems
            For Each sFile As String In FolderFiles(FolderPath(Postoffice, Mailbox, RelativeFolderPath))
                If IsItemFile(sFile) Then oItems(Path.GetFileName(sFile)) = IniSection(sFile, ItemSection)
            Next
            Return oItems
        End Function

        Friend Function ItemText(ByVal Item As Dictionary(Of String, String), ByVal Name As String) As String
            Dim sValue As String = Nothing
            Return If(Item.TryGetValue(Name, sValue), sValue, "")
        End Function

        Friend Function ItemNumber(ByVal Value As Object) As Double
            Dim dValue As Double
            Double.TryParse(CStr(Value), NumberStyles.Float, CultureInfo.InvariantCulture, dValue)
            Return dValue
        End Function

        Friend Function ItemFlag(ByVal Value As Object) As Boolean
            Return String.Equals(CStr(Value), "True", StringComparison.OrdinalIgnoreCase) OrElse CStr(Value) = "1" OrElse CStr(Value) = "-1"
        End Function
    End Module

End Namespace

Namespace CylaTia.Administration

    Public Module modCalendar
        ''' <summary>
        ''' Text that is not one line of printable ASCII becomes one encoded word of the charset,
        ''' which WebPrep_Subject decodes again.
        ''' </summary>
        Public Function EncodeDataString(ByVal Text As String, ByVal Charset As String, ByVal Encode As Boolean) As String
            If String.IsNullOrEmpty(Text) OrElse Regex.IsMatch(Text, "^[\x20-\x7E]*$") Then Return Text
            Return "=?" & Charset & "?B?" & Convert.ToBase64String(Encoding.GetEncoding(Charset).GetBytes(Text)) & "?="
        End Function

        ''' <summary>
        ''' A date in the vCalendar form yyyyMMddTHHmmss, followed by the suffix ("Z" for UTC).
        ''' </summary>
        Public Function GetVCalTimeString(ByVal Value As Date, ByVal WithTime As Boolean, ByVal Suffix As String) As String
            Return Value.ToString(If(WithTime, "yyyyMMdd\THHmmss", "yyyyMMdd"), CultureInfo.InvariantCulture) & Suffix
        End Function
    End Module

    Public Class NoteItems
        Public Class NoteItemProps
            Public ID As String
            Public Subject As String
            Public Body As String
            Public MessageDate As String
        End Class

        Public Sub GetNoteItemProps(ByVal Props As NoteItemProps, ByVal Item As StoreItem)
            If Item Is Nothing Then Return
            Props.Subject = MailMessages.WebPrep_Subject(CStr(Item.GetProperty(Props.ID, "PR_SUBJECT")))
            Props.Body = CStr(Item.GetProperty(Props.ID, "PR_BODY"))
            Props.MessageDate = CStr(Item.GetProperty(Props.ID, "PR_ME_MESSAGEDATE"))
        End Sub
    End Class

End Namespace

Namespace CylaTia.Shared

    Public Class TaskItems
        Public Class TaskItemProps
            Public ID As String
            Public StartDate As Date
            Public DueDate As Date
        End Class

        ''' <summary>
        ''' An empty date reads as Date.MinValue.
        ''' </summary>
        Public Sub GetTaskItemProps(ByVal Props As TaskItemProps, ByVal Item As StoreItem, ByVal Offset As Integer)
            If Item Is Nothing Then Return
            Props.StartDate = ItemDate(CStr(Item.GetProperty(Props.ID, "PR_BNP_StartDate")))
            Props.DueDate = ItemDate(CStr(Item.GetProperty(Props.ID, "PR_BNP_DueDate")))
        End Sub
    End Class

End Namespace

Namespace CylaTia.MailboxTaskList

    Public Class TaskList
        Public Property Postoffice As String
        Public Property UserName As String
        Public Property RelativeFolderPath As String
        ''' <summary>1 once a folder was listed, 0 when it could not be.</summary>
        Public Property IndexResult As Integer

        ''' <summary>
        ''' MessageID, Subject, Status, PercentComplete (0 to 100) and DueDate (Date.MinValue when
        ''' none) of each task.
        ''' </summary>
        Public Function ListTasks(ByVal Options As Integer) As DataView
            Dim oTable As New DataTable("Tasks")
            oTable.Columns.Add("MessageID", GetType(String))
            oTable.Columns.Add("Subject", GetType(String))
            oTable.Columns.Add("Status", GetType(Integer))
            oTable.Columns.Add("PercentComplete", GetType(Double))
            oTable.Columns.Add("DueDate", GetType(Date))
            IndexResult = If(MailboxExists(Postoffice, UserName), 1, 0)
            For Each oItem In ReadItems(Postoffice, UserName, RelativeFolderPath)
                oTable.Rows.Add(oItem.Key, ItemText(oItem.Value, "PR_SUBJECT"), CInt(ItemNumber(ItemText(oItem.Value, "PR_BNP_Status"))),
                                ItemNumber(ItemText(oItem.Value, "PR_BNP_PercentComplete")), ItemDate(ItemText(oItem.Value, "PR_BNP_DueDate")))
            Next
            Return New DataView(oTable)
        End Function
    End Class

End Namespace

Namespace CylaTia.MailboxNoteList

    Public Class NoteList
        Public Property Postoffice As String
        Public Property UserName As String
        Public Property RelativeFolderPath As String
        Public Property IndexResult As Integer

        ''' <summary>
        ''' MessageID, Subject, MessageDate and Size (of the item file) of each note.
        ''' </summary>
        Public Function ListNotes(ByVal Options As Integer) As DataView
            Dim oTable As New DataTable("Notes")
            For Each sColumn As String In {"MessageID", "Subject", "MessageDate", "Size"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            IndexResult = If(MailboxExists(Postoffice, UserName), 1, 0)
            For Each oItem In ReadItems(Postoffice, UserName, RelativeFolderPath)
                Dim sFile As String = LocalPath(FolderPath(Postoffice, UserName, RelativeFolderPath), oItem.Key)
                oTable.Rows.Add(oItem.Key, ItemText(oItem.Value, "PR_SUBJECT"), ItemText(oItem.Value, "PR_ME_MESSAGEDATE"), CStr(New FileInfo(sFile).Length))
            Next
            Return New DataView(oTable)
        End Function
    End Class

End Namespace

Namespace CylaTia.MailboxContact

    Public Class Contacts
        Public Property Postoffice As String
        Public Property UserName As String
        Public Property Password As String
        Public Property RelativeFolderPath As String
        Public Property Filter As String

        ''' <summary>
        ''' MessageID, FullName and Email of each contact whose name or address contains Filter.
        ''' </summary>
        Public Function ListContacts(ByVal Options As Boolean) As DataView
            Dim oTable As New DataTable("Contacts")
            For Each sColumn As String In {"MessageID", "FullName", "Email"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            For Each oItem In ReadItems(Postoffice, UserName, RelativeFolderPath)
                Dim sName As String = MailMessages.WebPrep_Subject(ItemText(oItem.Value, "PR_DISPLAY_NAME"))
                Dim sEmail As String = ItemText(oItem.Value, "PR_EMAIL_ADDRESS")
                If String.IsNullOrEmpty(Filter) OrElse sName.IndexOf(Filter, StringComparison.CurrentCultureIgnoreCase) >= 0 OrElse sEmail.IndexOf(Filter, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    oTable.Rows.Add(oItem.Key, sName, sEmail)
                End If
            Next
            Return New DataView(oTable)
        End Function
    End Class

End Namespace

Namespace CylaTia.MailboxSearching

    Public Class MailboxItemId
        Public Property FolderPath As String
        Public Property ItemId As String
    End Class

    ''' <summary>
    ''' Searches the mailbox as it stands; no separate index is kept, so a mailbox is always
    ''' indexed and up to date.
    ''' </summary>
    Public Class MailboxSearch
        Public Shared Function MailboxIsIndexedForSearching(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return MailboxExists(Postoffice, Mailbox)
        End Function

        Public Shared Function IndexUpdateRequired(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The messages and items whose subject or body holds every word of the search text.
        ''' </summary>
        Public Shared Function SearchMailbox(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Properties As String, ByVal SearchText As String, ByVal MaximumResults As Integer, ByVal SortOrder As String, ByVal Options As String) As List(Of MailboxItemId)
            Dim oResults As New List(Of MailboxItemId)
            Dim sWords As String() = SearchText.Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            If Not MailboxExists(Postoffice, Mailbox) OrElse sWords.Length = 0 Then Return oResults
            Dim sRoot As String = MailboxRoot(Postoffice, Mailbox)
            If Not Directory.Exists(sRoot) Then Return oResults
            For Each sFolder As String In Directory.GetDirectories(sRoot, "*", SearchOption.AllDirectories)
                Dim sRelative As String = "\" & sFolder.Substring(sRoot.Length).Trim(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "\"c)
                For Each sFile As String In FolderFiles(sFolder)
                    Dim sText As String
                    If IsItemFile(sFile) Then
                        Dim oItem = IniSection(sFile, ItemSection)
                        sText = MailMessages.WebPrep_Subject(ItemText(oItem, "PR_SUBJECT")) & " " & MailMessages.WebPrep_Subject(ItemText(oItem, "PR_DISPLAY_NAME")) & " " & MailMessages.WebPrep_Subject(ItemText(oItem, "PR_BODY"))
                    Else
                        Dim oMessage As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(sFile)
                        sText = oMessage.Subject & " " & If(oMessage.TextBody, Regex.Replace(If(oMessage.HtmlBody, ""), "<[^>]*>", " "))
                    End If
                    If sWords.All(Function(w) sText.IndexOf(w, StringComparison.CurrentCultureIgnoreCase) >= 0) Then
                        oResults.Add(New MailboxItemId With {.FolderPath = sRelative, .ItemId = Path.GetFileName(sFile)})
                        If oResults.Count >= MaximumResults Then Return oResults
                    End If
                Next
            Next
            Return oResults
        End Function
    End Class

End Namespace

Namespace CylaTia.Appointments

    Public Class AppointmentItem
        Public Enum AppointmentRecurrenceType
            Daily = 0
            Weekly = 1
            Monthly = 2
            MonthNth = 3
            HalfYearly = 4
            Yearly = 5
            YearNth = 6
        End Enum

        ''' <summary>
        ''' The values of an appointment. NoEndDate and IsRecurring are -1 for true, 0 for false;
        ''' the day of week mask has bit n for DayOfWeek n.
        ''' </summary>
        Public Class AppointmentItemProps
            Public ID As String
            Public Subject As String
            Public Location As String
            Public AppointmentStartDate As Date
            Public AppointmentEndDate As Date
            Public AllDayEvent As Boolean
            Public IsRecurring As Integer
            Public RecurrenceType As AppointmentRecurrenceType
            Public RecurrenceInterval As Integer
            Public RecurrenceInstance As Integer
            Public NoEndDate As Long
            Public Occurrences As Integer
            Public RecurrenceDayOfWeekMask As Integer
            Public RecurrenceDayOfMonth As Integer
            Public RecurrenceMonthOfYear As Integer
            Public PatternStartDate As Date
            Public PatternEndDate As Date

            Friend Function Copy() As AppointmentItemProps
                Return DirectCast(MemberwiseClone(), AppointmentItemProps)
            End Function
        End Class
    End Class

    Public Class AppointmentItems
        ''' <summary>
        ''' Reads the appointment Props.ID from the item; start and end are stored in UTC and given
        ''' in local time by the offset (UTC minus local, in minutes), but for all-day events.
        ''' </summary>
        Public Shared Sub GetAppointmentItemProps(ByVal Props As AppointmentItem.AppointmentItemProps, ByVal Item As StoreItem, ByVal UserUtcOffset As Integer, ByVal Context As Object)
            If Item Is Nothing Then Return
            Dim oValues As New Dictionary(Of String, String)
            For Each sName As String In {"PR_SUBJECT", "PR_LOCATION", "PR_START_DATE", "PR_END_DATE", "PR_BNP_AllDayEvent", "PR_BNP_IsRecurring", "PR_BNP_RecurrenceType", "PR_BNP_RecurrenceInterval", "PR_BNP_RecurrenceInstance", "PR_BNP_NoEndDate", "PR_BNP_Occurrences", "PR_BNP_RecurrenceDayOfWeekMask", "PR_BNP_RecurrenceDayOfMonth", "PR_BNP_RecurrenceMonthOfYear", "PR_BNP_PatternStartDate", "PR_BNP_PatternEndDate"}
                oValues(sName) = CStr(Item.GetProperty(Props.ID, sName))
            Next
            FillProps(Props, oValues, UserUtcOffset)
        End Sub

        Friend Shared Sub FillProps(ByVal Props As AppointmentItem.AppointmentItemProps, ByVal Values As Dictionary(Of String, String), ByVal UserUtcOffset As Integer)
            With Props
                .Subject = MailMessages.WebPrep_Subject(ItemText(Values, "PR_SUBJECT"))
                .Location = MailMessages.WebPrep_Subject(ItemText(Values, "PR_LOCATION"))
                .AllDayEvent = ItemFlag(ItemText(Values, "PR_BNP_AllDayEvent"))
                .AppointmentStartDate = ItemDate(ItemText(Values, "PR_START_DATE"))
                .AppointmentEndDate = ItemDate(ItemText(Values, "PR_END_DATE"))
                If Not .AllDayEvent Then
                    If .AppointmentStartDate > Date.MinValue Then .AppointmentStartDate = .AppointmentStartDate.AddMinutes(-UserUtcOffset)
                    If .AppointmentEndDate > Date.MinValue Then .AppointmentEndDate = .AppointmentEndDate.AddMinutes(-UserUtcOffset)
                End If
                .IsRecurring = If(ItemFlag(ItemText(Values, "PR_BNP_IsRecurring")), -1, 0)
                .RecurrenceType = CType(CInt(ItemNumber(ItemText(Values, "PR_BNP_RecurrenceType"))), AppointmentItem.AppointmentRecurrenceType)
                .RecurrenceInterval = CInt(ItemNumber(ItemText(Values, "PR_BNP_RecurrenceInterval")))
                .RecurrenceInstance = CInt(ItemNumber(ItemText(Values, "PR_BNP_RecurrenceInstance")))
                .NoEndDate = If(ItemFlag(ItemText(Values, "PR_BNP_NoEndDate")), -1, 0)
                .Occurrences = CInt(ItemNumber(ItemText(Values, "PR_BNP_Occurrences")))
                .RecurrenceDayOfWeekMask = CInt(ItemNumber(ItemText(Values, "PR_BNP_RecurrenceDayOfWeekMask")))
                .RecurrenceDayOfMonth = CInt(ItemNumber(ItemText(Values, "PR_BNP_RecurrenceDayOfMonth")))
                .RecurrenceMonthOfYear = CInt(ItemNumber(ItemText(Values, "PR_BNP_RecurrenceMonthOfYear")))
                .PatternStartDate = ItemDate(ItemText(Values, "PR_BNP_PatternStartDate"))
                .PatternEndDate = ItemDate(ItemText(Values, "PR_BNP_PatternEndDate"))
            End With
        End Sub
    End Class

    Public Class FreeBusy
        ''' <summary>
        ''' Every occurrence (in UTC) that overlaps the range, recurring appointments expanded by
        ''' their pattern: daily, weekly by day mask, monthly on a day, yearly on a date, every
        ''' Interval days, weeks, months or years, up to the end date or the count where set. Each
        ''' occurrence keeps the local time of the first in the mailbox's time zone.
        ''' </summary>
        Public Function GetAppointmentOccurrencesForRange(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RangeStart As Date, ByVal RangeEnd As Date, ByVal Options As Integer, ByVal Folder As String) As List(Of AppointmentItem.AppointmentItemProps)
            Dim oOccurrences As New List(Of AppointmentItem.AppointmentItemProps)
            Dim oZone As Administration.TimeZoneItem = Administration.modTimeZone.GetTimeZonebyID(MailboxValue(Postoffice, Mailbox, "Mailbox", "TimeZone"))
            For Each oItem In ReadItems(Postoffice, Mailbox, Folder)
                Dim oProps As New AppointmentItem.AppointmentItemProps With {.ID = oItem.Key}
                AppointmentItems.FillProps(oProps, oItem.Value, 0)
                Dim oDuration As TimeSpan = oProps.AppointmentEndDate - oProps.AppointmentStartDate
                Dim dLocalStart As Date = oProps.AppointmentStartDate
                Dim bLocalTime As Boolean = oZone IsNot Nothing AndAlso Not oProps.AllDayEvent
                If bLocalTime Then dLocalStart += oZone.GetUtcOffset(dLocalStart, DateTimeKind.Utc)
                For Each iDays As Integer In OccurrenceDays(oProps, RangeEnd)
                    Dim dStart As Date = dLocalStart.AddDays(iDays)
                    If bLocalTime Then dStart -= oZone.GetUtcOffset(dStart, DateTimeKind.Unspecified)
                    If dStart >= RangeEnd Then Exit For
                    If dStart + oDuration > RangeStart OrElse (dStart >= RangeStart AndAlso oDuration.Ticks = 0) Then
                        Dim oOccurrence = oProps.Copy()
                        oOccurrence.AppointmentStartDate = dStart
                        oOccurrence.AppointmentEndDate = dStart + oDuration
                        oOccurrences.Add(oOccurrence)
                    End If
                Next
            Next
            oOccurrences.Sort(Function(a, b) a.AppointmentStartDate.CompareTo(b.AppointmentStartDate))
            Return oOccurrences
        End Function

        ''' <summary>
        ''' The days from the first occurrence to each occurrence, in order, for twenty years at
        ''' most.
        ''' </summary>
        Private Shared Iterator Function OccurrenceDays(ByVal Props As AppointmentItem.AppointmentItemProps, ByVal RangeEnd As Date) As IEnumerable(Of Integer)
            If Props.IsRecurring = 0 Then
                Yield 0
                Return
            End If
            Dim dFirst As Date = If(Props.PatternStartDate > Date.MinValue, Props.PatternStartDate.Date, Props.AppointmentStartDate.Date)
            Dim dLast As Date = dFirst.AddYears(20)
            If Props.NoEndDate = 0 AndAlso Props.PatternEndDate > Date.MinValue AndAlso Props.PatternEndDate < dLast Then dLast = Props.PatternEndDate.Date
            If RangeEnd < dLast.AddDays(-1) Then dLast = RangeEnd.Date.AddDays(1)
            Dim iInterval As Integer = Math.Max(1, Props.RecurrenceInterval)
            Dim iDayOfMonth As Integer = If(Props.RecurrenceDayOfMonth > 0, Props.RecurrenceDayOfMonth, dFirst.Day)
            Dim iMonth As Integer = If(Props.RecurrenceMonthOfYear > 0, Props.RecurrenceMonthOfYear, dFirst.Month)
            Dim dFirstWeek As Date = dFirst.AddDays(-CInt(dFirst.DayOfWeek))
            Dim iCount As Integer = 0
            Dim dDay As Date = dFirst
            While dDay <= dLast
                Dim bMatch As Boolean
                Select Case Props.RecurrenceType
                    Case AppointmentItem.AppointmentRecurrenceType.Daily
                        bMatch = (dDay - dFirst).Days Mod iInterval = 0
                    Case AppointmentItem.AppointmentRecurrenceType.Weekly
                        bMatch = (Props.RecurrenceDayOfWeekMask And (1 << CInt(dDay.DayOfWeek))) <> 0 AndAlso ((dDay - dFirstWeek).Days \ 7) Mod iInterval = 0
                    Case AppointmentItem.AppointmentRecurrenceType.Monthly
                        bMatch = dDay.Day = iDayOfMonth AndAlso ((dDay.Year - dFirst.Year) * 12 + dDay.Month - dFirst.Month) Mod iInterval = 0
                    Case AppointmentItem.AppointmentRecurrenceType.Yearly
                        bMatch = dDay.Day = iDayOfMonth AndAlso dDay.Month = iMonth AndAlso (dDay.Year - dFirst.Year) Mod iInterval = 0
                    Case Else
                        bMatch = dDay = dFirst
                End Select
                If bMatch Then
                    Yield (dDay - dFirst).Days
                    iCount += 1
                    If Props.Occurrences > 0 AndAlso iCount >= Props.Occurrences Then Return
                End If
                dDay = dDay.AddDays(1)
            End While
        End Function
    End Class

End Namespace
