' Stands in for the mail server's library CylaTia.Administration: registry values, options,
' language tokens, mailboxes, postoffices and the licence check, kept in the data folder.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace CylaTia.Administration

    Public Class RegistryAccess
        Public Shared Function GetRegistryLong(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Integer, ByVal Machine As String) As Integer
            Dim iValue As Integer
            If Integer.TryParse(RegistryValue(Key, Name), iValue) Then Return iValue
            Return DefaultValue
        End Function

        Public Shared Function GetRegistryString(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As String, ByVal Machine As String) As String
            Return If(RegistryValue(Key, Name), DefaultValue)
        End Function
    End Class

    ''' <summary>
    ''' Per-mailbox options, kept in the mailbox's settings file under the section that the caller
    ''' names; a value missing there is taken from the postoffice's file.
    ''' </summary>
    Public Class Options
        Public Shared Function GetOptionValue(ByVal Name As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal DefaultValue As Integer, ByVal Section As String, ByVal Scope As Integer, ByVal Context As Object) As Integer
            Dim sValue As String = MailboxValue(Postoffice, Mailbox, Section, Name, Nothing)
            If sValue Is Nothing AndAlso Not String.IsNullOrEmpty(Postoffice) AndAlso SafeName(Postoffice) Then sValue = IniRead(PostofficeFile(Postoffice), Section, Name)
            Dim iValue As Integer
            If Integer.TryParse(sValue, iValue) Then Return iValue
            Return DefaultValue
        End Function

        Public Shared Function UseDeletedItemsFolder(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return GetOptionValue("UseDeletedItemsFolder", Postoffice, Mailbox, 1, "WebMail", -1, Nothing) = 1
        End Function

        Public Shared Function IsDemoAccount(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return GetOptionValue("DemoAccount", Postoffice, Mailbox, 0, "WebMail", -1, Nothing) = 1
        End Function

        Public Shared Function CanSend(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return GetOptionValue("CanSend", Postoffice, Mailbox, 1, "WebMail", -1, Nothing) = 1
        End Function
    End Class

    ''' <summary>
    ''' Options of type 2 belong to the mailbox named "postoffice/mailbox".
    ''' </summary>
    Public Class SystemOption
        Public Shared Function GetSystemOption(ByVal OptionType As Integer, ByVal Owner As String, ByVal Name As String, ByVal DefaultValue As String, ByVal Machine As String, ByVal Context As Object) As String
            Dim sParts() As String = Owner.Split("/"c)
            If sParts.Length <> 2 Then Return DefaultValue
            Return MailboxValue(sParts(0), sParts(1), "Options", Name, DefaultValue)
        End Function

        Public Shared Sub SetSystemOption(ByVal OptionType As Integer, ByVal Owner As String, ByVal Name As String, ByVal Value As String, ByVal Machine As String)
            Dim sParts() As String = Owner.Split("/"c)
            If sParts.Length = 2 Then SetMailboxValue(sParts(0), sParts(1), "Options", Name, Value)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the token files of the languages, read once per language from
    ''' Languages\&lt;language&gt;\&lt;application&gt;.txt of the data folder.
    ''' </summary>
    Public Class LanguageManager
        Private ReadOnly _Tokens As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Function GetTokens(ByVal Application As String, ByVal Language As String) As Dictionary(Of String, String)
            Dim sKey As String = Application & "/" & Language
            SyncLock _Tokens
                Dim oTokens As Dictionary(Of String, String) = Nothing
                If Not _Tokens.TryGetValue(sKey, oTokens) Then
                    oTokens = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    If Regex.IsMatch(Language, "^[A-Za-z\-]+$") Then oTokens = IniSection(LocalPath(DataFolder, "Languages", Language, Application & ".txt"), "")
                    _Tokens(sKey) = oTokens
                End If
                Return oTokens
            End SyncLock
        End Function
    End Class

    Public Class LanguageTokens
        Public sCurrentLanguage As String
        Public LanguageManager As LanguageManager
        Private ReadOnly _Application As String

        Public Sub New(ByVal Application As String, ByVal Language As String, ByVal Load As Boolean)
            _Application = Application
            sCurrentLanguage = Language
        End Sub

        ''' <summary>
        ''' Replaces every [ME_TXT-...] token in the text with its value in the current language,
        ''' or in English when UseDefault is set and the language lacks it. Unknown tokens stay.
        ''' </summary>
        Public Function GetTokenValue(ByVal Text As String, ByVal UseDefault As Boolean) As String
            If String.IsNullOrEmpty(Text) Then Return Text
            If LanguageManager Is Nothing Then LanguageManager = New LanguageManager
            Dim oTokens = LanguageManager.GetTokens(_Application, If(String.IsNullOrEmpty(sCurrentLanguage), "en", sCurrentLanguage))
            Dim oDefault = LanguageManager.GetTokens(_Application, "en")
            Return Regex.Replace(Text, "\[ME_TXT-[^\]]+\]",
                Function(oMatch As Match)
                    Dim sName As String = oMatch.Value.Substring(1, oMatch.Value.Length - 2)
                    Dim sValue As String = Nothing
                    If oTokens.TryGetValue(sName, sValue) Then Return sValue
                    If UseDefault AndAlso oDefault.TryGetValue(sName, sValue) Then Return sValue
                    Return oMatch.Value
                End Function)
        End Function
    End Class

    ''' <summary>
    ''' Plain stand-in of the licence check: no licence is ever granted.
    ''' </summary>
    Public Class Licensing
        Public Shared Function GrantedLicense(ByVal Feature As Integer) As Integer
            Return 0
        End Function
    End Class

    Public Class Localization
        Public Shared Function GetCalendarLocaleById(ByVal Language As String) As String
            If String.IsNullOrEmpty(Language) Then Return "en"
            Return Language.ToLowerInvariant
        End Function

        Public Shared Function GetCultureCodeFromLangId(ByVal Language As String) As String
            Try
                If Not String.IsNullOrEmpty(Language) Then Return CultureInfo.CreateSpecificCulture(Language).Name
            Catch ex As CultureNotFoundException
            End Try
            Return "en-US"
        End Function
    End Class

    Public Module modTimeZone
        ''' <summary>
        ''' Returns Nothing for an empty or unknown time zone id.
        ''' </summary>
        Public Function GetTimeZonebyID(ByVal Id As String) As TimeZoneItem
            If String.IsNullOrEmpty(Id) Then Return Nothing
            Try
                Return New TimeZoneItem(TimeZoneInfo.FindSystemTimeZoneById(Id))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Module

    Public Class TimeZoneItem
        Private ReadOnly _Zone As TimeZoneInfo

        Public Sub New(ByVal Zone As TimeZoneInfo)
            _Zone = Zone
        End Sub

        ''' <summary>
        ''' The zone's offset from UTC at a date given in UTC or (Unspecified) in the zone's time.
        ''' </summary>
        Public Function GetUtcOffset(ByVal Value As Date, ByVal Kind As DateTimeKind) As TimeSpan
            Return _Zone.GetUtcOffset(Date.SpecifyKind(Value, Kind))
        End Function
    End Class

    Public Enum MailStoreMessageFlag
        None = 0
        Read = 1
        Flagged = 2
    End Enum

    Public Module modConfig
        Public Function GetProductVersion(ByVal Machine As String) As Integer
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0, Machine)
        End Function

        Public Function GetMailConfigDirectory(ByVal Machine As String) As String
            Return LocalPath(DataFolder, "Config")
        End Function
    End Module

    Public Module modStrings
        ''' <summary>
        ''' The number of fields that the delimiter separates: "a;b" has 2, "" has none.
        ''' </summary>
        Public Function GetFieldCount(ByVal Text As String, ByVal Delimiter As String) As Integer
            If String.IsNullOrEmpty(Text) Then Return 0
            Return Split(Text, Delimiter).Length
        End Function
    End Module

    Public Class Mailbox
        Implements IDisposable

        Public Property Postoffice As String
        Public Property Mailbox As String

        Public Property MailboxName As String
            Get
                Return Mailbox
            End Get
            Set(value As String)
                Mailbox = value
            End Set
        End Property

        Public Shared Function GetDefaultAddress(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Dim oAddresses = MailboxAddresses(Postoffice, Mailbox)
            Return If(oAddresses.Count > 0, oAddresses(0), "")
        End Function

        Public Function GetTimeZone() As String
            Return MailboxValue(Postoffice, Mailbox, "Mailbox", "TimeZone")
        End Function

        Public Sub SetTimeZone(ByVal TimeZone As String)
            SetMailboxValue(Postoffice, Mailbox, "Mailbox", "TimeZone", TimeZone)
        End Sub

        Public Function GetCulture() As String
            Return SystemOption.GetSystemOption(2, Postoffice & "/" & Mailbox, "Culture", "", "", Nothing)
        End Function

        Public Function GetDisplayName() As String
            Return SystemOption.GetSystemOption(2, Postoffice & "/" & Mailbox, "DisplayName", "", "", Nothing)
        End Function

        Public Sub SetDisplayName(ByVal DisplayName As String)
            SystemOption.SetSystemOption(2, Postoffice & "/" & Mailbox, "DisplayName", DisplayName, "")
        End Sub

        Public Function GetCharset() As String
            Return MailboxValue(Postoffice, Mailbox, "WebMail", "Charset", "utf-8")
        End Function

        Public Function GetAutoSignatureStatus(ByVal Postoffice As String, ByVal Mailbox As String) As Integer
            Return Options.GetOptionValue("AutoSignature", Postoffice, Mailbox, 0, "WebMail", -1, Nothing)
        End Function

        Public Function GetSignature(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Return MailboxValue(Postoffice, Mailbox, "WebMail", "Signature")
        End Function

        Public Function GetMailboxStringValue(ByVal Name As String, ByVal DefaultValue As String, ByVal Create As Boolean) As String
            Return MailboxValue(Postoffice, Mailbox, "Strings", Name, DefaultValue)
        End Function

        Public Sub SetMailboxStringValue(ByVal Name As String, ByVal Value As String)
            SetMailboxValue(Postoffice, Mailbox, "Strings", Name, Value)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Postoffice
        Implements IDisposable

        Public Shared Function GetPostofficeStringValue(ByVal Postoffice As String, ByVal Name As String, ByVal DefaultValue As String, ByVal Machine As String) As String
            If String.IsNullOrEmpty(Postoffice) OrElse Not SafeName(Postoffice) Then Return DefaultValue
            Return If(IniRead(PostofficeFile(Postoffice), "Postoffice", Name), DefaultValue)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Domain
        Public Property DomainName As String

        Public Shared Function GetPostofficeDomains(ByVal Postoffice As String) As List(Of Domain)
            Dim oList As New List(Of Domain)
            For Each sDomain As String In CylaTia.Administration.Postoffice.GetPostofficeStringValue(Postoffice, "Domains", "", "").Split(","c)
                If sDomain.Trim.Length > 0 Then oList.Add(New Domain With {.DomainName = sDomain.Trim})
            Next
            Return oList
        End Function
    End Class

    ''' <summary>
    ''' Walks the address maps of a postoffice: each address of a mailbox maps "[SMTP:address]" to
    ''' "[SF:postoffice/mailbox]". A search matches the Account and, where set, the
    ''' DestinationAddress.
    ''' </summary>
    Public Class AddressMap
        Implements IDisposable

        Public Property Account As String
        Public Property DestinationAddress As String
        Public Property SourceAddress As String
        Public Property Scope As String
        Public Property Status As Integer

        Private _Matches As List(Of KeyValuePair(Of String, String))
        Private _Position As Integer

        Public Function FindFirstAddressMap() As Integer
            _Matches = New List(Of KeyValuePair(Of String, String))
            _Position = 0
            If Not String.IsNullOrEmpty(Account) AndAlso SafeName(Account) Then
                For Each sMailbox As String In Mailboxes(Account)
                    Dim sDestination As String = "[SF:" & Account & "/" & sMailbox & "]"
                    If String.IsNullOrEmpty(DestinationAddress) OrElse sDestination.Equals(DestinationAddress, StringComparison.OrdinalIgnoreCase) Then
                        For Each sAddress As String In MailboxAddresses(Account, sMailbox)
                            _Matches.Add(New KeyValuePair(Of String, String)("[SMTP:" & sAddress & "]", sDestination))
                        Next
                    End If
                Next
            End If
            Return FindNextAddressMap()
        End Function

        Public Function FindNextAddressMap() As Integer
            If _Matches Is Nothing OrElse _Position >= _Matches.Count Then Return 0
            SourceAddress = _Matches(_Position).Key
            DestinationAddress = _Matches(_Position).Value
            _Position += 1
            Return 1
        End Function

        Public Sub FindClose()
            _Matches = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            FindClose()
        End Sub
    End Class

    ''' <summary>
    ''' Server settings by name, kept as registry values under SOFTWARE\CylaTia\CylaTia\Settings.
    ''' </summary>
    Public Class Settings
        Public Const SettingsKey As String = "SOFTWARE\CylaTia\CylaTia\Settings"

        Public Shared Function GetSettingList(ByVal Context As Object) As Dictionary(Of String, String)
            Return IniSection(RegistryFile, SettingsKey)
        End Function

        Public Shared Function GetControl(ByVal Name As String, ByVal Context As Object) As Settings
            Return New Settings With {._Name = Name}
        End Function

        Private _Name As String

        Public Function GetSettingValue(ByVal Parameters As Dictionary(Of String, String)) As String
            Return RegistryAccess.GetRegistryString(SettingsKey, _Name, "", "")
        End Function
    End Class

End Namespace
