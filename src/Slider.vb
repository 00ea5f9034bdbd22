''' <summary>
''' An integer form field with MinimumValue and MaximumValue settings that default to 0 and 100,
''' stored on top of the base string value. Reading Value parses the base string with
''' Integer.TryParse, and writing stores the integer as text.
''' </summary>
Public Class Slider
    Inherits FormFieldControl
    Private _MinimumValue As Integer = 0
    Private _MaximumValue As Integer = 100

    Public Shadows Property Value As Integer
        Get
            Dim parsedValue As Integer = Me.MinimumValue
            Integer.TryParse(MyBase.Value, parsedValue)
            Return parsedValue
        End Get
        Set(value As Integer)
            MyBase.Value = value
        End Set
    End Property

    Public Property MinimumValue As Integer
        Get
            Return _MinimumValue
        End Get
        Set(value As Integer)
            _MinimumValue = value
        End Set
    End Property

    Public Property MaximumValue As Integer
        Get
            Return _MaximumValue
        End Get
        Set(value As Integer)
            _MaximumValue = value
        End Set
    End Property
End Class
