' Holds per-message display values and a serializable message-list cache. MessageData keeps the
' raw subject, sender and date in private fields and formats them through MessageList's shared
' WebPrep helpers each time they are read, so UserUtcOffset must be set before ReceivedDate is
' read. MessageListCache stores a DataTable with the postoffice, mailbox, folder and search it
' belongs to, and hands out fresh DataViews over it.
Imports System
Imports CylaTia.Administration
Imports CylaTia.Messages

Public Class MessageData
    Public Property Id() As String
    Public Property Read() As Boolean = False
    Public Property Flagged() As Boolean = False
    Public Property Subject() As String
        Get
            Dim subj As String = MessageList.WebPrep_Subject(_Subject)
            ' The subject is prepared first, so an empty one becomes "(no subject)", and is then
            ' XML-encoded.
            Return PriraTo.TransferEncoding.EncodeXMLString(subj)
        End Get
        Set(value As String)
            _Subject = value
        End Set
    End Property
    Private _Subject As String

    Public Property Sender() As String
        Get
            Return MessageList.WebPrep_AddressAlias(_Sender)
        End Get
        Set(value As String)
            _Sender = value
        End Set
    End Property
    Private _Sender As String

    Public Property ReceivedDate() As String
        Get
            Return MessageList.WebPrep_ReceivedDate(_ReceivedDate, UserUtcOffset, "EN")
        End Get
        Set(value As String)
            _ReceivedDate = value
        End Set
    End Property
    Private _ReceivedDate As String

    Public Property Size() As Integer
    Public Property HasAttachments() As Boolean = False

    Public ReadOnly Property SizeDisplay() As String
        Get
            Return MessageList.WebPrep_Size(Size)
        End Get
    End Property

    Public Property UserUtcOffset As Integer

End Class

''' <summary>
''' Serializable so the cache can be kept in session state, where Login clears it and
''' MessageList.aspx recreates it.
''' </summary>
<Serializable()> _
Public Class MessageListCache
    Public Property DataTable() As DataTable
    Public Property Postoffice() As String
    Public Property Mailbox() As String
    Public Property FolderPath() As String
    Public Property IndexTimeStamp() As Long
    Public Property SearchCriteria() As String
    Public Property SearchField() As String

    Public Function GetDataView() As System.Data.DataView
        Dim DataView As System.Data.DataView = Nothing
        Try
            ' Returns Nothing when no table is stored; each call gives a new view, so sorting or
            ' filtering one view does not change another.
            If Not DataTable Is Nothing Then DataView = New System.Data.DataView(DataTable)
        Catch oEx As Exception
        End Try
        Return DataView
    End Function

    Public Sub SetDataView(ByRef dv As System.Data.DataView)
        Try
            ' ToTable copies the view's visible rows into a new table that replaces the stored
            ' one; on error the previous table stays.
            _DataTable = dv.ToTable
        Catch oEx As Exception
        End Try
    End Sub

    Public Sub Clear()
        Me.DataTable = Nothing
        Me.Postoffice = String.Empty
        Me.Mailbox = String.Empty
        Me.FolderPath = String.Empty
        ' Assigning Nothing to a Long stores 0.
        Me.IndexTimeStamp = Nothing
        Me.SearchCriteria = String.Empty
        Me.SearchField = String.Empty
    End Sub
End Class
