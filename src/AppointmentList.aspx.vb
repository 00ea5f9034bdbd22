''' <summary>
''' Renders a mobile appointment list page. Page_Load ends the response when no mailbox is signed
''' in. It then sets the thread culture from the mailbox's stored culture, or from the session
''' language, and fills the start-date and date-range controls from request arguments. GroupByDate
''' is called once per row while rows are bound, and emits a list divider only when the row's
''' display date differs from the previous row's. DateHasChanged tracks that date in
''' PreviousStartDateDisplay for the life of the page, so rows must arrive sorted by date for each
''' date to get a single divider.
''' </summary>
Public Class AppointmentList
    Inherits Web.MobilePage


    Private PreviousStartDateDisplay As String

    Public Function DateHasChanged(ByVal CurrentStartDateDisplay As String) As Boolean

        ' The comparison must run before the field is overwritten.
        Dim hasChanged As Boolean = Not (PreviousStartDateDisplay = CurrentStartDateDisplay)
        PreviousStartDateDisplay = CurrentStartDateDisplay

        Return hasChanged
    End Function

    Public Function GroupByDate(ByVal CurrentStartDateDisplay As String) As String

        Dim GroupDateHTML As String = String.Empty

        If DateHasChanged(CurrentStartDateDisplay) Then
            ' Example: rows dated "Mon 3", "Mon 3", "Tue 4" yield a divider, an empty string, then
            ' another divider.
            GroupDateHTML = String.Format("<li data-role=""list-divider"">{0}</li>", CurrentStartDateDisplay)
        End If

        Return GroupDateHTML
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(AuthenticatedUser.Mailbox) Then
            Response.End()
        End If

        Dim cultureCode = ""

        Using mbx As New Administration.Mailbox()
            mbx.Postoffice = AuthenticatedUser.Postoffice
            mbx.Mailbox = AuthenticatedUser.Mailbox
            cultureCode = mbx.GetCulture()
        End Using

        If String.IsNullOrEmpty(cultureCode) Then
            cultureCode = Administration.Localization.GetCultureCodeFromLangId(Session("lang"))
        End If

        ' Passing False makes the culture ignore user overrides of the machine's regional
        ' settings.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(cultureCode, False)

        StartDate.Label = GetText("[ME_TXT-StartDate]", True)
        DateRange.Label = GetText("[ME_TXT-DateRange]", True)
        StartDate.Value = ParseRequestArgument("StartDate", SessionValidation.ArgumentShape.DateField, "")

        With DateRange.Options
            .Clear()
            DateRange.AddOption("2 " + GetText("[ME_TXT-WeekPluralLC]", True), "14", False)
            ' Option values are day counts.
            DateRange.AddOption("1 " + GetText("[ME_TXT-MonthPluralLC]", True), "30", True) ' Default
            DateRange.AddOption("3 " + GetText("[ME_TXT-MonthPluralLC]", True), "90", False)
            DateRange.AddOption("6 " + GetText("[ME_TXT-MonthPluralLC]", True), "180", False)
            DateRange.AddOption("1 " + GetText("[ME_TXT-YearPluralLC]", True), "365", False)
            ' "0" is the value GetAppointments treats as having no end date.
            DateRange.AddOption(GetText("[ME_TXT-All]", True), "0", False)

        End With
        DateRange.Value = ParseRequestArgument("DateRange", SessionValidation.ArgumentShape.Flag, "30")

    End Sub


End Class
