Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Starts the site with start.sh on free loopback ports over a fresh copy of the seed data, as the
''' tests' one shared server.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test assembly's folder, where start.sh and the stubs/data seed are
    ''' expected.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' A new GUID per run keeps the data copy and run files apart from those of other runs.
    ''' </summary>
    Public ReadOnly RunFolder As String = Path.Combine(Path.GetTempPath(), "cylatia-tests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly DataFolder As String = Path.Combine(RunFolder, "data")
    ''' <summary>
    ''' Set once the HTTP port is chosen, always ending in a slash so relative paths combine onto
    ''' it.
    ''' </summary>
    Public ReadOnly BaseAddress As String
    Private ReadOnly _Server As Process

    Public Sub New()
        ' Tests change mail, tasks and settings, so they work on a copy and the seed stays
        ' untouched.
        Directory.CreateDirectory(RunFolder)
        CopyFolder(Path.Combine(Root, "stubs", "data"), DataFolder)
        ' Also set in the test process itself, not only for the server, so code run in-process, as
        ' in the message list cache test, finds the same copy.
        Environment.SetEnvironmentVariable("CYLATIA_DATA", DataFolder)
        Dim iPort As Integer = FreePort()
        BaseAddress = "http://127.0.0.1:" & iPort & "/"
        ' UseShellExecute must be False for EnvironmentVariables and output redirection to take
        ' effect.
        Dim oStart As New ProcessStartInfo("bash", Path.Combine(Root, "start.sh")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        oStart.EnvironmentVariables("PORT") = CStr(iPort)
        ' A second free port goes to FCGI_PORT; RUN_DIR gets the run folder that the failure
        ' message below points to.
        oStart.EnvironmentVariables("FCGI_PORT") = CStr(FreePort())
        oStart.EnvironmentVariables("RUN_DIR") = RunFolder
        oStart.EnvironmentVariables("CYLATIA_DATA") = DataFolder
        oStart.EnvironmentVariables("NO_BUILD") = "1"
        _Server = Process.Start(oStart)
        Using oClient As New HttpClient
            ' Up to 240 tries half a second apart, about two minutes plus request time, until the
            ' start page answers 200.
            For i As Integer = 1 To 240
                ' While the server starts, connection failures come wrapped in an
                ' AggregateException by .Result and are retried.
                Try
                    If oClient.GetAsync(BaseAddress & "default.aspx").Result.StatusCode = HttpStatusCode.OK Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(500)
            Next
        End Using
        ' Reached only when no try got a 200; Dispose never runs for a fixture whose constructor
        ' threw, so the run folder stays for inspection.
        Throw New InvalidOperationException("The site did not start; see " & RunFolder)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, which is read back and released so the server
        ' can bind it.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Return iPort
    End Function

    ''' <summary>
    ''' Recursive copy; File.Copy without overwrite expects a fresh target, which the unique run
    ''' folder gives.
    ''' </summary>
    Private Shared Sub CopyFolder(ByVal Source As String, ByVal Target As String)
        Directory.CreateDirectory(Target)
        For Each sFile As String In Directory.GetFiles(Source)
            File.Copy(sFile, Path.Combine(Target, Path.GetFileName(sFile)))
        Next
        For Each sFolder As String In Directory.GetDirectories(Source)
            CopyFolder(sFolder, Path.Combine(Target, Path.GetFileName(sFolder)))
        Next
    End Sub

    ''' <summary>
    ''' The path of a mailbox's folder in the data copy.
    ''' </summary>
    Public Function MailFolder(ByVal Mailbox As String, ByVal Folder As String) As String
        ' Folder may also name a file in the mailbox root, as the notes test does with
        ' .notifications.
        Return Path.Combine(DataFolder, "Postoffices", "Example", "MAILROOT", Mailbox, Folder)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The script's process gets a TERM signal through kill, then up to ten seconds to exit
        ' before the run folder is deleted with all its contents.
        Process.Start("kill", "-TERM " & _Server.Id).WaitForExit()
        _Server.WaitForExit(10000)
        Directory.Delete(RunFolder, True)
    End Sub
End Class

''' <summary>
''' Ties the "Site" name to SiteFixture, so xUnit builds one fixture for all classes in the
''' collection and disposes of it after the last.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>
''' A browser's view of the site: one cookie jar, redirects not followed so that tests see them.
''' </summary>
Public Class Browser
    Implements IDisposable

    ''' <summary>
    ''' Each Browser has its own client and cookie jar, so two Browsers are two separate sessions.
    ''' </summary>
    Private ReadOnly _Client As HttpClient
    ''' <summary>
    ''' Set from each response by Read; GetBytes updates only LastStatus.
    ''' </summary>
    Public LastStatus As HttpStatusCode
    Public LastLocation As String

    Public Sub New(ByVal Site As SiteFixture)
        ' Redirects are not followed so tests see the 302 and its Location; the base address lets
        ' tests pass paths such as "Login.aspx".
        _Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Site.BaseAddress)}
    End Sub

    Private Function Read(ByVal Response As HttpResponseMessage) As String
        LastStatus = Response.StatusCode
        ' A missing Location header leaves Nothing; a relative one reads back as sent, for example
        ' "/MessageList.aspx".
        LastLocation = If(Response.Headers.Location Is Nothing, Nothing, Response.Headers.Location.ToString)
        Return Response.Content.ReadAsStringAsync.Result
    End Function

    Public Function [Get](ByVal Url As String) As String
        Return Read(_Client.GetAsync(Url).Result)
    End Function

    Public Function GetBytes(ByVal Url As String) As Byte()
        Dim oResponse As HttpResponseMessage = _Client.GetAsync(Url).Result
        LastStatus = oResponse.StatusCode
        Return oResponse.Content.ReadAsByteArrayAsync.Result
    End Function

    Public Function Post(ByVal Url As String, ByVal ParamArray Fields() As String) As String
        Dim oFields As New List(Of KeyValuePair(Of String, String))
        ' Fields alternate name and value, so the count must be even; an odd count throws on
        ' Fields(i + 1).
        For i As Integer = 0 To Fields.Length - 1 Step 2
            oFields.Add(New KeyValuePair(Of String, String)(Fields(i), Fields(i + 1)))
        Next
        Return Read(_Client.PostAsync(Url, New FormUrlEncodedContent(oFields)).Result)
    End Function

    Public Function PostFile(ByVal Url As String, ByVal Field As String, ByVal FileName As String, ByVal Content As Byte()) As String
        Dim oForm As New MultipartFormDataContent
        oForm.Add(New ByteArrayContent(Content), Field, FileName)
        Return Read(_Client.PostAsync(Url, oForm).Result)
    End Function

    ''' <summary>
    ''' Posts the login form, for the first seed user by default, and checks nothing; callers read
    ''' LastStatus and LastLocation.
    ''' </summary>
    Public Sub SignIn(Optional ByVal Username As String = "alice", Optional ByVal Password As String = "alice-pass")
        Post("Login.aspx", "Login", "1", "Username", Username, "Password", Password)
    End Sub

    ''' <summary>
    ''' The form tokens that a page's form carries, as name and value pairs for Post.
    ''' </summary>
    Public Shared Function Tokens(ByVal Page As String) As String()
        ' Names and values are interleaved so the array can be concatenated with other fields for
        ' Post; the values sit at indexes 1 and 3, and a missing field gives Nothing.
        Return {"ME_SID", FieldValue(Page, "ME_SID"), "ME_VALIDATIONTOKEN", FieldValue(Page, "ME_VALIDATIONTOKEN")}
    End Function

    Public Shared Function FieldValue(ByVal Page As String, ByVal Name As String) As String
        ' The name attribute must come before value inside the same tag; Name goes into the
        ' pattern unescaped.
        Dim oMatch = Text.RegularExpressions.Regex.Match(Page, "name=""" & Name & """[^>]*value=""([^""]*)""")
        Return If(oMatch.Success, oMatch.Groups(1).Value, Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Client.Dispose()
    End Sub
End Class
