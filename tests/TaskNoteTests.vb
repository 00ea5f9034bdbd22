Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Tasks and notes added here stay in the shared data copy, so each test gives its items a GUID
''' text.
''' </summary>
<Collection("Site")>
Public Class TaskNoteTests
    Private ReadOnly _Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    ''' <summary>
    ''' Posts the task form of the page at Url and returns the task list.
    ''' </summary>
    Private Shared Function SaveTask(ByVal oBrowser As Browser, ByVal Url As String, ByVal Subject As String, ByVal DueDate As String, ByVal Progress As String, ByVal Status As String) As String
        ' The form is fetched first for fresh tokens, which are posted together with the task
        ' fields.
        Dim sForm As String = oBrowser.Get(Url)
        ' Start date stays empty, and importance and sensitivity are fixed; Status is the numeric
        ' code that TaskStatusCodesShowTheirTexts maps to texts.
        oBrowser.Post(Url, Browser.Tokens(sForm).Concat({"DisplayName", Subject, "StartDate", "", "DueDate", DueDate, "Progress", Progress, "Importance", "1", "Status", Status, "Sensitivity", "0"}).ToArray)
        ' Only the last path segment is compared, so an absolute or a relative Location both pass.
        Assert.Equal("TaskList.aspx", oBrowser.LastLocation.Split("/"c).Last)
        Return oBrowser.Get("TaskList.aspx")
    End Function

    ''' <summary>
    ''' Same steps as SaveTask, without checking the redirect.
    ''' </summary>
    Private Shared Function SaveNote(ByVal oBrowser As Browser, ByVal Url As String, ByVal Text As String) As String
        Dim sForm As String = oBrowser.Get(Url)
        oBrowser.Post(Url, Browser.Tokens(sForm).Concat({"Description", Text}).ToArray)
        Return oBrowser.Get("NoteList.aspx")
    End Function

    ''' <summary>
    ''' The list entry that holds Text, or Nothing.
    ''' </summary>
    Private Shared Function Row(ByVal Page As String, ByVal Text As String) As String
        ' The tempered part cannot cross a </li>, so the match starts at the entry holding Text:
        ' for "<li>A</li><li>B</li>" and Text B it is "<li>B</li>", not both entries; Singleline
        ' lets an entry span lines.
        Dim oMatch As Match = Regex.Match(Page, "<li>(?:(?!</li>).)*?" & Regex.Escape(Text) & ".*?</li>", RegexOptions.Singleline)
        Return If(oMatch.Success, oMatch.Value, Nothing)
    End Function

    Private Shared Function RowId(ByVal RowText As String) As String
        ' Takes the first Id= value in the entry, up to a quote or ampersand; an empty string when
        ' there is none.
        Return Regex.Match(RowText, "Id=([^""&]+)").Groups(1).Value
    End Function

    <Fact>
    Public Sub AddedTaskIsListedWithStatusAndDueDate()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sSubject As String = "Task " & Guid.NewGuid.ToString("N")
            ' Status code 1 should read "In Progress"; only the year of the due date is matched,
            ' leaving the rest of its format open.
            Dim sRow As String = Row(SaveTask(oBrowser, "TaskDetails.aspx?Op=Add", sSubject, "2031-03-15", "40", "1"), sSubject)
            Assert.Contains("In Progress", sRow)
            Assert.Contains("40%", sRow)
            Assert.Matches("class=""due"">[^<]*2031", sRow)
        End Using
    End Sub

    <Fact>
    Public Sub TaskEditChangesProgressAndDeleteRemovesIt()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sSubject As String = "Task " & Guid.NewGuid.ToString("N")
            ' The id comes from the task's link in the list.
            Dim sId As String = RowId(Row(SaveTask(oBrowser, "TaskDetails.aspx?Op=Add", sSubject, "", "10", "0"), sSubject))
            Assert.Contains("value=""10""", oBrowser.Get("TaskDetails.aspx?Id=" & sId))
            ' Posting to the Id URL changes the existing task instead of adding one.
            Assert.Contains("70%", Row(SaveTask(oBrowser, "TaskDetails.aspx?Id=" & sId, sSubject, "", "70", "1"), sSubject))
            Dim sTokens As String() = Browser.Tokens(oBrowser.Get("TaskDetails.aspx?Id=" & sId))
            ' Deletion is a GET carrying the edit page's form tokens in the query.
            oBrowser.Get("TaskDetails.aspx?Op=Del&Id=" & sId & "&ME_SID=" & sTokens(1) & "&ME_VALIDATIONTOKEN=" & sTokens(3))
            Assert.DoesNotContain(sSubject, oBrowser.Get("TaskList.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub NoteAddedIsListedWithItsTextAsSubject()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sText As String = "Note " & Guid.NewGuid.ToString("N")
            Dim sRow As String = Row(SaveNote(oBrowser, "NoteDetails.aspx?Op=Add", sText), sText)
            Assert.Contains("<span class=""subject"">" & sText & "</span>", sRow)
            ' A form opened without Op=Add adds too, and the other clients are told of an addition.
            Dim sId As String = RowId(Row(SaveNote(oBrowser, "NoteDetails.aspx", sText & " plain"), sText & " plain"))
            ' Lines of .notifications are tab-separated, the action first and the id last; the
            ' last line ending in the new id must be an ADD.
            Assert.Equal("ADD", File.ReadAllLines(_Site.MailFolder("alice", ".notifications")).Last(Function(l) l.EndsWith(sId)).Split(ControlChars.Tab)(0))
        End Using
    End Sub

    <Fact>
    Public Sub NoteEditChangesItAndDeleteRemovesIt()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sText As String = "Note " & Guid.NewGuid.ToString("N")
            Dim sId As String = RowId(Row(SaveNote(oBrowser, "NoteDetails.aspx?Op=Add", sText), sText))
            Dim sPage As String = SaveNote(oBrowser, "NoteDetails.aspx?Id=" & sId, sText & " changed")
            ' The changed entry still links to the same id, so the save edited rather than added.
            Assert.Contains("Id=" & sId, Row(sPage, sText & " changed"))
            Dim sTokens As String() = Browser.Tokens(oBrowser.Get("NoteDetails.aspx?Id=" & sId))
            oBrowser.Get("NoteDetails.aspx?Op=Del&Id=" & sId & "&ME_SID=" & sTokens(1) & "&ME_VALIDATIONTOKEN=" & sTokens(3))
            Assert.DoesNotContain(sText, oBrowser.Get("NoteList.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub TaskSavedWithNoDatesShowsNoDueDate()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            Dim sFolder As String = _Site.MailFolder("alice", "Tasks")
            ' An empty subject cannot be found by text, so the files before the save are listed
            ' and the new file's name gives the id; the folder may not exist yet.
            Dim oBefore As String() = If(Directory.Exists(sFolder), Directory.GetFiles(sFolder), {})
            Dim sList As String = SaveTask(oBrowser, "TaskDetails.aspx?Op=Add", "", "", "0", "0")
            ' Single requires exactly one new file in the folder.
            Dim sId As String = Path.GetFileName(Directory.GetFiles(sFolder).Except(oBefore).Single)
            ' The entry is found by its id link; with no dates its due span is empty.
            Assert.Contains("<span class=""due""></span>", Row(sList, "Id=" & sId))
            Assert.Contains("<h1>(no subject)</h1>", oBrowser.Get("TaskDetails.aspx?Id=" & sId))
        End Using
    End Sub

    <Fact>
    Public Sub TaskStatusCodesShowTheirTexts()
        Using oBrowser As New Browser(_Site)
            oBrowser.SignIn()
            ' The trailing space separates the GUID from the status code appended below.
            Dim sSubject As String = "Status " & Guid.NewGuid.ToString("N") & " "
            Dim sList As String = Nothing
            ' Five tasks with codes 0 to 4; the list returned by the last save holds all of them.
            For i As Integer = 0 To 4
                sList = SaveTask(oBrowser, "TaskDetails.aspx?Op=Add", sSubject & i, "", "0", CStr(i))
            Next
            ' Code i is expected to show sTexts(i).
            Dim sTexts As String() = {"Not Started", "In Progress", "Completed", "Waiting on Someone Else", "Deferred"}
            For i As Integer = 0 To 4
                Assert.Contains("<span class=""status"">" & sTexts(i) & "</span>", Row(sList, sSubject & i))
            Next
        End Using
    End Sub
End Class
