''' <summary>
''' Holds one note row for display: identifier, subject, date and size, plus read-only properties
''' that format the date and size for the page. NoteDateDisplay returns an empty string for 1
''' January 1970, 1 January 4501, DateTime.MinValue and DateTime.MaxValue. For any other date it
''' defers to AppointmentData.GetDateDisplay. SizeDisplay formats the integer size through
''' MessageList.WebPrep_Size.
''' </summary>
Public Class NoteData

    Private _Id As String
    Private _Subject As String
    Private _NoteDate As DateTime
    Private _Size As Double

    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            _Subject = value
        End Set
    End Property

    Public Property MessageDate() As DateTime
        Get
            Return _NoteDate
        End Get
        Set(ByVal value As DateTime)
            _NoteDate = value
        End Set
    End Property

    Public ReadOnly Property NoteDateDisplay() As String
        Get
            Dim DateDisplay As String = String.Empty
            If MessageDate <> #1/1/1970# Then
                If MessageDate <> #1/1/4501# AndAlso MessageDate <> DateTime.MinValue AndAlso MessageDate <> DateTime.MaxValue Then
                    DateDisplay = AppointmentData.GetDateDisplay(MessageDate)
                End If
            End If
            Return DateDisplay
        End Get
    End Property

    Public Property Size() As Integer
        Get
            Return CInt(_Size)
        End Get
        Set(ByVal value As Integer)
            _Size = value
        End Set
    End Property

    Public ReadOnly Property SizeDisplay() As String
        Get
            Return MessageList.WebPrep_Size(CStr(Size))
        End Get
    End Property

End Class
