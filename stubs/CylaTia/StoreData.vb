' Stands in for the mail server's library: the data folder that every other stand-in class reads
' and writes. The folder is named by the environment setting CYLATIA_DATA; settings, mailboxes and
' store items are kept in INI-style text files, mail as MIME files.
Imports System.IO
Imports System.Text

Namespace CylaTia

    Friend Module StoreData

        Private ReadOnly FileLock As New Object

        Friend ReadOnly Property DataFolder As String
            Get
                Dim sFolder As String = Environment.GetEnvironmentVariable("CYLATIA_DATA")
                If String.IsNullOrEmpty(sFolder) Then Throw New InvalidOperationException("The setting CYLATIA_DATA names no data folder.")
                Return sFolder
            End Get
        End Property

        ''' <summary>
        ''' Joins path parts given with either kind of slash into a path of this machine.
        ''' </summary>
        Friend Function LocalPath(ByVal ParamArray Parts() As String) As String
            Dim oParts As New List(Of String)
            For Each sPart As String In Parts
                If sPart Is Nothing Then Continue For
                For Each sSegment As String In sPart.Split("\"c, "/"c)
                    If sSegment.Length > 0 Then oParts.Add(sSegment)
                Next
            Next
            Dim sRoot As String = If(Parts.Length > 0 AndAlso Parts(0) IsNot Nothing AndAlso Parts(0).StartsWith("/"), "/", "")
            Return sRoot & String.Join(Path.DirectorySeparatorChar, oParts)
        End Function

        Friend Function RegistryFile() As String
            Return LocalPath(DataFolder, "registry.ini")
        End Function

        Friend Function PostofficeRoot(ByVal Postoffice As String) As String
            Return LocalPath(DataFolder, "Postoffices", Postoffice)
        End Function

        Friend Function Postoffices() As List(Of String)
            Dim oList As New List(Of String)
            Dim sRoot As String = LocalPath(DataFolder, "Postoffices")
            If Directory.Exists(sRoot) Then
                For Each sDir As String In Directory.GetDirectories(sRoot)
                    oList.Add(Path.GetFileName(sDir))
                Next
            End If
            Return oList
        End Function

        Friend Function PostofficeFile(ByVal Postoffice As String) As String
            Return LocalPath(PostofficeRoot(Postoffice), "postoffice.ini")
        End Function

        ''' <summary>
        ''' The settings file of a mailbox; a mailbox exists when this file does.
        ''' </summary>
        Friend Function MailboxFile(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Return LocalPath(PostofficeRoot(Postoffice), "Mailboxes", Mailbox & ".ini")
        End Function

        Friend Function MailboxExists(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            If String.IsNullOrEmpty(Postoffice) OrElse String.IsNullOrEmpty(Mailbox) Then Return False
            If Not SafeName(Postoffice) OrElse Not SafeName(Mailbox) Then Return False
            Return File.Exists(MailboxFile(Postoffice, Mailbox))
        End Function

        Friend Function Mailboxes(ByVal Postoffice As String) As List(Of String)
            Dim oList As New List(Of String)
            Dim sDir As String = LocalPath(PostofficeRoot(Postoffice), "Mailboxes")
            If Directory.Exists(sDir) Then
                For Each sFile As String In Directory.GetFiles(sDir, "*.ini")
                    oList.Add(Path.GetFileNameWithoutExtension(sFile))
                Next
            End If
            Return oList
        End Function

        Friend Function MailboxValue(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Section As String, ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
            If Not MailboxExists(Postoffice, Mailbox) Then Return DefaultValue
            Dim sValue As String = IniRead(MailboxFile(Postoffice, Mailbox), Section, Name)
            Return If(sValue Is Nothing, DefaultValue, sValue)
        End Function

        Friend Sub SetMailboxValue(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Section As String, ByVal Name As String, ByVal Value As String)
            If MailboxExists(Postoffice, Mailbox) Then IniWrite(MailboxFile(Postoffice, Mailbox), Section, Name, Value)
        End Sub

        ''' <summary>
        ''' The e-mail addresses of a mailbox, the default one first.
        ''' </summary>
        Friend Function MailboxAddresses(ByVal Postoffice As String, ByVal Mailbox As String) As List(Of String)
            Dim oList As New List(Of String)
            For Each sAddress As String In MailboxValue(Postoffice, Mailbox, "Mailbox", "Addresses").Split(","c)
                If sAddress.Trim.Length > 0 Then oList.Add(sAddress.Trim)
            Next
            Return oList
        End Function

        ''' <summary>
        ''' Finds the mailbox that owns an address; returns False when no mailbox of the data folder
        ''' has it.
        ''' </summary>
        Friend Function FindAddress(ByVal Address As String, ByRef Postoffice As String, ByRef Mailbox As String) As Boolean
            For Each sPostoffice As String In Postoffices()
                For Each sMailbox As String In Mailboxes(sPostoffice)
                    For Each sAddress As String In MailboxAddresses(sPostoffice, sMailbox)
                        If sAddress.Equals(Address.Trim, StringComparison.OrdinalIgnoreCase) Then
                            Postoffice = sPostoffice
                            Mailbox = sMailbox
                            Return True
                        End If
                    Next
                Next
            Next
            Return False
        End Function

        Friend Function MailboxRoot(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Return LocalPath(PostofficeRoot(Postoffice), "MAILROOT", Mailbox)
        End Function

        ''' <summary>
        ''' The folder of a mailbox named by a relative path such as "\Inbox" or "/Contacts".
        ''' </summary>
        Friend Function FolderPath(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RelativeFolderPath As String) As String
            If RelativeFolderPath IsNot Nothing AndAlso RelativeFolderPath.Contains("..") Then RelativeFolderPath = ""
            Return LocalPath(MailboxRoot(Postoffice, Mailbox), RelativeFolderPath)
        End Function

        ''' <summary>
        ''' The store's form of a relative folder path: one leading backslash, no trailing one.
        ''' </summary>
        Friend Function StoreFolderPath(ByVal RelativeFolderPath As String) As String
            If String.IsNullOrEmpty(RelativeFolderPath) Then Return "\Inbox"
            Dim sPath As String = "\" & RelativeFolderPath.Replace("/", "\").Trim("\"c)
            Return If(sPath = "\", "\Inbox", sPath)
        End Function

        Friend Function SafeName(ByVal Name As String) As Boolean
            Return Not (Name.Contains("/") OrElse Name.Contains("\") OrElse Name.Contains(".."))
        End Function

        Friend Function UniqueId() As String
            Return DateTime.UtcNow.ToString("yyyyMMddHHmmss") & Guid.NewGuid.ToString("N").Substring(0, 12).ToUpperInvariant
        End Function

        Friend Function Escape(ByVal Value As String) As String
            Return Value.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Friend Function Unescape(ByVal Value As String) As String
            Dim oResult As New StringBuilder
            Dim i As Integer = 0
            While i < Value.Length
                If Value(i) = "\"c AndAlso i + 1 < Value.Length Then
                    Select Case Value(i + 1)
                        Case "r"c : oResult.Append(vbCr)
                        Case "n"c : oResult.Append(vbLf)
                        Case Else : oResult.Append(Value(i + 1))
                    End Select
                    i += 2
                Else
                    oResult.Append(Value(i))
                    i += 1
                End If
            End While
            Return oResult.ToString
        End Function

        ''' <summary>
        ''' Reads a whole INI-style file: sections in brackets, Name=Value lines with escaped
        ''' values. Lines before the first section belong to section "". Names compare without case.
        ''' </summary>
        Friend Function IniLoad(ByVal FileName As String) As Dictionary(Of String, Dictionary(Of String, String))
            Dim oSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim oCurrent As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            oSections("") = oCurrent
            If Not File.Exists(FileName) Then Return oSections
            For Each sLine As String In File.ReadAllLines(FileName, Encoding.UTF8)
                Dim sTrimmed As String = sLine.Trim
                If sTrimmed.Length = 0 OrElse sTrimmed.StartsWith(";") Then Continue For
                If sTrimmed.StartsWith("[") AndAlso sTrimmed.EndsWith("]") Then
                    Dim sName As String = sTrimmed.Substring(1, sTrimmed.Length - 2)
                    If Not oSections.TryGetValue(sName, oCurrent) Then
                        oCurrent = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        oSections(sName) = oCurrent
                    End If
                ElseIf sLine.Contains("=") Then
                    Dim iPos As Integer = sLine.IndexOf("="c)
                    oCurrent(sLine.Substring(0, iPos).Trim) = Unescape(sLine.Substring(iPos + 1))
                End If
            Next
            Return oSections
        End Function

        Friend Sub IniSave(ByVal FileName As String, ByVal Sections As Dictionary(Of String, Dictionary(Of String, String)))
            Dim oText As New StringBuilder
            For Each oSection As KeyValuePair(Of String, Dictionary(Of String, String)) In Sections
                If oSection.Key.Length > 0 Then oText.AppendLine("[" & oSection.Key & "]")
                For Each oValue As KeyValuePair(Of String, String) In oSection.Value
                    oText.AppendLine(oValue.Key & "=" & Escape(If(oValue.Value, "")))
                Next
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(FileName))
            File.WriteAllText(FileName, oText.ToString, New UTF8Encoding(False))
        End Sub

        Friend Function IniSection(ByVal FileName As String, ByVal Section As String) As Dictionary(Of String, String)
            Dim oSection As Dictionary(Of String, String) = Nothing
            SyncLock FileLock
                If IniLoad(FileName).TryGetValue(Section, oSection) Then Return oSection
            End SyncLock
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Returns Nothing when the file, the section or the name is missing.
        ''' </summary>
        Friend Function IniRead(ByVal FileName As String, ByVal Section As String, ByVal Name As String) As String
            Dim sValue As String = Nothing
            If IniSection(FileName, Section).TryGetValue(Name, sValue) Then Return sValue
            Return Nothing
        End Function

        Friend Sub IniWrite(ByVal FileName As String, ByVal Section As String, ByVal Name As String, ByVal Value As String)
            SyncLock FileLock
                Dim oSections = IniLoad(FileName)
                If Not oSections.ContainsKey(Section) Then oSections(Section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                oSections(Section)(Name) = Value
                IniSave(FileName, oSections)
            End SyncLock
        End Sub

        Friend Sub IniRemove(ByVal FileName As String, ByVal Section As String, ByVal Name As String)
            SyncLock FileLock
                Dim oSections = IniLoad(FileName)
                If oSections.ContainsKey(Section) AndAlso oSections(Section).Remove(Name) Then IniSave(FileName, oSections)
            End SyncLock
        End Sub

        Friend Function RegistryValue(ByVal Key As String, ByVal Name As String) As String
            Return IniRead(RegistryFile, Key, Name)
        End Function

        ''' <summary>
        ''' Store items (contacts, appointments, tasks, notes) are files that start with this
        ''' section and hold one Name=Value line per property.
        ''' </summary>
        Friend Const ItemSection As String = "StoreItem"

        Friend Function IsItemFile(ByVal FileName As String) As Boolean
            Using oReader As New StreamReader(FileName)
                Return oReader.ReadLine() = "[" & ItemSection & "]"
            End Using
        End Function

        ''' <summary>
        ''' The files of a folder that hold messages or items; sidecar files start with a dot.
        ''' </summary>
        Friend Function FolderFiles(ByVal Folder As String) As List(Of String)
            Dim oList As New List(Of String)
            If Directory.Exists(Folder) Then
                For Each sFile As String In Directory.GetFiles(Folder)
                    If Not Path.GetFileName(sFile).StartsWith(".") Then oList.Add(sFile)
                Next
            End If
            Return oList
        End Function

    End Module

End Namespace
