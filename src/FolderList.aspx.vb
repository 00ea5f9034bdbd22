' Lists the signed-in user's mail folders on a mobile page. Each load sets the localized page
' title and runs PopulateFolderList. That method reads the folder table that GetFolders returns
' from the root path "\" and skips the root-level Calendar, Tasks and Contacts folders. It also
' skips any folder whose type is neither empty nor IPF.Note. The remaining folders are bound to
' the list view as FolderDetails objects, each carrying the plain name, the encoded relative path
' and the folder type.
Imports System.Data

Public Class FolderList
    Inherits Web.MobilePage

    Protected WithEvents FoldersPage As Global.CylaTia.Clients.WebMail.Mobile.Page
    Protected WithEvents FoldersListView As Global.System.Web.UI.WebControls.ListView

    Public Class FolderDetails
        Private _Name, _RelativeFolderPath As String
        Public _ContainerClass As String

        Public Sub New(ByVal Name As String, ByVal RelativeFolderPath As String, Optional ContainerClass As String = "")
            _Name = Name
            _RelativeFolderPath = RelativeFolderPath
            _ContainerClass = ContainerClass
        End Sub

        ''' <summary>
        ''' Returning the name lets a bound FolderDetails render as its folder name wherever it is
        ''' converted to text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _Name
        End Function

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property ContainerClass As String
            Get
                Return _ContainerClass
            End Get
        End Property

        Public ReadOnly Property RelativeFolderPath As String
            Get
                Return _RelativeFolderPath
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read from the stored path, so a folder two levels below the mail root,
        ''' such as MailRoot\A\B, gives 3 - 2 = 1.
        ''' </summary>
        Public ReadOnly Property Level As Long
            Get
                Dim oStoreUtility As New StoreUtilities
                Return oStoreUtility.GetFieldCount(_RelativeFolderPath, "\") - 2  ''MailRoot\Somefolder -- Count is 2
            End Get
        End Property
    End Class

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.FoldersPage.Title = GetText("[ME_TXT-Folders]", True)
        PopulateFolderList()
    End Sub

    Protected Sub PopulateFolderList(Optional RelativeFolderPath As String = "")
        Dim oFolderManager As New MailFolders
        Dim oStoreUtility As New StoreUtilities
        Dim bIsFolderValidType As Boolean
        Dim bIsCalendarFolder, bIsTaskFolder, bIsContactsFolder As Boolean
        ' Each row of the first table describes one folder, with its plain and encoded names,
        ' parent paths and folder type.
        Dim oFolders As DataSet = oFolderManager.GetFolders(Me.AuthenticatedUser.Postoffice, Me.AuthenticatedUser.Mailbox, Me.AuthenticatedUser.GetPassword(), "\", True)
        Dim oFolderList As New ArrayList
        If oFolders.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oFolders.Tables(0).Rows
                Dim sFolderName, sFolderParent, sFolderType As String
                Dim sCompoundFolderPath As String
                sFolderName = oRow.Item("FolderName").ToString
                sFolderParent = oRow.Item("FolderParentRelativePath").ToString
                ' The exclusion is case-insensitive and applies only directly under "\":
                ' "calendar" at the root is dropped, but a Calendar folder inside Inbox is kept.
                bIsCalendarFolder = sFolderName.Equals("Calendar", StringComparison.CurrentCultureIgnoreCase) And sFolderParent = "\"
                bIsTaskFolder = sFolderName.Equals("Tasks", StringComparison.CurrentCultureIgnoreCase) And sFolderParent = "\"
                bIsContactsFolder = sFolderName.Equals("Contacts", StringComparison.CurrentCultureIgnoreCase) And sFolderParent = "\"
                bIsFolderValidType = Not (bIsCalendarFolder Or bIsTaskFolder Or bIsContactsFolder)
                sFolderType = oRow.Item("FolderType").ToString
                ' The type check runs only for folders that survived the name check, e.g. type
                ' "IPF.Appointment" is dropped while an empty type is kept as mail.
                If bIsFolderValidType Then bIsFolderValidType = String.IsNullOrEmpty(sFolderType) Or sFolderType = "IPF.Note"
                If bIsFolderValidType Then
                    ' The stored path joins the encoded parent and the encoded name, so
                    ' RelativeFolderPath carries encoded text while Name keeps the plain text for
                    ' display.
                    sCompoundFolderPath = oRow.Item("FolderParentRelativePathEncoded").ToString & oRow.Item("FolderNameEncoded").ToString
                    ' A folder that passes both checks is still listed only when IsFolderAvailable
                    ' accepts its encoded path.
                    If oFolderManager.IsFolderAvailable(sCompoundFolderPath) Then
                        oFolderList.Add(New FolderDetails(sFolderName, sCompoundFolderPath, sFolderType))
                    End If
                End If
            Next
        End If
        ' With no rows, an empty list is still bound, so the list view renders with no items
        ' instead of keeping old data.
        Me.FoldersListView.DataSource = oFolderList
        Me.FoldersListView.DataBind()

    End Sub

End Class
