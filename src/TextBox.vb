' A form field holding input settings for its markup: placeholder text, an input type that
' defaults to "text", multiple and multiline flags, and a CSS class. An optional associated
' control is placed in its own placeholder on load.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class TextBox
    Inherits FormFieldControl
    Private _Placeholder As String
    Private _Type As String = "text"
    Private _Multiple As Boolean = False
    Private _Multiline As Boolean = False
    Private _CssClass As String
    Private _AssociatedContent As Control
    Protected WithEvents _AssociatedContentPlaceholder As PlaceHolder

    Public Property Placeholder As String
        Get
            Return _Placeholder
        End Get
        Set(value As String)
            _Placeholder = value
        End Set
    End Property

    Public Property Type As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Public Property Multiple As Boolean
        Get
            Return _Multiple
        End Get
        Set(value As Boolean)
            _Multiple = value
        End Set
    End Property

    ''' <summary>
    ''' The Boolean field is exposed as a String, so VB converts the value: "True" or "False" can be
    ''' assigned, other text throws InvalidCastException, and reads return "True" or "False".
    ''' </summary>
    Public Property Multiline As String
        Get
            Return _Multiline
        End Get
        Set(value As String)
            _Multiline = value
        End Set
    End Property

    Public Overloads Property CssClass As String
        Get
            ' With class "wide", a hidden label gives "ui-hide-label wide" and a visible one gives
            ' "wide". Because the property is declared Overloads, the prefix applies only through
            ' a TextBox-typed reference.
            Return IIf(Me.LabelVisible, String.Empty, "ui-hide-label ") & _CssClass
        End Get
        Set(value As String)
            _CssClass = value
        End Set
    End Property


    Public Property AssociatedContent As Control
        Get
            Return _AssociatedContent
        End Get
        Set(value As Control)
            _AssociatedContent = value
        End Set
    End Property

    Protected Sub PageControlLoadHandler(sender As Object, e As EventArgs) Handles Me.Load
        ' The associated control must be assigned before Load for it to be added to the
        ' placeholder.
        If Me.AssociatedContent IsNot Nothing Then
            Me._AssociatedContentPlaceholder.Controls.Add(Me.AssociatedContent)
        End If
    End Sub

End Class
