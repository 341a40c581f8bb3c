' Runs as a command-line agent that either installs its own scheduled tasks (`--install <Site>`)
' or handles one `<Site>_<Ordre>` order per run. Main calls Run. Run parses the argument and, when
' a database address is set, checks the database. Save_State then records the order, and
' Upload_Fichier turns the order into a state letter, subject, message, event id and category,
' reads the monitoring URL and token from the database, and picks one HTTP sender or database
' routine. Almost every method appends to the shared MessageLog, and each event-log write sends
' the whole text gathered so far. Upload_Fichier sets EtatPulse, EventId and CategoryId for
' Send_heartbeat_Request to read, and WriteEvent sets HasError, which becomes the process exit
' code. InitEventLog must run before any logging, or every entry goes to the console instead.
Imports System.ComponentModel
Imports System.Configuration
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports BCrypt.Net.BCrypt
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Module Module1
    ''' <summary>
    ''' Upper bound applied by WriteEvent: a longer message is cut to this many characters and gets
    ''' a truncation marker, which keeps it under the Windows event log's per-entry size limit.
    ''' </summary>
    Private Const MaxEventLength As Integer = 31000
    ''' <summary>
    ''' Win32 error code that UnblockInstallFiles treats as "this file has no Zone.Identifier
    ''' stream", which is the normal case for files that were never downloaded, so it is not counted
    ''' as a failure.
    ''' </summary>
    Private Const ERROR_FILE_NOT_FOUND As Integer = 2
    ''' <summary>
    ''' Direct call to the Unicode DeleteFileW, which accepts the "file:stream" syntax and so
    ''' removes only the alternate data stream. Because this is a VB Declare statement, SetLastError
    ''' is on implicitly, which lets Marshal.GetLastWin32Error read the failure code afterwards.
    ''' </summary>
    Private Declare Unicode Function DeleteFile Lib "kernel32" Alias "DeleteFileW" (ByVal lpFileName As String) As Boolean
    ''' <summary>
    ''' One-letter state sent as the "etat" field of the heartbeat. It starts at "V" and
    ''' Upload_Fichier overwrites it for every order: V, W, E, P, M or Z in the fixed table, or the
    ''' value the cycle type supplies.
    ''' </summary>
    Public EtatPulse As String = "V"
    Public ProgramName As String = "MailCueillette"
    ''' <summary>
    ''' Assembly version. It is written as the first line of MessageLog and sent as "progversion" in
    ''' every report and heartbeat.
    ''' </summary>
    Public ExeVersion As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    ''' <summary>
    ''' Event source name. Module fields initialise in textual order, so ProgramName is already set
    ''' here; the same value also feeds the Provider filter of the custom Event Viewer view.
    ''' </summary>
    Private ReadOnly sSource As String = ProgramName
    Private ReadOnly sLog As String = "Application"
    ''' <summary>
    ''' "." means the local machine for EventLog.SourceExists.
    ''' </summary>
    Private ReadOnly sMachine As String = "."
    ''' <summary>
    ''' Single EventLog instance shared by all writes. Its Source is assigned only when InitEventLog
    ''' succeeds.
    ''' </summary>
    Private PrescEvent As EventLog = New EventLog()
    ''' <summary>
    ''' Gate read by WriteEvent. While it is False, every entry goes to the console instead of the
    ''' event log.
    ''' </summary>
    Private EventLogReady As Boolean = False
    ''' <summary>
    ''' Set by WriteEvent for every warning or error that counts as an error, and read by
    ''' ProgramExitCode. Information entries and warnings logged with CountsAsError=False leave it
    ''' unchanged.
    ''' </summary>
    Private HasError As Boolean = False
    ''' <summary>
    ''' Run-wide buffer appended to by nearly every method. Event-log calls pass
    ''' MessageLog.ToString(), so a later entry repeats everything logged earlier in the same run,
    ''' from the version line onward.
    ''' </summary>
    Public MessageLog As StringBuilder = New StringBuilder()
    ''' <summary>
    ''' Module-level id and category chosen by Upload_Fichier. Send_heartbeat_Request reads them for
    ''' its own log entries, and Sync_User_request overwrites EventId.
    ''' </summary>
    Public EventId As Integer = 1
    Public CategoryId As Integer = 1
    Public Hostname As String = Dns.GetHostName()
    ''' <summary>
    ''' Only the digits 1 to 9 count as a trailing equipment number. A site code ending in "0" or a
    ''' letter keeps its last character and defaults to equipment "1".
    ''' </summary>
    Public ReadOnly EquipmentNumber() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9"}


    ''' <summary>
    ''' The Integer returned by Main becomes the process exit code. An exception escaping Run is
    ''' logged as an error, which sets HasError, so the exit code is 1. Paths that call Quit end the
    ''' process earlier with the same rule.
    ''' </summary>
    <STAThread>
    Public Function Main() As Integer
        Console.WriteLine("Start " & ProgramName)
        MessageLog.Append("Version: " & ExeVersion & vbCrLf)
        InitEventLog()
        Try
            Run()
        Catch ex As Exception
            ' The exception is appended to MessageLog rather than logged alone, so the single
            ' error entry also holds the version, arguments and steps logged before the failure.
            MessageLog.Append(vbCrLf & "Unexpected error: " & ex.ToString() & vbCrLf)
            EventLogErr(MessageLog.ToString(), Event_Id.General, Category_Id.System)
        End Try
        ' Reached only when Run returns normally or throws. Quit() exits from inside Run without
        ' coming back here.
        Return ProgramExitCode()
    End Function

    ''' <summary>
    ''' Maps HasError to the exit code: 1 if any warning or error counted as an error, else 0.
    ''' </summary>
    Private Function ProgramExitCode() As Integer
        ' 1 en cas d'erreur de log
        Return If(HasError, 1, 0)
    End Function

    ''' <summary>
    ''' Environment.Exit stops the process at once, so callers rely on it to never return. Run
    ''' depends on that after argument errors, because later lines index Args(1) and split on "_".
    ''' </summary>
    Public Sub Quit()
        Environment.Exit(ProgramExitCode())
    End Sub

    ''' <summary>
    ''' Must run before anything is logged. On failure EventLogReady stays False and WriteEvent
    ''' falls back to the console for the whole run.
    ''' </summary>
    Private Sub InitEventLog()
        Try
            ' SourceExists scans every log and CreateEventSource writes to the registry. Both need
            ' administrator rights when the source is missing, and they throw without them, which
            ' leads to the catch below.
            If (Not EventLog.SourceExists(sSource, sMachine)) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            ' The source is set only after it is known to exist, so WriteEntry is never called
            ' with an unregistered source.
            PrescEvent.Source = sSource
            EventLogReady = True
        Catch ex As Exception
            ' Fallback console only
            Console.WriteLine("Event log source '" & sSource & "' unavailable, import MailCueillette.reg as administrator: " + ex.Message)
        End Try
    End Sub

    ' MailCueillette --install <Site> : installe ou met a jour les taches
    ' planifiees Median\MailCueillette-* et liste les anciennes taches
    ' MailCueillette / task-sync-users.ps1 a supprimer a la main.
    ' Resultat dans le journal et un MsgBox
    Private Sub InstallTasks(ByVal Site As String)
        ' Path of the running executable. It becomes the program of three tasks, and its folder is
        ' searched for the auto-update script and unblocked.
        Dim ExePath As String = Reflection.Assembly.GetExecutingAssembly().Location
        Dim AutoUpdatePath As String = IO.Path.Combine(IO.Path.GetDirectoryName(ExePath), "mc-autoupdate.ps1")
        Dim Report As New StringBuilder()
        Dim Success As Boolean = True

        ' The scheduled tasks pass "<Site>_<Order>" as one argument, and Run splits that argument
        ' at the first "_". A site containing "_" would therefore cut the order name at the wrong
        ' place. A double quote would break the quoting built by CreateTask and the PowerShell
        ' arguments.
        If String.IsNullOrWhiteSpace(Site) OrElse Site.Contains("_") OrElse Site.Contains("""") Then
            MsgBox("Usage : MailCueillette.exe --install <Site>" & vbCrLf &
                   "ex : MailCueillette.exe --install Serveur1", MsgBoxStyle.Exclamation, ProgramName)
            Return
        End If

        ' Debloque les fichiers avant de creer les taches
        UnblockInstallFiles(IO.Path.GetDirectoryName(ExePath), Report)

        ' CreateTask is called before "And Success", and And does not short-circuit, so every task
        ' is still attempted after an earlier failure. The result only records whether all of them
        ' succeeded. Example: the Presence task runs schtasks with argument "Serveur1_Presence".
        Success = CreateTask("Median\MailCueillette-Presence", "/SC HOURLY",
                             ExePath, Site & "_Presence", Report) And Success
        Success = CreateTask("Median\MailCueillette-SystemCheck", "/SC DAILY /ST 06:00",
                             ExePath, Site & "_SystemCheck", Report) And Success
        Success = CreateTask("Median\MailCueillette-SyncUser", "/SC DAILY /ST 06:15",
                             ExePath, Site & "_SyncUser", Report) And Success
        ' The auto-update task is created only when the script sits next to the executable.
        ' Otherwise it is reported as an error and Success becomes False, but the other tasks and
        ' the event view are still installed.
        If IO.File.Exists(AutoUpdatePath) Then
            ' The program is powershell.exe. The script path and site are wrapped in double quotes
            ' here, and CreateTask then escapes each of them as \" for schtasks.
            Success = CreateTask("Median\MailCueillette-AutoUpdate", "/SC DAILY /ST 03:00", "powershell.exe",
                                 "-NoProfile -NonInteractive -ExecutionPolicy Bypass -File """ & AutoUpdatePath & """ -Site """ & Site & """",
                                 Report) And Success
        Else
            Report.Append("ERREUR : Median\MailCueillette-AutoUpdate -> " & AutoUpdatePath & " introuvable" & vbCrLf)
            Success = False
        End If

        ' Vue de l'observateur d'evenements
        InstallEventViewerView(Report)

        ' Older tasks are only listed in the report for manual removal. Nothing is deleted.
        Dim OldTasks As List(Of String) = FindOtherMailCueilletteTasks()
        If OldTasks.Count > 0 Then
            Report.Append(vbCrLf & "Anciennes tâches MailCueillette à supprimer à la main :" & vbCrLf)
            For Each OldTask As String In OldTasks
                Report.Append("  " & OldTask & vbCrLf)
            Next
        End If

        ' Journal d'evenements, ou console si EventLogReady est a False
        MessageLog.Append(Report.ToString())
        ' Success picks the entry type. The error path sets HasError, so `--install` ends with
        ' exit code 1. Both paths show a modal MsgBox that waits for the user before the process
        ' ends.
        If Success Then
            EventLogInfo(MessageLog.ToString(), Event_Id.General, Category_Id.System)
            MsgBox(Report.ToString(), MsgBoxStyle.Information, ProgramName)
        Else
            EventLogErr(MessageLog.ToString(), Event_Id.General, Category_Id.System)
            MsgBox(Report.ToString() & vbCrLf & "Lancer MailCueillette.exe --install en administrateur.",
                   MsgBoxStyle.Critical, ProgramName)
        End If
    End Sub

    ' Supprime la marque Internet (mark of the web) ajoutee au
    ' telechargement de MailCueillette.zip, sur tous les fichiers du dossier
    Private Sub UnblockInstallFiles(ByVal InstallDir As String, ByVal Report As StringBuilder)
        ' Unblocked counts removed streams. Failures counts deletions that failed for any reason
        ' other than a missing stream.
        Dim Unblocked As Integer = 0
        Dim Failures As Integer = 0

        Try
            ' Recursive lazy enumeration. An exception here, such as an unreadable subfolder, ends
            ' the whole pass with one warning and no counts, and the install goes on.
            For Each FilePath As String In IO.Directory.EnumerateFiles(InstallDir, "*", IO.SearchOption.AllDirectories)
                If DeleteFile(FilePath & ":Zone.Identifier") Then
                    Unblocked += 1
                ElseIf Runtime.InteropServices.Marshal.GetLastWin32Error() <> ERROR_FILE_NOT_FOUND Then
                    Failures += 1
                End If
            Next
        Catch ex As Exception
            Report.Append("AVERTISSEMENT : déblocage des fichiers de " & InstallDir & " -> " & ex.Message & vbCrLf)
            Return
        End Try

        If Unblocked > 0 Then
            Report.Append("OK : " & Unblocked & " fichier(s) débloqué(s) (marque Internet supprimée)" & vbCrLf)
        End If
        ' The warning gives a ready-to-run PowerShell command for the same folder, so an
        ' administrator can unblock the remaining files by hand.
        If Failures > 0 Then
            Report.Append("AVERTISSEMENT : " & Failures &
                          " fichier(s) non débloqué(s), en PowerShell administrateur : Get-ChildItem """ &
                          InstallDir & """ -Recurse | Unblock-File" & vbCrLf)
        End If
    End Sub

    ' Affichage personnalise de l'observateur d'evenements, fichier
    ' statique sous %ProgramData%
    Private Sub InstallEventViewerView(ByVal Report As StringBuilder)
        ' Event Viewer loads custom views from XML files in this ProgramData folder. Each install
        ' writes one file named after the program.
        Dim ViewPath As String = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "Microsoft\Event Viewer\Views", ProgramName & ".xml")
        ' The XPath selects Application-log entries whose Provider is sSource, which is exactly
        ' what WriteEvent produces through PrescEvent.
        Dim ViewXml As String =
            "<ViewerConfig><QueryConfig><QueryParams><UserQuery /></QueryParams><QueryNode>" &
            "<Name>" & ProgramName & "</Name>" &
            "<Description>Événements de " & ProgramName & " (journal Application)</Description>" &
            "<QueryList><Query Id=""0"" Path=""" & sLog & """><Select Path=""" & sLog & """>" &
            "*[System[Provider[@Name='" & sSource & "']]]" &
            "</Select></Query></QueryList></QueryNode></QueryConfig></ViewerConfig>"

        Try
            ' CreateDirectory does nothing when the folder exists. WriteAllText replaces any older
            ' view file.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ViewPath))
            ' UTF8Encoding(True) writes a byte-order mark, so the accented description reads
            ' correctly.
            IO.File.WriteAllText(ViewPath, ViewXml, New UTF8Encoding(True))
            Report.Append("OK : Observateur d'événements > Affichages personnalisés > " & ProgramName & vbCrLf)
        Catch ex As Exception
            Report.Append("AVERTISSEMENT : affichage personnalisé " & ViewPath & " -> " & ex.Message & vbCrLf)
        End Try
    End Sub

    ' Cree une tache planifiee via schtasks.exe, tache "Median" comme toutes
    ' les autres de MailCueillette, RU SYSTEM
    Private Function CreateTask(ByVal TaskName As String, ByVal Schedule As String,
                                ByVal Program As String, ByVal Argument As String,
                                ByVal Report As StringBuilder) As Boolean
        ' Filled through RunSchtasks' ByRef parameter with stdout followed by stderr. It is used
        ' only for the error line.
        Dim Output As String = ""

        ' Programme entre guillemets, double-quotes echappes pour schtasks
        Dim TaskRun As String = ("""" & Program & """ " & Argument).Replace("""", "\""")
        ' /F overwrites a task with the same name, so running `--install` again updates the tasks
        ' in place. /RU SYSTEM with /RL HIGHEST runs them as the local system account at the
        ' highest level. A folder in TaskName puts the task in that Task Scheduler folder.
        Dim ExitCode As Integer = RunSchtasks(
            String.Format("/Create /F /TN ""{0}"" {1} /RU SYSTEM /RL HIGHEST /TR ""{2}""",
                          TaskName, Schedule, TaskRun), Output)
        ' schtasks returns 0 on success. Any other code adds the trimmed schtasks output to the
        ' report and returns False.
        If ExitCode = 0 Then
            Report.Append("OK : " & TaskName & " -> " & Argument & vbCrLf)
            Return True
        End If
        Report.Append("ERREUR : " & TaskName & " -> " & Output.Trim() & vbCrLf)
        Return False
    End Function

    ' Taches lancant MailCueillette.exe ou task-sync-users.ps1 hors de
    ' \Median\MailCueillette-*, a supprimer a la main par l'exploitant
    Private Function FindOtherMailCueilletteTasks() As List(Of String)
        Dim Result As New List(Of String)
        Dim Output As String = ""

        ' Verbose CSV lists every task without a header row. If schtasks fails, the method returns
        ' an empty list, so the install report simply lists no old tasks.
        If RunSchtasks("/Query /FO CSV /V /NH", Output) <> 0 Then Return Result
        For Each Line As String In Output.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Splitting on the three characters "," separates quoted CSV fields. Cols(1) is then
            ' the TaskName column, which follows HostName in this output. It keeps its leading
            ' backslash, as in "\Folder\Name".
            Dim Cols() As String = Line.Split(New String() {""","""}, StringSplitOptions.None)
            ' Lines with fewer than two fields, such as stray text, are skipped.
            If Cols.Length < 2 Then Continue For
            Dim Path As String = Cols(1)
            ' The program or script name may appear anywhere in the line (for example in the Task
            ' To Run column) and is matched case-insensitively. Tasks under the folder and prefix
            ' that CreateTask uses are excluded. Result.Contains keeps each path once.
            If (Line.IndexOf("MailCueillette.exe", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                Line.IndexOf("task-sync-users.ps1", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
               Not Path.StartsWith("\Median\MailCueillette-", StringComparison.OrdinalIgnoreCase) AndAlso
               Not Result.Contains(Path) Then
                Result.Add(Path)
            End If
        Next
        Return Result
    End Function

    ' Execute schtasks.exe, sortie (stdout+stderr) dans Output, renvoie le
    ' code de retour
    Private Function RunSchtasks(ByVal Arguments As String, ByRef Output As String) As Integer
        ' schtasks affiche ses messages avec le code page OEM (cp850 en
        ' France) : sans lui, les accents de ses erreurs ressortent faux
        Using Proc As Process = Process.Start(New ProcessStartInfo("schtasks.exe", Arguments) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .StandardOutputEncoding = Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage),
            .StandardErrorEncoding = Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage)})
            ' Both streams are read to the end before WaitForExit, so Output is complete and
            ' ExitCode is valid when it is returned.
            Output = Proc.StandardOutput.ReadToEnd() & Proc.StandardError.ReadToEnd()
            Proc.WaitForExit()
            Return Proc.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Dispatch order: `--install` first, needing no database or order argument; then the database
    ''' check; then argument parsing, TLS setup and the order itself.
    ''' </summary>
    Private Sub Run()
        Dim Args As String()

        ' Commande fonctionnelle de MailCueillette
        Args = Environment.GetCommandLineArgs()
        ' Args(0) is the executable path from GetCommandLineArgs. The switch is compared without
        ' regard to case, and a missing site gives "", which InstallTasks rejects with a usage
        ' box.
        If Args.Length >= 2 AndAlso Args(1).Equals("--install", StringComparison.OrdinalIgnoreCase) Then
            InstallTasks(If(Args.Length >= 3, Args(2), ""))
            Return
        End If

        Dim Poste As String
        Dim Site As String
        Dim Ordre As String
        Dim Equipment As String
        Dim TlsVersion As String
        Dim LastParam As String

        ' Check BDD connection et existance de la table
        If Paramètre.Adresse_IP_BDD <> "" Then
            ' The check runs only when a database address is configured. Either exception is
            ' logged as an error and then Quit ends the run, with exit code 1 because EventLogErr
            ' set HasError.
            Try
                InitBDD()
                CheckBDD()
            Catch ex As InvalidOperationException
                EventLogErr("Error: System.InvalidOperationException" & vbCrLf & vbCrLf & ex.Message, Event_Id.General, Category_Id.System)
                Quit()
            Catch ex As Exception
                ' Any other failure is logged under the Database id and category, unlike the
                ' InvalidOperationException case above.
                EventLogErr("Error: " & ex.Message, Event_Id.Database, Category_Id.Database)
                Quit()
            End Try
        End If

        ' il doit y avoir minimum deux arguments 0 = executable 1= Poste / SousPoste [2 = ordre] ex: PRELEV / PRELEV1 PresenceConfirme | PRELEV1_presenceConforme
        If Args.Length < 2 Then
            ' With no order argument the run stops here through Quit, using literal event id 2 and
            ' category 0.
            Console.WriteLine("Please provide one argument")
            MessageLog.Append("Not enougth arguments, please add one " & vbCrLf & " eg: Site1_Command")
            EventLogErr(MessageLog.ToString(), 2, 0)
            Quit()
        End If

        ' With exactly three arguments the order token is the third, for example "PRELEV"
        ' "PRELEV1_Presence". In every other case it is the first argument after the executable.
        LastParam = If(Args.Length = 3, Args(2), Args(1))

        ' On test si le parametre est le nom de l'ordre que l'on souhaite executer
        If Not LastParam.Contains("_") Then
            ' A token without "_" cannot be split into site and order, so the run logs an error
            ' and exits.
            MessageLog.Append("Bad argument '" & LastParam & "', expected <Site>_<Ordre>" & vbCrLf & " eg: Site1_Command")
            EventLogErr(MessageLog.ToString(), 2, 0)
            Quit()
        End If

        ' Example with three arguments: "PRELEV" "PRELEV1_PresenceConfirme" gives Site "PRELEV
        ' PRELEV1" and Poste "PRELEV PRELEV1". The trailing "1" becomes Equipment, so Site is
        ' "PRELEV PRELEV". Mid starts at IndexOf("_")+2, which is 7+2=9 in 1-based terms, giving
        ' Ordre "PresenceConfirme".
        If Args.Length = 3 Then
            MessageLog.Append("Arguments: 3" & vbCrLf)
            'Site
            Site = Args(1) & " " & Left(Args(2), Args(2).IndexOf("_"))
            Poste = Site
            ' Verify if last char is number, if number this is the equipment number
            If EquipmentNumber.Contains(Right(Site, 1)) Then
                Equipment = Right(Site, 1)
                Site = Left(Site, Site.Length - 1)
            Else
                Equipment = "1"
            End If
            ' Ordre
            Ordre = Mid(Args(2), Args(2).IndexOf("_") + 2)
        Else
            MessageLog.Append("Arguments: 2" & vbCrLf)
            'Site
            Site = Left(Args(1), Args(1).IndexOf("_"))
            Poste = Site
            ' Recherche de l'index de l'équipement
            If EquipmentNumber.Contains(Right(Site, 1)) Then
                Equipment = Right(Site, 1)
                Site = Left(Site, Site.Length - 1)
            Else
                Equipment = "1"
            End If
            ' Everything after the first "_" is the order, so "A_B_C" gives Ordre "B_C".
            Ordre = Mid(Args(1), Args(1).IndexOf("_") + 2)
        End If

        ' Set TLS protocol version
        ServicePointManager.Expect100Continue = True
        ' ServicePointManager settings are process-wide, so the protocol chosen here applies to
        ' every HttpWebRequest made later in the run. Example: "1.0" is not matched, falls back to
        ' SystemDefault, and logs the unmatched value.
        TlsVersion = Paramètre.TlsVersion
        If Not String.IsNullOrEmpty(TlsVersion) Then
            If TlsVersion = "1.1" Then
                MessageLog.Append("TlsVersion: 1.1" & vbCrLf)
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11
            ElseIf TlsVersion = "1.2" Then
                MessageLog.Append("TlsVersion: 1.2" & vbCrLf)
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ElseIf TlsVersion = "1.3" Then
                MessageLog.Append("TlsVersion: 1.3" & vbCrLf)
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls13
            Else
                MessageLog.Append("TlsVersion: System Default (unmatch " & TlsVersion & ")" & vbCrLf)
                ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
            End If
        Else
            MessageLog.Append("TlsVersion: System Default" & vbCrLf)
            ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
        End If

        ' Sauvegarde de l'ordre
        Try
            ' Save_State gets the full Poste, such as "Site1". Upload_Fichier gets the stripped
            ' Site and Equipment. Only IOException is handled here; anything else reaches the
            ' catch in Main.
            Save_State(Ordre, Poste)
            Upload_Fichier(Ordre, Site, Equipment)
        Catch ex As System.IO.IOException
            EventLogErr("Error: System.IO.IOException" & vbCrLf & vbCrLf & ex.Message, Event_Id.General, Category_Id.System)
            Quit()
        End Try

    End Sub

    ''' <summary>
    ''' Upsert on f_config keyed by poste, cle and prop: a SELECT, then either INSERT or UPDATE.
    ''' Protect_Field is applied to the four key and value fields. Libelle is inserted as given, so
    ''' callers pass fixed literals.
    ''' </summary>
    Private Sub Create_Or_Update_Config(ByVal Poste As String, ByVal Cle As String, ByVal Prop As String, ByVal Value As String, ByVal Libelle As String)
        Dim select_config As select_SQL
        Dim PosteSql As String = Protect_Field(Poste, 0)
        Dim CleSql As String = Protect_Field(Cle, 0)
        Dim PropSql As String = Protect_Field(Prop, 0)
        Dim ValueSql As String = Protect_Field(Value, 0)
        select_config = New select_SQL(String.Format("SELECT x_pk FROM f_config WHERE x_poste='{0}' AND x_cle='{1}' AND x_prop='{2}'", PosteSql, CleSql, PropSql), 30)
        ' On insert, type 'C', empty field info and order 0 are written. On update, only x_val
        ' changes and the existing label is kept.
        If select_config.Data.Rows.Count = 0 Then
            ExecSQL(String.Format("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('{0}','{1}','{2}','C','{3}','{4}','','', 0);", PosteSql, CleSql, PropSql, ValueSql, Libelle), 30)
        Else
            ExecSQL(String.Format("UPDATE f_config SET x_val = '{3}' WHERE x_poste='{0}' AND x_cle='{1}' AND x_prop='{2}'", PosteSql, CleSql, PropSql, ValueSql), 30)
        End If
    End Sub

    ' Save_State : ajout de l'ordre dans la base
    Private Sub Save_State(ByVal Ordre As String, ByVal Site As String)
        ' Records the last order and its time on the station, so the database shows the latest
        ' state even when the monitoring server cannot be reached.
        Dim item_select As select_SQL

        ' The station is found by x_code equal to the full Poste. When no row matches, nothing is
        ' recorded and no error is logged.
        item_select = New select_SQL(String.Format("SELECT x_poste FROM f_poste WHERE x_code='{0}'", Protect_Field(Site, 0)), 30)
        If item_select.Data.Rows.Count > 0 Then
            ' VB strings have no escapes, so the label literally holds doubled backslashes. With
            ' MySQL's default escaping each "\\" in the quoted SQL value is stored as a single
            ' backslash, for example Monitoring\Status\Ordre.
            Create_Or_Update_Config(item_select.Data.Rows(0)("x_poste"), "status", "k_ordre", Ordre, "Monitoring\\Status\\Ordre")
            ' Date.Now.ToString() uses the current culture's date format, so the stored text
            ' differs by system locale.
            Create_Or_Update_Config(item_select.Data.Rows(0)("x_poste"), "status", "k_ordre_date", Date.Now.ToString(), "Monitoring\\Status\\Ordre date")
        End If
    End Sub

    ' TimeOutRemaining : Si la cueillette est "Cycle de nuit" alors indiquer le nombre de plateau non livrer dans le message
    ' ou le nombre de boites restantes
    Private Function TimeOutRemaining(ByVal Category As Category_Id, ByVal Equipment As String, ByVal ModuleS As Boolean) As String
        ' Builds the suffix for a TimeOut step: remaining boxes for the night cycle, remaining
        ' trays for picking on ModuleS sites, and "" otherwise. Upload_Fichier skips the suffix
        ' when it gets "".
        Dim selectSQL As String

        If Category = Category_Id.CycleDeNuit Then
            ' Two queries count distinct stock addresses in the stores linked to storage
            ' "ST"+Equipment. The setting selects the TC2 variant, which filters f_espace on
            ' allocation and service and requires a "DC%" store on the same poste.
            If Not Paramètre.CueilletteTC2 Then
                ' The storage code is "ST" followed by the equipment digit, for example ST1.
                selectSQL = "select distinct(x_adr) from f_stock where x_mag in (select m.x_mag from f_espace e inner join f_mag m on m.x_type_mag=e.x_poste where e.x_mag='ST" & Equipment & "' and x_eco_type='T' and x_inhiber='0')"
            Else
                selectSQL = "select distinct(x_adr) from f_stock where x_mag in (select x_mag from f_espace where x_alloc=1 and x_service=0 and x_poste in (select x_poste from f_espace where x_mag='ST" & Equipment & "' and x_poste in (select x_poste from f_espace where x_alloc=1 and x_service=0 and x_mag like 'DC%')))"
            End If
            ' select_SQL is disposed by Using. The returned text is the row count, for example "12
            ' boites restantes".
            Using select_stock As New select_SQL(selectSQL, 30)
                Return select_stock.Data.Rows.Count.ToString() & " boites restantes"
            End Using

        ElseIf Category = Category_Id.Cueillette AndAlso ModuleS Then
            ' DISTINCT applies to the whole selected row, so this counts distinct pairs of tray id
            ' and truncated address among lines in state V or W with a non-zero tray.
            Using select_item As New select_SQL("SELECT distinct(x_id_plateau), left(x_adr_pilulier, length(x_adr_pilulier)-4) AS x_adr FROM f_liste WHERE x_id_plateau<>0 AND (x_etat='V' or x_etat='W') ORDER BY x_id_plateau", 30)
                Return select_item.Data.Rows.Count.ToString() & " plateaux restants"
            End Using
        End If

        Return ""
    End Function

    ' Upload les informations de monitoring avec HTTP POST
    Private Sub Upload_Fichier(ByVal Ordre As String, ByVal Site As String, ByVal Equipment As String)
        ' Maps the order to the state letter, subject, message, event id and category, then reads
        ' the monitoring credentials and picks a sender. EtatPulse, EventId and CategoryId are
        ' module fields because Send_heartbeat_Request reads them back for its log entries.
        Dim UrlMonitoring As String = ""
        Dim Token As String = ""
        ' Example: "Site1_Presence" arrives as Site "Site" and Equipment "1", so the poste sent to
        ' monitoring is "Site_1" and Numero is "[1]".
        Dim Poste As String = Site & "_" & Equipment
        ' Numero is passed to the cycle type's Subject to name the equipment, for example "[1]".
        Dim Numero As String = "[" & Equipment & "]"
        Dim Message As String = ""
        Dim Sujet As String = "Sujet non défini"

        ' Can get maintenance information
        Dim ModuleS As Boolean = False
        ' ModuleS is true only for two hard-coded site names, compared case-sensitively with the
        ' stripped Site. It only changes which count TimeOutRemaining returns.
        If Site = "DortavioS" Or Site = "BelleNo" Then
            ModuleS = True
        End If

        ' Reset before mapping, so no value from an earlier step of this run leaks into the
        ' heartbeat.
        EventId = 0

        Dim myCycleType As CycleType
        Dim myCycleStep As CycleStep
        ' When FindCycleOrder recognises the order, the cycle type and step it found supply every
        ' value below. Otherwise the fixed table handles it.
        If FindCycleOrder(Ordre, myCycleType, myCycleStep) Then
            EtatPulse = myCycleType.Etat(myCycleStep)
            Sujet = myCycleType.Subject(myCycleStep, Numero)
            Message = Sujet + " sur " + Site
            EventId = myCycleType.EventId(myCycleStep)
            CategoryId = myCycleType.Category
            ' Only the TimeOut step adds a count, and only when a database is configured. Example:
            ' Sujet "X" and Texte "12 boites restantes" give Sujet "X (12 boites restantes)" and
            ' Message "X sur Site, 12 boites restantes".
            If myCycleStep = CycleStep.TimeOut Then
                ' Determine if we are CycleDeNuit to set the boite remaning
                If Paramètre.Adresse_IP_BDD <> "" Then
                    Dim Texte As String = TimeOutRemaining(myCycleType.Category, Equipment, ModuleS)
                    If Texte <> "" Then
                        Sujet = Sujet & " (" & Texte & ")"
                        Message = Message & ", " & Texte
                    End If
                End If
            End If
        Else ' Other ordre
            ' Nouveaux messages avec l'arret d'urgence, alimentation serveur medianW, les maintenances, la connexion des utilisateurs et les MAJ de MedianWeb
            If Ordre = "PointArret" Then
                EtatPulse = "W"
                Sujet = "Point d'arrêt"
                Message = "Point d'arrêt"
                EventId = Event_Id.PointArret
                CategoryId = Category_Id.System
            ElseIf Ordre = "ErrOnduleur" Then
                EtatPulse = "E"
                Sujet = "Perte alimentation serveur"
                Message = "Perte de l'alimentation du serveur"
                EventId = Event_Id.ErrOnduleur
                CategoryId = Category_Id.General
            ElseIf Ordre = "Presence" Then
                EtatPulse = "P"
                Sujet = "Envoi notification de présence"
                Message = "Notification de présence"
                EventId = Event_Id.Presence
                CategoryId = Category_Id.Presence
            ElseIf Ordre = "Maintenance" Then
                EtatPulse = "M"
                Sujet = "Maintenance équipement en cours"
                Message = "Notification de maintenance en cours"
                EventId = Event_Id.DebutMaintenance
                CategoryId = Category_Id.General
            ElseIf Ordre = "FinMaintenance" Then
                EtatPulse = "V"
                Sujet = "Maintenance équipement terminée"
                Message = "Notification de maintenance terminée"
                EventId = Event_Id.FinMaintenance
                CategoryId = Category_Id.General
            ElseIf Ordre = "SyncUser" Then
                EtatPulse = "V"
                Sujet = "Synchronisation Utilisateur"
                Message = "Notification synchronisation des utilisateurs"
                EventId = Event_Id.SyncUser
                CategoryId = Category_Id.System
            ElseIf Ordre = "BackupOk" Then
                EtatPulse = "V"
                Sujet = "Synchronisation Backup"
                Message = "Le backup a été réalisé avec succès"
                EventId = Event_Id.Backup
                CategoryId = Category_Id.System
            ElseIf Ordre = "BackupFail" Then
                EtatPulse = "E"
                Sujet = "Synchronisation Backup"
                Message = "Le backup a échoué"
                EventId = Event_Id.Backup
                CategoryId = Category_Id.System
            ElseIf Ordre = "BackupPurge" Then
                EtatPulse = "V"
                Sujet = "Backup log echange automate"
                Message = "Backup automate realisé avec succes"
                EventId = Event_Id.PurgeBackup
                CategoryId = Category_Id.System
            ElseIf Ordre = "MwUpdateFail" Then
                EtatPulse = "E"
                Sujet = "Echec mise à jour MedianWeb"
                Message = "Echec de la mise à jour de MedianWeb, vérifier le service de mise à jour"
                EventId = Event_Id.UpdateFail
                CategoryId = Category_Id.General
            ElseIf Ordre = "McUpdateFail" Then
                EtatPulse = "E"
                Sujet = "Echec mise à jour MailCueillette"
                Message = "Echec de la mise à jour de MailCueillette, version précédente restaurée, voir autoupdate.log"
                EventId = Event_Id.UpdateFail
                CategoryId = Category_Id.General
            Else
                ' The fallback keeps CategoryId at its earlier value, initially 1. Orders handled
                ' only by the dispatch below, such as SystemCheck or DatabaseMaintenance, also
                ' land here unless FindCycleOrder matched them. Their branches never send
                ' EtatPulse, so the Z is not reported for them.
                EtatPulse = "Z"
                Sujet = "Appel MailCueillette non définit"
                Message = "La cueillette en état inconnu, ordre: " & Ordre
                EventId = Event_Id.Inconnu
            End If
        End If

        ' The order is logged after the mapping and before the URL check, so even a run with no
        ' URL shows it in the event log.
        MessageLog.Append("Ordre: " & Ordre & vbCrLf)

        ' Retrieve credential for url monitoring in the database
        UrlMonitoring = modBDD.Config_SQL("k_eco_monitoring")
        ' Both values come from database configuration, not from the local settings.
        Token = modBDD.Config_SQL("k_eco_monitoring_token")

        ' An empty URL ends the order with an information entry. Orders that make no HTTP call,
        ' such as DatabaseMaintenance and MigrateCollation, are skipped as well because the check
        ' comes before the dispatch.
        If String.IsNullOrEmpty(UrlMonitoring) Then
            MessageLog.Append("L'URL de monitoring n'est pas renseigné dans la base")
            EventLogInfo(MessageLog.ToString(), Event_Id.General)
            Return
        End If

        ' Routing is by order name. Only the final Else branch and the two update-failure branches
        ' use the heartbeat page. The report senders swap "heartbeat.php" for another page name in
        ' the same URL.
        If Ordre = "SyncUser" Then
            Sync_User_request(UrlMonitoring, Token, Poste, EtatPulse, Message, Sujet)
        ElseIf Ordre = "BackupOk" Or Ordre = "BackupFail" Then
            Send_Backup_Request(UrlMonitoring, Token, Poste, EtatPulse, Message, Sujet)
        ElseIf Ordre = "BackupPurge" Then
            Sync_Purge_request(UrlMonitoring, Token, Poste, EtatPulse, Message, Sujet)
        ElseIf Ordre = "DatabaseMaintenance" Then
            modBDD.DatabaseMaintenance(Paramètre.BinLogDay, Paramètre.Nom_BDD, Paramètre.TableCollate, Paramètre.DbCollation, Paramètre.DbCharset, Paramètre.ConvertInnoDB, Paramètre.DoOptimize)
        ElseIf Ordre = "MigrateCollation" Then
            modBDD.MigrateCharsetAndCollation(Paramètre.Nom_BDD, Paramètre.DbCollation, Paramètre.DbCharset, True)
        ElseIf Ordre = "SystemCheck" Then
            ' SystemCheck sends three reports. Tool versions and data check run in FailSafe mode,
            ' so their failures become warnings that leave the exit code unchanged.
            System_Check_Request(UrlMonitoring, Token, Poste)
            Tool_Versions_Request(UrlMonitoring, Token, Poste, True)
            Data_Check_Request(UrlMonitoring, Token, Poste, True)
        ElseIf Ordre = "ToolVersions" Then
            Tool_Versions_Request(UrlMonitoring, Token, Poste, False)
        ElseIf Ordre = "DataCheck" Then
            Data_Check_Request(UrlMonitoring, Token, Poste, False)
        ElseIf Ordre = "ProductionStats" Then
            Production_Stats_Request(UrlMonitoring, Token, Poste, False)
        ElseIf Ordre = "MwUpdateFail" Then
            Send_heartbeat_Request(UrlMonitoring, Token, Poste, EtatPulse, Message, Sujet, EventId, "MedianWeb-AutoUpdate")
        ElseIf Ordre = "McUpdateFail" Then
            Send_heartbeat_Request(UrlMonitoring, Token, Poste, EtatPulse, Message, Sujet, EventId, "MailCueillette-AutoUpdate")
        Else
            ' Default heartbeat for cycle orders and fixed-table orders. Presence also pushes
            ' production statistics in FailSafe mode, so a stats failure does not affect the exit
            ' code.
            Send_heartbeat_Request(UrlMonitoring, Token, Poste, EtatPulse, Message, Sujet, EventId)
            If Ordre = "Presence" Then
                Production_Stats_Request(UrlMonitoring, Token, Poste, True)
            End If
        End If
    End Sub

    ' System_Check_Request used to send the disk information to the monitoring
    Private Sub System_Check_Request(ByVal Url As String, ByVal Token As String, ByVal Poste As String)
        ' Logs every drive to MessageLog and sends one report of the ready drives under progname
        ' DISKREPORT. A failed send is logged as an error.
        Dim AllDrives As DriveInfo() = DriveInfo.GetDrives()
        Dim Message As String = ""
        Dim NewUrl As String
        Dim Response As HttpWebResponse = Nothing
        Dim ReportHeaders As List(Of String)

        ' Send to the monitoring
        NewUrl = Url.Replace("heartbeat.php", "report.php")

        ' Send every drive's disk information to the monitoring
        For Each Drive As DriveInfo In AllDrives
            ' The try is per drive, so an IOException on one drive skips only that drive.
            Try
                MessageLog.Append(String.Format("Drive {0}", Drive.Name) & vbCrLf)
                MessageLog.Append(String.Format("  Drive type: {0}", Drive.DriveType) & vbCrLf)

                ' A drive that is not ready throws on VolumeLabel and the size properties, so it
                ' is logged as skipped and left out of the report.
                If Drive.IsReady = True Then
                    MessageLog.Append(String.Format("  Volume label: {0}", Drive.VolumeLabel) & vbCrLf)
                    MessageLog.Append(String.Format("  File system: {0}", Drive.DriveFormat) & vbCrLf)
                    MessageLog.Append(String.Format("  Available space to current user: {0, 10}",
                        BytesToString(Drive.AvailableFreeSpace)) & vbCrLf)

                    MessageLog.Append(String.Format("  Total available space:           {0, 10}",
                        BytesToString(Drive.TotalFreeSpace)) & vbCrLf)

                    MessageLog.Append(String.Format("  Total size of drive:             {0, 10}",
                        BytesToString(Drive.TotalSize)) & vbCrLf)

                    ' One line per ready drive: name without backslashes ("C:\" becomes "C:"),
                    ' type, label, file system, then free space for the user, total free space and
                    ' total size, in raw bytes. Fields are separated by semicolons.
                    Message = Message + String.Format("{0};{1};{2};{3};{4};{5};{6}" & vbCrLf,
                        Drive.Name.Replace("\", String.Empty), Drive.DriveType, Drive.VolumeLabel,
                        Drive.DriveFormat, Drive.AvailableFreeSpace, Drive.TotalFreeSpace, Drive.TotalSize)
                Else
                    MessageLog.Append("  Not ready, skipped" & vbCrLf)
                End If
            Catch err As System.IO.IOException
                MessageLog.Append("Error:" & err.Message & vbCrLf)
            End Try
        Next

        ' Send the command
        ReportHeaders = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=V",
            "message=" & Message,
            "sujet=blank",
            "progname=DISKREPORT",
            "progversion=" & ExeVersion
        }
        ' Compose_HTTP_Request turns transport and protocol errors into HttpQueryException, and a
        ' status other than 201 Created is thrown as one too, so every failure ends in the same
        ' catch.
        Try
            MessageLog.Append("Send disk report to the Monitoring" & vbCrLf)
            Response = Compose_HTTP_Request(NewUrl, ReportHeaders)
            If Response.StatusCode <> HttpStatusCode.Created Then
                Throw New HttpQueryException("Bad Status code return: " & CInt(Response.StatusCode), Nothing)
            End If
            MessageLog.Append("Execute with success")
            EventLogInfo(MessageLog.ToString(), Event_Id.ServeurCheck, Category_Id.System)
        Catch ex As HttpQueryException
            MessageLog.Append("Url: " & NewUrl & vbCrLf)
            MessageLog.Append("Message: " & ex.Message & vbCrLf)
            MessageLog.Append("Token: " & Token & vbCrLf)
            ' The inner exception is unwrapped one level: its message, then the WebException
            ' status and the cause under it when there is one.
            If Not ex.InnerException Is Nothing Then
                MessageLog.Append("Cause: " & ex.InnerException.Message & vbCrLf)
                Dim WebError = TryCast(ex.InnerException, System.Net.WebException)
                If Not WebError Is Nothing Then
                    MessageLog.Append("Statut: " & WebError.Status.ToString() & vbCrLf)
                    If Not WebError.InnerException Is Nothing Then
                        MessageLog.Append("Detail: " & WebError.InnerException.Message & vbCrLf)
                    End If
                End If
            End If
            EventLogErr(MessageLog.ToString(), Event_Id.ServeurCheck, Category_Id.System)
            Console.WriteLine(ex.Message)
        Finally
            ' Closing the response in Finally releases the connection on both the success and
            ' failure paths.
            If Response IsNot Nothing Then Response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a readable inventory for the event log and sends the same inventory as JSON under
    ''' progname TOOLVERSIONS. An empty DossierPartage is shown in the report as meaning no
    ''' machines.
    ''' </summary>
    Private Sub Tool_Versions_Request(ByVal Url As String, ByVal Token As String, ByVal Poste As String, ByVal FailSafe As Boolean)
        Dim Report As New StringBuilder()
        Dim NewUrl As String = Url.Replace("heartbeat.php", "report.php")
        Dim Inventory As List(Of ToolVersionEntry)
        Report.Append("Version: " & ExeVersion & vbCrLf & "Inventaire des machines (DossierPartage : " & If(Paramètre.DossierPartage = "", "vide, aucune machine", Paramètre.DossierPartage) & ")" & vbCrLf)
        Try
            Inventory = CollectToolVersions(Paramètre.DossierPartage)
            For Each Entry As ToolVersionEntry In Inventory
                ' The two-argument If returns Instance unless it is Nothing, and Folder otherwise.
                Dim Line As String = "  [" & Entry.Kind & "] " & If(Entry.Instance, Entry.Folder) & " : "
                If Entry.Error IsNot Nothing Then
                    Report.Append(Line & "ERREUR " & Entry.Error & vbCrLf)
                ElseIf Entry.Kind = KindPlc Then
                    Report.Append(Line & "port " & Entry.Port & " activé " & Entry.Modified & " checksum " & Entry.Checksum & " TwinCAT " & Entry.Runtime & vbCrLf)
                ElseIf Entry.Kind = KindRobot Then
                    Report.Append(Line & Entry.RobotName & " " & Entry.SoftwareVersion & " archive " & Entry.ArchiveDate & " (" & Entry.Archive & ")" & vbCrLf)
                Else
                    ' The default branch assumes Sha256 holds at least 12 characters and shows
                    ' only that prefix.
                    Report.Append(Line & Entry.Exe & " " & Entry.Modified & " " & Entry.Sha256.Substring(0, 12) & vbCrLf)
                End If
            Next
            ' An empty inventory is still sent, as an empty JSON list, so the monitoring sees an
            ' explicit empty result.
            If Inventory.Count = 0 Then Report.Append("  aucun outil trouvé" & vbCrLf)
            Send_Json_Report(NewUrl, Token, Poste, "TOOLVERSIONS", ToolVersionsJson(Inventory))
            Report.Append("Envoyé au monitoring" & vbCrLf)
            EventLogInfo(Report.ToString(), Event_Id.ToolVersions, Category_Id.System)
        Catch ex As Exception
            ' Every exception, including a status other than 201 from Send_Json_Report, is logged
            ' here. FailSafe decides between a warning that does not count as an error and an
            ' error.
            Log_Report_Failure(Report, NewUrl, ex, Event_Id.ToolVersions, FailSafe)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the stats JSON to the console and sends it under progname PRODSTATS. Nothing is
    ''' written to the event log on success; Report is used only when the send fails.
    ''' </summary>
    Private Sub Production_Stats_Request(ByVal Url As String, ByVal Token As String, ByVal Poste As String, ByVal FailSafe As Boolean)
        Dim Report As New StringBuilder()
        Dim NewUrl As String = Url.Replace("heartbeat.php", "report.php")
        Dim Json As String
        Report.Append("Version: " & ExeVersion & vbCrLf & "Doses coupées / cueillies (" & Paramètre.SuiviProdBDD & ")" & vbCrLf)
        Try
            Json = ProductionStatsJson(CollectProductionStats(Paramètre.SuiviProdBDD))
            Console.WriteLine("PRODSTATS: " & Json)
            Send_Json_Report(NewUrl, Token, Poste, "PRODSTATS", Json)
        Catch ex As Exception
            Log_Report_Failure(Report, NewUrl, ex, Event_Id.ProductionStats, FailSafe)
        End Try
    End Sub

    Private Sub Data_Check_Request(ByVal Url As String, ByVal Token As String, ByVal Poste As String, ByVal FailSafe As Boolean)
        Dim Report As New StringBuilder()
        Dim NewUrl As String = Url.Replace("heartbeat.php", "report.php")
        Dim Disabled As HashSet(Of String)
        Dim CheckReport As DataCheckReport
        Dim Etat As String
        Report.Append("Version: " & ExeVersion & vbCrLf & "Contrôle des données" & vbCrLf)
        Try
            ' DataCheckDisabled is parsed into a set of check names. The entry "*" turns off every
            ' check for the site.
            Disabled = DisabledChecks(Paramètre.DataCheckDisabled)
            If Disabled.Contains("*") Then
                Report.Append("DataCheckDisabled=* : contrôle des données désactivé sur ce site" & vbCrLf)
                EventLogInfo(Report.ToString(), Event_Id.DataCheck, Category_Id.Database)
                Return
            End If
            ' Disabled is given both to LoadDataChecks and to RunDataChecks. The checks run
            ' against the connection string built for the main database.
            CheckReport = RunDataChecks(LoadDataChecks(Disabled), Disabled, MySQLStrBuild.ConnectionString)
            ' The state letter from the checks is sent as the report's "etat" field and also picks
            ' the event-log entry type below.
            Etat = DataCheckState(CheckReport)
            DescribeDataCheck(CheckReport, Report)
            Send_Json_Report(NewUrl, Token, Poste, "DATACHECK", DataCheckJson(CheckReport), Etat)
            Report.Append("Envoyé au monitoring, état " & Etat & vbCrLf)
            If Etat = "V" Then
                EventLogInfo(Report.ToString(), Event_Id.DataCheck, Category_Id.Database)
            Else
                ' A state other than "V" is logged as a warning with literal id 23 and category 4
                ' and CountsAsError=False, so unhealthy data is reported without making the exit
                ' code 1.
                EventLogWarning(Report.ToString(), 23, 4, False)
            End If
        Catch ex As Exception
            Log_Report_Failure(Report, NewUrl, ex, Event_Id.DataCheck, FailSafe)
        End Try
    End Sub

    ' Send_Json_Report POST un rapport JSON de MailCueillette vers le
    ' monitoring, comme un heartbeat, progname personnalise
    Private Sub Send_Json_Report(ByVal UrlReport As String, ByVal Token As String, ByVal Poste As String, ByVal Progname As String, ByVal Json As String, Optional ByVal Etat As String = "V")
        ' The JSON is escaped with Uri.EscapeDataString because the form body is joined with raw
        ' "&" and "=". An unescaped JSON value containing either character would split into extra
        ' fields. Only 201 Created counts as success.
        Dim ReportHeaders As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat,
            "message=" & System.Uri.EscapeDataString(Json),
            "sujet=blank",
            "progname=" & Progname,
            "progversion=" & ExeVersion
        }
        ' Using closes the response, including when the status check throws.
        Using Response = Compose_HTTP_Request(UrlReport, ReportHeaders)
            If Response.StatusCode <> HttpStatusCode.Created Then
                Throw New System.Net.WebException("Bad Status code return: " & CInt(Response.StatusCode))
            End If
        End Using
    End Sub

    ' Log_Report_Failure journalise un echec d'envoi de rapport : en mode
    ' FailSafe un avertissement qui ne compte pas comme erreur, sinon une
    ' erreur
    Private Sub Log_Report_Failure(ByVal Log As StringBuilder, ByVal UrlReport As String, ByVal ex As Exception, ByVal EventId As Integer, ByVal FailSafe As Boolean)
        ' Walks the whole InnerException chain. Example: HttpQueryException over WebException over
        ' SocketException gives one Erreur line and two Cause lines.
        Log.Append("Url: " & UrlReport & vbCrLf & "Erreur: " & ex.Message & vbCrLf)
        Dim Cause = ex.InnerException
        While Not Cause Is Nothing
            Log.Append("Cause: " & Cause.Message & vbCrLf)
            Cause = Cause.InnerException
        End While
        ' FailSafe writes a warning with literal category 3 that leaves HasError unchanged.
        ' Otherwise the error sets it.
        If FailSafe Then
            EventLogWarning(Log.ToString(), EventId, 3, False)
        Else
            EventLogErr(Log.ToString(), EventId, Category_Id.System)
        End If
    End Sub

    ' Purge des tables SQL suivant les prametres du fichier de configuration
    Private Sub Sync_Purge_request(ByVal Url As String, ByVal Token As String, ByVal Poste As String, ByVal Etat As String, ByVal Message As String, ByVal Sujet As String)
        ' The purge windows start from PurgeDay in the local settings and from the defaults 30, 30
        ' and 365. The three f_config keys under cfg/TOUS override the defaults when present.
        Dim PurgeDay As Integer = Paramètre.PurgeDay
        Dim PurgePidDay As Integer = 30
        Dim PurgeGpDay As Integer = 30
        Dim PurgeProdListeItem As Integer = 365
        Dim IncNumber As Integer = 1
        Dim NewUrl As String
        Dim Response As HttpWebResponse = Nothing
        Dim sPurgePath As String
        Dim ByteArray As Byte()
        Dim ReportHeaders As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat,
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=PURGEMYSQL",
            "progversion=" & ExeVersion
        }

        ' Get URL Base for monitoring
        NewUrl = Url.Replace("heartbeat.php", "report.php")

        ' get the value for k_gp_nb_j_table in the system config
        Dim select_nb_j_gp As New select_SQL("SELECT x_val FROM f_config WHERE x_cle = 'cfg' AND x_poste = 'TOUS' AND x_prop='k_gp_nb_j_table';", 30)
        If select_nb_j_gp.Data.Rows.Count > 0 Then
            ' x_val is converted implicitly to Integer, so a non-numeric value throws and ends the
            ' purge before anything is deleted.
            PurgeGpDay = select_nb_j_gp.Data.Rows(0)("x_val")
            MessageLog.Append("Number of day found in the database: " & PurgeGpDay & vbCrLf)
        Else
            MessageLog.Append("Number of day by default (key k_gp_nb_j_table not found in the database): " & PurgeGpDay & vbCrLf)
        End If

        ' get the value for k_purge_liste_item_nb_j in the system config
        Dim select_nb_j_purge_item As New select_SQL("SELECT x_val FROM f_config WHERE x_cle = 'cfg' AND x_poste = 'TOUS' AND x_prop='k_purge_liste_item_nb_j';", 30)
        If select_nb_j_purge_item.Data.Rows.Count > 0 Then
            PurgeProdListeItem = select_nb_j_purge_item.Data.Rows(0)("x_val")
        End If

        ' get the value for k_purge_inventory_nb_j in the system config
        Dim select_nb_j_purge_inv As New select_SQL("SELECT x_val FROM f_config WHERE x_cle = 'cfg' AND x_poste = 'TOUS' AND x_prop='k_purge_inventory_nb_j';", 30)
        If select_nb_j_purge_inv.Data.Rows.Count > 0 Then
            PurgePidDay = select_nb_j_purge_inv.Data.Rows(0)("x_val")
        End If

        ' Check si les informations sont archivé
        If Paramètre.PurgeArchive = False Then
            ' Without archiving, old automate-exchange rows are deleted directly, only for postes
            ' of stores whose eco type is T or C. The rows are kept for PurgeDay days.
            If CheckTableExists("f_log_echange_automate", Paramètre.Nom_BDD) Then
                MessageLog.Append("Purge f_log_echange_automate without archive (PurgeArchive=False), days to keep: " & PurgeDay & vbCrLf)
                ExecSQL("DELETE FROM f_log_echange_automate WHERE x_poste IN (SELECT x_type_mag FROM f_mag WHERE x_eco_type IN ('T', 'C')) AND x_chrono < date_sub(now(), INTERVAL " & PurgeDay & " day);", 3600)
            End If
        Else

            If CheckTableExists("f_log_echange_automate", Paramètre.Nom_BDD) Then
                Dim select_mag As select_SQL
                Dim select_zip_info As select_SQL
                Dim select_line_info As select_SQL

                ' With archiving, each T or C store gets its own folder under PurgeDir and one zip
                ' per run. The zip is named after the store type and the earliest remaining
                ' timestamp.
                select_mag = New select_SQL("SELECT x_mag, x_type_mag FROM f_mag WHERE x_eco_type IN ('T', 'C');", 30)
                MessageLog.Append("Number of days to keep: " & PurgeDay & vbCrLf)
                For Each row_mag As DataRow In select_mag.Data.Rows
                    ' incrementer = 1 pou les logs
                    IncNumber = 1
                    MessageLog.Append("ACCED: " & row_mag("x_type_mag") & vbCrLf)
                    Try
                        ' Creation du repertoire de base pour le magasin
                        sPurgePath = IO.Path.Combine(Paramètre.PurgeDir, row_mag("x_type_mag"))
                        ' The folder is created on demand, so only PurgeDir has to exist
                        ' beforehand.
                        If Not IO.Directory.Exists(sPurgePath) Then
                            MessageLog.Append("--> Create folder " & sPurgePath & vbCrLf)
                            IO.Directory.CreateDirectory(sPurgePath)
                        End If

                        ' Check Data on f_log_echange_automate
                        select_zip_info = New select_SQL("SELECT date_format(min(x_chrono), '%Y%m%d-%H%i%s') AS zipdate FROM f_log_echange_automate WHERE x_poste = '" & Protect_Field(row_mag("x_type_mag"), 0) & "';", 3600)
                        ' Each row is written as a zip entry and then deleted, so every SELECT
                        ' below returns the next 5000 older rows.
                        If select_zip_info.Data.Rows.Count > 0 Then
                            ' Creation d'un fichier zip pour le premier jour
                            Dim ZipName As String = IO.Path.Combine(sPurgePath, row_mag("x_type_mag") & "-" & select_zip_info.Data.Rows(0)("zipdate") & ".zip")
                            MessageLog.Append("--> Create zip file " & ZipName & vbCrLf)
                            ' OpenWrite opens the file or creates it. The archive is disposed
                            ' before the stream, and because leaveOpen is False it also closes the
                            ' stream, which completes the zip.
                            Using fs = IO.File.OpenWrite(ZipName)
                                Using zip = New ZipArchive(fs, ZipArchiveMode.Create, False)
                                    ' Batches of up to 5000 rows. The loop stops on an empty batch
                                    ' or when IncNumber passes 60, so at most 60 × 5000 = 300,000
                                    ' rows are archived per store in one run, and the rest waits
                                    ' for the next run.
                                    Do
                                        select_line_info = New select_SQL("SELECT x_pk, date_format(now(), '%Y-%m-%d') as zipdate, date_format(x_chrono, '%Y-%m-%d') as logdate, date_format(x_chrono, '%Y-%m-%d_%H-%i-%s') as chrono, x_poste, x_variable, x_valeur FROM f_log_echange_automate WHERE x_poste = '" & Protect_Field(row_mag("x_type_mag"), 0) & "' AND x_chrono < date_sub(now() , INTERVAL " & PurgeDay & " day) LIMIT 5000", 1200)
                                        MessageLog.Append("--> (" & IncNumber & ") number of lines: " & select_line_info.Data.Rows.Count & vbCrLf)
                                        If select_line_info.Data.Rows.Count = 0 Or IncNumber > 60 Then
                                            select_line_info.Dispose()
                                            Exit Do
                                        End If
                                        For Each LineRow As DataRow In select_line_info.Data.Rows
                                            Try
                                                ' Entry name "<x_pk>__<chrono>__<variable>.xml" with
                                                ' the dots removed from the variable. Example: pk 42
                                                ' and variable "a.b" give "42__<chrono>__ab.xml".
                                                Dim ZipEntry As ZipArchiveEntry = zip.CreateEntry(LineRow("x_pk") & "__" & LineRow("chrono") & "__" & Replace(LineRow("x_variable"), ".", "") & ".xml")
                                                Using Writer = New IO.MemoryStream
                                                    Using ZipStream = ZipEntry.Open()
                                                        ByteArray = (New System.Text.UTF8Encoding(True)).GetBytes(LineRow("x_valeur"))
                                                        Writer.Write(ByteArray, 0, ByteArray.Length)
                                                        Writer.Seek(0, IO.SeekOrigin.Begin)
                                                        Writer.CopyTo(ZipStream)
                                                    End Using
                                                End Using
                                                ' The row is deleted only after its entry is
                                                ' written. If writing fails, the exception is caught
                                                ' before the delete, so the row stays in the table.
                                                ExecSQL("DELETE FROM f_log_echange_automate WHERE x_pk =" & LineRow("x_pk") & ";", 3600)
                                            Catch ex As Exception
                                                MessageLog.Append("Error when create the file: " & ex.Message & vbCrLf)
                                            End Try
                                        Next
                                        IncNumber += 1
                                    Loop
                                End Using
                            End Using
                        Else
                            MessageLog.Append("No content to add on ZIP file for " & row_mag("x_type_mag") & vbCrLf)
                        End If
                    Catch ex As Exception
                        ' The catch is per store, so one store's failure does not stop the other
                        ' stores or the purges that follow.
                        MessageLog.Append("Error " & ex.Message & vbCrLf & If(ex.InnerException Is Nothing, "", ex.InnerException.Message))
                    End Try
                Next
            End If
        End If

        ' A value of 0 or less from k_purge_inventory_nb_j turns the inventory purge off. f_item_w
        ' and f_item are deleted first because their subqueries select the old lists from f_liste;
        ' deleting f_liste first would leave nothing for them to match.
        If PurgePidDay > 0 Then

            MessageLog.Append("Erase old inventories (" & PurgePidDay.ToString & " day(s)): " & vbCrLf)
            ' Purge des inventaires plus agés que X jours
            ExecSQL("DELETE FROM f_item_w WHERE x_mode = 'I' AND x_liste IN (SELECT f_liste.x_liste FROM f_liste WHERE x_mode = 'I' AND x_etat IN ('S', 'I') AND x_tcreat <= DATE_SUB(NOW(), INTERVAL " & PurgePidDay.ToString & " DAY));", 1200)
            ExecSQL("DELETE FROM f_item WHERE x_mode = 'I' AND x_liste IN (SELECT f_liste.x_liste FROM f_liste WHERE x_mode = 'I' AND x_etat IN ('S', 'I') AND x_tcreat <= DATE_SUB(NOW(), INTERVAL " & PurgePidDay.ToString & " DAY));", 1200)
            ExecSQL("DELETE FROM f_liste WHERE x_mode = 'I' AND x_etat IN ('S', 'I') AND x_tcreat <= DATE_SUB(NOW(), INTERVAL " & PurgePidDay.ToString & " DAY);", 1200)
        Else
            MessageLog.Append("Erase old inventories is disabled: " & vbCrLf)
        End If

        ' Suppression de tout ce qui est demande de stock
        MessageLog.Append("Clean the stock level request (gpao = K): " & vbCrLf)
        ' All four f_gpao deletes use the same PurgeGpDay window: types K and D, type S with
        ' quantity and balance both 0, and any row in state T.
        ExecSQL("DELETE FROM f_gpao WHERE x_type_mvt = 'K' AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeGpDay & " DAY);", 3600)

        ' Suppression des complements pilulier
        MessageLog.Append("Clean the pillbox complement (gpao = D): " & vbCrLf)
        ExecSQL("DELETE FROM f_gpao WHERE x_type_mvt = 'D' AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeGpDay & " DAY);", 3600)

        ' Suppression des reliquats des approvisionnements en quantité 0
        MessageLog.Append("Clean the quantity 0 non  (gpao = S): " & vbCrLf)
        ExecSQL("DELETE FROM f_gpao WHERE x_type_mvt = 'S' AND x_qte = 0 AND x_solde = 0 AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeGpDay & " DAY);", 3600)
        ' Suppression des demandes traitées
        MessageLog.Append("Clean the state T  (gpao = ALL): " & vbCrLf)
        ExecSQL("DELETE FROM f_gpao WHERE x_etat = 'T' AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeGpDay & " DAY);", 3600)

        ' Suppression des anciennes requetes Webservice VB6 sans erreur
        If CheckTableExists("f_wsclient_erreur", Paramètre.Nom_BDD) Then
            MessageLog.Append("Clean the f_wsclient_erreur: " & vbCrLf)
            ' The optional table f_wsclient_erreur uses the same window as f_gpao.
            ExecSQL("DELETE FROM f_wsclient_erreur WHERE x_chrono < DATE_SUB(now(), INTERVAL " & PurgeGpDay & " DAY);", 3600)
        End If

        ' Move old item
        If CheckTableExists("f_item_valide", Paramètre.Nom_BDD) Then
            ' The copy is incremental: only rows with x_pk above the archive's current maximum are
            ' copied, so earlier copies are not repeated. This relies on x_pk growing over time.
            ' IFNULL gives 0 for an empty archive, so the first run copies the whole table.
            Dim RowNumber As select_SQL

            MessageLog.Append("Move the f_item_valide to z_item_valide (" & PurgeProdListeItem.ToString & "): " & vbCrLf)

            ' Delete every orphan data where the x_pk_liste doesn't exist anymore
            ExecSQL("DELETE FROM f_item_valide WHERE x_pk_liste = 0;", 3600)

            ' Check si la table z_item_valide existe sinon elle est cree
            If Not CheckTableExists("z_item_valide", Paramètre.Nom_BDD) Then
                ' CREATE TABLE ... LIKE copies the column and index definitions, which keeps
                ' "INSERT ... SELECT *" column-compatible.
                ExecSQL("CREATE TABLE z_item_valide LIKE f_item_valide;", 600)
            End If
            ' Retrieve the last ID before insert
            RowNumber = New select_SQL("SELECT IFNULL(max(x_pk),0) AS x_pk FROM z_item_valide", 30)

            ' insert data in the archive table
            ExecSQL(String.Format("INSERT INTO z_item_valide SELECT * FROM f_item_valide WHERE x_pk > {0}", RowNumber.Data.Rows(0)("x_pk")), 3600)

            ' Delete from the normal table
            ExecSQL("DELETE FROM f_item_valide WHERE x_pk_liste IN (SELECT x_pk FROM f_liste_valide WHERE x_chrono < DATE_SUB(now(), INTERVAL " & PurgeProdListeItem.ToString & " DAY));", 3600)
        End If

        ' Move old list 
        If CheckTableExists("f_liste_valide", Paramètre.Nom_BDD) Then
            ' This runs after the item block on purpose: the item deletion finds old lists through
            ' f_liste_valide.x_chrono. Deleting the lists first would stop their items from ever
            ' matching.
            If Not CheckTableExists("z_liste_valide", Paramètre.Nom_BDD) Then
                ExecSQL("CREATE TABLE z_liste_valide LIKE f_liste_valide;", 600)
            End If
            Dim select_liste_row_number As select_SQL

            MessageLog.Append("Move the f_liste_valide to z_liste_valide (" & PurgeProdListeItem.ToString & "): " & vbCrLf)
            ' Retrive table last row number to compare before and after insert
            select_liste_row_number = New select_SQL("SELECT IFNULL(max(x_pk),0) AS x_pk FROM z_liste_valide", 30)

            ' insert data in the archive table
            ExecSQL(String.Format("INSERT INTO z_liste_valide SELECT * FROM f_liste_valide WHERE x_pk > {0}", select_liste_row_number.Data.Rows(0)("x_pk")), 3600)

            ' delete from the normal table
            ExecSQL("DELETE FROM f_liste_valide WHERE x_chrono < DATE_SUB(now(), INTERVAL " & PurgeProdListeItem.ToString & " DAY);", 3600)
        End If

        ' Verify the f_item_svg
        If CheckTableExists("f_item_svg", Paramètre.Nom_BDD) Then
            ' Fixed retentions that ignore the settings: 30 days for f_item_svg, 10 for the
            ' printer log, 30 for the exchange log.
            MessageLog.Append("Clean the f_item_svg (30 days): " & vbCrLf)
            ExecSQL("DELETE FROM f_item_svg WHERE x_chrono < DATE_SUB(now(), INTERVAL 30 DAY);", 3600)
        End If

        ' Check orphans item in the f_item_w and delete it
        If CheckTableExists("f_item_w", Paramètre.Nom_BDD) Then
            ' An orphan is a mode-S f_item_w row with no f_item row for the same list and mode.
            ' Orphans are deleted one by one by primary key.
            MessageLog.Append("Check orphans f_item_w and delete them: ")
            Dim itemw_select As select_SQL
            itemw_select = New select_SQL("SELECT itw.x_pk FROM f_item_w itw LEFT JOIN f_item itm ON itm.x_liste = itw.x_liste AND itm.x_mode = itw.x_mode WHERE itw.x_mode = 'S' AND itm .x_liste IS null;", 30)
            MessageLog.Append("Found " & itemw_select.Data.Rows.Count & " record(s)" & vbCrLf)
            For Each row As DataRow In itemw_select.Data.Rows
                ExecSQL("DELETE FROM f_item_w WHERE x_pk = " & row.Item("x_pk"), 600)
            Next
        End If

        ' Same pattern one level up: mode-S f_item rows whose list no longer exists in f_liste.
        If CheckTableExists("f_item", Paramètre.Nom_BDD) Then
            MessageLog.Append("Check orphans f_item and delete them: ")
            Dim item_select As select_SQL
            item_select = New select_SQL("SELECT itm.x_pk FROM f_item itm LEFT JOIN f_liste lst ON lst.x_liste = itm.x_liste AND lst.x_mode = itm.x_mode WHERE itm.x_mode = 'S' AND lst.x_liste IS null;", 30)
            MessageLog.Append("Found " & item_select.Data.Rows.Count & " record(s)" & vbCrLf)
            For Each row As DataRow In item_select.Data.Rows
                ExecSQL("DELETE FROM f_item WHERE x_pk = " & row.Item("x_pk"), 600)
            Next
        End If

        ' Delete printer log
        If CheckTableExists("f_log_printer", Paramètre.Nom_BDD) Then
            MessageLog.Append("Delete f_log_printer: 10 days retention")
            ExecSQL("DELETE FROM f_log_printer WHERE x_chrono < date_sub(now(), interval 10 day)", 600)
        End If

        ' Delete Riedl log
        If CheckTableExists("f_log_echange_riedl", Paramètre.Nom_BDD) Then
            MessageLog.Append("Delete f_log_echange_riedl: 30 days retention")
            ExecSQL("DELETE FROM f_log_echange_riedl WHERE x_chrono < date_sub(now(), interval 30 day)", 3600)
        End If

        ' After all purges, one report goes to the monitoring under progname PURGEMYSQL with the
        ' state and message chosen in Upload_Fichier.
        Try
            MessageLog.Append("Send user notification to the Monitoring" & vbCrLf)
            Response = Compose_HTTP_Request(NewUrl, ReportHeaders)
            If Response.StatusCode <> HttpStatusCode.Created Then
                Throw New HttpQueryException("Bad Status code return: " & CInt(Response.StatusCode), Nothing)
            End If
            MessageLog.Append("Execute with success")
            EventLogInfo(MessageLog.ToString(), Event_Id.PurgeBackup, Category_Id.System)
        Catch ex As HttpQueryException
            MessageLog.Append("Message: " & ex.Message & vbCrLf)
            MessageLog.Append("Token: " & Token & vbCrLf)
            MessageLog.Append("Erreur Token ou poste " & vbCrLf)
            EventLogErr(MessageLog.ToString(), Event_Id.PurgeBackup, Category_Id.System)
            Console.WriteLine(ex.Message)
        Finally
            If Response IsNot Nothing Then Response.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Makes two requests. First a POST to sync-user.php, whose JSON user list is applied through
    ''' Check_User, followed by fixed account and login updates. Then a report to report.php, which
    ''' is sent even when the first request failed.
    ''' </summary>
    Private Sub Sync_User_request(ByVal Url As String, ByVal Token As String, ByVal Poste As String, ByVal Etat As String, ByVal Message As String, ByVal Sujet As String)
        Dim DataString As String
        Dim Rep As String
        Dim User As UserClass
        Dim NewUrl As String

        ' Overwrites the module EventId, so any heartbeat-style log later in the run uses the
        ' SyncUser id.
        EventId = Event_Id.SyncUser

        MessageLog.Append("User report" + vbCr)
        MessageLog.Append("Url: " + Url + vbCr)
        MessageLog.Append("Poste: " + Poste + vbCr)
        MessageLog.Append("Etat: " + Etat + vbCr)
        MessageLog.Append("Message: " + Message + vbCr)

        ' Prepare le post HTTP
        Dim Request As Net.HttpWebRequest
        Dim Response As Net.HttpWebResponse = Nothing
        Dim AuthInfo As Net.NetworkCredential
        Dim ResponseStream As System.IO.Stream
        Dim Reader As System.IO.StreamReader
        Dim Proxy As WebProxy
        Dim ProxyUri As Uri
        Dim ReportHeaders As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat,
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=SOLDETRAUSER",
            "progversion=" & ExeVersion
        }

        ' The same form body goes to both pages. Values are joined without URL encoding.
        DataString = String.Join("&", ReportHeaders.ToArray())
        Dim ByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(DataString)

        NewUrl = Url.Replace("heartbeat.php", "report.php")
        ' Both page URLs come from the heartbeat URL by replacing the page name. A URL without
        ' "heartbeat.php" is used unchanged for both.
        Url = Url.Replace("heartbeat.php", "sync-user.php")
        If String.IsNullOrEmpty(Url) Then
            Return
        End If


        Request = System.Net.WebRequest.Create(Url)
        ' When ProxyHTTP is off, this request keeps the default system proxy, unlike
        ' Send_heartbeat_Request, which clears it.
        If Paramètre.ProxyHTTP Then
            MessageLog.Append("Proxy: Oui" & vbCr)
            If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                MessageLog.Append("ProxyAddress: " + Paramètre.ProxyAddress + vbCr)
                Proxy = New WebProxy()
                ProxyUri = New Uri(Paramètre.ProxyAddress)
                Proxy.Address = ProxyUri
                Request.Proxy = Proxy
            Else
                MessageLog.Append("ProxyAddress: Default system" + vbCr)
                Request.Proxy = System.Net.WebRequest.DefaultWebProxy
            End If
            If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                MessageLog.Append("Proxy Identification: None" + vbCr)
                ' DefaultCredentials are the identity of the process, which is SYSTEM under the
                ' installed tasks. They are given to both the server and the proxy.
                Request.Credentials = System.Net.CredentialCache.DefaultCredentials
                Request.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
            Else
                MessageLog.Append("Proxy Identification: " + Paramètre.ProxyUser + vbCr)
                AuthInfo = New Net.NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                Request.Credentials = AuthInfo
                Request.Proxy.Credentials = AuthInfo
            End If
        Else
            MessageLog.Append("Proxy: Non" + vbCr)
        End If
        Try
            ' Configure query
            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength must be set before GetRequestStream. It counts UTF-8 bytes, so an "é"
            ' counts as 2.
            Request.ContentLength = ByteArray.Length
            Request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"

            Dim dataStream As Stream = Request.GetRequestStream()
            dataStream.Write(ByteArray, 0, ByteArray.Length)
            dataStream.Close()

            ' Execute query
            Response = Request.GetResponse()
            ' GetResponse throws WebException with ProtocolError for 4xx and 5xx, so this line is
            ' reached only on a success or redirect status.
            MessageLog.Append("Status: " + CInt(Response.StatusCode).ToString() + vbCrLf)

            ' Users and the account updates are handled only for 200 OK. Another success status
            ' skips them but still logs success.
            If Response.StatusCode = HttpStatusCode.OK Then
                ResponseStream = Response.GetResponseStream()
                Reader = New System.IO.StreamReader(ResponseStream)
                Rep = Reader.ReadToEnd()
                Reader.Close()
                ResponseStream.Close()
                ' System.Text.Json matches property names case-sensitively by default, so the JSON
                ' names must match the UserClass members exactly.
                Dim UserList() As UserClass = System.Text.Json.JsonSerializer.Deserialize(Of UserClass())(Rep)

                MessageLog.Append("--------" + vbCrLf)
                For Each User In UserList
                    ' Active is the string "1". Any other value, including empty, is logged as
                    ' disabled, and the user is still passed to Check_User.
                    If User.actif = "1" Then
                        MessageLog.Append("- " + User.prenom + " " + User.nom + " -> OK" + vbCrLf)
                    Else
                        MessageLog.Append("- " + User.prenom + " " + User.nom + " -> Disable" + vbCrLf)
                    End If
                    Check_User(User)
                Next
                MessageLog.Append("--------" + vbCrLf)

                ' Change user language to fr_FR for ECO-DEX user
                MessageLog.Append("Put lang fr_FR to ECO-DEX profil" & vbCrLf)
                ' A language is filled in only when it is empty, so a language users chose
                ' themselves is kept.
                ExecSQL("UPDATE f_user SET x_lang = 'fr_FR' WHERE x_profil = 'ECO-DEX' AND x_lang='';", 600)
                ' Change user language to fr_FR for SOLDETRA user
                MessageLog.Append("Put lang fr_FR to SOLDETRA profil" & vbCrLf)
                ExecSQL("UPDATE f_user SET x_lang = 'fr_FR' WHERE x_profil = 'SOLDETRA' AND x_lang='';", 600)

                ' Missing information for ecopilote user to be compatible with RGPD
                'then HAS and ARS compliance
                MessageLog.Append("Disable ecopilote user to be conform with RGPD also HAS and ARS compliance" & vbCrLf)
                ' This account is always locked: placeholder passwords, disabled, language en_GB.
                ' It runs on every successful sync.
                ExecSQL("UPDATE f_user SET x_lang = 'en_GB', x_passwd='----', x_is_enabled=0, x_passwd_web='----' WHERE x_user = 'ecopilote';", 600)

                ' Disable automatic login key: k_do_login (set to 1) and k_login_tmout (default 60, only when empty or 0)
                MessageLog.Append("Disable autologin (k_do_login=1, k_login_tmout=60 if not set)" & vbCrLf)
                ExecSQL("UPDATE f_config SET x_val = '1' WHERE x_prop = 'k_do_login' AND x_poste = 'TOUS' AND x_cle = 'cfg';", 600)
                ExecSQL("UPDATE f_config SET x_val = '60' WHERE x_prop = 'k_login_tmout' AND x_poste = 'TOUS' AND x_cle = 'cfg' AND (x_val IS NULL OR TRIM(x_val) IN ('', '0'));", 600)
                MessageLog.Append("--------" + vbCrLf)
            End If

            MessageLog.Append("Execute with success")
        Catch ex As WebException
            ' ProtocolError means the server answered with an error status, which is logged with
            ' the token and request body. Any other status is a transport failure. Both use
            ' literal id 9 and category 1.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                MessageLog.Append("Message: " + ex.Message + vbCrLf)
                MessageLog.Append("Token: " + Token + vbCrLf)
                MessageLog.Append("Erreur Token ou poste " + vbCrLf)
                MessageLog.Append("Requete: " + DataString + vbCrLf)
                EventLogErr(MessageLog.ToString(), 9, 1)
                Console.WriteLine("Error Token or Poste, check event log")
            Else
                MessageLog.Append("Erreur envoi des informations de monitoring: " + ex.Message + vbCrLf)
                MessageLog.Append("Statut: " + ex.Status.ToString() + vbCrLf)
                EventLogErr(MessageLog.ToString(), 9, 1)
                Console.WriteLine("Error sending to the monitoring, check event log")
            End If
        Finally
            If Response IsNot Nothing Then Response.Close()
        End Try

        ' Runs whatever the first request returned. This is the only place where a success entry
        ' is written for the user sync.
        Try
            MessageLog.Append("Send user notification to the Monitoring" & vbCrLf)
            Response = Compose_HTTP_Request(NewUrl, ReportHeaders)
            If Response.StatusCode <> HttpStatusCode.Created Then
                Throw New HttpQueryException("Bad Status code return: " & CInt(Response.StatusCode), Nothing)
            End If
            MessageLog.Append("Execute with success")
            EventLogInfo(MessageLog.ToString(), Event_Id.SyncUser, Category_Id.System)
        Catch ex As HttpQueryException
            MessageLog.Append("Message: " & ex.Message & vbCrLf)
            MessageLog.Append("Token: " & Token & vbCrLf)
            MessageLog.Append("Erreur Token ou poste " & vbCrLf)
            MessageLog.Append("Requete: " + DataString + vbCrLf)
            EventLogErr(MessageLog.ToString(), Event_Id.SyncUser, Category_Id.System)
            Console.WriteLine(ex.Message)
        Finally
            If Response IsNot Nothing Then Response.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sends one backup report to report.php under progname MYSQLBACKUP. A 200 body is logged, but
    ''' only 201 Created counts as success.
    ''' </summary>
    Private Sub Send_Backup_Request(ByVal Url As String, ByVal Token As String, ByVal Poste As String, ByVal Etat As String, ByVal Message As String, ByVal Sujet As String)
        Dim DataString As String
        Dim Rep As String

        MessageLog.Append("Backup report" + vbCr)
        MessageLog.Append("Url: " + Url + vbCr)
        MessageLog.Append("Poste: " + Poste + vbCr)
        MessageLog.Append("Etat: " + Etat + vbCr)
        MessageLog.Append("Message: " + Message + vbCr)

        ' Prepare le post HTTP
        Dim Request As Net.HttpWebRequest
        Dim Response As Net.HttpWebResponse = Nothing
        Dim AuthInfo As Net.NetworkCredential
        Dim ResponseStream As System.IO.Stream
        Dim Reader As System.IO.StreamReader
        Dim Proxy As WebProxy
        Dim ProxyUri As Uri
        Dim ReportHeaders As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat,
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=MYSQLBACKUP",
            "progversion=" & ExeVersion
        }

        ' Query to send to the monitoring
        DataString = String.Join("&", ReportHeaders.ToArray())
        Dim ByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(DataString)
        ' Url to send to the monitoring
        Url = Url.Replace("heartbeat.php", "report.php")

        ' Url de la commande pour le monitoring
        If String.IsNullOrEmpty(Url) Then
            Return
        End If

        ' Creation de la requete
        Request = System.Net.WebRequest.Create(Url)
        If Paramètre.ProxyHTTP Then
            MessageLog.Append("Proxy: Oui" & vbCr)
            If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                MessageLog.Append("ProxyAddress: " + Paramètre.ProxyAddress + vbCr)
                Proxy = New WebProxy()
                ProxyUri = New Uri(Paramètre.ProxyAddress)
                Proxy.Address = ProxyUri
                Request.Proxy = Proxy
            Else
                MessageLog.Append("ProxyAddress: Default system" + vbCr)
                Request.Proxy = System.Net.WebRequest.DefaultWebProxy
            End If
            If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                MessageLog.Append("Proxy Identification: None" + vbCr)
                Request.Credentials = System.Net.CredentialCache.DefaultCredentials
                Request.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
            Else
                MessageLog.Append("Proxy Identification: " + Paramètre.ProxyUser + vbCr)
                AuthInfo = New Net.NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                Request.Credentials = AuthInfo
                Request.Proxy.Credentials = AuthInfo
            End If
        Else
            MessageLog.Append("Proxy: Non" + vbCr)
        End If
        Try
            ' Configure query
            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            Request.ContentLength = ByteArray.Length
            Request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"

            Dim dataStream As Stream = Request.GetRequestStream()
            dataStream.Write(ByteArray, 0, ByteArray.Length)
            dataStream.Close()

            ' Execute query
            Response = Request.GetResponse()
            ' The status is logged before the check, so a rejected reply still shows its code.
            MessageLog.Append("Status: " + CInt(Response.StatusCode).ToString() + vbCrLf)
            If Response.StatusCode = HttpStatusCode.OK Then
                ResponseStream = Response.GetResponseStream()
                Reader = New System.IO.StreamReader(ResponseStream)
                Rep = Reader.ReadToEnd()
                MessageLog.Append("--------" + vbCrLf + Rep + vbCrLf + "--------" + vbCrLf)
                Reader.Close()
                ResponseStream.Close()
            End If

            ' Verify the status exit
            If Response.StatusCode <> HttpStatusCode.Created Then
                ' WebException(String) has Status UnknownError, so this rejection is logged by the
                ' non-protocol branch below.
                Throw New System.Net.WebException("Bad Status code return: " & CInt(Response.StatusCode))
            End If

            MessageLog.Append("Execute with success")
            EventLogInfo(MessageLog.ToString(), Event_Id.Backup, Category_Id.System)
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                MessageLog.Append("Message: " + ex.Message + vbCrLf)
                MessageLog.Append("Token: " + Token + vbCrLf)
                MessageLog.Append("Erreur Token ou poste " + vbCrLf)
                MessageLog.Append("Requete: " + DataString + vbCrLf)
                EventLogErr(MessageLog.ToString(), Event_Id.Backup, Category_Id.System)
                Console.WriteLine("Error Token or Poste, check event log")
            Else
                MessageLog.Append("Erreur envoi des informations de monitoring: " + ex.Message + vbCrLf)
                MessageLog.Append("Statut: " + ex.Status.ToString() + vbCrLf)
                EventLogErr(MessageLog.ToString(), Event_Id.Backup, Category_Id.System)
                Console.WriteLine("Error sending to the monitoring, check event log")
            End If
        Finally
            If Response IsNot Nothing Then Response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Default sender for cycle orders and simple orders. It adds the "code" field with EtatCode,
    ''' and progname falls back to ProgramName when none is given. Its log entries use the module
    ''' EventId and CategoryId.
    ''' </summary>
    Private Sub Send_heartbeat_Request(ByVal Url As String, ByVal Token As String, ByVal Poste As String, ByVal Etat As String, ByVal Message As String, ByVal Sujet As String, ByVal EtatCode As Integer, Optional ByVal ProgName As String = Nothing)
        Dim DataString As String
        Dim Rep As String

        MessageLog.Append("Url: " + Url + vbCr)
        MessageLog.Append("Poste: " + Poste + vbCr)
        MessageLog.Append("Etat: " & Etat & "(" & EtatCode & ")" & vbCr)
        MessageLog.Append("Message: " + Message + vbCr)

        ' Prepare le post HTTP
        Dim Request As Net.HttpWebRequest
        Dim Response As Net.HttpWebResponse = Nothing
        Dim AuthInfo As Net.NetworkCredential
        Dim ResponseStream As System.IO.Stream
        Dim Reader As System.IO.StreamReader
        Dim Proxy As WebProxy
        Dim ProxyUri As Uri
        Dim ReportHeaders As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat,
            "code=" & EtatCode.ToString(),
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=" & If(ProgName Is Nothing, ProgramName, ProgName),
            "progversion=" & ExeVersion
        }

        DataString = String.Join("&", ReportHeaders.ToArray())
        Dim ByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(DataString)

        ' An empty URL returns silently after the body is built, without any log entry.
        If String.IsNullOrEmpty(Url) Then
            Return
        End If
        Request = System.Net.WebRequest.Create(Url)
        If Paramètre.ProxyHTTP Then
            MessageLog.Append("Proxy: Oui" & vbCr)
            If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                MessageLog.Append("ProxyAddress: " + Paramètre.ProxyAddress + vbCr)
                Proxy = New WebProxy()
                ProxyUri = New Uri(Paramètre.ProxyAddress)
                Proxy.Address = ProxyUri
                Request.Proxy = Proxy
            Else
                MessageLog.Append("ProxyAddress: Default system" + vbCr)
                Request.Proxy = System.Net.WebRequest.DefaultWebProxy
            End If
            If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                MessageLog.Append("Proxy Identification: None" + vbCr)
                Request.Credentials = System.Net.CredentialCache.DefaultCredentials
                Request.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
            Else
                MessageLog.Append("Proxy Identification: " + Paramètre.ProxyUser + vbCr)
                AuthInfo = New Net.NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                Request.Credentials = AuthInfo
                Request.Proxy.Credentials = AuthInfo
            End If
        Else
            ' Clearing Proxy forces a direct connection when ProxyHTTP is off.
            Request.Proxy = Nothing
            MessageLog.Append("Proxy: Non" + vbCr)
        End If

        Try
            ' Configure query
            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            Request.ContentLength = ByteArray.Length
            Request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"

            Dim dataStream As Stream = Request.GetRequestStream()
            dataStream.Write(ByteArray, 0, ByteArray.Length)
            dataStream.Close()

            ' Execute query
            Response = Request.GetResponse()
            MessageLog.Append("Status: " + CInt(Response.StatusCode).ToString() + vbCrLf)
            If Response.StatusCode = HttpStatusCode.OK Then
                ResponseStream = Response.GetResponseStream()
                Reader = New System.IO.StreamReader(ResponseStream)
                Rep = Reader.ReadToEnd()
                MessageLog.Append("--------" + vbCrLf + Rep + vbCrLf + "--------" + vbCrLf)
                Reader.Close()
                ResponseStream.Close()
            End If

            ' Only 201 Created counts as success. A 200 has its body logged first and then goes to
            ' the non-protocol branch through a WebException with UnknownError status.
            If Response.StatusCode <> HttpStatusCode.Created Then
                Throw New System.Net.WebException("Bad Status code return: " & CInt(Response.StatusCode))
            End If

            MessageLog.Append("Execute with success")
            EventLogInfo(MessageLog.ToString(), EventId, CategoryId)

        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                MessageLog.Append("Message: " + ex.Message + vbCrLf)
                MessageLog.Append("Token: " + Token + vbCrLf)
                MessageLog.Append("Erreur Token ou poste " + vbCrLf)
                MessageLog.Append("Requete: " + DataString + vbCrLf)
                ' A server-side rejection is logged as a warning that still counts as an error by
                ' default, so the exit code is 1.
                EventLogWarning(MessageLog.ToString(), EventId, CategoryId)
                Console.WriteLine("Error Token or Poste, check event log")
            Else
                MessageLog.Append("Erreur envoi des informations de monitoring: " + ex.Message + vbCrLf)
                MessageLog.Append("Statut: " + ex.Status.ToString() + vbCrLf)
                ' Transport failures, such as DNS, connection, TLS or timeout, are logged as
                ' errors.
                EventLogErr(MessageLog.ToString(), EventId, CategoryId)
                Console.WriteLine("Error sending to the monitoring, check event log")
            End If
        Finally
            If Response IsNot Nothing Then Response.Close()
        End Try
    End Sub

    ' Compose_HTTP_Request : Compose_HTTP_Request() fonction used to send the json command 
    ' to the monitoring
    Public Function Compose_HTTP_Request(ByVal UrlQuery As String, ByVal ParamList As List(Of String)) As HttpWebResponse
        ' Returns the open response, which the caller must close. Only WebExceptions from the
        ' request itself are wrapped in HttpQueryException, with the original as InnerException.
        ' WebRequest.Create and New Uri for the proxy run outside the Try, so their exceptions
        ' pass through unwrapped.
        Dim Data As String = String.Join("&", ParamList.ToArray())
        Dim ByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(Data)

        ' Prepare le post HTTP
        Dim Request As HttpWebRequest = System.Net.WebRequest.Create(UrlQuery)
        Dim Proxy As WebProxy
        Dim ProxyUri As Uri
        ' Same proxy rules as the senders above. When the proxy is off, the default system proxy
        ' is kept.
        If Paramètre.ProxyHTTP Then
            MessageLog.Append("Proxy: Oui" & vbCr)
            If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                MessageLog.Append("ProxyAddress: " + Paramètre.ProxyAddress + vbCr)
                Proxy = New WebProxy()
                ProxyUri = New Uri(Paramètre.ProxyAddress)
                Proxy.Address = ProxyUri
                Request.Proxy = Proxy
            Else
                MessageLog.Append("ProxyAddress: Default system" + vbCr)
                Request.Proxy = System.Net.WebRequest.DefaultWebProxy
            End If
            If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                MessageLog.Append("Proxy Identification: None" + vbCr)
                Request.Credentials = System.Net.CredentialCache.DefaultCredentials
                Request.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
            Else
                MessageLog.Append("Proxy Identification: " + Paramètre.ProxyUser + vbCr)
                Dim AuthInfo As Net.NetworkCredential = New Net.NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                Request.Credentials = AuthInfo
                Request.Proxy.Credentials = AuthInfo
            End If
        Else
            MessageLog.Append("Proxy: Non" + vbCr)
        End If

        ' Process query
        Try
            ' Configure query
            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            Request.ContentLength = ByteArray.Length
            Request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"

            Dim DataStream As Stream = Request.GetRequestStream()
            DataStream.Write(ByteArray, 0, ByteArray.Length)
            DataStream.Close()

            ' Execute query
            Return Request.GetResponse()
        Catch ex As WebException
            ' ProtocolError means the server returned an error status; other statuses mean the
            ' request never got a reply. The two messages let the logs tell them apart.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                Throw New HttpQueryException("Error Token or Poste, check event log", ex)
            Else
                Throw New HttpQueryException("Error sending to the monitoring, check event log", ex)
            End If
        End Try
    End Function

    ' BytesToString returns a the string with format number and his type
    ' byteCount   The number of bytes as long integer
    ' Return string Ex: BytesToString(200) = "200B"
    Private Function BytesToString(ByVal byteCount As Long) As String
        Dim Suffixes() As String = {"B", "KB", "MB", "GB", "TB", "PB", "EB"} ' Longs run out around EB
        ' Zero is handled first because Math.Log(0) is negative infinity, which cannot index
        ' Suffixes.
        If byteCount = 0 Then Return "0" & Suffixes(0)
        Dim ByteNumber As Long = Math.Abs(byteCount)
        ' Place is the power of 1024 below the value. Example: 1536 gives log1024 ≈ 1.06, so Place
        ' 1 and "KB"; 200 gives Place 0 and "B".
        Dim Place As Integer = Convert.ToInt32(Math.Floor(Math.Log(ByteNumber, 1024)))
        ' Example: 1536 / 1024 = 1.5, rounded to one decimal.
        Dim Num As Double = Math.Round(ByteNumber / Math.Pow(1024, Place), 1)
        ' The sign is restored after working on the absolute value. ToString uses the current
        ' culture, so a French system prints "1,5KB".
        Return (Math.Sign(byteCount) * Num).ToString() + Suffixes(Place)
    End Function

    ' Simple function to read the response body
    Public Function Decode_Body_Response(HttpResp As HttpWebResponse) As String
        Dim ResponseStream As System.IO.Stream
        Dim Reader As System.IO.StreamReader
        Dim Rep As String

        ' Reads the whole body with StreamReader's default UTF-8 detection and closes the stream.
        ' The response object itself is left for the caller to close.
        ResponseStream = HttpResp.GetResponseStream()
        Reader = New System.IO.StreamReader(ResponseStream)
        Rep = Reader.ReadToEnd()
        Reader.Close()
        ResponseStream.Close()
        Return Rep
    End Function

    ' Log the event in the event manager EventLogInfo 
    'Syntaxe EventLogInfo(Message, EventId, CategoryId)
    '   Message     = To display
    '   EventId     = Event_Id value
    '   CategoryId  = Category_Id value
    Public Sub EventLogInfo(ByVal Message As String, Optional ByVal EventID As Integer = 1, Optional ByVal CategoryId As Short = 0)
        ' Information entries never set HasError.
        WriteEvent(Message, EventLogEntryType.Information, EventID, CategoryId)
    End Sub

    ' CountsAsError=True for genuine software/config failures (monitoring
    ' then reports 'E'); CountsAsError=False for normal-but-unhealthy
    ' outcomes so the pulse only reports 'W'.
    Public Sub EventLogWarning(ByVal Message As String, Optional ByVal EventID As Integer = 1, Optional ByVal CategoryId As Short = 0, Optional ByVal CountsAsError As Boolean = True)
        ' Categories are passed as Short, and callers give Category_Id values that convert
        ' implicitly.
        WriteEvent(Message, EventLogEntryType.Warning, EventID, CategoryId, CountsAsError)
    End Sub

    Public Sub EventLogErr(ByVal Message As String, Optional ByVal EventID As Integer = 1, Optional ByVal CategoryId As Short = 0)
        WriteEvent(Message, EventLogEntryType.Error, EventID, CategoryId)
    End Sub

    Private Sub WriteEvent(ByVal Message As String, ByVal EntryType As EventLogEntryType, ByVal EventID As Integer, ByVal CategoryId As Short, Optional ByVal CountsAsError As Boolean = True)
        ' HasError is set before the EventLogReady check, so a warning or error written to the
        ' console still makes the exit code 1.
        If EntryType <> EventLogEntryType.Information AndAlso CountsAsError Then
            HasError = True
        End If
        If Not EventLogReady Then
            ' Source of event not configured yet: fallback to console output
            Console.WriteLine(Message)
            Return
        End If
        ' Example: a 40,000-character message keeps its first 31,000 characters, then a line break
        ' and "[...] truncated".
        If Message.Length > MaxEventLength Then
            Message = Message.Substring(0, MaxEventLength) & vbCrLf & "[...] truncated"
        End If
        ' A write failure, such as a full log or denied access, is printed to the console and
        ' never stops the run.
        Try
            PrescEvent.WriteEntry(Message, EntryType, EventID, CategoryId)
        Catch ex As Exception
            ' Event log full or access denied: fallback to console output
            Console.WriteLine("Cannot write to the event log: " & ex.Message & vbCrLf & Message)
        End Try
    End Sub

End Module
