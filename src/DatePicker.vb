Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylaTia.Administration.Localization

''' <summary>
''' Date-only picker in calbox mode; Options builds the settings object for the client widget.
''' </summary>
Public Class DatePicker
    Inherits DateTimePickerBase


    ''' <summary>
    ''' Parse the widget's date value into a DateTime
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DateValue As Date
        Get
            Dim dtValue As Date = DateTime.Now.Date

            ' An empty Value reads as today's date.
            If Not String.IsNullOrEmpty(Value) Then

                DateTime.TryParse(Value, dtValue)
            End If

            Return dtValue
        End Get
        Set(value As Date)
            ' Written as yyyy-MM-dd, so month 3 day 5 ends in "03-05", matching overrideDateFormat
            ' %Y-%m-%0d below.
            Me.Value = value.ToString("yyyy-MM-dd")
        End Set
    End Property

    Private _ShowTodayButton As Boolean = False
    Public Property ShowTodayButton As Boolean
        Get
            Return _ShowTodayButton
        End Get
        Set(value As Boolean)
            _ShowTodayButton = value
        End Set
    End Property

    Public Sub New()

        Me.Mode = "calbox" ' Point and click datepicker

    End Sub

    Public ReadOnly Property Options As String
        Get
            ' The session language picks the calendar locale; with none set, "en" is used.
            Dim sLanguage As String = Session("lang")

            If String.IsNullOrEmpty(sLanguage) Then

                sLanguage = "en"    ' Default to English if language not set

            End If

            Dim sLocaleId As String = Administration.Localization.GetCalendarLocaleById(sLanguage)

            Dim sOptions As String = ""
            ' Booleans are lowercased so True becomes the JSON literal true.
            sOptions = String.Format("""mode"":""{0}"", ""defaultValue"": ""{1}"", ""useFocus"": {2}, ""useClearButton"": {3}, ""useTodayButton"": {4}", Me.Mode, Me.Value, Me.UseFocus.ToString.ToLower, Me.ShowClearButton.ToString.ToLower, Me.ShowTodayButton.ToString.ToLower)

            ' Localize it
            sOptions &= String.Format(", ""useLang"":""{0}""", sLocaleId)

            ' This is the date format that the server understands for the model value
            ' and the format returned when the user selects a value from the date picker

            sOptions &= String.Format(", ""overrideDateFormat"":""{0}""", "%Y-%m-%0d")

            ' Returns a braced object such as {"mode":"calbox", ...}.
            Return "{" & sOptions & "}"

        End Get
    End Property

End Class
