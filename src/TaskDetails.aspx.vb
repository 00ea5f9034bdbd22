' Backs the detail form for a single task in the Tasks folder, built on ItemDetailsPage, which
' supplies Item, ItemId and CreationMode. Each Task* property links a form field to a stored item
' property. Getters read from Item, or for the two dates from task properties loaded once per
' page; setters write back through Item.SetProperty. Populate fills the option lists and controls
' from stored values, and PopulateFromPostBack refills them from posted text. SetItemProperties
' parses the posted text and assigns it through the setters. Progress is stored as a whole
' percentage but TaskProgress carries it as a fraction.
Option Strict On
Option Explicit On


Imports CylaTia.Clients.Web
Imports CylaTia.Shared
Imports PriraTo.WebHelper
Imports PriraTo.TransferEncoding
Imports CylaTia.Clients.WebMail.Web
Imports CylaTia.Messages

Partial Public Class TaskDetails
    Inherits ItemDetailsPage

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The titles come from TaskDisplayName. In creation mode that is the localized new-task text;
    ''' otherwise it is the item's subject.
    ''' </summary>
    Protected Sub PageLoadHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TaskDetailsDocument.Title = TaskDisplayName
        Me.TaskDetailsPage.Title = TaskDisplayName
        Me.StartDate.Label = GetText("[ME_TXT-StartDate]", True)
        Me.DueDate.Label = GetText("[ME_TXT-DueDate]", True)
        Me.DisplayName.Label = GetText("[ME_TXT-Subject]", True)
        Me.Importance.Label = GetText("[ME_TXT-Importance]", True)
        Me.Status.Label = GetText("[ME_TXT-Status]", True)
        Me.Sensitivity.Label = GetText("[ME_TXT-Sensitivity]", True)
    End Sub

    Private _TaskProperties As TaskItems.TaskItemProps
    Private _TaskPropertiesLoaded As Boolean = False

    Private ReadOnly Property TaskProperties() As TaskItems.TaskItemProps
        Get
            ' The flag, not a Nothing check, guards the load. GetTaskItemProps therefore runs at
            ' most once per page instance, even though Populate reads each date up to four times.
            If Not _TaskPropertiesLoaded Then
                _TaskProperties = New TaskItems.TaskItemProps()

                Dim Tasks As New TaskItems
                _TaskProperties.ID = ItemId
                Tasks.GetTaskItemProps(_TaskProperties, Item, 0)
                _TaskPropertiesLoaded = True
            End If
            Return _TaskProperties
        End Get
    End Property

    Private _TaskDisplayName As String
    Public Property TaskDisplayName() As String
        Get
            ' The cache is reused only when it is non-empty, so an empty subject is read again on
            ' every access. With no Item and not in creation mode, the result stays Nothing.
            If String.IsNullOrEmpty(_TaskDisplayName) Then
                If Me.CreationMode = True Then
                    _TaskDisplayName = GetText("[ME_TXT-NewTask]", True)
                ElseIf Item IsNot Nothing Then

                    _TaskDisplayName = MessageList.WebPrep_Subject(CStr(Item.GetProperty(ItemId, "PR_SUBJECT")))
                End If
            End If
            Return _TaskDisplayName
        End Get
        Set(ByVal Value As String)
            ' The cache keeps the plain text, while Item receives the subject encoded by
            ' EncodeMIMEHeader as UTF-8.
            _TaskDisplayName = Value

            If Item IsNot Nothing Then
                Item.SetProperty(Me.ItemId, "PR_SUBJECT", EncodeMIMEHeader(Value, "UTF-8", False, False), -1)
            End If
        End Set
    End Property

    Private _TaskStartDate As Date
    Public Property TaskStartDate() As Date
        Get
            ' Returns the date from the loaded task properties; the setter writes to Item and to
            ' its own field.
            Return Me.TaskProperties.StartDate
        End Get
        Set(ByVal Value As Date)
            ' Only the date part is kept. MinValue or MaxValue clears the stored date with an
            ' empty string. A blank or unparsable post gives exactly that, because Date.TryParse
            ' leaves MinValue on failure.
            _TaskStartDate = Value.Date

            If Item IsNot Nothing Then
                If _TaskStartDate = Date.MinValue OrElse _TaskStartDate = Date.MaxValue Then
                    Item.SetProperty(Me.ItemId, "PR_BNP_StartDate", "", -1)
                Else
                    Item.SetProperty(Me.ItemId, "PR_BNP_StartDate", _TaskStartDate, -1)
                End If
            End If
        End Set
    End Property

    Private _TaskDueDate As Date
    Public Property TaskDueDate() As Date
        Get
            Return Me.TaskProperties.DueDate
        End Get
        Set(ByVal Value As Date)
            _TaskDueDate = Value.Date

            If Item IsNot Nothing Then
                ' Same rule as the start date: MinValue or MaxValue clears PR_BNP_DueDate.
                If _TaskDueDate = Date.MinValue OrElse _TaskDueDate = Date.MaxValue Then
                    Item.SetProperty(Me.ItemId, "PR_BNP_DueDate", "", -1)
                Else
                    Item.SetProperty(Me.ItemId, "PR_BNP_DueDate", _TaskDueDate, -1)
                End If
            End If
        End Set
    End Property

    Public Property TaskProgress() As Double
        Get
            If Not Me.CreationMode Then
                If Item IsNot Nothing Then
                    ' The stored whole percentage is divided by 100, so 40 becomes 0.4. In
                    ' creation mode or with no Item, the getter ends without Return and gives the
                    ' Double default, 0.
                    Return CDbl(Item.GetProperty(Me.ItemId, "PR_BNP_PercentComplete")) / 100
                End If
            End If
        End Get
        Set(ByVal Value As Double)
            If Item IsNot Nothing Then
                ' The fraction is scaled back to a percentage, so 0.75 is stored as 75.
                Item.SetProperty(Me.ItemId, "PR_BNP_PercentComplete", Value * 100, -1)
            End If
        End Set
    End Property

    Public Property TaskSensitivity() As Integer
        Get
            If Not Me.CreationMode Then
                If Item IsNot Nothing Then
                    ' Sensitivity, status and importance are stored as integer codes that match
                    ' the option values added in Populate; creation mode or no Item gives 0.
                    Return CInt(Item.GetProperty(Me.ItemId, "PR_SENSITIVITY"))
                End If
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            If Item IsNot Nothing Then
                Item.SetProperty(Me.ItemId, "PR_SENSITIVITY", Value, -1)
            End If
        End Set
    End Property

    Public Property TaskStatus() As Integer
        Get
            If Not Me.CreationMode Then
                If Item IsNot Nothing Then
                    Return CInt(Item.GetProperty(Me.ItemId, "PR_BNP_Status"))
                End If
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            If Item IsNot Nothing Then
                Item.SetProperty(Me.ItemId, "PR_BNP_Status", Value, -1)
            End If
        End Set
    End Property

    Public Property TaskImportance() As Integer
        Get
            If Not Me.CreationMode Then
                If Item IsNot Nothing Then
                    Return CInt(Item.GetProperty(Me.ItemId, "PR_IMPORTANCE"))
                End If
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            If Item IsNot Nothing Then
                Item.SetProperty(Me.ItemId, "PR_IMPORTANCE", Value, -1)
            End If
        End Set
    End Property

    Protected Overrides ReadOnly Property FolderName() As String
        Get
            Return "/Tasks"
        End Get
    End Property

    Protected Overrides ReadOnly Property ListPage() As String
        Get
            Return "TaskList.aspx"
        End Get
    End Property

    Protected Overrides ReadOnly Property ItemClass() As Long
        Get
            Return 3
        End Get
    End Property

    Protected Overrides Sub Populate()
        With Me.Sensitivity
            .AddOption(GetText("[ME_TXT-Normal]", True), "0", False)
            .AddOption(GetText("[ME_TXT-Personal]", True), "1", False)
            .AddOption(GetText("[ME_TXT-Private]", True), "2", False)
            .AddOption(GetText("[ME_TXT-Confidential]", True), "3", False)
        End With

        With Me.Importance
            .AddOption(GetText("[ME_TXT-Low]", True), "0", False)
            .AddOption(GetText("[ME_TXT-Normal]", True), "1", False)
            .AddOption(GetText("[ME_TXT-High]", True), "2", False)
        End With

        ' The option values are the integer codes as strings, so CStr of the stored code selects
        ' the matching entry; status 3 selects WaitingOnSomeoneElse. TasksDataSource maps these
        ' same codes, 0 to 4, to text.
        With Me.Status
            .AddOption(GetText("[ME_TXT-NotStarted]", True), "0", False)
            .AddOption(GetText("[ME_TXT-InProgress]", True), "1", False)
            .AddOption(GetText("[ME_TXT-Completed]", True), "2", False)
            .AddOption(GetText("[ME_TXT-WaitingOnSomeoneElse]", True), "3", False)
            .AddOption(GetText("[ME_TXT-Deferred]", True), "4", False)
        End With

        Me.DisplayName.Value = TaskDisplayName
        ' A date is shown only when it is not MinValue, MaxValue or 1 January 4501; otherwise the
        ' control is left unset.
        If TaskStartDate <> Date.MinValue AndAlso TaskStartDate <> Date.MaxValue AndAlso TaskStartDate <> #1/1/4501# Then
            Me.StartDate.DateValue = TaskStartDate
        End If
        If TaskDueDate <> Date.MinValue AndAlso TaskDueDate <> Date.MaxValue AndAlso TaskDueDate <> #1/1/4501# Then
            Me.DueDate.DateValue = TaskDueDate
        End If

        ' The fraction goes back to a whole percentage for the control, so 0.4 becomes 40.
        Me.Progress.Value = CInt(TaskProgress * 100)
        Me.Importance.Value = CStr(TaskImportance)
        Me.Status.Value = CStr(TaskStatus)
        Me.Sensitivity.Value = CStr(TaskSensitivity)
        ' The subject field gets focus only for a new task.
        Me.DisplayName.Focused = Me.CreationMode
    End Sub

    Protected Overrides Sub PopulateFromPostBack()
        ' Refills the controls from the posted text. Parse failures leave the dates unset and the
        ' progress at 0, and the option values are copied as raw text.
        Me.DisplayName.Value = Me.ParseRequestArgument("DisplayName", SessionValidation.ArgumentShape.None, "")

        Dim tmpStartDate As Date
        Date.TryParse(Me.ParseRequestArgument("StartDate", SessionValidation.ArgumentShape.None, ""), tmpStartDate)
        If tmpStartDate <> Date.MinValue AndAlso tmpStartDate <> Date.MaxValue AndAlso tmpStartDate <> #1/1/4501# Then
            StartDate.DateValue = tmpStartDate
        End If
        Dim tmpDueDate As Date
        Date.TryParse(Me.ParseRequestArgument("DueDate", SessionValidation.ArgumentShape.None, ""), tmpDueDate)
        If tmpDueDate <> Date.MinValue AndAlso tmpDueDate <> Date.MaxValue AndAlso tmpDueDate <> #1/1/4501# Then
            DueDate.DateValue = tmpDueDate
        End If
        Dim tmpTaskProgress As Integer = 0
        Integer.TryParse(Me.ParseRequestArgument("Progress", SessionValidation.ArgumentShape.None, ""), tmpTaskProgress)
        Me.Progress.Value = tmpTaskProgress

        Me.Importance.Value = Me.ParseRequestArgument("Importance", SessionValidation.ArgumentShape.None, "")
        Me.Status.Value = Me.ParseRequestArgument("Status", SessionValidation.ArgumentShape.None, "")
        Me.Sensitivity.Value = Me.ParseRequestArgument("Sensitivity", SessionValidation.ArgumentShape.None, "")
    End Sub

    Protected Overrides Function ValidateDetails() As Boolean
        ' Every post passes validation.
        Return True
    End Function

    Protected Overrides Sub SetItemProperties()
        ' Unlike PopulateFromPostBack, the dates are read with the date-field shape here, and each
        ' value is stored through a Task* setter that writes to Item.
        TaskDisplayName = Me.ParseRequestArgument("DisplayName", SessionValidation.ArgumentShape.None, "")

        Dim tmpStartDate As Date
        Date.TryParse(Me.ParseRequestArgument("StartDate", SessionValidation.ArgumentShape.DateField, ""), tmpStartDate)
        TaskStartDate = tmpStartDate
        Dim tmpDueDate As Date
        Date.TryParse(Me.ParseRequestArgument("DueDate", SessionValidation.ArgumentShape.DateField, ""), tmpDueDate)
        TaskDueDate = tmpDueDate
        Dim tmpTaskProgress As Integer = 0
        Integer.TryParse(Me.ParseRequestArgument("Progress", SessionValidation.ArgumentShape.None, ""), tmpTaskProgress)
        ' The posted percentage becomes a fraction here and the setter scales it back, so "75"
        ' becomes 0.75 and then 75. An unparsable value gives 0.
        TaskProgress = tmpTaskProgress / 100
        ' CInt converts the raw posted text, so an empty or non-numeric Importance, Status or
        ' Sensitivity throws instead of defaulting to 0.
        TaskImportance = CInt(Me.ParseRequestArgument("Importance", SessionValidation.ArgumentShape.None, ""))
        TaskStatus = CInt(Me.ParseRequestArgument("Status", SessionValidation.ArgumentShape.None, ""))
        TaskSensitivity = CInt(Me.ParseRequestArgument("Sensitivity", SessionValidation.ArgumentShape.None, ""))
    End Sub
End Class
