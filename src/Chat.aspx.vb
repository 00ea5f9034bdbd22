Imports System.Collections.Generic

Partial Public Class Chat
    Inherits Web.MobilePage

    ''' <summary>
    ''' Base URL of the jsxc plugin, set in Page_Load and used for the CSS links and the init root.
    ''' </summary>
    Public LibRoot As String
    Public mMailbox As String
    Public mPostoffice As String
    Public mXMPPDomain As String
    Public mToken As String
    Public mXMPPBOSHURL As String
    Public mXMPPJID As String
    Public mXMPPRawJID As String
    ''' <summary>
    ''' Stays empty until GetInitialRID fills it, after which the same value is reused.
    ''' </summary>
    Public mRID As String = ""
    Public JSXCLIB As String = "jsxc.min.js"
    ''' <summary>
    ''' True when a ConfId argument is present. It switches from the pre-bound mailbox session to a
    ''' conference login with a JID and password.
    ''' </summary>
    Public bConference As Boolean = False
    Public mPassword As String = ""
    ''' <summary>
    ''' Seconds since the Unix epoch, stored as text.
    ''' </summary>
    Public mTokenValidationTime As String = ""

    ''' <summary>
    ''' Filled with Postoffice and Mailbox by PreBindLoggedInUser, and passed to each setting
    ''' lookup. Dictionary.Add throws on a duplicate key, so it is filled only once per page.
    ''' </summary>
    Private settingParameters As New Dictionary(Of String, String)

    ''' <summary>
    ''' Builds the XMPP resource from the browser name and version, lowercased. For example, browser
    ''' "Chrome" with version "120.0" gives "wm-tchromev120.0", so the same browser reuses the same
    ''' full JID.
    ''' </summary>
    Public Function GetResourceId() As String

        ' The need to generate a browser dependent resourceid
        ' is gone once we start keeping track of the tokens
        ' for mailbox based sessions.

        Dim browserCaps As System.Web.HttpBrowserCapabilities = Me.Request.Browser
        Dim resource As String = "WM-T" & browserCaps.Browser & "V" & browserCaps.Version
        resource = resource.ToLower
        Try
            ' For that one mailbox and postoffice pair, each load gets a fresh GUID resource. If
            ' mMailbox is Nothing, ToLower throws, the catch swallows it, and the browser-based
            ' resource is kept.
            If (mMailbox.ToLower() = "sampleuser" And mPostoffice = "sample.example") Then ' If you want to use the WebMail demo over and over again without having to logout.
                resource = StoreLibrary.getGUID()
            End If
        Catch ex As Exception

        End Try

        browserCaps = Nothing
        Return resource
    End Function

    ''' <summary>
    ''' Random.Next excludes its upper bound, so the RID falls in 3000 to 499999. It is stored in
    ''' mRID as text, so the token record and the init options both see the same number.
    ''' </summary>
    Public Function GetInitialRID() As Integer

        If String.IsNullOrEmpty(mRID) Then

            Dim random As New Random(DateTime.Now.Millisecond)
            mRID = random.Next(3000, 500000)
        End If

        Return CInt(mRID)
    End Function

    ''' <summary>
    ''' Resolution order: the postoffice "XMPP Domain" setting, then the last postoffice domain
    ''' whose name contains the postoffice name, then the first domain listed, otherwise an empty
    ''' string.
    ''' </summary>
    Public Function GetXMPPDomainName(ByVal sPostoffice As String) As String
        GetXMPPDomainName = ""
        If Not (String.IsNullOrEmpty(sPostoffice)) Then
            ' Test to see if we're playing with a multi domain postoffice
            Using pox As New Administration.Postoffice
                GetXMPPDomainName = Administration.Postoffice.GetPostofficeStringValue(mPostoffice, "XMPP Domain", "", "")
                If (String.IsNullOrEmpty(GetXMPPDomainName)) Then
                    Dim ArrDomains As List(Of Administration.Domain) = Administration.Domain.GetPostofficeDomains(sPostoffice)
                    Dim sFirstDomain As String = ""
                    For Each objDomain In ArrDomains
                        If (String.IsNullOrEmpty(sFirstDomain)) Then
                            sFirstDomain = objDomain.DomainName
                        End If
                        ' The loop does not exit on a match, so a later matching domain replaces
                        ' an earlier one.
                        If objDomain.DomainName.Contains(mPostoffice) Then
                            ' We found a domain that contains postoffice naming convention
                            GetXMPPDomainName = objDomain.DomainName
                        End If
                    Next
                    If (String.IsNullOrEmpty(GetXMPPDomainName)) Then
                        GetXMPPDomainName = sFirstDomain
                    End If
                End If
            End Using
        End If
    End Function

    ''' <summary>
    ''' Wraps href in a stylesheet link tag.
    ''' </summary>
    Public Function WriteCSSEntry(ByVal href As String) As String
        Return "<link href=" & Chr(34) & href & Chr(34) & " media=""all"" rel=""stylesheet"" type=""text/css"" />"
    End Function

    ''' <summary>
    ''' Produces an XML record with a single "pre" credential element. The jid and sid attributes
    ''' are left out when empty.
    ''' </summary>
    Private Function BuildSessionTokenRecord(ByVal Rid As String, ByVal Mailbox As String, ByVal Postoffice As String, Optional ByVal JID As String = "", Optional ByVal SID As String = "") As String
        Dim xmlDoc As String

        xmlDoc = "<?xml version=""1.0"" encoding=""utf-8""?>"
        xmlDoc = xmlDoc & "<xmppuser xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">"
        xmlDoc = xmlDoc & "<credentials>"
        xmlDoc = xmlDoc & "<credential type=""pre"""
        xmlDoc = xmlDoc & " rid=""" & Rid & """"
        xmlDoc = xmlDoc & " mailbox=""" & Mailbox & """"
        xmlDoc = xmlDoc & " postoffice=""" & Postoffice & """"
        If Not (String.IsNullOrEmpty(JID)) Then
            xmlDoc = xmlDoc & " jid=""" & JID & """"
        End If
        If Not (String.IsNullOrEmpty(SID)) Then
            xmlDoc = xmlDoc & " sid=""" & SID & """"
        End If
        xmlDoc = xmlDoc & "/>"
        xmlDoc = xmlDoc & "</credentials>"
        xmlDoc = xmlDoc & "</xmppuser>"
        Return xmlDoc
    End Function


    ''' <summary>
    ''' Writes the credential record to Auth\Chat\Sessions\&lt;SessionId&gt;.xml under the mail
    ''' config directory. Any failure is swallowed, so nothing reports that the file is missing.
    ''' </summary>
    Public Sub DoSessionTokenAuthentication(ByVal SessionId As String, ByVal Rid As String, ByVal Mailbox As String, ByVal Postoffice As String, Optional ByVal sJID As String = "")
        Try
            Dim tokenDir As String = Administration.modConfig.GetMailConfigDirectory("") & "\Auth\Chat\Sessions"

            ' We need to make sure this directory exists first
            IO.Directory.CreateDirectory(tokenDir)
            ' CreateDirectory above succeeds when the directory already exists. WriteAllText would
            ' fail without it.
            tokenDir = tokenDir & "\" & SessionId & ".xml"
            Try
                ' By deleting the file first, we automatically destroy other sessions connected to the same mailbox
                IO.File.Delete(tokenDir)
                IO.File.WriteAllText(tokenDir, BuildSessionTokenRecord(Rid, Mailbox, Postoffice, sJID, SessionId))
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The mailbox step runs first so that a stored session id is reused as the file name. If that
    ''' step failed and left mToken empty, a new GUID is used instead.
    ''' </summary>
    Public Sub DoTokenAuthentication()
        DoMailboxTokenAuthentication()
        If (String.IsNullOrEmpty(mToken)) Then
            mToken = Guid.NewGuid().ToString()
        End If
        DoSessionTokenAuthentication(mToken, GetInitialRID(), mMailbox, mPostoffice, mXMPPJID)
    End Sub

    Public Function WriteCSSIncludes() As String
        WriteCSSIncludes = WriteCSSEntry(LibRoot & "/css/bootstrap.min.css")
        WriteCSSIncludes = WriteCSSIncludes & WriteCSSEntry(LibRoot & "/css/jquery-ui.min.css")
        WriteCSSIncludes = WriteCSSIncludes & WriteCSSEntry(LibRoot & "/css/jsxc.css")
        WriteCSSIncludes = WriteCSSIncludes & WriteCSSEntry(LibRoot & "/css/jsxc.example.css")
        WriteCSSIncludes = WriteCSSIncludes & WriteCSSEntry(LibRoot & "/lib/dep/themes/smoothness/jquery-ui.min.css")
    End Function
    ''' <summary>
    ''' Only the value "0" disables internal invites. Any other value, including empty, allows them.
    ''' </summary>
    Public Function AllowInternalInvitations() As Boolean
        AllowInternalInvitations = Not (Administration.Settings.GetControl("sysChatAllowInvites", Nothing).GetSettingValue(settingParameters) = "0")
    End Function
    Public Function AllowExternalInvitations() As Boolean
        AllowExternalInvitations = Not (Administration.Settings.GetControl("sysChatAllowGuests", Nothing).GetSettingValue(settingParameters) = "0")
    End Function
    Public Function GetRosterSource() As String
        Try
            GetRosterSource = Administration.Settings.GetControl("poRosterSource", Nothing).GetSettingValue(settingParameters)
        Catch ex As Exception
            GetRosterSource = ""
        End Try
    End Function
    Public Function AllowInvitations() As Boolean
        ' Internal invites count only when the roster source is "2", while external invites
        ' suffice alone. And/Or do not short-circuit, so all three lookups always run.
        AllowInvitations = (AllowInternalInvitations() And GetRosterSource() = "2") Or AllowExternalInvitations()
    End Function

    ''' <summary>
    ''' Must run before GetXMPPDomainName, the setting lookups and the token steps, since they read
    ''' mMailbox, mPostoffice and settingParameters. Either failure writes a message and ends the
    ''' response.
    ''' </summary>
    Public Sub PreBindLoggedInUser()
        Try
            mMailbox = Me.AuthenticatedUser.Mailbox
            mPostoffice = Me.AuthenticatedUser.Postoffice
            settingParameters.Add("Postoffice", mPostoffice)
            settingParameters.Add("Mailbox", mMailbox)
        Catch ex As Exception
            Me.Response.Write("Not Authorized")
            Me.Response.End()
        End Try

        Try
            Dim sDefaultMailboxJID As String = Administration.Mailbox.GetDefaultAddress(mPostoffice, mMailbox)
            If Not String.IsNullOrEmpty(sDefaultMailboxJID) Then
                ' When the default address has a domain part, both its local part and domain are
                ' lowercased for the JID, while mXMPPDomain keeps the original case. Otherwise the
                ' mailbox name is joined to the resolved postoffice domain.
                Dim arr() As String = Split(sDefaultMailboxJID, "@")
                If arr.Length > 1 Then
                    mXMPPDomain = arr(1)
                    mXMPPRawJID = arr(0).ToLower() & "@" & mXMPPDomain.ToLower()
                Else
                    mXMPPDomain = GetXMPPDomainName(mPostoffice)
                    mXMPPRawJID = mMailbox.ToLower() & "@" & mXMPPDomain.ToLower()
                End If
            Else
                mXMPPDomain = GetXMPPDomainName(mPostoffice)
                mXMPPRawJID = mMailbox.ToLower() & "@" & mXMPPDomain.ToLower()
            End If
            ' The full JID is the bare JID, a slash, and the browser-derived resource.
            mXMPPJID = mXMPPRawJID & "/" & GetResourceId().ToLower()

            '' Token Authentication
            '' create a token for the XEP-0206 BOSH authentication mechanism
            DoTokenAuthentication()

        Catch ex As Exception
            Me.Response.Write("Token Authentication Failed. Not Authorized")
            Me.Response.End()
        End Try
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Administration.Settings.GetSettingList(Nothing)

        ' A non-empty ConfId selects conference mode, which skips the signed-in mailbox entirely.
        Dim ConferenceId As String = ParseRequestArgument("ConfId", SessionValidation.ArgumentShape.Any, "")
        bConference = Not ((String.IsNullOrEmpty(ConferenceId)))
        If Not (bConference) Then
            PreBindLoggedInUser()
        Else
            ' The conference id becomes the resource part, for example "{conf:abc}".
            Dim sConfId As String = "{conf:" & ConferenceId & "}"
            mXMPPRawJID = ParseRequestArgument("email", SessionValidation.ArgumentShape.Any, "")
            If (String.IsNullOrEmpty(mXMPPRawJID)) Then
                Me.Response.Write("You must specify a email parameter in the URL")
                Me.Response.End()
            End If
            mXMPPJID = mXMPPRawJID & "/" & sConfId.ToLower()
            ' Conference logins read their password from a registry option instead of a session
            ' token.
            mPassword = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options", "Conference Password", "", "")
        End If
        ' A registry BOSH URL overrides the default "/http-bind/" path under the virtual
        ' directory.
        mXMPPBOSHURL = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options", "BOSH URL", "", "")
        If String.IsNullOrEmpty(mXMPPBOSHURL) Then
            mXMPPBOSHURL = WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", CStr(Me.Application("MEWebPath"))) & "/http-bind/"
        End If

        LibRoot = WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", CStr(Me.Application("MEWebPath"))) & "/Plugins/jsxc"

    End Sub

    ''' <summary>
    ''' Reuses the session id stored on the mailbox, so repeated loads for one mailbox share a
    ''' token. The validation time is reset only when no id was stored. Both values are written back
    ''' on every call, and errors leave mToken unchanged.
    ''' </summary>
    Public Sub DoMailboxTokenAuthentication()
        Try
            Dim sTokenValidationSessionID As String
            Using objMailbox As New Administration.Mailbox
                objMailbox.MailboxName = mMailbox
                objMailbox.Postoffice = mPostoffice
                sTokenValidationSessionID = objMailbox.GetMailboxStringValue("XMPPValidationSID", "", True)
                If String.IsNullOrEmpty(sTokenValidationSessionID) Then
                    mToken = System.Guid.NewGuid().ToString()
                    ' TotalSeconds is a Double, so the stored text may carry a fractional part.
                    mTokenValidationTime = (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds
                Else
                    mToken = sTokenValidationSessionID
                    mTokenValidationTime = objMailbox.GetMailboxStringValue("XMPPValidationTime", "", True)
                End If
                objMailbox.SetMailboxStringValue("XMPPValidationSID", mToken)
                objMailbox.SetMailboxStringValue("XMPPValidationTime", mTokenValidationTime)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Emits a jsxc.init call. Each string value is passed through JavaScriptStringEncode so it
    ''' stays inside its single-quoted literal.
    ''' </summary>
    Public Function JSXCBeginOptions() As String

        JSXCBeginOptions = ""

        JSXCBeginOptions = "   jsxc.init({" + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "       root: '" + System.Web.HttpUtility.JavaScriptStringEncode(LibRoot) + "'," + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "       xmpp: {" + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "           url: '" + System.Web.HttpUtility.JavaScriptStringEncode(mXMPPBOSHURL) + "'," + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "           jid: '" & System.Web.HttpUtility.JavaScriptStringEncode(mXMPPJID) & "'," & vbCrLf

        If Not (bConference) Then
            ' sid, rid and domain let the client attach to the pre-created session using the same
            ' token and RID written to the session file.
            JSXCBeginOptions = JSXCBeginOptions + "           sid: '" & System.Web.HttpUtility.JavaScriptStringEncode(mToken) & "'," & vbCrLf
            JSXCBeginOptions = JSXCBeginOptions + "           rid: '" & GetInitialRID() & "'," & vbCrLf
            JSXCBeginOptions = JSXCBeginOptions + "           domain: '" & System.Web.HttpUtility.JavaScriptStringEncode(mXMPPDomain) & "'," & vbCrLf
        End If

        JSXCBeginOptions = JSXCBeginOptions + "           overwrite: true" + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "       }," + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "       checkFlash: false," + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "       loginForm: {" + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "           enable: false" + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "       }" + vbCrLf
        JSXCBeginOptions = JSXCBeginOptions + "   });" + vbCrLf
        If (bConference) Then
            ' Conference mode instead starts a normal login with the JID and the configured
            ' password.
            JSXCBeginOptions = JSXCBeginOptions + "jsxc.start('" & System.Web.HttpUtility.JavaScriptStringEncode(mXMPPJID) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(mPassword) & "');"
        End If

    End Function
End Class
