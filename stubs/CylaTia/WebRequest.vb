' Stands in for the mail server's library CylaTia.Clients.Web: the background request service of
' the web client, the form token check, vCalendar text, and a plain stand-in of the access-token
' sign-in service that keeps granted tokens in the config folder.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports CylaTia.Administration
Imports CylaTia.Clients.WebMail
Imports CylaTia.Messages

Namespace CylaTia.Clients.Web

    Public Class WebRequest
        Public Enum RequestResult
            Success
            Failure
        End Enum

        Private _Context As HttpContext
        Public gPostoffice As String
        Public gUserName As String
        Public SelectedUser As New User
        Public RelativeFolderPath As String = ""

        Public Sub New(ByVal Context As HttpContext)
            _Context = Context
        End Sub

        Public Sub ConfigureContext(ByVal Context As HttpContext, ByVal ReadOnlySession As Boolean)
            _Context = Context
        End Sub

        ''' <summary>
        ''' A request argument of the given shape, else the default.
        ''' </summary>
        Public Function GetWebVar(ByVal Name As String, ByVal DefaultValue As Object, ByVal Shape As SessionValidation.ArgumentShape) As Object
            Dim sValue As String = _Context.Request.Item(Name)
            If sValue Is Nothing OrElse Not SessionValidation.HasShape(sValue, Shape) Then Return DefaultValue
            Return sValue
        End Function

        ''' <summary>
        ''' Fails when the request does not carry the session's id and validation token.
        ''' </summary>
        Public Shared Function FormValidationFailed(ByVal Request As HttpRequest, ByVal SessionId As String, ByVal ValidationToken As String) As Boolean
            Return String.IsNullOrEmpty(SessionId) OrElse String.IsNullOrEmpty(ValidationToken) OrElse
                   Request.Item("ME_SID") <> SessionId OrElse Request.Item("ME_VALIDATIONTOKEN") <> ValidationToken
        End Function

        ''' <summary>
        ''' Writes &lt;response cmd="..." result="Success|Failure"&gt; around Content, which is XML.
        ''' </summary>
        Public Shared Sub WriteStatusResponse(ByVal Response As HttpResponse, ByVal Result As RequestResult, ByVal Command As String, ByVal Content As String)
            Response.ContentType = "text/xml"
            Response.Write(String.Format("<?xml version=""1.0"" encoding=""utf-8""?><response cmd=""{0}"" result=""{1}"">{2}</response>", PriraTo.TransferEncoding.EncodeXMLString(Command), Result, Content))
        End Sub

        ''' <summary>
        ''' Tells whether mail has come since the session's last check: newmail is 1 when an unread
        ''' Inbox message is newer than that check (any unread one at the first check).
        ''' </summary>
        Public Sub CheckNewMail(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Session As HttpSessionState)
            Dim sInbox As String = FolderPath(Postoffice, Mailbox, "\Inbox")
            Dim lLastCheck As Long = If(Session("CheckNewMail") Is Nothing, -1, CLng(Session("CheckNewMail")))
            Dim lNewest As Long = 0
            Dim iUnread As Integer = 0
            Dim bNewMail As Boolean = False
            For Each sFile As String In FolderFiles(sInbox)
                If GetFlags(sInbox, Path.GetFileName(sFile)).Contains("\SEEN") Then Continue For
                Dim lStamp As Long = File.GetLastWriteTimeUtc(sFile).Ticks
                iUnread += 1
                lNewest = Math.Max(lNewest, lStamp)
                If lStamp > lLastCheck Then bNewMail = True
            Next
            Session("CheckNewMail") = Math.Max(lNewest, lLastCheck)
            WriteStatusResponse(_Context.Response, RequestResult.Success, "CHECK-NEW-MAIL", String.Format("<newmail>{0}</newmail><unread>{1}</unread>", If(bNewMail, 1, 0), iUnread))
        End Sub

        ''' <summary>
        ''' Deletes the messages named by ID (several separated by commas) from RelativeFolderPath,
        ''' into Deleted Items where the mailbox's option says so.
        ''' </summary>
        Public Sub DeleteMessage()
            Dim sIds As String = CStr(GetWebVar("ID", "", SessionValidation.ArgumentShape.AlphaNumeric))
            Dim eResult As RequestResult = If(sIds.Length = 0, RequestResult.Failure, RequestResult.Success)
            For Each sId As String In sIds.Split(","c)
                Dim oMessage As New MailMessage With {.Postoffice = gPostoffice, .UserName = gUserName, .RelativeFolderPath = RelativeFolderPath, .MessageID = sId.Trim}
                If oMessage.DeleteMessage(Options.UseDeletedItemsFolder(gPostoffice, gUserName), True) <> 1 Then eResult = RequestResult.Failure
            Next
            WriteStatusResponse(_Context.Response, eResult, "DELETE-MESSAGE", "")
        End Sub

        ''' <summary>
        ''' Answers the photo of a contact for Options=PHOTO with its bytes, else (no photo, or one of
        ''' no bytes) a Failure status.
        ''' </summary>
        Public Sub GetContact(ByVal Command As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal Id As String, ByVal Folder As String, ByVal Uri As String, ByVal Session As HttpSessionState)
            Dim oResponse As HttpResponse = _Context.Response
            If String.Equals(_Context.Request.Item("Options"), "PHOTO", StringComparison.OrdinalIgnoreCase) Then
                Dim oContact As New StoreItem With {.Postoffice = Postoffice, .Mailbox = Mailbox, .Folder = If(String.IsNullOrEmpty(Folder), "\Contacts", Folder), .MessageClass = 1}
                If oContact.OpenFolder(1) <> 0 AndAlso oContact.SelectItem(Id) = 1 Then
                    Dim sPhoto As String = CStr(oContact.GetProperty(Id, "PR_ATTACHMENT_CONTACTPHOTO"))
                    Dim oBytes As Byte() = Convert.FromBase64String(If(sPhoto, ""))
                    If oBytes.Length > 0 Then
                        oResponse.ContentType = ImageType(oBytes)
                        oResponse.BinaryWrite(oBytes)
                        Return
                    End If
                End If
                oResponse.StatusCode = 404
            End If
            WriteStatusResponse(oResponse, RequestResult.Failure, Command, "")
        End Sub

        Private Shared Function ImageType(ByVal Bytes As Byte()) As String
            If Bytes.Length > 3 AndAlso Bytes(0) = &H89 AndAlso Bytes(1) = &H50 Then Return "image/png"
            If Bytes.Length > 3 AndAlso Bytes(0) = &HFF AndAlso Bytes(1) = &HD8 Then Return "image/jpeg"
            If Bytes.Length > 3 AndAlso Bytes(0) = &H47 AndAlso Bytes(1) = &H49 Then Return "image/gif"
            Return "application/octet-stream"
        End Function

        Private Shared Function TokenFile(ByVal Provider As String, ByVal AuthId As String) As String
            If String.IsNullOrEmpty(Provider) OrElse String.IsNullOrEmpty(AuthId) OrElse Not SessionValidation.HasShape(Provider & AuthId, SessionValidation.ArgumentShape.Identifier) Then Return Nothing
            Return LocalPath(modConfig.GetMailConfigDirectory(""), "Auth", "Tokens", Provider, AuthId & ".ini")
        End Function

        Private Shared Function TokenHash(ByVal Token As String) As String
            Using oHash As SHA256 = SHA256.Create()
                Return BitConverter.ToString(oHash.ComputeHash(Encoding.UTF8.GetBytes(Token))).Replace("-", "")
            End Using
        End Function

        ''' <summary>
        ''' Plain stand-in of the access-token service: remembers that the token of the provider's
        ''' user AuthId signs in to the mailbox.
        ''' </summary>
        Public Shared Sub GrantAccessToken(ByVal Postoffice As String, ByVal Mailbox As String, ByVal AuthId As String, ByVal Provider As String, ByVal Token As String, ByVal Extra As String)
            Dim sFile As String = TokenFile(Provider, AuthId)
            If sFile Is Nothing OrElse String.IsNullOrEmpty(Token) OrElse Not MailboxExists(Postoffice, Mailbox) Then Return
            IniWrite(sFile, "Token", "Postoffice", Postoffice)
            IniWrite(sFile, "Token", "Mailbox", Mailbox)
            IniWrite(sFile, "Token", "Hash", TokenHash(Token))
        End Sub

        ''' <summary>
        ''' Checks the request's Token for its AuthId (of Provider, Facebook when not given) and
        ''' answers a status; returns "mailbox@postoffice" when the token was granted for a mailbox
        ''' of the postoffice, and then issues the session's form tokens as a sign-in does; else "".
        ''' </summary>
        Public Shared Function VerifyAccessToken(ByVal Request As HttpRequest, ByVal Response As HttpResponse, ByVal Postoffice As String, ByVal Session As HttpSessionState) As String
            Dim sProvider As String = If(String.IsNullOrEmpty(Request.Item("Provider")), "Facebook", Request.Item("Provider"))
            Dim sFile As String = TokenFile(sProvider, Request.Item("AuthId"))
            Dim sToken As String = Request.Item("Token")
            Dim sResult As String = ""
            If sFile IsNot Nothing AndAlso File.Exists(sFile) AndAlso Not String.IsNullOrEmpty(sToken) Then
                Dim oRecord = IniSection(sFile, "Token")
                If oRecord("Hash") = TokenHash(sToken) AndAlso (String.IsNullOrEmpty(Postoffice) OrElse Postoffice.Equals(oRecord("Postoffice"), StringComparison.OrdinalIgnoreCase)) Then
                    sResult = oRecord("Mailbox") & "@" & oRecord("Postoffice")
                    Session("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString()
                    Session("ME_SID") = Guid.NewGuid().ToString()
                End If
            End If
            WriteStatusResponse(Response, If(sResult.Length > 0, RequestResult.Success, RequestResult.Failure), "TOKEN-VERIFY", "")
            Return sResult
        End Function

        Public Class VCalendarProps
            Public sEncodedLocation As String
            Public sEncodedSummary As String
            Public sEncodedDescription As String
            Public sVAlarmTrigger As String
            Public sAttendees As String
            Public sAttendeesList As String
            Public IsRecurring As Integer
            Public sRRule As String
            Public sLastModified As String
            Public TimeZone As String
            Public TZInfo As TimeZoneItem
            Public OrganizerEMail As String
            Public Description As String
            Public Location As String
            Public Summary As String
            Public GetUnicode As Boolean
            Public ReminderSet As String
            Public sReminderMinutesBeforeStart As String
            Public ItemID As String
            Public UID As String
            Public Method As String
            Public oLocalStartTime As Date
            Public oLocalFinishTime As Date
            Public GMTOffset As Integer
            Public SenderDisplayName As String
        End Class

        Private Shared Function VCalText(ByVal Text As String) As String
            Return If(Text, "").Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
        End Function

        ''' <summary>
        ''' The appointment as vCalendar text, its times in UTC, with the recurrence rule of the
        ''' item's stored pattern and an alarm where a reminder is set.
        ''' </summary>
        Public Shared Function GetAppointmentAsVCal(ByVal Props As VCalendarProps, ByVal Item As StoreItem, ByVal Unicode As Boolean) As String
            Dim oText As New StringBuilder
            oText.AppendLine("BEGIN:VCALENDAR")
            oText.AppendLine("VERSION:2.0")
            oText.AppendLine("PRODID:-//CylaTia//WebMail Mobile//EN")
            oText.AppendLine("METHOD:" & Props.Method)
            oText.AppendLine("BEGIN:VEVENT")
            oText.AppendLine("UID:" & Props.UID)
            oText.AppendLine("DTSTAMP:" & Props.sLastModified)
            oText.AppendLine("DTSTART:" & GetVCalTimeString(Props.oLocalStartTime.AddMinutes(Props.GMTOffset), True, "Z"))
            oText.AppendLine("DTEND:" & GetVCalTimeString(Props.oLocalFinishTime.AddMinutes(Props.GMTOffset), True, "Z"))
            oText.AppendLine("SUMMARY:" & VCalText(Props.Summary))
            oText.AppendLine("LOCATION:" & VCalText(Props.Location))
            oText.AppendLine("DESCRIPTION:" & VCalText(Props.Description))
            If Not String.IsNullOrEmpty(Props.OrganizerEMail) Then oText.AppendLine("ORGANIZER:mailto:" & Props.OrganizerEMail)
            If Item IsNot Nothing Then
                Dim oPattern As New Appointments.AppointmentItem.AppointmentItemProps With {.ID = Props.ItemID}
                Appointments.AppointmentItems.GetAppointmentItemProps(oPattern, Item, 0, Nothing)
                If oPattern.IsRecurring <> 0 Then
                    ' FREQ comes first, as RFC 5545 asks for the sake of older readers.
                    Dim sRule As String = "RRULE:"
                    Select Case oPattern.RecurrenceType
                        Case Appointments.AppointmentItem.AppointmentRecurrenceType.Daily
                            sRule &= "FREQ=DAILY"
                        Case Appointments.AppointmentItem.AppointmentRecurrenceType.Weekly
                            Dim sDays As String() = {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}
                            sRule &= "FREQ=WEEKLY;BYDAY=" & String.Join(",", Enumerable.Range(0, 7).Where(Function(d) (oPattern.RecurrenceDayOfWeekMask And (1 << d)) <> 0).Select(Function(d) sDays(d)))
                        Case Appointments.AppointmentItem.AppointmentRecurrenceType.Monthly
                            sRule &= "FREQ=MONTHLY;BYMONTHDAY=" & oPattern.RecurrenceDayOfMonth
                        Case Else
                            sRule &= "FREQ=YEARLY;BYMONTH=" & oPattern.RecurrenceMonthOfYear & ";BYMONTHDAY=" & oPattern.RecurrenceDayOfMonth
                    End Select
                    sRule &= ";INTERVAL=" & Math.Max(1, oPattern.RecurrenceInterval)
                    If oPattern.Occurrences > 0 Then sRule &= ";COUNT=" & oPattern.Occurrences
                    oText.AppendLine(sRule)
                End If
            End If
            If Props.ReminderSet = "1" Then
                oText.AppendLine("BEGIN:VALARM")
                oText.AppendLine("ACTION:DISPLAY")
                oText.AppendLine("TRIGGER:-PT" & Props.sReminderMinutesBeforeStart & "M")
                oText.AppendLine("END:VALARM")
            End If
            oText.AppendLine("END:VEVENT")
            oText.Append("END:VCALENDAR")
            ' Lines end in CR LF on every platform.
            Return oText.ToString.Replace(Environment.NewLine, vbCrLf)
        End Function
    End Class

End Namespace
