Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>--install, with the schtasks stand-in on PATH and MsgBox shown on an Xvfb of the test's own.</summary>
Public Class InstallTests
    Implements IDisposable

    ' Xvfb takes a free display itself and writes its number once it accepts connections.
    Private ReadOnly Xvfb As Process = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
    ''' <summary>
    ''' -displayfd 1 makes Xvfb write its display number on stdout once it accepts connections, so
    ''' this read blocks until it is ready; field initializers run in order, so Xvfb is started
    ''' first.
    ''' </summary>
    Private ReadOnly Display As String = Xvfb.StandardOutput.ReadLine()
    ''' <summary>
    ''' Runs without a database, so the .param carries no login keys.
    ''' </summary>
    Private ReadOnly Program As New ProgramRun(Nothing)
    ''' <summary>
    ''' The task file that the schtasks program finds through SCHTASKS_STORE; it does not exist
    ''' until some task is written.
    ''' </summary>
    Private ReadOnly Store As String = Path.Combine(Program.Folder, "tasks.csv")

    Public Sub New()
        Program.Environment("DISPLAY") = ":" & Display
        ' The test's output directory comes first on PATH, so its schtasks is found before any
        ' other.
        Program.Environment("PATH") = AppDomain.CurrentDomain.BaseDirectory & ":" & Environment.GetEnvironmentVariable("PATH")
        Program.Environment("SCHTASKS_STORE") = Store
    End Sub

    ''' <summary>Starts --install and waits for its first event; the MsgBox that follows waits for OK, so the process is ended.</summary>
    Private Function InstallUntilEvent(ByVal Site As String, Optional ByVal Seconds As Integer = 60) As List(Of LoggedEvent)
        Using Proc = Program.Start("--install", Site)
            ' Polls every 200 ms until the first event, the time limit, or the process ending.
            Dim Limit = DateTime.Now.AddSeconds(Seconds)
            While Program.Events().Count = 0 AndAlso DateTime.Now < Limit AndAlso Not Proc.HasExited
                Thread.Sleep(200)
            End While
            ' The extra second gives the MsgBox time to appear; a process that has already exited
            ' fails the assertion, which shows its output.
            Thread.Sleep(1000)
            Assert.False(Proc.HasExited, "--install should wait on its MsgBox: " & Program.Output)
            ' Nobody presses OK, so the process is killed, and the events are read afterwards.
            Proc.Kill()
        End Using
        Return Program.Events()
    End Function

    <Fact>
    Public Sub InstallCreatesTheTasksAndListsOlderOnes()
        ' An empty script in the run folder, which the AutoUpdate task names by full path.
        File.WriteAllText(Path.Combine(Program.Folder, "mc-autoupdate.ps1"), "")
        ' One older task in the store, outside \Median; the expected 5 lines are this row plus the
        ' four tasks created.
        File.WriteAllText(Store, """PC"",""\Ancien\MailCueillette"",""HOURLY"",""C:\Ancien\MailCueillette.exe Site1_Presence""" & vbLf)
        Dim Events = InstallUntilEvent("Site1")

        Dim Exe = Path.Combine(Program.Folder, "MailCueillette.exe")
        Dim Tasks = File.ReadAllLines(Store)
        Assert.Equal(5, Tasks.Length)
        ' The store is CSV, so the command field doubles its quotes: the exe path in quotes
        ' appears as """path"" Site1_Presence".
        Assert.Contains(Tasks, Function(T) T.Contains("""\Median\MailCueillette-Presence"",""HOURLY"",""""""" & Exe & """"" Site1_Presence"""))
        Assert.Contains(Tasks, Function(T) T.Contains("""\Median\MailCueillette-SystemCheck"",""DAILY 06:00"",""""""" & Exe & """"" Site1_SystemCheck"""))
        Assert.Contains(Tasks, Function(T) T.Contains("""\Median\MailCueillette-SyncUser"",""DAILY 06:15"",""""""" & Exe & """"" Site1_SyncUser"""))
        Assert.Contains(Tasks, Function(T) T.Contains("""\Median\MailCueillette-AutoUpdate"",""DAILY 03:00"",""""""powershell.exe"""" -NoProfile") AndAlso
                                           T.Contains("-File """"" & Path.Combine(Program.Folder, "mc-autoupdate.ps1") & """"" -Site """"Site1"""""))
        ' Exactly one event, an information one (4), holding both the unblocking warning and the
        ' list of older tasks.
        Dim Info = Assert.Single(Events)
        Assert.Equal(4, Info.EntryType)
        Assert.Contains("AVERTISSEMENT : déblocage des fichiers", Info.Text)
        Assert.Contains("Anciennes tâches MailCueillette à supprimer à la main :" & vbCrLf & "  \Ancien\MailCueillette", Info.Text)
    End Sub

    <Fact>
    Public Sub InstallWithoutSiteShowsUsageOnly()
        ' With an empty site, no event appears within 8 seconds and the store is never created, so
        ' no task is written.
        Assert.Empty(InstallUntilEvent("", 8))
        Assert.False(File.Exists(Store))
    End Sub

    ''' <summary>
    ''' The run folder is deleted before Xvfb is killed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Dispose()
        Xvfb.Kill()
    End Sub
End Class
