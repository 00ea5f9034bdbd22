' A user control that frames a mobile page. It holds the title, URL and header/footer flags for
' its markup. On load it places the caller's header-left, header-right and footer controls in
' their placeholders, while the base class adds the body content. It also reads feature switches
' from the registry and the user's chat option, and translates tokens through a LanguageTokens
' instance built for the session language. GetText relies on that instance, which the Load handler
' creates when it is still Nothing.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports CylaTia.Administration

Public Class Page
    Inherits UserContentControl
    Private _Title, _Url As String
    Private _EmitUrl As Boolean = False
    Private _BackButton As Boolean = True
    Private _ShowNavPanel As Boolean = True
    Private _MenuButton As Boolean = True
    Private _HeaderLeft As Control
    Private _HeaderRight As Control
    Private _Footer As Control
    Public oLanguageTokens As LanguageTokens

    Protected WithEvents _HeaderLeftPlaceholder As PlaceHolder
    Protected WithEvents _HeaderRightPlaceholder As PlaceHolder
    Protected WithEvents _ContentPlaceholder As PlaceHolder
    Protected WithEvents _FooterPlaceholder As PlaceHolder

    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property

    Public Property Url As String
        Get
            ' When no URL was assigned, the current request's path and query, e.g.
            ' "/FolderList.aspx?x=1", are returned.
            Return IIf(String.IsNullOrEmpty(_Url), Me.Request.Url.PathAndQuery, _Url)
        End Get
        Set(value As String)
            _Url = value
        End Set
    End Property

    Public Property EmitUrl As Boolean
        Get
            Return _EmitUrl
        End Get
        Set(value As Boolean)
            _EmitUrl = value
        End Set
    End Property

    Public Property BackButton As Boolean
        Get
            Return _BackButton
        End Get
        Set(value As Boolean)
            _BackButton = value
        End Set
    End Property

    Public Property ShowNavPanel As Boolean
        Get
            Return _ShowNavPanel
        End Get
        Set(value As Boolean)
            _ShowNavPanel = value
        End Set
    End Property

    Public Property MenuButton As Boolean
        Get
            Return _MenuButton
        End Get
        Set(value As Boolean)
            _MenuButton = value
        End Set
    End Property

    Public Property HeaderLeft As Control
        Get
            Return _HeaderLeft
        End Get
        Set(value As Control)
            _HeaderLeft = value
        End Set
    End Property

    Public Property HeaderRight As Control
        Get
            Return _HeaderRight
        End Get
        Set(value As Control)
            _HeaderRight = value
        End Set
    End Property

    Public ReadOnly Property SkinPath
        Get
            Return "Skins/Default"

        End Get
    End Property


    Public Property Footer As Control
        Get
            Return _Footer
        End Get
        Set(value As Control)
            _Footer = value
        End Set
    End Property

    Public Function NotesEnabled() As Boolean
        ' Notes are on only when the registry value is exactly 1; a missing value reads as 0, so
        ' they are off.
        Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Notes", 0, "") = 1
    End Function

    ''' <summary>
    ''' Reads the XMPP "Status" option for the user of the hosting page. It returns False when that
    ''' page is not a CylaTia.Clients.Web.Page or when any exception is raised.
    ''' </summary>
    Public Function ChatEnabled() As Boolean
        Try
            Dim oPage As CylaTia.Clients.Web.Page = TryCast(Me.Parent.Page, CylaTia.Clients.Web.Page)

            If oPage IsNot Nothing Then
                Return Options.GetOptionValue("Status", oPage.AuthenticatedUser.Postoffice, oPage.AuthenticatedUser.Mailbox, 0, "XMPP", -1, Nothing) = 1
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public ReadOnly Property CalendarAvailable As Boolean
        Get
            ' A missing value reads as 0, so the calendar counts as unavailable unless the stored
            ' version number is 8 or higher.
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0, "") >= 8
        End Get
    End Property

    Public ReadOnly Property MailboxSearchingAvailable As Boolean
        Get
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Mailbox Search Enabled", 0, "") = 1
        End Get
    End Property

    Protected Overrides ReadOnly Property ContentPlaceholder As System.Web.UI.WebControls.PlaceHolder
        Get
            Return Me._ContentPlaceholder
        End Get
    End Property


    Protected Sub PageControlLoadHandler(sender As Object, e As EventArgs) Handles Me.Load
        ' The tokens are built once per control instance and are left alone if they were already
        ' assigned.
        If IsNothing(Me.oLanguageTokens) Then LoadLanguageTokens()

        ' The header and footer controls are added at load, so they must be assigned before this
        ' handler runs to appear.
        If Me.HeaderLeft IsNot Nothing Then
            Me._HeaderLeftPlaceholder.Controls.Add(Me.HeaderLeft)
        End If

        If Me.HeaderRight IsNot Nothing Then
            Me._HeaderRightPlaceholder.Controls.Add(Me.HeaderRight)
        End If

        If Me.Footer IsNot Nothing Then
            Me._FooterPlaceholder.Controls.Add(Me.Footer)
        End If
    End Sub

    Private Sub LoadLanguageTokens()
        ' A missing or empty session language falls back to "en" here, but the session itself is
        ' not updated.
        Dim language As String = Session("lang")
        If IsNothing(language) Then
            language = "en"
        ElseIf language.Length = 0 Then
            language = "en"
        End If

        Me.oLanguageTokens = New LanguageTokens("Webmail", language, True)
        ' The language manager is taken from application state, so every instance shares it.
        Me.oLanguageTokens.LanguageManager = Application("LanguageManager")
    End Sub

    ''' <summary>
    ''' An empty session language is written back as "en" so later reads agree. The current language
    ''' is set on the tokens before each lookup, so a language change during the session applies to
    ''' the next call.
    ''' </summary>
    Public Function GetText(ByVal sToken As String, Optional ByVal UseDefault As Boolean = True) As String
        Dim sTokenValue As String = ""
        Dim sCurrentLanguage As String = Session("lang")
        If String.IsNullOrEmpty(sCurrentLanguage) Then
            Session("lang") = "en"
            sCurrentLanguage = "en"
        End If

        Me.oLanguageTokens.sCurrentLanguage = sCurrentLanguage
        sTokenValue = Me.oLanguageTokens.GetTokenValue(sToken, UseDefault)
        Return sTokenValue
    End Function

End Class
