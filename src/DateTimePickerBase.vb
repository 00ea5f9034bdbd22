' Extends the form field base with settings for picker controls: a mode string, plus focus and
' clear-button flags that are both off by default.
Imports System.Web.UI

Public Class DateTimePickerBase
    Inherits FormFieldControl


    Public Property Mode As String


    Private _UseFocus As Boolean = False
    Public Property UseFocus As Boolean
        Get
            Return _UseFocus
        End Get
        Set(value As Boolean)
            _UseFocus = value
        End Set
    End Property

    Private _ShowClearButton As Boolean = False
    Public Property ShowClearButton As Boolean
        Get
            Return _ShowClearButton
        End Get
        Set(value As Boolean)
            _ShowClearButton = value
        End Set
    End Property
End Class
