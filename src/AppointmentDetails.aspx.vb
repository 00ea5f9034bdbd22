' Shows, edits and saves one calendar item held in Item under ItemId. Typed properties wrap
' Item.GetProperty and SetProperty, give defaults while CreationMode is on, and cache the subject,
' start, end and all-day flag in fields. Populate fills the form controls from these properties,
' PopulateFromPostBack refills them from the posted request, and ValidateDetails rejects an end
' that is not after the start. SetItemProperties writes the posted values back through the
' setters, then the recurrence, then a vCalendar text built from the same values. Timed start and
' end times are stored shifted by UserUtcOffset minutes from the time that was entered.
Imports Htmlcontrols = System.Web.UI.HtmlControls
Imports CylaTia.Administration

Partial Public Class AppointmentDetails
  Inherits ItemDetailsPage

  ''' <summary>
  ''' Sets the document and page titles to the subject, then gives each form field the label text
  ''' that GetText looks up.
  ''' </summary>
  Protected Sub PageLoadHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    AppointmentDetailsDocument.Title = AppointmentDisplayName
    AppointmentDetailsPage.Title = AppointmentDisplayName

    StartDate.Label = GetText("[ME_TXT-StartDate]", True)
    StartTime.Label = GetText("[ME_TXT-StartTime]", True)
    EndDate.Label = GetText("[ME_TXT-EndBy]", True)
    EndTime.Label = GetText("[ME_TXT-FinishTime]", True)
    Recurrence.Label = GetText("[ME_TXT-Recurrence]", True)
    AllDay.Label = GetText("[ME_TXT-AllDayEvent]", True)
    Description.Label = GetText("[ME_TXT-Description]", True)
    Location.Label = GetText("[ME_TXT-Location]", True)
    Notes.Label = GetText("[ME_TXT-Notes]", True)
  End Sub

  ''' <summary>
  ''' Cache for the date, all-day and recurrence data read from Item; the flag below, not a Nothing
  ''' check, marks it as filled.
  ''' </summary>
  Private _AppointmentProperties As CylaTia.Appointments.AppointmentItem.AppointmentItemProps
  Private _AppointmentPropertiesLoaded As Boolean = False

  ''' <summary>
  ''' Fills the cache on the first read only: a new props object gets ID = ItemId, and
  ''' GetAppointmentItemProps fills it from Item using UserUtcOffset. Later reads in the same page
  ''' instance reuse it, so values written to Item afterwards are not seen here.
  ''' </summary>
  Private ReadOnly Property AppointmentProperties As CylaTia.Appointments.AppointmentItem.AppointmentItemProps
    Get
      If Not _AppointmentPropertiesLoaded Then
        _AppointmentProperties = New CylaTia.Appointments.AppointmentItem.AppointmentItemProps()
        _AppointmentProperties.ID = ItemId
        CylaTia.Appointments.AppointmentItems.GetAppointmentItemProps(_AppointmentProperties, Item,
            UserUtcOffset, Nothing)
        _AppointmentPropertiesLoaded = True
      End If

      Return _AppointmentProperties
    End Get
  End Property

  Private _DisplayName As String
  Public Property AppointmentDisplayName As String
    Get
      ' Only a non-empty cached name is reused, so an empty subject is read again on every call.
      ' In CreationMode the name is empty, and with no Item it stays Nothing.
      If String.IsNullOrEmpty(_DisplayName) Then
        If CreationMode Then
          _DisplayName = ""
        ElseIf Item IsNot Nothing Then
          ' The setter stores PR_SUBJECT MIME-header encoded, and the value read back is passed
          ' through WebPrep_Subject for display.
          _DisplayName = MessageList.WebPrep_Subject(Item.GetProperty(ItemId, "PR_SUBJECT"))
        End If
      End If

      Return _DisplayName
    End Get
    Set(ByVal value As String)
      ' The raw value is cached first, so the getter, and the vCalendar summary in
      ' SetItemProperties, return it without reading Item again.
      _DisplayName = value
      If Item IsNot Nothing Then
        Item.SetProperty(ItemId, "PR_SUBJECT", PriraTo.TransferEncoding.EncodeMIMEHeader(value, "UTF-8", False, False), -1)
      End If
    End Set
  End Property

  Public Property AppointmentLocation As String
    Get
      ' Not cached: each read goes back to PR_LOCATION, and a new appointment always shows an
      ' empty location.
      Dim sLocation As String = String.Empty
      If CreationMode = False AndAlso Item IsNot Nothing Then
        sLocation = CylaTia.Messages.MailMessages.WebPrep_Subject(Item.GetProperty(ItemId, "PR_LOCATION"))
      End If


      Return sLocation
    End Get
    Set(ByVal value As String)
      If Item IsNot Nothing Then
        Item.SetProperty(ItemId, "PR_LOCATION", PriraTo.TransferEncoding.EncodeMIMEHeader(value, "UTF-8", False, False), -1)
      End If
    End Set
  End Property

  Private _AppointmentStartTime As DateTime = DateTime.MinValue
  Public Property AppointmentStartTime As DateTime
    Get
      ' DateTime.MinValue marks the start as not yet known, so it is worked out once and then
      ' kept.
      If _AppointmentStartTime = DateTime.MinValue Then
        If (CreationMode) Then
          ' The start begins as UtcNow moved back by UserUtcOffset minutes; an offset of -120
          ' turns 12:37 UTC into 14:37.
          _AppointmentStartTime = DateTime.UtcNow.AddMinutes(-UserUtcOffset)
          _AppointmentStartTime = _AppointmentStartTime.AddHours(1)
          ' These steps round up to the start of the next hour: local 14:37:12.500 becomes
          ' 15:37:12.500, then 15:00:00.000.
          _AppointmentStartTime = _AppointmentStartTime.AddMinutes(-_AppointmentStartTime.Minute)
          _AppointmentStartTime = _AppointmentStartTime.AddSeconds(-_AppointmentStartTime.Second)
          _AppointmentStartTime = _AppointmentStartTime.AddMilliseconds(-_AppointmentStartTime.Millisecond)
        Else
          ' An existing appointment takes the start already read into AppointmentProperties.
          _AppointmentStartTime = AppointmentProperties.AppointmentStartDate
        End If
      End If

      Return _AppointmentStartTime
    End Get
    Set(ByVal value As DateTime)
      ' The shift applies only when the all-day flag was set or read earlier and is False; a flag
      ' that has not been touched leaves the value as given.
      If _AppointmentAllDay.HasValue AndAlso Not _AppointmentAllDay.Value Then
        value = value.AddMinutes(UserUtcOffset)
      End If

      ' The cache holds the shifted value, so later reads of the getter return the stored time,
      ' not the time that was entered.
      _AppointmentStartTime = value
      If (Item IsNot Nothing) Then
        Item.SetProperty(ItemId, "PR_START_DATE", _AppointmentStartTime, -1)
      End If
    End Set
  End Property

  Private _AppointmentEndTime As DateTime = DateTime.MinValue
  Public Property AppointmentEndTime As DateTime
    Get
      If _AppointmentEndTime = DateTime.MinValue Then
        If (CreationMode) Then
          ' A new appointment lasts one hour from the default start, so a 15:00 start gives a
          ' 16:00 end.
          _AppointmentEndTime = AppointmentStartTime.AddHours(1)
        Else
          _AppointmentEndTime = AppointmentProperties.AppointmentEndDate
        End If
      End If

      Return _AppointmentEndTime
    End Get
    Set(ByVal value As DateTime)
      ' Same rule as the start setter: timed ends are shifted by UserUtcOffset, and all-day ends
      ' are kept as given.
      If _AppointmentAllDay.HasValue AndAlso Not _AppointmentAllDay.Value Then
        value = value.AddMinutes(UserUtcOffset)
      End If

      _AppointmentEndTime = value
      If (Item IsNot Nothing) Then
        Item.SetProperty(ItemId, "PR_END_DATE", value, -1)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Nothing means the flag has not been read or set yet; the date setters test HasValue on this
  ''' field directly rather than calling the property.
  ''' </summary>
  Private _AppointmentAllDay As Nullable(Of Boolean) = Nothing
  Public Property AppointmentAllDay As Boolean
    Get
      If Not _AppointmentAllDay.HasValue Then
        ' Read lazily from AppointmentProperties, even in CreationMode, and kept from then on.
        _AppointmentAllDay = AppointmentProperties.AllDayEvent
      End If
      Return _AppointmentAllDay
    End Get
    Set(ByVal value As Boolean)
      _AppointmentAllDay = value
      If (Item IsNot Nothing) Then
        Item.SetProperty(ItemId, "PR_BNP_AllDayEvent", value, -1)
      End If
    End Set
  End Property

  Public Property AppointmentNotes As String
    Get
      Dim sAppointmentNotes As String = String.Empty

      If CreationMode = False AndAlso Item IsNot Nothing Then
        ' The body goes through the same WebPrep_Subject helper as the subject and the location.
        sAppointmentNotes = CylaTia.Messages.MailMessages.WebPrep_Subject(Item.GetProperty(ItemId, "PR_BODY"))
      End If

      Return sAppointmentNotes
    End Get
    Set(ByVal value As String)
      If Item IsNot Nothing Then
        ' The value is trimmed and then encoded before storing, so callers must pass a string, not
        ' Nothing.
        Item.SetProperty(ItemId, "PR_BODY", modCalendar.EncodeDataString(value.Trim(), "UTF-8", True), -1)
      End If
    End Set
  End Property

  Public Property AppointmentBusyStatus As Integer
    Get
      ' 2 is the default for a new appointment and matches the Busy option that LoadFormOptions
      ' marks with True.
      Dim busyStatusValue = 2
      If CreationMode = False AndAlso Item IsNot Nothing Then
        busyStatusValue = CInt(Item.GetProperty(ItemId, "PR_BNP_BusyStatus"))
      End If
      Return busyStatusValue
    End Get
    Set(ByVal value As Integer)
      If Item IsNot Nothing Then
        Item.SetProperty(ItemId, "PR_BNP_BusyStatus", value, -1)
      End If
    End Set
  End Property

  Public Property AppointmentSensitivity As Integer
    Get
      ' 0 is the default for a new appointment and matches the Normal option's value.
      Dim sensitivityValue = 0
      If CreationMode = False AndAlso Item IsNot Nothing Then
        sensitivityValue = CInt(Item.GetProperty(ItemId, "PR_SENSITIVITY"))
      End If
      Return sensitivityValue
    End Get
    Set(ByVal value As Integer)
      If Item IsNot Nothing Then
        Item.SetProperty(ItemId, "PR_SENSITIVITY", value, -1)
      End If
    End Set
  End Property

  Public Property AppointmentReminderStatus As Integer
    Get
      ' -1 stands for no reminder, the value of the None option; minutes are returned only when
      ' PR_BNP_ReminderSet is true.
      Dim reminderMinutes = -1
      If CreationMode = False AndAlso Item IsNot Nothing Then
        Dim reminderSet As Boolean = Item.GetProperty(ItemId, "PR_BNP_ReminderSet")
        If reminderSet Then
          reminderMinutes = CInt(Item.GetProperty(ItemId, "PR_BNP_ReminderMinutesBeforeStart"))
        End If
      End If
      Return reminderMinutes
    End Get
    Set(ByVal value As Integer)
      If Item IsNot Nothing Then
        ' Any negative value turns the reminder off. The minutes are written only when it is on,
        ' so turning it off leaves the old minutes stored: 15 writes True and 15, while -1 writes
        ' only False.
        Dim reminderSet = value >= 0
        Item.SetProperty(ItemId, "PR_BNP_ReminderSet", reminderSet, -1)
        If reminderSet Then
          Item.SetProperty(ItemId, "PR_BNP_ReminderMinutesBeforeStart", value, -1)
        End If
      End If
    End Set
  End Property

  Protected Overrides ReadOnly Property FolderName As String
    Get
      Return "Calendar"
    End Get
  End Property

  Protected Overrides ReadOnly Property ItemClass As Long
    Get
      Return 2
    End Get
  End Property

  Protected Overrides ReadOnly Property ListPage As String
    Get
      ' The query value is the current time as an OLE Automation date, so each call gives a
      ' different URL.
      Return "AppointmentList.aspx?DTS=" & CStr(Now.ToOADate())
    End Get
  End Property

  ''' <summary>
  ''' Appends weekly, monthly and yearly choices, with labels taken from the start date, after the
  ''' entries from LoadFormOptions, then selects the entry that matches the stored pattern.
  ''' DayOfWeek prints its English name and format "m" gives month and day, so a Tuesday start shows
  ''' "Every Tuesday".
  ''' </summary>
  Private Sub LoadRecurrenceOptions()
    Dim recurPatternWeekly As SelectOption = LoadControl("Controls/SelectOption.ascx")
    recurPatternWeekly.Text = String.Format("Every {0}", AppointmentStartTime.DayOfWeek)
    recurPatternWeekly.Value = "weekly"
    Recurrence.Options.Add(recurPatternWeekly)

    Dim recurPatternMonthly As SelectOption = LoadControl("Controls/SelectOption.ascx")
    recurPatternMonthly.Text = String.Format("Day {0} of every month", AppointmentStartTime.Day)
    recurPatternMonthly.Value = "monthly"
    Recurrence.Options.Add(recurPatternMonthly)

    Dim recurPatternYearly As SelectOption = LoadControl("Controls/SelectOption.ascx")
    recurPatternYearly.Text = String.Format("Every {0}", AppointmentStartTime.Date.ToString("m"))
    recurPatternYearly.Value = "yearly"
    Recurrence.Options.Add(recurPatternYearly)

    With AppointmentProperties
      ' A zero IsRecurring selects onetime; any other value goes through the pattern checks below.
      If Not .IsRecurring = 0 Then

        Dim noEndDate As Long = -1
        ' -1 is the numeric form of VB True, meaning no end date; any other NoEndDate value counts
        ' as using an end date.
        Dim usesEndDate = Not (.NoEndDate = noEndDate)
        Dim usesOccurrences = (AppointmentProperties.Occurrences > 0)
        Dim usesInstance = (AppointmentProperties.RecurrenceInstance > 0)
        Dim hasInterval = (AppointmentProperties.RecurrenceInterval > 1)

        ' An end date, an occurrence count, an instance or an interval above 1 cannot be shown by
        ' the simple choices, so any one of them makes the item complex.
        Dim isComplex = usesEndDate Or usesOccurrences Or usesInstance Or hasInterval

        If Not isComplex Then
          Select Case AppointmentProperties.RecurrenceType
            Case CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Daily
              Recurrence.Value = "daily"
            Case CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Weekly
              ' WeekdaysMask 62 sets bits 1 to 5, Monday to Friday in DayOfWeek numbering, where
              ' Sunday is 0. A mask counts as weekly only when it is the start day's single bit,
              ' so a Wednesday start (3) needs mask 8.
              If AppointmentProperties.RecurrenceDayOfWeekMask = WeekdaysMask Then
                Recurrence.Value = "weekdays"
              ElseIf AppointmentProperties.RecurrenceDayOfWeekMask = 2 ^ CInt(AppointmentStartTime.DayOfWeek) Then
                Recurrence.Value = "weekly"
              Else
                isComplex = True
              End If
            Case CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Monthly
              Recurrence.Value = "monthly"
            Case CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.HalfYearly
              isComplex = True
            Case CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Yearly
              Recurrence.Value = "yearly"
            Case CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.YearNth
              isComplex = True
            Case Else
              isComplex = True
          End Select
        End If

        If isComplex Then
          ' Other is added only here, so it is offered only for items whose stored pattern cannot
          ' be rebuilt from the simple choices.
          Dim recurChoiceOther As SelectOption = LoadControl("Controls/SelectOption.ascx")
          recurChoiceOther.Text = "Other"
          recurChoiceOther.Value = "other"
          Recurrence.Options.Add(recurChoiceOther)
          Recurrence.Value = "other"
        End If
      Else
        Recurrence.Value = "onetime"
      End If

    End With


  End Sub


  ''' <summary>
  ''' Turns the chosen recurrence value into pattern properties on Item: no end date, interval 1, no
  ''' instance and no occurrence count. Item is used without a Nothing check, unlike the property
  ''' setters.
  ''' </summary>
  Private Sub UpdateRecurrenceFromForm(ByVal RecurValue As String)

    Dim addRecurrence As Boolean = True
    Dim isRecurring As Boolean = Not (RecurValue = "onetime")

    Dim noEndDate As Boolean = True

    Dim patternType As Integer = 0

    Dim recurrenceInstance As Integer = 0
    Dim recurrenceInterval As Integer = 1
    Dim dayMask As Integer = 0
    Dim dayOfMonth As Integer = 0
    Dim monthOfYear As Integer = 0
    ' The setter added UserUtcOffset to the start of a timed appointment, so subtracting it here
    ' gives the entered local time again. With UserUtcOffset = 60 and 09:00 entered, the stored
    ' start is 10:00 and the pattern start is 09:00. All-day starts are stored unshifted.
    Dim patternStart As Date = If(AppointmentAllDay, AppointmentStartTime, AppointmentStartTime.AddMinutes(-UserUtcOffset))
    Dim patternEnd As Date = Date.MaxValue
    Dim occurrences As Integer = 0

    ' Each weekday maps to one bit, 2 to the power of DayOfWeek, so a Friday start (5) gives 32.
    ' The day and month are taken from the pattern start for the monthly and yearly patterns.
    dayMask = 2 ^ CInt(patternStart.DayOfWeek)

    dayOfMonth = patternStart.Day
    monthOfYear = patternStart.Month

    Select Case RecurValue
      Case "daily"
        patternType = CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Daily
      Case "weekdays"
        patternType = CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Weekly
        dayMask = WeekdaysMask
      Case "weekly"
        patternType = CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Weekly
      Case "monthly"
        patternType = CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Monthly
      Case "yearly"
        patternType = CylaTia.Appointments.AppointmentItem.AppointmentRecurrenceType.Yearly
      Case "onetime"
        ' Only PR_BNP_IsRecurring is written, as False.
      Case Else
        ' "other" or any unknown value leaves the stored recurrence properties as they are.
        addRecurrence = False
    End Select

    If addRecurrence Then
      Item.SetProperty(ItemId, "PR_BNP_IsRecurring", isRecurring, -1)
      If isRecurring Then
        ' All the pattern properties are written together, so any earlier end date, count or
        ' interval is replaced by the simple defaults set above.
        Item.SetProperty(ItemId, "PR_BNP_RecurrenceType", patternType, -1)
        Item.SetProperty(ItemId, "PR_BNP_RecurrenceInstance", recurrenceInstance, -1)
        Item.SetProperty(ItemId, "PR_BNP_RecurrenceInterval", recurrenceInterval, -1)
        Item.SetProperty(ItemId, "PR_BNP_NoEndDate", noEndDate, -1)
        Item.SetProperty(ItemId, "PR_BNP_PatternStartDate", patternStart, -1)
        Item.SetProperty(ItemId, "PR_BNP_PatternEndDate", patternEnd, -1)
        Item.SetProperty(ItemId, "PR_BNP_Occurrences", occurrences, -1)
        Item.SetProperty(ItemId, "PR_BNP_RecurrenceDayOfWeekMask", dayMask, -1)
        Item.SetProperty(ItemId, "PR_BNP_RecurrenceDayOfMonth", dayOfMonth, -1)
        Item.SetProperty(ItemId, "PR_BNP_RecurrenceMonthOfYear", monthOfYear, -1)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Adds the fixed choices. The third argument is True on None and on Busy, the same values the
  ''' getters give a new appointment. Recurrence gets only its first three entries here, and
  ''' LoadRecurrenceOptions appends the rest, so both callers run this first.
  ''' </summary>
  Public Sub LoadFormOptions()
    With Recurrence
      .AddOption(GetText("[ME_TXT-None]", True), "onetime", True)
      .AddOption(GetText("[ME_TXT-Daily]", True), "daily", False)
      .AddOption(GetText("[ME_TXT-EveryWeekday]", True), "weekdays", False)
    End With
    With BusyStatus
      .Label = GetText("[ME_TXT-FreeAndBusyTimes]", True)
      .AddOption(GetText("[ME_TXT-Free]", True), "0", False)
      .AddOption(GetText("[ME_TXT-Tentative]", True), "1", False)
      .AddOption(GetText("[ME_TXT-Busy]", True), "2", True)
      .AddOption(GetText("[ME_TXT-OutofOffice]", True), "3", False)
    End With
    With Sensitivity
      .Label = GetText("[ME_TXT-Sensitivity]", True)
      .AddOption(GetText("[ME_TXT-Normal]", True), "0", False)
      .AddOption(GetText("[ME_TXT-Confidential]", True), "1", False)
      .AddOption(GetText("[ME_TXT-Private]", True), "2", False)
      .AddOption(GetText("[ME_TXT-Personal]", True), "3", False)
    End With
    With Reminder
      Dim minutesSuffix = GetText("[ME_TXT-Minutes]", True)
      Dim hourSuffix = GetText("[ME_TXT-Hour]", True)
      Dim hoursSuffix = GetText("[ME_TXT-Hours]", True)

      .Label = GetText("[ME_TXT-Reminder]", True)
      ' Values are minutes before the start: an hour counts as 60, so 2 hours is 120 and one day
      ' is 1440. -1 means none, as AppointmentReminderStatus expects.
      .AddOption(GetText("[ME_TXT-None]", True), "-1", False)
      .AddOption(GetText("[ME_TXT-StartTime]", True), "0", False)
      .AddOption(String.Format("5 {0}", minutesSuffix), "5", False)
      .AddOption(String.Format("10 {0}", minutesSuffix), "10", False)
      .AddOption(String.Format("15 {0}", minutesSuffix), "15", False)
      .AddOption(String.Format("30 {0}", minutesSuffix), "30", False)
      .AddOption(String.Format("1 {0}", hourSuffix), "60", False)
      .AddOption(String.Format("2 {0}", hoursSuffix), "120", False)
      .AddOption(String.Format("3 {0}", hoursSuffix), "180", False)
      .AddOption(String.Format("4 {0}", hoursSuffix), "240", False)
      .AddOption(String.Format("5 {0}", hoursSuffix), "300", False)
      .AddOption(String.Format("6 {0}", hoursSuffix), "360", False)
      .AddOption(String.Format("7 {0}", hoursSuffix), "420", False)
      .AddOption(String.Format("8 {0}", hoursSuffix), "480", False)
      .AddOption(String.Format("9 {0}", hoursSuffix), "540", False)
      .AddOption(String.Format("10 {0}", hoursSuffix), "600", False)
      .AddOption(String.Format("11 {0}", hoursSuffix), "660", False)
      .AddOption(String.Format("12 {0}", hoursSuffix), "720", False)
      .AddOption(String.Format("1 {0}", GetText("[ME_TXT-Day]", True)), "1440", False)
      .AddOption(String.Format("2 {0}", GetText("[ME_TXT-Days]", True)), "2880", False)
    End With
  End Sub


  ''' <summary>
  ''' Fills the controls from Item, or from defaults in CreationMode. The option lists are loaded
  ''' before the busy status, sensitivity and reminder values are assigned, and the recurrence value
  ''' is chosen inside LoadRecurrenceOptions.
  ''' </summary>
  Protected Overrides Sub Populate()
    Description.Value = AppointmentDisplayName
    Location.Value = AppointmentLocation
    StartDate.DateValue = AppointmentStartTime.Date
    StartTime.TimeValue = AppointmentStartTime.TimeOfDay
    EndDate.DateValue = AppointmentEndTime.Date
    EndTime.TimeValue = AppointmentEndTime.TimeOfDay
    AllDay.Checked = AppointmentAllDay
    Notes.Value = AppointmentNotes
    Description.Focused = CreationMode

    LoadFormOptions()
    LoadRecurrenceOptions()

    BusyStatus.Value = AppointmentBusyStatus
    Sensitivity.Value = AppointmentSensitivity
    Reminder.Value = AppointmentReminderStatus
  End Sub

  ''' <summary>
  ''' Puts the posted values back into the controls. As in Populate, the option lists are built
  ''' before any value is assigned.
  ''' </summary>
  Protected Overrides Sub PopulateFromPostBack()
    LoadFormOptions()
    LoadRecurrenceOptions()
    Description.Value = ParseRequestArgument("Description", SessionValidation.ArgumentShape.Nothing, "")
    Location.Value = ParseRequestArgument("Location", SessionValidation.ArgumentShape.Nothing, "")
    Dim itemDate As Date
    Dim itemTime As Date
    ' The date and time fields are joined into one string and parsed together; when the parse
    ' fails, the start controls are left as they are.
    If (Date.TryParse(String.Format("{0} {1}", ParseRequestArgument("StartDate", SessionValidation.ArgumentShape.Nothing, ""), ParseRequestArgument("StartTime", SessionValidation.ArgumentShape.Nothing, "")), itemTime)) Then
      StartDate.DateValue = itemTime.Date
      StartTime.TimeValue = itemTime.TimeOfDay
    End If

    If (Date.TryParse(String.Format("{0} {1}", ParseRequestArgument("EndDate", SessionValidation.ArgumentShape.Nothing, ""), ParseRequestArgument("EndTime", SessionValidation.ArgumentShape.Nothing, "")), itemDate)) Then
      EndDate.DateValue = itemDate.Date
      EndTime.TimeValue = itemDate.TimeOfDay
    End If

    ' A checked box posts "on"; an unchecked box posts nothing, so the empty default gives False.
    AllDay.Checked = (ParseRequestArgument("AllDay", SessionValidation.ArgumentShape.Nothing, "") = "on")
    Notes.Value = ParseRequestArgument("Notes", SessionValidation.ArgumentShape.Nothing, "")
    BusyStatus.Value = ParseRequestArgument("BusyStatus", SessionValidation.ArgumentShape.Nothing, "")
    Sensitivity.Value = ParseRequestArgument("Sensitivity", SessionValidation.ArgumentShape.Nothing, "")
    Reminder.Value = ParseRequestArgument("Reminder", SessionValidation.ArgumentShape.Nothing, "")
    Recurrence.Value = ParseRequestArgument("Recurrence", SessionValidation.ArgumentShape.Nothing, "")

    Description.Focused = CreationMode
  End Sub

  ''' <summary>
  ''' Returns True unless both start and end parse and the end is not strictly after the start;
  ''' dates that do not parse pass. Equal times fail, so 10:00 to 10:00 gives False and shows the
  ''' message.
  ''' </summary>
  Protected Overrides Function ValidateDetails() As Boolean
    Dim check = True

    Dim itemDate As Date
    Dim itemTime As Date
    If (Date.TryParse(String.Format("{0} {1}", ParseRequestArgument("StartDate", SessionValidation.ArgumentShape.Nothing, ""), ParseRequestArgument("StartTime", SessionValidation.ArgumentShape.Nothing, "")), itemTime)) AndAlso (Date.TryParse(String.Format("{0} {1}", ParseRequestArgument("EndDate", SessionValidation.ArgumentShape.Nothing, ""), ParseRequestArgument("EndTime", SessionValidation.ArgumentShape.Nothing, "")), itemDate)) Then
      ' The message is set every time but shown only when the check fails.
      Feedback.Message = "An appointment cannot end before it begins."
      check = (itemDate > itemTime)
      Feedback.Visible = Not check
    End If

    Return check
  End Function

  ''' <summary>
  ''' Bits 1 to 5 of the DayOfWeek mask, used both to recognise and to write the every-weekday
  ''' pattern.
  ''' </summary>
  Private Const WeekdaysMask As Integer = 62


  ''' <summary>
  ''' Writes the posted form to Item through the property setters, then the recurrence, then a
  ''' vCalendar text built from the same posted values.
  ''' </summary>
  Protected Overrides Sub SetItemProperties()
    AppointmentDisplayName = ParseRequestArgument("Description", SessionValidation.ArgumentShape.Nothing, "")
    AppointmentLocation = ParseRequestArgument("Location", SessionValidation.ArgumentShape.Nothing, "")
    ' Must come before the start and end setters, which shift timed values by UserUtcOffset only
    ' when this flag is known to be False.
    AppointmentAllDay = (ParseRequestArgument("AllDay", SessionValidation.ArgumentShape.Nothing, "") = "on")
    Dim itemDate As Date
    Dim itemTime As Date
    If (Date.TryParse(String.Format("{0} {1}", ParseRequestArgument("StartDate", SessionValidation.ArgumentShape.Nothing, ""), ParseRequestArgument("StartTime", SessionValidation.ArgumentShape.Nothing, "")), itemTime)) Then
      ' An all-day start keeps only its date, at midnight.
      If AppointmentAllDay Then
        itemTime = itemTime.Date
      End If
      AppointmentStartTime = itemTime
    End If

    If (Date.TryParse(String.Format("{0} {1}", ParseRequestArgument("EndDate", SessionValidation.ArgumentShape.Nothing, ""), ParseRequestArgument("EndTime", SessionValidation.ArgumentShape.Nothing, "")), itemDate)) Then
      If AppointmentAllDay Then
        itemDate = itemDate.Date
        ' A same-day all-day event ends at the next midnight, so it covers one full day. itemTime
        ' holds the truncated start only when the start parsed.
        If itemDate = itemTime Then
          itemDate = itemTime.AddDays(1)
        End If
      End If
      AppointmentEndTime = itemDate
    End If

    AppointmentNotes = ParseRequestArgument("Notes", SessionValidation.ArgumentShape.Nothing, "")
    ' CInt throws on an empty or non-numeric value, so these fields must post numbers such as the
    ' option values from LoadFormOptions.
    AppointmentBusyStatus = CInt(ParseRequestArgument("BusyStatus", SessionValidation.ArgumentShape.Nothing, ""))
    AppointmentSensitivity = CInt(ParseRequestArgument("Sensitivity", SessionValidation.ArgumentShape.Nothing, ""))
    AppointmentReminderStatus = CInt(ParseRequestArgument("Reminder", SessionValidation.ArgumentShape.Nothing, ""))
    'updating recurrence must come last, once all appointment info is stored
    UpdateRecurrenceFromForm(ParseRequestArgument("Recurrence", SessionValidation.ArgumentShape.Nothing, ""))

    ' The posted values, as the getters read the defaults while Op=Add keeps CreationMode on.
    Dim reminderMinutes = CInt(ParseRequestArgument("Reminder", SessionValidation.ArgumentShape.Nothing, ""))
    Dim reminderSet = reminderMinutes >= 0

    ' Builds the vCalendar request from the posted local times and texts. The time zone comes from
    ' UserTimeZoneName, and GMTOffset passes the same UserUtcOffset that the date setters used.
    Dim props As New WebRequest.VCalendarProps
    props.sEncodedLocation = ""
    props.sEncodedSummary = ""
    props.sEncodedDescription = ""
    props.sVAlarmTrigger = ""
    props.sAttendees = ""
    props.sAttendeesList = ""
    props.IsRecurring = 0
    props.sRRule = ""
    props.sLastModified = GetVCalTimeString(DateTime.UtcNow, True, "Z")
    props.TimeZone = UserTimeZoneName
    props.TZInfo = CylaTia.Administration.modTimeZone.GetTimeZonebyID(UserTimeZoneName)
    props.OrganizerEMail = DefaultSender
    props.Description = ParseRequestArgument("Notes", SessionValidation.ArgumentShape.Nothing, "").Trim()
    props.Location = ParseRequestArgument("Location", SessionValidation.ArgumentShape.Nothing, "")
    ' Returns the posted description that the setter cached above, when it is non-empty.
    props.Summary = AppointmentDisplayName
    props.GetUnicode = False
    props.ReminderSet = IIf(reminderSet, "1", "0")
    props.sReminderMinutesBeforeStart = CStr(reminderMinutes)
    props.ItemID = ItemId
    ' The item id serves as both the item reference and the calendar UID.
    props.UID = ItemId
    props.Method = "REQUEST"
    ' The local times as posted, cut to dates for all-day events, not the offset-shifted values
    ' that were stored.
    props.oLocalStartTime = itemTime
    props.oLocalFinishTime = itemDate
    props.GMTOffset = UserUtcOffset
    props.SenderDisplayName = DefaultSender
    Dim VCalObject As String = WebRequest.GetAppointmentAsVCal(props, Item, False)

    ' Written last, after every other property on Item, which is also passed to
    ' GetAppointmentAsVCal.
    Item.SetProperty(ItemId, "PR_BNP_vCalendar", VCalObject, -1)
  End Sub

End Class
