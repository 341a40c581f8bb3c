Imports System.IO
Imports Xunit

''' <summary>Orders through the built exe, against a database made from the schema and the monitoring stand-in.</summary>
Public Class OrderTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own database and monitoring
    ''' process, both ended in Dispose.
    ''' </summary>
    Private ReadOnly Db As New TestDatabase()
    ''' <summary>
    ''' Created after Db because its constructor writes the monitoring rows into that database.
    ''' </summary>
    Private ReadOnly Monitoring As New MonitoringService(Db)

    <Fact>
    Public Sub MissingOrMalformedOrderIsAnError()
        Using Program As New ProgramRun(Db)
            ' Runs with no argument and with an argument lacking "_" both exit with 1.
            Assert.Equal(1, Program.Run())
            Assert.Equal(1, Program.Run("Site1Presence"))
            Dim Events = Program.Events()
            ' The two error events (1), in run order; the second names the bad argument, and
            ' nothing reaches the monitoring service.
            Assert.Equal({1, 1}, Events.Select(Function(E) E.EntryType))
            Assert.Contains("Bad argument 'Site1Presence'", Events(1).Text)
            Assert.Empty(Monitoring.Records())
        End Using
    End Sub

    <Fact>
    Public Sub PresenceSendsHeartbeatAndProductionStatsAndSavesTheOrder()
        ' Maps the code Site1 to the poste SERVEUR, under which the order and its date are saved.
        Db.Execute("INSERT INTO f_poste (x_poste, x_code) VALUES ('SERVEUR', 'Site1')")
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("Site1_Presence"))
            Dim Records = Monitoring.Records()
            Assert.Equal(2, Records.Count)
            Assert.Equal("heartbeat.php", Records(0)("page"))
            ' The heartbeat comes first, then a report.php record with progname PRODSTATS; the
            ' site goes out as "Site_1".
            Assert.Equal({"Site_1", "P", "2", "MailCueillette"}, {Records(0)("poste"), Records(0)("etat"), Records(0)("code"), Records(0)("progname")})
            Assert.Equal({"report.php", "PRODSTATS", "Site_1"}, {Records(1)("page"), Records(1)("progname"), Records(1)("poste")})
            Assert.Equal("Presence", Db.Scalar("SELECT x_val FROM f_config WHERE x_poste = 'SERVEUR' AND x_cle = 'status' AND x_prop = 'k_ordre'"))
            ' 1L because the connector returns COUNT(*) as a Long, and Assert.Equal compares it
            ' with the boxed result.
            Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM f_config WHERE x_poste = 'SERVEUR' AND x_prop = 'k_ordre_date' AND x_val <> ''"))
            Assert.Equal(4, Program.Events().Single().EntryType)
        End Using
    End Sub

    <Fact>
    Public Sub ThreeArgumentFormNamesThePosteWithItsSubPoste()
        Using Program As New ProgramRun(Db)
            ' In the three-argument form the first argument is put before the site in the poste
            ' field: "PRELEV Site_1".
            Assert.Equal(0, Program.Run("PRELEV", "Site1_CuDemarree"))
            Dim Heartbeat = Monitoring.Records().Single()
            Assert.Equal({"PRELEV Site_1", "T", "60", "Cueillette [1] démarrée"}, {Heartbeat("poste"), Heartbeat("etat"), Heartbeat("code"), Heartbeat("sujet")})
        End Using
    End Sub

    <Fact>
    Public Sub ShortDatabasePasswordIsRefused()
        ' Overrides the password with five characters; the program exits with 1 and logs an error
        ' before sending anything.
        Using Program As New ProgramRun(Db, "MotDePasse_BDD", "court")
            Assert.Equal(1, Program.Run("Site1_Presence"))
            Assert.Contains("password length must be greather or equal to 12", Program.Events().Single(Function(E) E.EntryType = 1).Text)
            Assert.Empty(Monitoring.Records())
        End Using
    End Sub

    <Fact>
    Public Sub NightCycleTimeOutCountsTheBoxesLeft()
        ' Two towers, T1 active (x_inhiber 0) and T2 inhibited (1), with stock rows A1, A2, A2 in
        ' T1 and B1 in T2; the expected 2 equals T1's distinct addresses, without the repeated A2
        ' or T2's B1.
        Db.Execute("INSERT INTO f_mag (x_mag, x_type_mag, x_eco_type, x_inhiber) VALUES ('T1', 'TOUR1', 'T', '0'), ('T2', 'TOUR2', 'T', '1');" &
                   "INSERT INTO f_espace (x_mag, x_poste) VALUES ('ST2', 'TOUR1'), ('ST2', 'TOUR2');" &
                   "INSERT INTO f_stock (x_mag, x_adr) VALUES ('T1', 'A1'), ('T1', 'A2'), ('T1', 'A2'), ('T2', 'B1')")
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("Site2_CYNTimeOut"))
            Dim Heartbeat = Monitoring.Records().Single()
            Assert.Equal({"Site_2", "E", "59", "Cycle de nuit [2] Alerte TimeOut (2 boites restantes)"}, {Heartbeat("poste"), Heartbeat("etat"), Heartbeat("code"), Heartbeat("sujet")})
        End Using
    End Sub

    <Fact>
    Public Sub CueilletteTimeOutCountsThePlatesLeftOnModuleSSites()
        ' Four plate rows with states V, W, W and S, one of them with plate id 0; the order on
        ' site DortavioS1 must report 2 of them.
        Db.Execute("INSERT INTO f_liste (x_etat, x_id_plateau, x_adr_pilulier) VALUES ('V', 3, 'P03-0001'), ('W', 4, 'P04-0001'), ('W', 0, 'P00-0001'), ('S', 5, 'P05-0001')")
        Using Program As New ProgramRun(Db)
            Assert.Equal(0, Program.Run("DortavioS1_CuTimeOut"))
            Dim Heartbeat = Monitoring.Records().Single()
            Assert.Equal({"E", "69", "Cueillette [1] Alerte TimeOut (2 plateaux restants)"}, {Heartbeat("etat"), Heartbeat("code"), Heartbeat("sujet")})
        End Using
    End Sub

    <Fact>
    Public Sub UnknownOrderSendsStateZ()
        Using Program As New ProgramRun(Db)
            ' An order the program does not know still exits with 0 and sends state Z, code 99,
            ' naming the order in the message.
            Assert.Equal(0, Program.Run("Site1_Nimporte"))
            Dim Heartbeat = Monitoring.Records().Single()
            Assert.Equal({"Z", "99"}, {Heartbeat("etat"), Heartbeat("code")})
            Assert.Contains("ordre: Nimporte", Heartbeat("message"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsFileConvertsIhmPathsAndKeepsTheLogin()
        ' Three application paths under two parent folders; each run rewrites the .param, so
        ' running twice shows that the rewritten file still works.
        Using Program As New ProgramRun(Db, "IhmPaths", "/srv/a/App1;/srv/a/App2;/srv/b/App3")
            For Run As Integer = 1 To 2
                Assert.Equal(0, Program.Run("Site1_Maintenance"))
            Next
            Dim Param = File.ReadAllText(Program.ParamFile)
            ' The parents are joined without repeats, IhmPaths is removed, the login is kept and
            ' DataCheckDisabled is added empty; each run sends one record, hence 2.
            Assert.Contains("<add key=""DossierPartage"" value=""/srv/a;/srv/b"" />", Param)
            Assert.DoesNotContain("IhmPaths", Param)
            Assert.Contains("<add key=""Login_BDD"" value=""" & TestDatabase.Login & """ />", Param)
            Assert.Contains("<add key=""DataCheckDisabled"" value="""" />", Param)
            Assert.Equal(2, Monitoring.Records().Count)
        End Using
    End Sub

    ''' <summary>
    ''' The monitoring process is stopped before its database is dropped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Monitoring.Dispose()
        Db.Dispose()
    End Sub
End Class

Public Class TokenTests
    <Fact>
    Public Sub WrongTokenIsAWarningThatCountsAsError()
        ' Using disposes in reverse order: the run folder, then the service, then the database.
        ' The service expects Token, while f_config carries "autre-jeton".
        Using Db As New TestDatabase(), Monitoring As New MonitoringService(Db, "autre-jeton"), Program As New ProgramRun(Db)
            ' Exit code 1 although the only event is a warning (2), and the service records
            ' nothing.
            Assert.Equal(1, Program.Run("Site1_Maintenance"))
            Dim Warning = Program.Events().Single()
            Assert.Equal(2, Warning.EntryType)
            Assert.Contains("Erreur Token ou poste", Warning.Text)
            Assert.Empty(Monitoring.Records())
        End Using
    End Sub
End Class
