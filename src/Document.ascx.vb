''' <summary>
''' Page wrapper; ContentPlaceholder exposes the placeholder that holds page content.
''' </summary>
Public Class Document
    Inherits UserContentControl

    ' Contains the unadorned page title, used as the base for each document type
    Private _Title As String

    Public Function GetScriptProcessorPath() As String
        Dim sScriptProcessorPath As String = "Servlet/Request.aspx"

        Return sScriptProcessorPath
    End Function

    ''' <summary>
    ''' Gets or sets the complete title for each page
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The title needs to be set in the appropriate page</remarks>
    Public Property Title As String

        Get
            ' "Contacts" gives "Contacts - " then the fixed suffix; an empty title leaves only the
            ' suffix, with no separator.
            Return String.Format("{0}{1}CylaTia Mobile Webmail", _Title, IIf(String.IsNullOrEmpty(_Title), String.Empty, " - "))
        End Get

        Set(value As String)
            _Title = value
        End Set

    End Property

    ''' <summary>
    ''' Get the place holder object that is used in the master page
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Returns the actual place holder of this control</remarks>
    Protected Overrides ReadOnly Property ContentPlaceholder As System.Web.UI.WebControls.PlaceHolder
        Get
            Return _ContentPlaceholder
        End Get
    End Property
End Class
