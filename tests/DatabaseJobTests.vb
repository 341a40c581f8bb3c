Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports Xunit

''' <summary>The database and report jobs through the built exe, on data that each test makes.</summary>
Public Class DatabaseJobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own database and
    ''' monitoring service, and the records read below come only from that test's runs.
    ''' </summary>
    Private ReadOnly Db As New TestDatabase()
    Private ReadOnly Monitoring As New MonitoringService(Db)

    ''' <summary>
    ''' Single throws when the monitoring service recorded no report, or several reports, with that
    ''' progname, so each caller also asserts that exactly one was sent.
    ''' </summary>
    Private Function Report(ByVal Progname As String) As Dictionary(Of String, String)
        Return Monitoring.Records().Single(Function(R) R("progname") = Progname)
    End Function

    ''' <summary>
    ''' The report's "message" field carries a JSON document built by the job, and this parses it so
    ''' single properties can be read.
    ''' </summary>
    Private Function ReportJson(ByVal Progname As String) As JsonElement
        Return JsonDocument.Parse(Report(Progname)("message")).RootElement
    End Function

    <Fact>
    Public Sub SyncUserInsertsDisablesReenablesAndSkipsNameConflicts()
        ' Accounts already in the database before the sync: Jean and Marie active, Paul disabled,
        ' and a local ADMIN account with retry 5 that the feed does not mention.
        Db.Execute("INSERT INTO f_user (x_user, x_passwd, x_profil, x_email, x_is_enabled, x_is_temporary, x_retry) VALUES " &
                   "('Jean Old', 'x', 'ECO-DEX', 'jean@site.fr', 1, 0, 0), ('Marie Dup', 'x', 'ECO-DEX', 'marie@site.fr', 1, 0, 0), " &
                   "('Paul Back', '----', 'ECO-DEX', 'paul@site.fr', 0, 0, 0), ('Admin Local', 'x', 'ADMIN', '', 1, 0, 5)")
        ' The feed seen by the program: Anne is new, Jean is now inactive, Marie comes with a
        ' different email, Paul is active again, and Luc is inactive with no email and no local
        ' account.
        File.WriteAllText(Monitoring.UsersFile, "[" &
            "{""id"":""1"",""prenom"":""Anne"",""nom"":""Neuve"",""adresse_mail"":""anne@site.fr"",""login"":""aneuve"",""titre"":""IDE"",""code_pin"":""1234"",""langue"":""fr_FR"",""actif"":""1"",""force_pin"":""0""}," &
            "{""id"":""2"",""prenom"":""Jean"",""nom"":""Old"",""adresse_mail"":""jean@site.fr"",""login"":""jold"",""titre"":""IDE"",""code_pin"":""1111"",""langue"":""fr_FR"",""actif"":""0"",""force_pin"":""0""}," &
            "{""id"":""3"",""prenom"":""Marie"",""nom"":""Dup"",""adresse_mail"":""autre@site.fr"",""login"":""mdup"",""titre"":""IDE"",""code_pin"":""2222"",""langue"":""fr_FR"",""actif"":""1"",""force_pin"":""0""}," &
            "{""id"":""4"",""prenom"":""Paul"",""nom"":""Back"",""adresse_mail"":""paul@site.fr"",""login"":""pback"",""titre"":""IDE"",""code_pin"":""3333"",""langue"":""fr_FR"",""actif"":""1"",""force_pin"":""0""}," &
            "{""id"":""5"",""prenom"":""Luc"",""nom"":""Parti"",""adresse_mail"":"""",""login"":""lparti"",""titre"":""IDE"",""code_pin"":""4444"",""langue"":""fr_FR"",""actif"":""0"",""force_pin"":""0""}]")
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("Site1_SyncUser"))
            ' The sync still reports state "V" although one account was skipped; the conflict
            ' appears only in the text of the single event.
            Assert.Equal("V", Report("SOLDETRAUSER")("etat"))
            Assert.Contains("CONFLIT : un compte 'Marie Dup' existe déjà avec un autre email", Program.Events().Single().Text)
        End Using
        ' Anne's new account gets the ECO-DEX profile, the SOLDETRA service and her PIN as
        ' x_passwd through CryptPassword, and it is enabled, not temporary, with x_retry 5.
        Assert.Equal("ECO-DEX|SOLDETRA|" & CryptPassword("1234") & "|1|0|5",
                     Db.Scalar("SELECT CONCAT_WS('|', x_profil, x_service, x_passwd, x_is_enabled, x_is_temporary, x_retry) FROM f_user WHERE x_email = 'anne@site.fr' AND x_user = 'Anne Neuve'"))
        ' x_passwd_web is a salted BCrypt hash, so it is checked with Verify instead of being
        ' compared to a fixed string.
        Assert.True(BCrypt.Net.BCrypt.Verify("1234", CStr(Db.Scalar("SELECT x_passwd_web FROM f_user WHERE x_email = 'anne@site.fr'"))))
        ' Deactivating Jean replaces both passwords with "----" and clears x_is_enabled.
        Assert.Equal("----|----|0", Db.Scalar("SELECT CONCAT_WS('|', x_passwd, x_passwd_web, x_is_enabled) FROM f_user WHERE x_email = 'jean@site.fr'"))
        ' Marie's existing row keeps its original email, and no second 'Marie Dup' row is added
        ' for the other address.
        Assert.Equal("marie@site.fr", Db.Scalar("SELECT GROUP_CONCAT(x_email) FROM f_user WHERE x_user = 'Marie Dup'"))
        ' Paul is re-enabled with his new PIN and marked temporary, with x_retry set to 5.
        Assert.Equal(CryptPassword("3333") & "|1|1|5", Db.Scalar("SELECT CONCAT_WS('|', x_passwd, x_is_enabled, x_is_temporary, x_retry) FROM f_user WHERE x_email = 'paul@site.fr'"))
        ' The account absent from the feed stays as it was; CONCAT_WS skips NULL arguments, so the
        ' trailing "|" shows that x_service is an empty string rather than NULL.
        Assert.Equal("x|1|", Db.Scalar("SELECT CONCAT_WS('|', x_passwd, x_is_enabled, x_service) FROM f_user WHERE x_user = 'Admin Local'"))
    End Sub

    <Fact>
    Public Sub BackupOrdersReportTheirState()
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("Site1_BackupOk"))
            Assert.Equal(0, Program.Run("Site1_BackupFail"))
        End Using
        ' Both runs exit with 0, so the failed backup is told apart only by etat "E" in the second
        ' record, after the first run's "V".
        Assert.Equal({"MYSQLBACKUP V", "MYSQLBACKUP E"}, Monitoring.Records().Select(Function(R) R("progname") & " " & R("etat")))
    End Sub

    ''' <summary>
    ''' The three ACCED_ST1 rows are 40, 35 and 1 day old and the TOUR_1 row is 50 days old; with
    ''' PurgeDay 30, only the 1-day row is newer than the limit.
    ''' </summary>
    Private Sub InsertAutomateLogs()
        Db.Execute("INSERT INTO f_mag (x_mag, x_type_mag, x_eco_type) VALUES ('ST1', 'ACCED_ST1', 'C'), ('TR1', 'TOUR_1', 'T');" &
                   "INSERT INTO f_log_echange_automate (x_chrono, x_poste, x_variable, x_valeur) VALUES " &
                   "(NOW() - INTERVAL 40 DAY, 'ACCED_ST1', 'plc.etat', '<v>1</v>'), (NOW() - INTERVAL 35 DAY, 'ACCED_ST1', 'plc.cycle', '<v>2</v>'), " &
                   "(NOW() - INTERVAL 1 DAY, 'ACCED_ST1', 'plc.etat', '<v>3</v>'), (NOW() - INTERVAL 50 DAY, 'TOUR_1', 'tour', '<v>4</v>')")
    End Sub

    <Fact>
    Public Sub BackupPurgeZipsOldAutomateLogsAndArchivesValidatedLists()
        InsertAutomateLogs()
        Db.Execute("INSERT INTO f_liste_valide (x_chrono) VALUES (NOW()); INSERT INTO f_item_valide (x_pk_liste) VALUES (1), (0)")
        ' The next line looks for the purge folder under Program.Folder, so the assertions rely on
        ' "{dir}" standing for that folder.
        Using Program As New ProgramRun(Db, "PurgeDay", "30", "PurgeDir", "{dir}/purge")
            Dim PurgeDir = Path.Combine(Program.Folder, "purge")
            Assert.Equal(0, Program.Run("Site1_BackupPurge"))

            ' Each automate gets its own subfolder holding exactly one zip named after it; entries
            ' are compared by sorted content, so their names and order are not part of the check.
            Dim Entries = Function(Automate As String)
                              Using Zip = ZipFile.OpenRead(Directory.GetFiles(Path.Combine(PurgeDir, Automate), Automate & "-*.zip").Single())
                                  Return Zip.Entries.Select(Function(E) New StreamReader(E.Open()).ReadToEnd()).OrderBy(Function(V) V).ToList()
                              End Using
                          End Function
            ' The two ACCED_ST1 rows older than 30 days are zipped, and the TOUR_1 row goes into
            ' its own archive although its x_eco_type is 'T'.
            Assert.Equal({"<v>1</v>", "<v>2</v>"}, Entries("ACCED_ST1"))
            Assert.Equal({"<v>4</v>"}, Entries("TOUR_1"))
        End Using
        ' Only the 1-day row remains in the table after the purge.
        Assert.Equal("<v>3</v>", Db.Scalar("SELECT GROUP_CONCAT(x_valeur) FROM f_log_echange_automate"))
        ' COUNT returns a 64-bit value, so the expected count is written as a Long.
        Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM z_liste_valide"))
        ' Only the item with x_pk_liste 1 is archived; the item with 0 is not copied to
        ' z_item_valide.
        Assert.Equal("1", Db.Scalar("SELECT GROUP_CONCAT(x_pk_liste) FROM z_item_valide"))
        Assert.Equal("V", Report("PURGEMYSQL")("etat"))
    End Sub

    <Fact>
    Public Sub BackupPurgeWithoutArchiveOnlyDeletes()
        InsertAutomateLogs()
        Using Program As New ProgramRun(Db, "PurgeArchive", "False", "PurgeDir", "{dir}/purge")
            Assert.Equal(0, Program.Run("Site1_BackupPurge"))
            ' With PurgeArchive False no purge folder is created, yet the old rows are still
            ' deleted and one PURGEMYSQL report is sent.
            Assert.False(Directory.Exists(Path.Combine(Program.Folder, "purge")))
        End Using
        Assert.Equal("<v>3</v>", Db.Scalar("SELECT GROUP_CONCAT(x_valeur) FROM f_log_echange_automate"))
        Assert.Single(Monitoring.Records(), Function(R) R("progname") = "PURGEMYSQL")
    End Sub

    <Fact>
    Public Sub DatabaseMaintenanceConvertsEngineAndCollation()
        ' One table is set to MyISAM and another to a utf8mb4_bin collation, so both the engine
        ' conversion and the collation change have work to do.
        Db.Execute("ALTER TABLE f_gpao ENGINE = MyISAM; ALTER TABLE f_histo DEFAULT CHARSET = utf8mb4 COLLATE = utf8mb4_bin")
        Using Program As New ProgramRun(Db, "DoOptimize", "True", "ConvertInnoDB", "True", "TableCollate", "True")
            Assert.Equal(0, Program.Run("Site1_DatabaseMaintenance"))
            Dim Info = Program.Events().Single()
            ' Exactly one event is written, with entry type 4 and id 18, and its text names the
            ' table converted to InnoDB.
            Assert.Equal({4, 18}, {Info.EntryType, Info.Id})
            Assert.Contains("Convert table to InnoDB: f_gpao", Info.Text)
        End Using
        Assert.Equal("InnoDB", Db.Scalar("SELECT ENGINE FROM information_schema.TABLES WHERE TABLE_SCHEMA = '" & Db.Name & "' AND TABLE_NAME = 'f_gpao'"))
        ' The table collation ends as utf8mb4_general_ci, replacing the utf8mb4_bin set above.
        Assert.Equal("utf8mb4_general_ci", Db.Scalar("SELECT TABLE_COLLATION FROM information_schema.TABLES WHERE TABLE_SCHEMA = '" & Db.Name & "' AND TABLE_NAME = 'f_histo'"))
    End Sub

    <Fact>
    Public Sub MigrateCollationChangesColumnsOfAnotherCollation()
        Db.Execute("ALTER TABLE f_stock MODIFY x_adr VARCHAR(40) COLLATE utf8mb4_bin NOT NULL")
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("Site1_MigrateCollation"))
            Assert.Equal({4, 18}, {Program.Events().Single().EntryType, Program.Events().Single().Id})
        End Using
        ' The column's collation changes while its type stays varchar(40), so the migration keeps
        ' the rest of the column definition.
        Assert.Equal("utf8mb4_general_ci|varchar(40)", Db.Scalar("SELECT CONCAT_WS('|', COLLATION_NAME, COLUMN_TYPE) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = '" & Db.Name & "' AND TABLE_NAME = 'f_stock' AND COLUMN_NAME = 'x_adr'"))
    End Sub

    <Fact>
    Public Sub SystemCheckSendsDiskToolAndDataReports()
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("Site1_SystemCheck"))
        End Using
        Dim Records = Monitoring.Records()
        ' One run of this task sends three reports, in this order.
        Assert.Equal({"DISKREPORT", "TOOLVERSIONS", "DATACHECK"}, Records.Select(Function(R) R("progname")))
        ' At least one line of the disk report must be the "/" entry: seven ";"-separated fields,
        ' the last three numeric, ending in "\r" because (?m)$ matches just before "\n".
        Assert.Matches("(?m)^/;\w+;[^;]*;\w+;\d+;\d+;\d+\r$", Records(0)("message"))
    End Sub

    <Fact>
    Public Sub ToolVersionsDescribesHmiPlcAndRobot()
        Using Program As New ProgramRun(Db, "DossierPartage", "{dir}/partage")
            Dim Partage = Path.Combine(Program.Folder, "partage")
            Dim Hmi = Directory.CreateDirectory(Path.Combine(Partage, "IHM_Cueillette")).FullName
            ' The HMI folder gets a real executable copied from the program folder; IHM_old below
            ' has the same file names with empty contents and must not appear among the three
            ' tools.
            File.Copy(Path.Combine(Program.Folder, "schtasks.exe"), Path.Combine(Hmi, "Ihm.exe"))
            File.WriteAllText(Path.Combine(Hmi, "Ihm.exe.config"), "<configuration />")
            Dim Old = Directory.CreateDirectory(Path.Combine(Partage, "IHM_old")).FullName
            File.WriteAllText(Path.Combine(Old, "Ihm.exe"), "")
            File.WriteAllText(Path.Combine(Old, "Ihm.exe.config"), "")
            Dim Boot = Path.Combine(Partage, "Programme Automate", "PLC1", "_Boot")
            Dim Plc = Directory.CreateDirectory(Path.Combine(Boot, "TwinCAT RT (x64)", "Plc")).FullName
            File.WriteAllText(Path.Combine(Plc, "Port_851.app"), "app")
            ' The expected checksum "12345678" is the last four bytes of this file taken in
            ' reverse order, and port 851 comes from the "Port_851" file names.
            File.WriteAllBytes(Path.Combine(Plc, "Port_851.crc"), {0, 0, 0, 0, &H78, &H56, &H34, &H12})
            ' The runtime is expected as Version, Revision and Build joined by dots, giving
            ' "3.1.4024".
            File.WriteAllText(Path.Combine(Boot, "TargetDescription.xml"), "<TargetDescription><TargetVersion><Version>3</Version><Revision>1</Revision><Build>4024</Build></TargetVersion></TargetDescription>")
            Dim Robot = Directory.CreateDirectory(Path.Combine(Partage, "Programme Robot", "R1")).FullName
            Using Zip = ZipFile.Open(Path.Combine(Robot, "Sauvegarde.zip"), ZipArchiveMode.Create)
                Using Writer As New StreamWriter(Zip.CreateEntry("am.ini").Open())
                    ' The archive date is expected back with "_" turned into a space and the "-"
                    ' of the time part into ":"; the robot name, serial and software version come
                    ' from the other keys.
                    Writer.Write("[Roboter]" & vbCrLf & "RobName=KR10" & vbCrLf & "IRSerialNr=4711" & vbCrLf & "[Version]" & vbCrLf & "Version=KSS 8.6" & vbCrLf & "[Archive]" & vbCrLf & "Date=2026-01-02_03-04-05")
                End Using
            End Using
            Assert.Equal(0, Program.Run("Site1_ToolVersions"))
        End Using
        Dim Tools = ReportJson("TOOLVERSIONS").GetProperty("tools").EnumerateArray().ToList()
        ' There is one tool per instance folder, HMI first, then PLC, then robot, with no entry
        ' for IHM_old.
        Assert.Equal({"hmi IHM_Cueillette", "plc PLC1", "robot R1"}, Tools.Select(Function(T) T.GetProperty("kind").GetString() & " " & T.GetProperty("instance").GetString()))
        Assert.Equal("Ihm.exe", Tools(0).GetProperty("exe").GetString())
        ' A SHA-256 digest written in hexadecimal has 64 characters.
        Assert.Equal(64, Tools(0).GetProperty("sha256").GetString().Length)
        Assert.Equal({"851", "12345678", "3.1.4024"}, {Tools(1).GetProperty("port").GetInt32().ToString(), Tools(1).GetProperty("checksum").GetString(), Tools(1).GetProperty("runtime").GetString()})
        Assert.Equal({"Sauvegarde.zip", "2026-01-02 03:04:05", "KR10", "4711", "KSS 8.6"},
                     {"archive", "archiveDate", "robotName", "serial", "softwareVersion"}.Select(Function(Name) Tools(2).GetProperty(Name).GetString()))
    End Sub

    <Fact>
    Public Sub DataCheckFindingAnOrphanIsAWarningThatKeepsExitCodeZero()
        ' This f_item row has mode S and no f_liste row, so item_orphelin finds one anomaly.
        Db.Execute("INSERT INTO f_item (x_liste, x_mode) VALUES ('L404', 'S')")
        Using Program As New ProgramRun(Db)
            ' An anomaly gives a warning event and etat "W" but leaves the exit code at 0.
            Assert.Equal(0, Program.Run("Site1_DataCheck"))
            Dim Warning = Program.Events().Single()
            Assert.Equal({2, 23}, {Warning.EntryType, Warning.Id})
        End Using
        Assert.Equal("W", Report("DATACHECK")("etat"))
        Assert.Equal(1, ReportJson("DATACHECK").GetProperty("checks").EnumerateArray().Single(Function(C) C.GetProperty("name").GetString() = "item_orphelin").GetProperty("count").GetInt32())
    End Sub

    <Fact>
    Public Sub DataCheckDisabledStarSendsNothing()
        Using Program As New ProgramRun(Db, "DataCheckDisabled", "*")
            Assert.Equal(0, Program.Run("Site1_DataCheck"))
            ' With "*" the job only logs the setting that disabled it and sends no report at all,
            ' which relies on DisabledChecks keeping "*" as a name.
            Assert.Contains("DataCheckDisabled=*", Program.Events().Single().Text)
        End Using
        Assert.Empty(Monitoring.Records())
    End Sub

    <Fact>
    Public Sub ProductionStatsTakesEachDayFromItsSource()
        ' Today's f_compteur_api counters give cut 120 from 01Cmp and picked 100 from 70Cmp;
        ' yesterday's f_compteur_du_jour rows give cut 50 + 30 = 80, and the 1000 of 'AUTRE' is
        ' not counted.
        Db.Execute("INSERT INTO f_compteur_api (x_date_j, x_id_compteur, x_compteur) VALUES (DATE_FORMAT(CURDATE(), '%Y-%m-%d'), '01Cmp', 120), (DATE_FORMAT(CURDATE(), '%Y-%m-%d'), '70Cmp', 100);" &
                   "INSERT INTO f_compteur_du_jour (x_chrono, x_poste, x_Coupe) VALUES (CURDATE() - INTERVAL 1 DAY + INTERVAL 8 HOUR, 'ACCED1', 50), (CURDATE() - INTERVAL 1 DAY + INTERVAL 9 HOUR, 'AIDE_CU1', 30), (CURDATE() - INTERVAL 1 DAY, 'AUTRE', 1000)")
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("Site1_ProductionStats"))
            Assert.Contains("PRODSTATS: {""days""", Program.Output)
        End Using
        Dim Days = ReportJson("PRODSTATS").GetProperty("days").EnumerateArray().ToList()
        Dim Today = CStr(Db.Scalar("SELECT DATE_FORMAT(CURDATE(), '%Y-%m-%d')"))
        ' Days(0) is today; the second day takes its cut from f_compteur_du_jour and has no picked
        ' value, so that property is left out of its JSON.
        Assert.Equal(Today, Days(0).GetProperty("date").GetString())
        Assert.Equal({"120 f_compteur_api", "100 f_compteur_api"}, {Days(0).GetProperty("cut").GetInt64() & " " & Days(0).GetProperty("cutSource").GetString(), Days(0).GetProperty("picked").GetInt64() & " " & Days(0).GetProperty("pickedSource").GetString()})
        Assert.Equal("80 f_compteur_du_jour", Days(1).GetProperty("cut").GetInt64() & " " & Days(1).GetProperty("cutSource").GetString())
        Assert.False(Days(1).TryGetProperty("picked", Nothing))
    End Sub

    ''' <summary>
    ''' Disposal runs in the reverse order of construction, so the monitoring service built from Db
    ''' ends before the database.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Monitoring.Dispose()
        Db.Dispose()
    End Sub
End Class
