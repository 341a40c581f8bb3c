Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json

''' <summary>
''' Runs the built MailCueillette.exe as the README starts it: mono, in a copy of its folder, with a
''' .param written by the test, MONO_IOMAP=all and MONO_EVENTLOG_TYPE=local:&lt;folder&gt;.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    ''' <summary>
    ''' A new folder under the temp directory for each run, named by a GUID in "N" format (32 hex
    ''' digits, no hyphens), so parallel tests never share files; Dispose deletes it with everything
    ''' the program wrote.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "mc-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Variables set on each process that Start launches, on top of the inherited ones; the
    ''' constructor fills the two Mono variables, and a caller may add more (DISPLAY, PATH) before
    ''' calling Start.
    ''' </summary>
    Public ReadOnly Environment As New Dictionary(Of String, String)
    ''' <summary>
    ''' Gathers the stdout and stderr lines of every process started from this run, each ended by a
    ''' line feed; it is never cleared, so a later run's output follows an earlier one's.
    ''' </summary>
    Public Output As String = ""

    ''' <summary>
    ''' Settings are the .param keys and values, "{dir}" standing for the run's folder; with a
    ''' database they start from its login.
    ''' </summary>
    Public Sub New(ByVal Db As TestDatabase, ParamArray Settings() As String)
        ' Copies the top-level files of the test's own output directory (not its subfolders), so
        ' the program and its dependencies run from a folder the test may write into and later
        ' read back.
        Directory.CreateDirectory(Folder)
        For Each Fichier In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(Fichier, Path.Combine(Folder, Path.GetFileName(Fichier)))
        Next
        ' Keys alternates key and value; the database keys come first, so a Settings key that
        ' repeats one of them, such as MotDePasse_BDD, is written a second time after it.
        Dim Keys As New List(Of String)
        If Db IsNot Nothing Then
            Keys.AddRange({"Login_BDD", TestDatabase.Login, "MotDePasse_BDD", TestDatabase.Password, "Nom_BDD", Db.Name,
                           "SuiviProdBDD", Db.Name, "DbCollation", "utf8mb4_general_ci"})
        End If
        Keys.AddRange(Settings)
        Dim Param As New Text.StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>")
        ' Steps two at a time, Keys(I) being the key and Keys(I + 1) its value; an odd number of
        ' Settings makes Keys(I + 1) out of range and throws.
        For I As Integer = 0 To Keys.Count - 1 Step 2
            ' Only the value is XML-escaped, after "{dir}" is replaced by Folder; the key is
            ' written as given.
            Param.Append("<add key=""" & Keys(I) & """ value=""" & System.Security.SecurityElement.Escape(Keys(I + 1).Replace("{dir}", Folder)) & """ />")
        Next
        File.WriteAllText(ParamFile, Param.Append("</appSettings></configuration>").ToString())
        ' MONO_IOMAP=all makes Mono forgive case and backslash differences in paths, so the
        ' program's Windows-style paths resolve on Linux.
        Environment("MONO_IOMAP") = "all"
        ' With "local:<path>", Mono's EventLog writes each entry as a file under that path, which
        ' Events then reads.
        Environment("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Folder, "events")
    End Sub

    ''' <summary>
    ''' Sits beside the copied exe; tests read it back after a run to check what the program rewrote
    ''' in it.
    ''' </summary>
    Public ReadOnly Property ParamFile As String
        Get
            Return Path.Combine(Folder, "MailCueillette.exe.param")
        End Get
    End Property

    ''' <summary>
    ''' Each argument is wrapped in double quotes, so an empty site or a value with spaces still
    ''' reaches the program as one argument: Start("--install", "") gives MailCueillette.exe
    ''' "--install" "".
    ''' </summary>
    Public Function Start(ParamArray Args() As String) As Process
        Dim Info As New ProcessStartInfo("mono", "MailCueillette.exe " & String.Join(" ", Args.Select(Function(A) """" & A & """"))) With {
            .UseShellExecute = False, .WorkingDirectory = Folder, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Copied onto the start info before Process.Start; changing Environment afterwards has no
        ' effect on a process already started.
        For Each Pair In Environment
            Info.EnvironmentVariables(Pair.Key) = Pair.Value
        Next
        Dim Proc = Process.Start(Info)
        ' Handlers are attached before BeginOutputReadLine, so no line is lost; a Nothing Data
        ' marks the end of a stream, and SyncLock is needed because both streams raise their
        ' events on other threads and append to the same string.
        AddHandler Proc.OutputDataReceived, Sub(Sender, E) If E.Data IsNot Nothing Then SyncLock Me : Output &= E.Data & vbLf : End SyncLock
        AddHandler Proc.ErrorDataReceived, Sub(Sender, E) If E.Data IsNot Nothing Then SyncLock Me : Output &= E.Data & vbLf : End SyncLock
        Proc.BeginOutputReadLine()
        Proc.BeginErrorReadLine()
        Return Proc
    End Function

    ''' <summary>Runs one order to its end and returns the exit code.</summary>
    Public Function Run(ParamArray Args() As String) As Integer
        Using Proc = Start(Args)
            ' Allows 120000 ms (two minutes); on timeout the process is killed and the exception
            ' carries the output gathered so far.
            If Not Proc.WaitForExit(120000) Then
                Proc.Kill()
                Throw New TimeoutException("MailCueillette " & String.Join(" ", Args) & " did not end: " & Output)
            End If
            ' The untimed WaitForExit, after the timed one succeeded, waits for the asynchronous
            ' stdout and stderr handlers to finish, so Output is complete when the test checks it.
            Proc.WaitForExit()
            Return Proc.ExitCode
        End Using
    End Function

    ''' <summary>The events written so far, in order, from Mono's local event log.</summary>
    Public Function Events() As List(Of LoggedEvent)
        ' Mono's local log keeps each entry of the Application log as a numbered .log file in this
        ' folder.
        Dim Dossier = Path.Combine(Folder, "events", "Application")
        ' The folder appears only with the first event, so a run that logged nothing yields an
        ' empty list.
        If Not Directory.Exists(Dossier) Then Return New List(Of LoggedEvent)
        ' Sorted by the number in the file name, not as text, so 10.log comes after 9.log; a name
        ' that is not an integer makes CInt throw.
        Return Directory.GetFiles(Dossier, "*.log").OrderBy(Function(F) CInt(Path.GetFileNameWithoutExtension(F))).
            Select(Function(F) New LoggedEvent(File.ReadAllText(F))).ToList()
    End Function

    ''' <summary>
    ''' A failure to delete, for example while a killed process still holds a file, is ignored.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>One event of Mono's local event log: EntryType 1 error, 2 warning, 4 information.</summary>
Public Class LoggedEvent
    Public ReadOnly EntryType As Integer
    Public ReadOnly Id As Integer
    Public ReadOnly Text As String

    ''' <summary>
    ''' Content is one whole event file, read as lines of the form "Name: value".
    ''' </summary>
    Public Sub New(ByVal Content As String)
        Text = Content
        EntryType = CInt(Field("EntryType"))
        Id = CInt(Field("InstanceID"))
    End Sub

    ''' <summary>
    ''' Takes the first line beginning with "Name: " and keeps what follows those Name.Length + 2
    ''' characters, trimmed, which also drops a trailing carriage return: "EntryType: 4" gives "4";
    ''' a missing field makes First throw.
    ''' </summary>
    Private Function Field(ByVal Name As String) As String
        Return Text.Split({vbLf}, StringSplitOptions.None).First(Function(L) L.StartsWith(Name & ": ")).Substring(Name.Length + 2).Trim()
    End Function
End Class

''' <summary>
''' The monitoring stand-in (stubs/Monitoring) on a free port of 127.0.0.1, pointed at by the
''' database's k_eco_monitoring and k_eco_monitoring_token rows.
''' </summary>
Public Class MonitoringService
    Implements IDisposable

    ''' <summary>
    ''' Passed to the service on its command line; the site token written into f_config defaults to
    ''' it, so only a different SiteToken makes the service refuse the program.
    ''' </summary>
    Public Const Token As String = "token-site-1"
    ''' <summary>
    ''' Taken once, at construction, before the service starts.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    ''' <summary>
    ''' Starts as an empty JSON array and is passed to the service; the record file gets one JSON
    ''' object per request, which Records reads.
    ''' </summary>
    Public ReadOnly UsersFile As String = Path.GetTempFileName()
    Private ReadOnly RecordFile As String = Path.GetTempFileName()
    Private ReadOnly Service As Process

    ''' <summary>
    ''' Starts the service, waits for it, then writes the config rows, so the program finds a
    ''' listening service at the address it reads.
    ''' </summary>
    Public Sub New(ByVal Db As TestDatabase, Optional ByVal SiteToken As String = Token)
        File.WriteAllText(UsersFile, "[]")
        Service = Process.Start(New ProcessStartInfo("mono", String.Join(" ", {"Monitoring.exe", Port.ToString(), Token, UsersFile, RecordFile})) With {
            .UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .RedirectStandardOutput = True})
        ' Blocks until the service writes its first line, used as the sign that it is ready.
        Service.StandardOutput.ReadLine()
        ' Both rows use the poste 'TOUS' and point the program at the chosen port of 127.0.0.1.
        Db.Execute("INSERT INTO f_config (x_poste, x_cle, x_prop, x_val) VALUES " &
                   "('TOUS', 'cfg', 'k_eco_monitoring', 'http://127.0.0.1:" & Port & "/heartbeat.php'), ('TOUS', 'cfg', 'k_eco_monitoring_token', '" & SiteToken & "')")
    End Sub

    ''' <summary>The posted fields of each recorded request, the page under "page".</summary>
    Public Function Records() As List(Of Dictionary(Of String, String))
        ' One line per request, each a JSON object of string values; an empty file gives an empty
        ' list.
        Return File.ReadAllLines(RecordFile).Select(Function(L) JsonSerializer.Deserialize(Of Dictionary(Of String, String))(L)).ToList()
    End Function

    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port; the listener is stopped before returning
    ''' so the service can bind that port.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Kill()
        Service.Dispose()
    End Sub
End Class
