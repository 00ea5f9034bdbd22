''' <summary>
''' A timebox picker whose value is stored as 12-hour text. Reading TimeValue tries "h:mm tt" in the
''' invariant culture, then TimeSpan.TryParse, and gives midnight when the value is empty or both
''' parses fail. Writing maps hour 0 to 12 AM, hour 12 to PM and hours 13–23 to 1–11 PM, so 14:05
''' becomes "2:05 PM" and 00:30 becomes "12:30 AM"; days and seconds are dropped. Options builds the
''' picker's JSON settings from the mode, the current value and the focus, clear-button and collapse
''' flags, with 12-hour output fixed.
''' </summary>
Public Class TimePicker
    Inherits DateTimePickerBase
    Private _CollapseButtons As Boolean = False
    ''' <summary>
    ''' 12 or 24
    ''' </summary>
    ''' <remarks></remarks>
    Private _TimeFormat As Integer = 24

    Public Sub New()
        Me.Mode = "timebox"
    End Sub

    Public Property TimeValue As TimeSpan
        Get
            Dim oDefaultTime As New TimeSpan(0, 0, 0)
            If Not String.IsNullOrEmpty(Me.Value) Then
                Dim oParsedTime As DateTime
                If DateTime.TryParseExact(Me.Value, "h:mm tt", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, oParsedTime) Then
                    oDefaultTime = oParsedTime.TimeOfDay
                Else
                    TimeSpan.TryParse(Me.Value, oDefaultTime)
                End If
            End If
            Return oDefaultTime
        End Get
        Set(value As TimeSpan)
            Dim hours As Int32 = value.Hours
            Dim minutes As Int32 = value.Minutes
            Dim sMeridiem As String = "AM"

            If hours = 0 Then
                hours = 12
            ElseIf hours = 12 Then
                sMeridiem = "PM"
            ElseIf hours > 12 Then
                hours = hours - 12
                sMeridiem = "PM"
            End If

            Me.Value = String.Format("{0}:{1:d2} {2}", hours, minutes, sMeridiem)
        End Set
    End Property

    Public Property CollapseButtons As Boolean
        Get
            Return _CollapseButtons
        End Get
        Set(value As Boolean)
            _CollapseButtons = value
        End Set
    End Property

    Public Property TimeFormat As Integer
        Get
            Return _TimeFormat
        End Get
        Set(value As Integer)
            _TimeFormat = value
        End Set
    End Property

    Public ReadOnly Property Options As String
        Get
            Return String.Format("{{""mode"":""{0}"", ""overrideTimeFormat"":12,""overrideTimeOutput"":""%-l:%M %p"", ""defaultValue"":""{1}"", ""useFocus"":{2}, ""useClearButton"":{3}, ""useCollapsedBut"":{4}}}", Me.Mode, Me.Value, Me.UseFocus.ToString.ToLower, Me.ShowClearButton.ToString.ToLower, Me.CollapseButtons.ToString.ToLower)
        End Get
    End Property
End Class
