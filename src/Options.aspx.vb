Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class MobileOptionsPage
    Inherits CylaTia.Clients.Web.MobilePage


    ''' <summary>
    ''' Sets every localized label first, so the labels are filled on both the display path and the
    ''' save path.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.Options.Title = GetText("[ME_TXT-Options]", True)
        Timezone.Label = GetText("[ME_TXT-TimeZone]", True)
        SenderAddress.Label = GetText("[ME_TXT-DefaultAddress]", True)
        DisplayName.Label = GetText("[ME_TXT-FullName]", True)
        dlCulture.Label = GetText("[ME_TXT-Culture]", True)

        ' Handle Post
        If (Request.HttpMethod = "POST") Then
            ' Only a POST that passes the check against the session ID and validation token stored
            ' in the session is saved; a POST that fails the check drops through and is shown like
            ' a GET.
            If (Not WebRequest.FormValidationFailed(Me.Request, Session("ME_SID"), Session("ME_VALIDATIONTOKEN"))) Then
                HandlePost()
                ' Returning here keeps the option lists from being built for a request whose
                ' response ends with the redirect in HandlePost.
                Return
            End If
        End If

        ' Reached on a GET and on a failed-validation POST, so a rejected form is shown again with
        ' the stored values rather than the submitted ones.
        LoadOptionsForDisplay()

    End Sub


    ''' <summary>
    ''' Reads the stored display name, time zone, culture and default sender, and builds each
    ''' drop-down with the stored value preselected by exact string match, so a stored value absent
    ''' from a list leaves nothing selected there.
    ''' </summary>
    Private Sub LoadOptionsForDisplay()
        ' Hide the display name field if configured
        DisplayName.Visible = CanChangeDisplayName()

        ' Set the display name
        DisplayName.Value = Mailbox.GetDisplayName()

        ' Set the configured timezone
        Dim configuredTimeZone As String = Mailbox.GetTimeZone()

        ' Set the configured culture
        Dim configuredCulture As String = CylaTia.Administration.SystemOption.GetSystemOption("2",
                                                                      Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox,
                                                                      "Culture",
                                                                      "",
                                                                      "",
                                                                      Nothing)

        ' Populate the AddressMap list
        LoadAvailableAddresses()

        ' Load available timezones
        Dim timezones As Dictionary(Of String, String) = GetTimeZoneList(Nothing)

        ' The key is the visible text and the value is what gets posted back as "Timezone" and
        ' compared with the stored time zone.
        For Each tz As KeyValuePair(Of String, String) In timezones
            ' An exception while loading or filling one option is swallowed, so the remaining time
            ' zones are still added.
            Try
                Dim timeZoneOption As SelectOption = DirectCast(Me.LoadControl("Controls/SelectOption.ascx"), SelectOption)
                timeZoneOption.Text = tz.Key
                timeZoneOption.Value = tz.Value
                timeZoneOption.Selected = (tz.Value = configuredTimeZone)
                Timezone.Options.Add(timeZoneOption)
            Catch ex As Exception

            End Try
        Next

        ' An empty-valued "Default" entry goes first; it is selected when no culture is stored,
        ' and posting it back makes HandlePost store an empty culture.
        Dim defaultCultureOption As SelectOption
        defaultCultureOption = DirectCast(Me.LoadControl("Controls/SelectOption.ascx"), SelectOption)
        defaultCultureOption.Text = "Default"
        defaultCultureOption.Value = ""
        defaultCultureOption.Selected = (configuredCulture = "")
        dlCulture.Options.Add(defaultCultureOption)

        ' The sorted dictionary orders the cultures by their display key after the Default entry.
        Dim cultureList As SortedDictionary(Of String, String) = GetCultureList()

        ' Load the cultures
        For Each culture As KeyValuePair(Of String, String) In cultureList
            Try

                Dim cultureOption As SelectOption = DirectCast(Me.LoadControl("Controls/SelectOption.ascx"), SelectOption)
                cultureOption.Text = culture.Key
                cultureOption.Value = culture.Value
                cultureOption.Selected = (culture.Value = configuredCulture)
                dlCulture.Options.Add(cultureOption)
            Catch ex As Exception

            End Try
        Next

        ' The box is checked only when the request carries the device-type cookie with a
        ' DeviceType subkey of exactly "Mobile"; a missing cookie leaves it unchecked.
        Dim deviceTypeCookie As HttpCookie = Me.Request.Cookies("MEWebMail-DeviceType")
        AlwaysUseMobileWebMail.Checked = (deviceTypeCookie IsNot Nothing AndAlso deviceTypeCookie.Item("DeviceType") = "Mobile")

        ' The checkbox is shown only when already checked, so the page can switch this setting off
        ' but never on.
        AlwaysUseMobileWebMail.Visible = AlwaysUseMobileWebMail.Checked

    End Sub

    ''' <summary>
    ''' Reads each posted field and saves it, then redirects to the message list; an empty display
    ''' name or time zone leaves the stored value alone, while the sender address and culture are
    ''' always written.
    ''' </summary>
    Private Sub HandlePost()

        ' Read form values
        Dim optionDisplayName As String = Me.ParseRequestArgument("DisplayName", Session_KeyStringSingleLine, "")

        ' Save name
        SaveDisplayName(optionDisplayName)

        ' Save optionDefaultSenderAddress
        Dim optionDefaultSenderAddress As String = Me.ParseRequestArgument("SenderAddress", Session_KeyStringSingleLine, "")
        ' Stored even when empty, so an empty or missing field clears the default sender.
        Me.DefaultSender = optionDefaultSenderAddress

        ' Save timezone
        Dim optionTimezone As String = Me.ParseRequestArgument("Timezone", Session_KeyStringSingleLine, "")

        ' The stored zone name and the UTC offset are updated together, and only when a zone was
        ' posted.
        If Not String.IsNullOrEmpty(optionTimezone) Then

            ' Save the option to the user properties
            Me.MailboxTimeZoneName = optionTimezone

            ' Update the offset, if required
            Me.UpdateUserUtcOffset(optionTimezone)

        End If

        ' The posted field name is the culture drop-down's control ID.
        Dim optionCulture As String = Me.ParseRequestArgument("dlCulture", Session_KeyStringSingleLine, "")

        ' Both branches store a value, so an empty selection ("Default") overwrites any earlier
        ' culture with an empty string.
        If Not String.IsNullOrEmpty(optionCulture) Then
            CylaTia.Administration.SystemOption.SetSystemOption("2",
                                         Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox,
                                         "Culture",
                                         optionCulture,
                                         "")
        Else
            CylaTia.Administration.SystemOption.SetSystemOption("2",
                                         Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox,
                                         "Culture",
                                         "",
                                         "")
        End If

        ' An unchecked HTML checkbox posts nothing and a checked one without a value posts "on",
        ' so any other value counts as unchecked.
        If Me.ParseRequestArgument("AlwaysUseMobileWebMail", Session_KeyStringSingleLine, "") <> "on" Then

            Dim deviceTypeCookie As HttpCookie = Me.Response.Cookies("MEWebMail-DeviceType")

            If deviceTypeCookie IsNot Nothing Then
                ' Setting the expiry to the current time in the response asks the browser to drop
                ' the cookie, so later requests no longer carry DeviceType "Mobile".
                deviceTypeCookie.Expires = DateTime.Now
            End If

        End If

        ' Redirect to home page
        Me.Response.Redirect("MessageList.aspx")

    End Sub

    Private Function CanChangeDisplayName() As Boolean
        ' The permission counts as granted only when the looked-up value is exactly 1.
        Return CylaTia.Administration.Options.GetOptionValue("CanEditDisplayName", Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox, 0, "WebMail", -1, Nothing) = 1
    End Function

    ''' <summary>
    ''' Skips empty names and checks the permission again on the server, so a posted name is ignored
    ''' when the field would have been hidden.
    ''' </summary>
    Private Sub SaveDisplayName(ByVal displayName As String)

        If String.IsNullOrEmpty(displayName) Then
            Return
        End If

        ' Only allow to save if option is enabled
        If CanChangeDisplayName() Then
            Me.Mailbox.SetDisplayName(displayName)
        End If

    End Sub

    ''' <summary>
    ''' Walks the address-map entries whose destination is this mailbox and adds each SMTP source
    ''' address without "*" as a sender option, preselecting the one equal to DefaultSender.
    ''' </summary>
    Private Sub LoadAvailableAddresses()

        ' Populates the address list for this mailbox
        Using oAddressMap As New CylaTia.Administration.AddressMap

            oAddressMap.Account = Me.AuthenticatedUser.Postoffice
            oAddressMap.DestinationAddress = "[SF:" & Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox & "]"
            oAddressMap.SourceAddress = ""
            oAddressMap.Scope = ""
            oAddressMap.Status = -1

            ' Both find calls return 1 while an entry is found; the first entry is handled before
            ' FindNextAddressMap is asked for another.
            If oAddressMap.FindFirstAddressMap() = 1 Then
                Do
                    If oAddressMap.SourceAddress.Contains("[SMTP:") And Not oAddressMap.SourceAddress.Contains("*") Then
                        Dim strAddress As String = oAddressMap.SourceAddress.Substring(6, oAddressMap.SourceAddress.Length - 7)

                        Dim senderOption As SelectOption = DirectCast(Me.LoadControl("Controls/SelectOption.ascx"), SelectOption)
                        senderOption.Text = strAddress
                        senderOption.Value = strAddress
                        senderOption.Selected = (strAddress = Me.DefaultSender)
                        SenderAddress.Options.Add(senderOption)
                    End If

                    ' The loop reads SourceAddress from this object after each find, so the search
                    ' criteria are set again before every FindNextAddressMap call.
                    oAddressMap.Account = Me.AuthenticatedUser.Postoffice
                    oAddressMap.DestinationAddress = "[SF:" & Me.AuthenticatedUser.Postoffice & "/" & Me.AuthenticatedUser.Mailbox & "]"
                    oAddressMap.SourceAddress = ""
                    oAddressMap.Scope = ""
                    oAddressMap.Status = -1

                Loop While oAddressMap.FindNextAddressMap() = 1
            End If

            ' Ends the search before the Using block disposes the object.
            oAddressMap.FindClose()

        End Using
    End Sub

End Class
