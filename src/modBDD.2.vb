Imports BCrypt
Imports System.Text
Imports System.Threading
Imports MySql.Data.MySqlClient
''' <summary>
''' All statements in this module share one Connexion, and Command is shared as well. select_SQL and
''' ExecSQL both open the connection just before running a statement and close it afterwards, so
''' calls must not overlap. InitBDD must have run first, because it sets the connection string and
''' binds Command.
''' </summary>
Public Module modBDD

    ''' <summary>
    ''' Checks the credentials held in Paramètre, builds the connection string, then opens and
    ''' closes the connection once to prove the server is reachable. Any failure is printed to the
    ''' console and rethrown with a French message, keeping the original exception as the inner
    ''' exception, so callers must handle it.
    ''' </summary>
    Public Sub InitBDD()

        Try

            ' The checks compare trimmed values, but the builder below receives the untrimmed
            ' login and password.
            If Trim(Paramètre.Login_BDD) = "root" Then Throw New Exception("root user cannot be use, change it (eg: mailcueillette)")
            If Trim(Paramètre.Login_BDD) = Trim(Paramètre.MotDePasse_BDD) Then Throw New Exception("username and password cannot be the same")
            ' For example, a password of two spaces, then eleven letters, then two spaces trims to
            ' 11 characters and is rejected, even though its raw length is 15.
            If Trim(Paramètre.MotDePasse_BDD).Length < 12 Then Throw New Exception("password length must be greather or equal to 12")

            ' MySQLStrBuild is rebuilt on every call, so calling InitBDD again after Paramètre
            ' changes replaces the connection string.
            MySQLStrBuild = New MySqlConnectionStringBuilder()
            MySQLStrBuild.Server = Paramètre.Adresse_IP_BDD
            MySQLStrBuild.Port = 3306
            MySQLStrBuild.Database = Paramètre.Nom_BDD
            MySQLStrBuild.UserID = Paramètre.Login_BDD
            MySQLStrBuild.Password = Paramètre.MotDePasse_BDD
            MySQLStrBuild.CharacterSet = "utf8"
            ' With ConvertZeroDateTime on, zero dates such as the one Check_User writes into
            ' x_tlogin are read back as DateTime.MinValue instead of raising an error when read.
            MySQLStrBuild.ConvertZeroDateTime = True
            ' AllowUserVariables lets SQL text use @variables without the driver treating them as
            ' missing parameters.
            MySQLStrBuild.AllowUserVariables = True
            MySQLStrBuild.PersistSecurityInfo = False
            ' With Preferred, the connection uses TLS when the server offers it and falls back to
            ' an unencrypted connection when it does not.
            MySQLStrBuild.SslMode = MySqlSslMode.Preferred
            MySQLStrBuild.AllowPublicKeyRetrieval = False

            ' The connection string must be set while the connection is closed, which is why it
            ' comes before Open.
            Connexion.ConnectionString = MySQLStrBuild.ToString

            ' This open and close pair only probes the server, so connection errors land in the
            ' Catch below. Binding Command here is what lets ExecSQL later run on the shared
            ' connection.
            Connexion.Open()
            Command.Connection = Connexion
            Connexion.Close()

        Catch ex As Exception
            Console.WriteLine("Impossible to connect to the database: " & vbCrLf & vbCrLf & ex.Message)
            Throw New Exception("Impossible de se connecter à la base de données: " & vbCrLf & vbCrLf & ex.Message, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Check BDD modifications
    ''' </summary>
    Public Sub CheckBDD()
        ' CheckBDD only adds what is missing: every block looks up a row or column first and
        ' writes only when it is absent or incomplete, so calling it on every start changes
        ' nothing the second time. The rows with x_poste 'TOUS' and x_cle 'cfg' are the ones
        ' Config_SQL reads.
        Dim sql_get As select_SQL

        'Config table modification
        sql_get = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring';")
        ' When the row is missing it is inserted without x_id. When it exists but has an empty
        ' x_id, it receives its fixed id and its label. A row that already has any x_id keeps both
        ' its id and its label.
        If sql_get.Data.Rows.Count = 0 Then
            ' VB does not treat backslash as an escape, so the doubled backslash reaches MySQL as
            ' written, and MySQL stores it as a single backslash inside the label.
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_eco_monitoring','C','','Monitoring\\URL du service','reg','K', 900);")
        Else
            If String.IsNullOrEmpty(sql_get.Data.Rows(0)("x_id")) Then
                ' Only the first matching row is updated, addressed by its x_pk, so any duplicate
                ' rows for the same key are left untouched.
                ExecSQL("UPDATE f_config SET x_id='_MONI00001', x_lib_tree='Monitoring\\URL du service' WHERE x_pk=" & sql_get.Data.Rows(0)("x_pk") & ";")
            End If
        End If

        sql_get = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_token';")
        If sql_get.Data.Rows.Count = 0 Then
            ' The same pattern repeats for each monitoring key. x_ordre runs 900 and 901 for the
            ' service settings, then 910 to 913 for the proxy settings.
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_eco_monitoring_token','C','','Monitoring\\Token du site','reg','K', 901);")
        Else
            If String.IsNullOrEmpty(sql_get.Data.Rows(0)("x_id")) Then
                ExecSQL("UPDATE f_config SET x_id='_MONI00002', x_lib_tree='Monitoring\\Token du site' WHERE x_pk=" & sql_get.Data.Rows(0)("x_pk") & ";")
            End If
        End If

        sql_get = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxy';")
        If sql_get.Data.Rows.Count = 0 Then
            ' The proxy switch is stored as numeric type 'N' with field type 'num' and value '0',
            ' unlike the text keys, which use 'C' and 'reg' with an empty value.
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_eco_monitoring_proxy','N','0','Monitoring\\Activation proxy','num','K', 910);")
        Else
            If String.IsNullOrEmpty(sql_get.Data.Rows(0)("x_id")) Then
                ExecSQL("UPDATE f_config SET x_id='_MONI00003', x_lib_tree='Monitoring\\Activation proxy' WHERE x_pk=" & sql_get.Data.Rows(0)("x_pk") & ";")
            End If
        End If

        sql_get = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxyuser';")
        If sql_get.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_eco_monitoring_proxyuser','C','','Monitoring\\Utilisateur du proxy','reg','K', 911);")
        Else
            If String.IsNullOrEmpty(sql_get.Data.Rows(0)("x_id")) Then
                ExecSQL("UPDATE f_config SET x_id='_MONI00004', x_lib_tree='Monitoring\\Utilisateur du proxy' WHERE x_pk=" & sql_get.Data.Rows(0)("x_pk") & ";")
            End If
        End If

        sql_get = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxypass';")
        If sql_get.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_eco_monitoring_proxypass','C','','Monitoring\\mot de passe du proxy','reg','K', 912);")
        Else
            If String.IsNullOrEmpty(sql_get.Data.Rows(0)("x_id")) Then
                ExecSQL("UPDATE f_config SET x_id='_MONI00005', x_lib_tree='Monitoring\\mot de passe du proxy' WHERE x_pk=" & sql_get.Data.Rows(0)("x_pk") & ";")
            End If
        End If

        sql_get = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxydomain';")
        If sql_get.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_eco_monitoring_proxydomain','C','','Monitoring\\Domaine utilisateur du proxy','reg','K', 913);")
        Else
            If String.IsNullOrEmpty(sql_get.Data.Rows(0)("x_id")) Then
                ExecSQL("UPDATE f_config SET x_id='_MONI00006', x_lib_tree='Monitoring\\Domaine utilisateur du proxy' WHERE x_pk=" & sql_get.Data.Rows(0)("x_pk") & ";")
            End If
        End If

        ' The purge keys are inserted once with their x_id already set, and are never updated
        ' afterwards, so a value changed by an administrator survives later calls. The defaults
        ' are 30, 30, 365 and 5 days.
        sql_get = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_gpao_nb_j';")
        If sql_get.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('_PURG00001','TOUS','cfg','k_purge_gpao_nb_j','N','30','Purge\\NB jours a garder gpao','num','K', 920);")
        End If

        sql_get = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_log_autom_nb_j';")
        If sql_get.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('_PURG00002','TOUS','cfg','k_purge_log_autom_nb_j','N','30','Purge\\NB jours a garder log autom','num','K', 920);")
        End If

        sql_get = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_liste_item_nb_j';")
        If sql_get.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('_PURG00003','TOUS','cfg','k_purge_liste_item_nb_j','N','365','Purge\\NB jours a garder liste item valide','num','K', 930);")
        End If

        sql_get = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_inventory_nb_j';")
        If sql_get.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('_PURG00004','TOUS','cfg','k_purge_inventory_nb_j','N','5','Purge\\NB jours a garder pour les inventaires','num','K', 931);")
        End If

        ' Each column is added only if CheckColumns does not find it in Paramètre.Nom_BDD. ExecSQL
        ' prints a failing ALTER to the console and returns normally, so the remaining steps still
        ' run.
        If Not CheckColumns("x_astup", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_astup TINYINT(1) NOT NULL DEFAULT 1;")
        End If

        If Not CheckColumns("x_login", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_login VARCHAR(100) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_badge", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_badge VARCHAR(16) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_desc", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_desc VARCHAR(20) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_service", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_service VARCHAR(20) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_email", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_email VARCHAR(320) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_import_flag", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_import_flag TINYINT(1) NOT NULL DEFAULT 0;")
        End If

        If Not CheckColumns("x_inventaire", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_inventaire TINYINT(1) NOT NULL DEFAULT 1;")
        End If

        If Not CheckColumns("x_maintenance", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_maintenance TINYINT(1) NOT NULL DEFAULT 0;")
        End If

        If Not CheckColumns("x_lang", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_lang VARCHAR(10) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_retry", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_retry INT(11) NULL DEFAULT 0;")
        End If

        If Not CheckColumns("x_passwd_web", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_passwd_web VARCHAR(320) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_is_enabled", "f_user", Paramètre.Nom_BDD) Then
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_is_enabled TINYINT(1) NOT NULL DEFAULT 1;")
        End If

        If Not CheckColumns("x_is_temporary", "f_user", Paramètre.Nom_BDD) Then
            ' ADD COLUMN with a DEFAULT fills rows that already exist, so every current user
            ' starts with x_is_temporary = 1 until Check_User sets it to 0.
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_is_temporary TINYINT(1) NOT NULL DEFAULT 1;")
        End If

        If Not CheckColumns("x_code", "f_poste", Paramètre.Nom_BDD) Then
            ' The column and its unique key are created only when the column is absent. If the
            ' constraint fails after the column was added, later calls will not retry it. MySQL
            ' allows many NULLs under a unique key, so existing postes left NULL do not collide.
            ExecSQL("ALTER TABLE f_poste ADD COLUMN x_code VARCHAR(64) NULL DEFAULT NULL;")
            ExecSQL("ALTER TABLE f_poste ADD CONSTRAINT f_poste_code_unique UNIQUE KEY (x_code)")
        End If

        If CheckTableExists("f_log_echange_automate", Paramètre.Nom_BDD) Then
            If Not CheckColumns("x_poste", "f_log_echange_automate", Paramètre.Nom_BDD) Then

                ' The default for the new x_poste column is the x_type_mag of store ST1 with eco
                ' type 'C'. When that store is missing, 'ACCED_ST1' is used instead. The ALTER
                ' fills every existing log row with this default.
                Dim test As New select_SQL("SELECT x_type_mag FROM f_mag WHERE x_eco_type = 'C' AND x_mag ='ST1';", 30)
                If test.Data.Rows.Count > 0 Then
                    ' A timeout of 0 removes the command time limit, since rewriting a large log
                    ' table can take a long time.
                    ExecSQL("ALTER TABLE f_log_echange_automate ADD COLUMN x_poste VARCHAR(20) NULL DEFAULT '" & test.Data.Rows(0)("x_type_mag") & "';", 0)
                Else
                    ExecSQL("ALTER TABLE f_log_echange_automate ADD COLUMN x_poste VARCHAR(20) NULL DEFAULT 'ACCED_ST1';", 0)
                End If
                ExecSQL("ALTER TABLE `f_log_echange_automate` ADD INDEX `x_poste_idx` (`x_poste`);", 0)
            End If
        End If

        ' This insert runs on every call. The LEFT JOIN with pos.x_pk IS NULL keeps only store
        ' types that have no f_poste row yet, and DISTINCT collapses repeats. For example, three
        ' 'A' stores of type T1, where T1 is not yet in f_poste, produce one new row.
        ExecSQL("INSERT INTO f_poste (x_poste) SELECT DISTINCT mag.x_type_mag FROM f_mag mag LEFT JOIN f_poste pos ON (pos.x_poste = mag.x_type_mag) WHERE mag.x_eco_type IN ('A', 'C', 'L', 'E') AND pos.x_pk IS NULL;")
    End Sub
    ''' <summary>
    ''' Flushes and purges the binary logs, then analyzes each f_ or web_ table and, depending on
    ''' the flags, optimizes it, converts it to InnoDB or changes its default collation. On Sundays
    ''' it also migrates column collations and runs PrepareMedianWeb. Every step is appended to
    ''' MessageLog, which is written to the event log at the end.
    ''' </summary>
    Public Sub DatabaseMaintenance(BinLog_Days As Integer, DbName As String, Optional UpdateCollation As Boolean = False, Optional DbColl As String = "utf8mb4_0900_ai_ci", Optional DbCharset As String = "utf8mb4", Optional ConvertInnoDB As Boolean = False, Optional DoOptimize As Boolean = False)

        Dim myDataBase As select_SQL
        Dim TableName, TableEngine, TableCollation As String
        ' HourNow is taken once, so every log line in a run carries the start time rather than the
        ' time of that table.
        Dim HourNow As String = Date.Now.ToString("s")
        ' DayOfWeek converts to 0 for Sunday through 6 for Saturday. The weekly work below tests
        ' for 0.
        Dim DayNum As Integer = Date.Now.DayOfWeek

        'Flush logs
        MessageLog.Append("Flush logs" & vbCrLf)
        ExecSQL("FLUSH LOGS;", 600)

        'Purge binary logs older than BinLog_Days
        MessageLog.Append("Purge log more than " & BinLog_Days.ToString & " day(s)" & vbCrLf)
        ' BinLog_Days is inserted as a plain integer, so 7 produces INTERVAL 7 DAY. If the purge
        ' fails, ExecSQL only prints the error and maintenance continues.
        ExecSQL("PURGE BINARY LOGS BEFORE DATE_SUB(NOW(), INTERVAL " & BinLog_Days.ToString & " DAY);", 600)

        ' Only base tables are listed, so views, which have no engine, are excluded. The ordering
        ' by name keeps the log alphabetical.
        myDataBase = New select_SQL("SELECT `TABLE_NAME` AS tablename, `ENGINE` AS tableengine, `TABLE_COLLATION` AS tablecollation FROM INFORMATION_SCHEMA.TABLES WHERE `TABLE_SCHEMA` = '" & Protect_Field(DbName) & "' AND `TABLE_TYPE` = 'BASE TABLE' ORDER BY `TABLE_NAME`")

        MessageLog.Append("DoOPtimize: " & DoOptimize.ToString & vbCrLf)
        MessageLog.Append("ConvertInnoDB: " & ConvertInnoDB.ToString & vbCrLf)
        MessageLog.Append("UpdateCollation: " & UpdateCollation.ToString & vbCrLf)
        MessageLog.Append("DbCollation: " & DbColl & vbCrLf)
        MessageLog.Append("DbCharset: " & DbCharset & vbCrLf)
        MessageLog.Append("----" & vbCrLf)

        'Process Tables
        For Each dbRow As DataRow In myDataBase.Data.Rows
            TableName = dbRow("tablename")
            TableEngine = dbRow("tableengine")
            TableCollation = dbRow("tablecollation")

            ' Tables without the f_ or web_ prefix are skipped entirely, even by ANALYZE.
            If TableName.StartsWith("f_") Or TableName.StartsWith("web_") Then

                MessageLog.Append(HourNow & ": Maintenance table: " & TableName & vbCrLf)
                ExecSQL(String.Format("ANALYZE TABLE {0}", TableName), 0)

                ' Non-InnoDB tables are optimized on every run, while InnoDB tables are optimized
                ' only on Sunday. For example, on a Wednesday an InnoDB f_user is skipped but a
                ' MyISAM table is optimized.
                If DoOptimize = True And (DayNum = 0 Or TableEngine <> "InnoDB") Then
                    MessageLog.Append(HourNow & ": Optimize table: " & TableName & vbCrLf)
                    ExecSQL(String.Format("OPTIMIZE TABLE {0}", TableName), 0)
                End If

                ' Conversion comes after OPTIMIZE, so on the same run a non-InnoDB table is first
                ' optimized under its old engine.
                If ConvertInnoDB = True And TableEngine <> "InnoDB" Then
                    MessageLog.Append(HourNow & ": Convert table to InnoDB: " & TableName & vbCrLf)
                    ExecSQL(String.Format("ALTER TABLE {0} ENGINE=InnoDB;", TableName), 0)
                End If

                ' The comparison ignores case. This changes only the default of the table, and
                ' existing columns keep their own collation until MigrateCharsetAndCollation runs.
                ' In the format string, {2} is the charset and {1} is the collation.
                If UpdateCollation = True And TableCollation.ToLower <> DbColl.ToLower Then
                    MessageLog.Append(HourNow & ": Convert table to collation " & DbColl & "(" & DbCharset & ") : " & TableName & vbCrLf)
                    ExecSQL(String.Format("ALTER TABLE {0} DEFAULT CHARSET = {2} COLLATE={1};", TableName, DbColl, DbCharset), 0)
                End If
            End If
        Next dbRow

        'Process Collation
        If UpdateCollation = True And DayNum = 0 Then
            MigrateCharsetAndCollation(DbName, DbColl, DbCharset)
        End If

        ' A failure in PrepareMedianWeb is logged and swallowed, so the event log below is still
        ' written.
        If DayNum = 0 Then
            Try
                'Explicit prepararion for median web
                PrepareMedianWeb(DbName)
            Catch ex As Exception
                MessageLog.Append("PrepareMedianWeb crash" & vbCrLf & ex.Message)
            End Try
        End If

        MessageLog.Append("----" & vbCrLf)
        ' MessageLog is not cleared here, so whatever text it already held is included in this
        ' entry.
        EventLogInfo(MessageLog.ToString, 18, 3)
    End Sub
    ''' <summary>
    ''' Asks information_schema to generate one ALTER statement for each column whose collation
    ''' differs from DbColl, then runs each statement with a two-hour timeout. With Trace set,
    ''' MessageLog is written to the event log, which suits a call made on its own.
    ''' </summary>
    Public Sub MigrateCharsetAndCollation(DbName As String, DbColl As String, DbCharset As String, Optional Trace As Boolean = False)
        Dim HourNow As String = Date.Now.ToString("s")

        MessageLog.Append("----" & vbCrLf)

        ' {0} is compared with LIKE, so % or _ in a database name act as wildcards. For a nullable
        ' varchar(20) x_desc with default '' in database med, the query produces: ALTER TABLE
        ' med.f_user CHANGE COLUMN `x_desc` `x_desc` varchar(20) NULL DEFAULT '' COLLATE followed
        ' by DbColl. Columns of type longtext are excluded.
        Dim migrate_str As String = String.Format("SELECT concat('ALTER TABLE ', t1.TABLE_SCHEMA, '.', t1.table_name, ' CHANGE COLUMN `', t1.column_name, '` `',t1.column_name, '` ', " &
            "t1.data_type, '(' , t1.CHARACTER_MAXIMUM_LENGTH, ')', IF(IS_NULLABLE = 'YES', ' NULL ', ' NOT NULL '), " &
            "IF(COLUMN_DEFAULT IS NOT NULL, CONCAT(' DEFAULT \'', COLUMN_DEFAULT, '\''), ''), ' COLLATE {2};') AS alter_query, " &
            "t1.table_name,  t1.column_name FROM information_schema.columns t1 " &
            "JOIN information_schema.tables t2 ON (t2.TABLE_SCHEMA = t1.TABLE_SCHEMA AND t2.TABLE_NAME = t1.TABLE_NAME) " &
            "WHERE  t1.TABLE_SCHEMA like '{0}' AND t1.COLLATION_NAME IS NOT NULL " &
            "AND t1.COLLATION_NAME NOT IN ('{2}') AND  t2.TABLE_TYPE = 'BASE TABLE'  AND t1.data_type <> 'longtext' ORDER BY t1.TABLE_NAME;", Protect_Field(DbName), DbCharset, Protect_Field(DbColl))

        Dim mySQL_Migrate As New select_SQL(migrate_str)
        ' An empty result is only logged, and the loop below then does nothing.
        If mySQL_Migrate.Data.Rows.Count = 0 Then
            MessageLog.Append("Nothing to migrate" & vbCrLf)
        End If

        'Process Rows
        For Each dbRow As DataRow In mySQL_Migrate.Data.Rows
            Try
                ' ExecSQL prints SQL errors and returns normally, so a rejected ALTER usually does
                ' not reach this Catch and is not logged as failed.
                ExecSQL(dbRow("alter_query"), 7200)
            Catch ex As Exception
                MessageLog.Append(HourNow & String.Format("{0}.{1}: failed", dbRow("table_name"), dbRow("column_name")) & vbCrLf)
            End Try
        Next dbRow

        If Trace Then
            MessageLog.Append("----" & vbCrLf)
            EventLogInfo(MessageLog.ToString, 18, 3)
        End If

    End Sub
    ''' <summary>
    ''' Adds the f_liste, f_item_w and f_histo columns that are missing. Existence is checked in
    ''' DbName, but the unqualified ALTER statements act on the database of the shared connection,
    ''' so both must name the same schema.
    ''' </summary>
    Public Sub PrepareMedianWeb(DbName As String)
        If Not CheckColumns("x_sequence", "f_liste", DbName) Then
            ExecSQL("ALTER TABLE f_liste ADD COLUMN x_sequence VARCHAR(25) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_interface", "f_liste", DbName) Then
            ExecSQL("ALTER TABLE f_liste ADD COLUMN x_interface VARCHAR(15) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_liste_orig", "f_liste", DbName) Then
            ExecSQL("ALTER TABLE f_liste ADD COLUMN x_liste_orig VARCHAR(60) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_num_face", "f_liste", DbName) Then
            ExecSQL("ALTER TABLE f_liste ADD COLUMN x_num_face INT(11) NULL DEFAULT 0;")
        End If

        If Not CheckColumns("x_createur", "f_liste", DbName) Then
            ExecSQL("ALTER TABLE f_liste ADD COLUMN x_createur VARCHAR(20) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_adr_carnet", "f_liste", DbName) Then
            ExecSQL("ALTER TABLE f_liste ADD COLUMN x_adr_carnet INT(11) NULL DEFAULT 0 ;")
        End If

        If Not CheckColumns("x_with_note", "f_liste", DbName) Then
            ' This ALTER gives no NULL clause, so MySQL makes the column nullable by default.
            ExecSQL("ALTER TABLE f_liste ADD COLUMN x_with_note TINYINT(1) DEFAULT '0';")
        End If

        If Not CheckColumns("x_cip", "f_item_w", DbName) Then
            ExecSQL("ALTER TABLE f_item_w ADD COLUMN x_cip VARCHAR(20) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_serial", "f_item_w", DbName) Then
            ExecSQL("ALTER TABLE f_item_w ADD COLUMN x_serial VARCHAR(20) NULL DEFAULT '';")
        End If

        If Not CheckColumns("x_capa", "f_item_w", DbName) Then
            ExecSQL("ALTER TABLE f_item_w ADD COLUMN x_capa INT(11) NULL DEFAULT 0;")
        End If

        If Not CheckColumns("xx_id_plateau", "f_histo", DbName) Then
            ExecSQL("ALTER TABLE f_histo ADD COLUMN xx_id_plateau VARCHAR(40) NULL DEFAULT '';")
        End If

        If Not CheckColumns("xx_no_pilulier", "f_histo", DbName) Then
            ExecSQL("ALTER TABLE f_histo ADD COLUMN xx_no_pilulier INT(11) NULL DEFAULT 0;")
        End If

        If Not CheckColumns("xx_id_peigne", "f_histo", DbName) Then
            ExecSQL("ALTER TABLE f_histo ADD COLUMN xx_id_peigne INT(11) NULL DEFAULT 0;")
        End If

    End Sub
    ''' <summary>
    ''' Closes the connection first if it is in any state other than Closed, so that Open starts
    ''' from a closed connection. If opening fails, End stops the whole process, so callers never
    ''' receive an exception from here.
    ''' </summary>
    Public Sub OuvreConnexion()
        Try
            If Connexion.State <> ConnectionState.Closed Then Connexion.Close()
            Connexion.Open()
        Catch ex As Exception
            Console.WriteLine("Impossible de se connecter à la base de données : " & vbCrLf & vbCrLf & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Runs a statement that returns no rows on the shared Command. Errors are printed together
    ''' with the SQL text and are not rethrown, the row count is discarded, and the Finally block
    ''' closes the connection after both success and failure. A Timeout of 0 means no time limit.
    ''' </summary>
    Public Sub ExecSQL(TexteRequête As String, Optional Timeout As Integer = 30)
        Try
            OuvreConnexion()
            Command.CommandText = TexteRequête
            Command.CommandTimeout = Timeout
            Dim NumLignes As Integer = Command.ExecuteNonQuery()

        Catch ex As Exception
            Console.WriteLine("Erreur SQL: " & ex.Message & " : " & TexteRequête)
        Finally
            Connexion.Close()
        End Try
    End Sub
    Public Function CheckTableExists(tableName As String, bdd As String) As Boolean
        ' LIMIT 1 means the query returns zero or one row. Only base tables count, so a view with
        ' this name returns False.
        Dim test As New select_SQL("SELECT 1 as nb FROM information_schema.TABLES WHERE TABLE_SCHEMA = '" & Protect_Field(bdd) & "' AND TABLE_TYPE Like 'BASE TABLE' AND TABLE_NAME = '" & Protect_Field(tableName) & "' LIMIT 1;")
        Return test.Data.Rows.Count = 1
    End Function

    Public Function CheckColumns(colonne As String, tableName As String, bdd As String) As Boolean
        ' There is no TABLE_TYPE filter here, so a column that belongs to a view with this name
        ' also returns True.
        Dim test As New select_SQL("SELECT 1 as nb FROM information_schema.columns WHERE COLUMN_NAME = '" & Protect_Field(colonne) & "' AND TABLE_NAME = '" & Protect_Field(tableName) & "' AND TABLE_SCHEMA = '" & Protect_Field(bdd) & "' LIMIT 1;")
        Return test.Data.Rows.Count = 1
    End Function
    ''' <summary>
    ''' Récupère la configuration
    ''' </summary>
    ''' <param name="Prop"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Config_SQL(Prop As String) As String
        ' Returns the x_val of the lowest x_pk for Prop under 'TOUS' and 'cfg', or "" when no row
        ' exists. The rethrow keeps only the message and drops the original exception.
        Dim myDataBase As select_SQL
        Dim ReponseSQL As String = ""

        Try
            'On récupère la configuration
            myDataBase = New select_SQL("SELECT f_config.x_pk, f_config.x_val FROM f_config WHERE f_config.x_prop = '" & Protect_Field(Prop) & "' AND f_config.x_poste = 'TOUS' AND f_config.x_cle = 'cfg' ORDER BY f_config.x_pk;")

            If myDataBase.Data.Rows.Count >= 1 Then
                ReponseSQL = myDataBase.Data.Rows(0)("x_val")
            End If
            ' Dispose is reached only when the query succeeds.
            myDataBase.Dispose()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ReponseSQL
    End Function


    ''' <summary>
    ''' Synchronizes one user. A row whose email matches is updated. Otherwise, rows with the same
    ''' display name and one of the listed profiles are deleted, and a new row is inserted if the
    ''' user is active. x_passwd gets the CryptPassword form of the PIN, and x_passwd_web gets its
    ''' BCrypt hash.
    ''' </summary>
    Public Sub Check_User(CurrentUser As UserClass)
        Dim sql_str As New StringBuilder
        Dim mySQL_User As select_SQL
        ' Each call generates a new random salt, so the same PIN hashes differently every time.
        ' This is why the update branch rewrites x_passwd_web only when it is empty or force_pin
        ' is "1".
        Dim salt As String = BCrypt.Net.BCrypt.GenerateSalt()
        Dim PassHash As String = BCrypt.Net.BCrypt.HashPassword(CurrentUser.code_pin, salt)

        ' The clause x_email <> '' stops an empty address from matching users that have no email.
        ' An empty adresse_mail therefore always leads to the delete and insert branch.
        mySQL_User = New select_SQL("SELECT x_pk, x_passwd_web FROM f_user WHERE x_email = '" & Protect_Field(CurrentUser.adresse_mail) & "' AND x_email <> '';")
        If mySQL_User.Data.Rows.Count > 0 Then

            'Update transaction
            sql_str.Append("UPDATE f_user SET ")
            ' Protect_Field truncates before escaping, so the stored name is at most 20 characters
            ' even when escaping adds backslashes to the SQL text.
            sql_str.Append(" x_user='" & Protect_Field(CurrentUser.prenom & " " & CurrentUser.nom, 20) & "', ")
            sql_str.Append(" x_profil='ECO-DEX', ")
            sql_str.Append(String.Format(" x_desc='{0}', ", Protect_Field(CurrentUser.titre, 20)))
            sql_str.Append(" x_service='SOLDETRA', ")
            sql_str.Append(String.Format(" x_login='{0}', ", Protect_Field(CurrentUser.login)))
            sql_str.Append(String.Format(" x_email='{0}', ", Protect_Field(CurrentUser.adresse_mail)))
            sql_str.Append(String.Format(" x_lang='{0}', ", Protect_Field(CurrentUser.langue, 10)))
            sql_str.Append(" x_maintenance=1, ")

            ' Only the string "1" counts as active. Any other value, such as "0" or "", disables
            ' the user, sets retry to 0 and overwrites both password columns with '----'.
            If CurrentUser.actif = "1" Then
                sql_str.Append(" x_passwd='" & CryptPassword(CurrentUser.code_pin) & "', ")
                sql_str.Append(" x_is_enabled=1,")
                sql_str.Append(" x_retry=5, ")
                If String.IsNullOrEmpty(mySQL_User.Data.Rows(0)("x_passwd_web")) Or CurrentUser.force_pin = "1" Then
                    sql_str.Append(String.Format(" x_passwd_web='{0}',", PassHash))
                End If
            Else
                sql_str.Append(" x_passwd='----', ")
                sql_str.Append(" x_is_enabled=0,")
                sql_str.Append(" x_retry=0, ")
                sql_str.Append(" x_passwd_web='----',")
            End If
            ' Every fragment before this one ends with a comma, so this assignment without a
            ' trailing comma must stay last in the SET list.
            sql_str.Append("x_is_temporary=0")
            sql_str.Append(String.Format(" WHERE x_pk={0};", mySQL_User.Data.Rows(0)("x_pk")))
            ExecSQL(sql_str.ToString, 30)
            ' Exit Sub ensures the delete and insert below never run once a matching row has been
            ' updated.
            Exit Sub

        Else

            Try
                'Remove eco profil user (active info from airweb)
                ExecSQL(String.Format("DELETE FROM f_user WHERE x_user = '{0}' AND x_profil IN ('ADMIN', 'ECO-DEX', 'TECH');", Protect_Field(CurrentUser.prenom & " " & CurrentUser.nom, 20)), 30)
            Catch ex As Exception
            End Try

            ' An inactive user without a matching email ends up with the delete only, and no new
            ' row is inserted.
            If CurrentUser.actif = "1" Then

                ' The VALUES list below must supply 19 values in exactly this column order, from
                ' x_user through x_is_temporary.
                sql_str.Append("INSERT INTO f_user (x_user, x_passwd, x_profil, x_desc, x_service, x_tcreat, x_tlogin, x_astup, x_login, x_badge, x_inventaire, x_email, x_import_flag, x_maintenance, x_lang, x_retry, x_passwd_web, x_is_enabled, x_is_temporary) ")

                sql_str.Append(" VALUES (")
                sql_str.Append(String.Format(" '{0}',", Protect_Field(CurrentUser.prenom & " " & CurrentUser.nom, 20)))
                sql_str.Append(String.Format(" '{0}',", CryptPassword(CurrentUser.code_pin)))
                sql_str.Append(" 'ECO-DEX',")
                sql_str.Append(String.Format(" '{0}',", Protect_Field(CurrentUser.titre, 20)))
                sql_str.Append(" 'SOLDETRA',") 'Web
                sql_str.Append(" now(),") 'generic
                ' This zero datetime is read back as DateTime.MinValue because of
                ' ConvertZeroDateTime in InitBDD.
                sql_str.Append(" '0000-00-00 00:00:00',") 'generic
                sql_str.Append(" 1,") 'flag airweb
                sql_str.Append(String.Format(" '{0}',", Protect_Field(CurrentUser.login, 30)))
                sql_str.Append(" '',") 'Badge
                sql_str.Append(" 1,")
                sql_str.Append(String.Format(" '{0}',", Protect_Field(CurrentUser.adresse_mail, 320)))
                sql_str.Append(" 0,")
                sql_str.Append(" 1,")
                sql_str.Append(String.Format(" '{0}',", Protect_Field(CurrentUser.langue, 10)))
                sql_str.Append(" 5,")
                sql_str.Append(String.Format(" '{0}',", PassHash))
                sql_str.Append(" 1,")
                sql_str.Append(" 0")
                sql_str.Append(");")
                ExecSQL(sql_str.ToString, 30)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Returns "" for null or empty input. Otherwise it truncates to Cut characters when Cut is
    ''' greater than 0, then escapes with MySqlHelper.EscapeString, so the result belongs inside a
    ''' single-quoted SQL literal. For example, "O'Brien" with Cut 3 becomes O'B, then O\'B.
    ''' </summary>
    Public Function Protect_Field(value As String, Optional Cut As Integer = 0) As String
        Try

            If String.IsNullOrEmpty(value) Then
                value = ""
            Else
                If Cut > 0 And Len(value) > Cut Then
                    value = value.Substring(0, Cut)
                End If

                value = MySqlHelper.EscapeString(value)
            End If

        Catch ex As NullReferenceException
            value = ""
        End Try

        Return value
    End Function


    ''' <summary>
    ''' Trims and lowercases the input, then shifts each character code. The first character is
    ''' shifted by +5 and becomes the key. Later characters at odd positions gain Cle Mod 7 and
    ''' those at even positions lose it, because Mod binds tighter than + and -. For example, "abc"
    ''' gives 102, then 98-4=94, then 99+4=103, which is "f^g".
    ''' </summary>
    Public Function CryptPassword(ClearPassword As String) As String
        Dim I As Integer, CashCode As Integer = 0, Cle As Integer = 0, Crypted As String = ""
        Dim Result As String
        ClearPassword = LCase(Trim(ClearPassword))
        ' Blank or whitespace-only input returns "", and any letter case gives the same output
        ' because of the lowercasing.
        If String.IsNullOrEmpty(ClearPassword) Then
            Result = ""
        Else
            For I = 1 To Len(ClearPassword)
                CashCode = Asc(Mid(ClearPassword, I, 1))
                If I = 1 Then
                    CashCode = CashCode + 5
                    Cle = CashCode
                ElseIf I Mod 2 <> 0 Then
                    CashCode = CashCode + Cle Mod 7
                Else
                    CashCode = CashCode - Cle Mod 7
                End If
                Crypted = Crypted & Chr(CashCode)
            Next I
            Result = Crypted
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Runs its query inside the constructor and exposes the rows in Data. If Fill throws, the
    ''' exception reaches the caller and the connection remains open until the next OuvreConnexion
    ''' closes it.
    ''' </summary>
    Public Class select_SQL
        Implements IDisposable
        Public Data As New DataTable
        Public Sub New(TexteRequête As String, Optional TimeOut As Integer = 30)
            Dim myCommand As New MySqlCommand
            Dim myAdapter As New MySqlDataAdapter

            myCommand.Connection = Connexion
            myCommand.CommandTimeout = TimeOut
            myCommand.CommandText = TexteRequête

            ' The connection is opened only after the command is fully configured, and it is
            ' closed right after Fill, so Data stays usable while disconnected.
            OuvreConnexion()
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(Data)
            Connexion.Close()

        End Sub
        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    Data.Dispose()
                End If
            End If
            ' Setting the flag after the first call turns every later Dispose into a no-op.
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Module
