' Holds one contact for compose suggestions: an ID, an e-mail address, a display name and an
' open-ended property bag. The getters for e-mail, display name and web-ready properties pass
' their text through MessageList.WebPrep_Subject before returning it. ContactURL builds a request
' for the contact's photo from the ID.
Imports System.Web
Imports System.Web.Script.Serialization


Public Class ContactData
    Public Properties As New Dictionary(Of String, String)

    Private _Email As String
    Private _DisplayName As String

    ''' <summary>
    ''' Adds a value or replaces the existing one for that name; always returns True.
    ''' </summary>
    Public Function SetProperty(ByVal sPropName As String, ByVal sPropVal As String) As Boolean
        Properties(sPropName) = sPropVal
        Return True
    End Function

    ''' <summary>
    ''' A name that was never set throws KeyNotFoundException rather than returning an empty string;
    ''' the same holds for GetPropertyAsForWeb.
    ''' </summary>
    Public Function GetProperty(ByVal sPropName As String) As String
        Return Properties(sPropName)
    End Function

    Public Function GetPropertyAsForWeb(ByVal sPropName As String) As String
        Dim sProp As String = Properties(sPropName)

        Return MessageList.WebPrep_Subject(sProp)
    End Function

    Public Property Id As String
    Public Property Email As String
        Get
            Dim sEmail As String = System.String.Empty
            ' A null, empty or whitespace-only address returns an empty string instead of being
            ' prepared.
            If Not String.IsNullOrEmpty(_Email) AndAlso Not String.IsNullOrEmpty(_Email.Trim) Then sEmail = MessageList.WebPrep_Subject(_Email)
            Return sEmail
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property
    Public Property DisplayName As String
        Get
            Return MessageList.WebPrep_Subject(_DisplayName)
        End Get
        Set(value As String)
            _DisplayName = value
        End Set
    End Property

    Public ReadOnly Property ContactURL As String
        Get
            ' The TS value is the current time as an OLE date, so each call yields a distinct URL.
            Return "Servlet/request.aspx?Cmd=GET-CONTACT&ID=" & Me.Id & "&Options=PHOTO&TS=" & Now.ToOADate
        End Get
    End Property
End Class
