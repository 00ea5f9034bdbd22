''' <summary>
''' Holds one appointment's id, name, place, start and end times and all-day flag, and derives
''' display labels from them. StartDateDisplay passes StartTime through the shared GetDateDisplay,
''' and StartTimeDisplay formats the clock time unless AllDay is set. The labels are worked out on
''' each read, so they follow later changes to StartTime, AllDay or the local clock.
''' </summary>
Public Class AppointmentData
    Private _Id As String

    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal Value As String)
            _Id = Value
        End Set
    End Property

    Private _DisplayName As String

    Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal Value As String)
            _DisplayName = Value
        End Set
    End Property


    Private _Location As String

    Public Property Location() As String
        Get
            Return _Location
        End Get
        Set(ByVal Value As String)
            _Location = Value
        End Set
    End Property

    Private _StartTime As Date

    Public Property StartTime() As Date
        Get
            Return _StartTime
        End Get
        Set(ByVal Value As Date)
            _StartTime = Value
        End Set
    End Property

    Private _EndTime As Date

    Public Property EndTime() As Date
        Get
            Return _EndTime
        End Get
        Set(ByVal Value As Date)
            _EndTime = Value
        End Set
    End Property

    ''' <summary>
    ''' A new appointment is not all-day, so it shows its start time until this flag is set.
    ''' </summary>
    Private _AllDay As Boolean = False

    Public Property AllDay() As Boolean
        Get
            Return _AllDay
        End Get
        Set(ByVal Value As Boolean)
            _AllDay = Value
        End Set
    End Property

    Public ReadOnly Property StartDateDisplay() As String
        Get
            Return GetDateDisplay(StartTime)
        End Get
    End Property

    ''' <summary>
    ''' Turns a date into a short label relative to the local clock: Yesterday, Today, Tomorrow,
    ''' a weekday for 2 to 6 days ahead, else a culture-formatted date.
    ''' </summary>
    Public Shared Function GetDateDisplay(ByVal DateValue As DateTime) As String
        Dim Result As String = String.Empty
        ' Only the date parts are compared, so 23:59 today against 00:01 now still gives 0
        ' days and "Today".
        Dim Days As TimeSpan = DateValue.Date - DateTime.Now.Date

        ' Example: a date two days before today gives -2, matches none of the relative labels and
        ' falls through to the year check.
        If Days.TotalDays = -1 Then
            Result = "Yesterday"
        ElseIf Days.TotalDays = 0 Then
            Result = "Today"
        ElseIf Days.TotalDays = 1 Then
            Result = "Tomorrow"
        ElseIf Days.TotalDays > 1 AndAlso Days.TotalDays < 7 Then
            Result = DateValue.ToString("ddddd")
        ElseIf DateValue.Year = DateTime.Now.Year Then
            Result = DateValue.ToString("m")
        Else
            Result = DateValue.ToString("d")
        End If

        Return Result
    End Function

    Public ReadOnly Property StartTimeDisplay() As String
        Get
            ' All-day appointments show no time.
            Return CStr(IIf(AllDay, String.Empty, StartTime.ToString("t")))
        End Get
    End Property
End Class
