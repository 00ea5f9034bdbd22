' Base for user controls whose nested markup becomes one Content control. The ParseChildren
' attribute maps inner markup to the Content property instead of to child controls. On load, that
' content is added to the placeholder each subclass returns from ContentPlaceholder, so the
' placeholder must exist by then.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

<PersistChildren(False)>
<ParseChildren(True, "Content")>
Public MustInherit Class UserContentControl
    Inherits System.Web.UI.UserControl
    Private _Content As System.Web.UI.Control
    Protected MustOverride ReadOnly Property ContentPlaceholder As PlaceHolder

    Public Property Content() As System.Web.UI.Control
        Get
            Return _Content
        End Get
        Set(ByVal value As System.Web.UI.Control)
            _Content = value
        End Set
    End Property

    Protected Sub PageLoadHandler(sender As Object, e As EventArgs) Handles Me.Load
        ' Without nested markup Content stays Nothing, and the placeholder stays empty.
        If _Content IsNot Nothing Then Me.ContentPlaceholder.Controls.Add(_Content)
    End Sub
End Class
