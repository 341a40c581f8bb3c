Imports MySql.Data.Types
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Security.AccessControl

''' <summary>
''' Holds the MySQL access layer and schema upkeep for the program. InitBDD validates the configured
''' credentials, builds the shared connection string and binds Command to Connexion. Within this
''' module every query then goes through select_SQL, which reads rows into a DataTable, or ExecSQL,
''' which runs a non-query; both reopen Connexion through OuvreConnexion and close it after the
''' statement. CheckBDD and PrepareMedianWeb bring the schema up to date by probing f_config or
''' information_schema before each INSERT or ALTER, so repeated runs only add what is absent.
''' DatabaseMaintenance and MigrateCharsetAndCollation do log, table and collation upkeep and record
''' each step in MessageLog for EventLogInfo. Check_User writes one incoming user into f_user, using
''' Protect_Field for escaping, CryptPassword for x_passwd and BCrypt for x_passwd_web.
''' </summary>
Public Module modBDD

    ''' <summary>
    ''' Rejects the root login, a password equal to the login, and passwords shorter than 12
    ''' characters, all compared after Trim. It then builds MySQLStrBuild and does one open/close
    ''' round trip, so a bad host or bad credentials surface here instead of on the first query.
    ''' </summary>
    Public Sub InitBDD()
        Try
            'verif
            If Trim(Paramètre.Login_BDD) = "root" Then
                Throw New Exception("root user cannot be use, change it (eg: mailcueillette)")
            End If

            If Trim(Paramètre.Login_BDD) = Trim(Paramètre.MotDePasse_BDD) Then
                Throw New Exception("username and password cannot be the same")
            End If

            If Trim(Paramètre.MotDePasse_BDD).Length < 12 Then
                Throw New Exception("password length must be greather or equal to 12")
            End If
            ' ConvertZeroDateTime makes zero dates, such as the '0000-00-00 00:00:00' that
            ' Check_User writes, come back as DateTime.MinValue instead of throwing.
            ' AllowUserVariables lets @variables appear in SQL text without being taken as
            ' parameters. PersistSecurityInfo False drops the password from ConnectionString once
            ' the connection is open. SSL is preferred but not required.
            MySQLStrBuild = New MySqlConnectionStringBuilder With {
                .Server = Paramètre.Adresse_IP_BDD,
                .Port = Paramètre.Port_BDD,
                .Database = Paramètre.Nom_BDD,
                .UserID = Paramètre.Login_BDD,
                .Password = Paramètre.MotDePasse_BDD,
                .CharacterSet = "utf8",
                .ConvertZeroDateTime = True,
                .AllowUserVariables = True,
                .PersistSecurityInfo = False,
                .SslMode = MySqlSslMode.Preferred,
                .AllowPublicKeyRetrieval = False
            }

            Connexion.ConnectionString = MySQLStrBuild.ToString
            Connexion.Open()
            ' Command is bound to the shared connection only here; ExecSQL later reuses it and
            ' only changes its text and timeout, so InitBDD must run before any ExecSQL call.
            Command.Connection = Connexion
            ' Closing right away leaves the connection ready for the open-per-statement pattern of
            ' OuvreConnexion.
            Connexion.Close()
        Catch ex As Exception
            Console.WriteLine("Impossible to connect to the database: " & vbCrLf & vbCrLf & ex.Message)
            ' The message goes to the console and is rethrown with a French prefix, with the
            ' original exception kept as InnerException.
            Throw New Exception("Impossible de se connecter à la base de données: " & vbCrLf & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each f_config block selects the row by x_poste 'TOUS', x_cle 'cfg' and x_prop, and inserts
    ''' it with its defaults when the row is absent. For the six monitoring keys, an existing row
    ''' whose x_id reads as empty instead gets a fixed x_id and x_lib_tree. The monitoring INSERTs
    ''' omit x_id, so it is a later run's ElseIf branch that assigns it if the column comes back
    ''' empty.
    ''' </summary>
    Public Sub CheckBDD()
        Dim RSQL As modBDD.select_SQL

        RSQL = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring';")
        If RSQL.Data.Rows.Count = 0 Then
            ' The doubled backslash is a MySQL escape inside the literal, so x_lib_tree stores
            ' 'Monitoring\URL du service' with a single backslash as the tree separator.
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('TOUS','cfg','k_eco_monitoring','C','','Monitoring\\URL du service','reg','K', 900);")
        ElseIf String.IsNullOrEmpty(RSQL.Data.Rows(0)("x_id")) Then
            ExecSQL("UPDATE f_config SET x_id='_MONI00001', x_lib_tree='Monitoring\\URL du service' WHERE x_pk=" & RSQL.Data.Rows(0)("x_pk") & ";")
        End If

        RSQL = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_token';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('TOUS','cfg','k_eco_monitoring_token','C','','Monitoring\\Token du site','reg','K', 901);")
        ElseIf String.IsNullOrEmpty(RSQL.Data.Rows(0)("x_id")) Then
            ExecSQL("UPDATE f_config SET x_id='_MONI00002', x_lib_tree='Monitoring\\Token du site' WHERE x_pk=" & RSQL.Data.Rows(0)("x_pk") & ";")
        End If

        RSQL = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxy';")
        If RSQL.Data.Rows.Count = 0 Then
            ' This key is numeric, with type 'N', value '0' and field type 'num'; the other
            ' monitoring keys are character type 'C' with an empty value.
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('TOUS','cfg','k_eco_monitoring_proxy','N','0','Monitoring\\Activation proxy','num','K', 910);")
        ElseIf String.IsNullOrEmpty(RSQL.Data.Rows(0)("x_id")) Then
            ExecSQL("UPDATE f_config SET x_id='_MONI00003', x_lib_tree='Monitoring\\Activation proxy' WHERE x_pk=" & RSQL.Data.Rows(0)("x_pk") & ";")
        End If

        RSQL = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxyuser';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('TOUS','cfg','k_eco_monitoring_proxyuser','C','','Monitoring\\Utilisateur du proxy','reg','K', 911);")
        ElseIf String.IsNullOrEmpty(RSQL.Data.Rows(0)("x_id")) Then
            ExecSQL("UPDATE f_config SET x_id='_MONI00004', x_lib_tree='Monitoring\\Utilisateur du proxy' WHERE x_pk=" & RSQL.Data.Rows(0)("x_pk") & ";")
        End If

        RSQL = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxypass';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('TOUS','cfg','k_eco_monitoring_proxypass','C','','Monitoring\\mot de passe du proxy','reg','K', 912);")
        ElseIf String.IsNullOrEmpty(RSQL.Data.Rows(0)("x_id")) Then
            ExecSQL("UPDATE f_config SET x_id='_MONI00005', x_lib_tree='Monitoring\\mot de passe du proxy' WHERE x_pk=" & RSQL.Data.Rows(0)("x_pk") & ";")
        End If

        RSQL = New select_SQL("SELECT x_pk, x_id FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_proxydomain';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('TOUS','cfg','k_eco_monitoring_proxydomain','C','','Monitoring\\Domaine utilisateur du proxy','reg','K', 913);")
        ElseIf String.IsNullOrEmpty(RSQL.Data.Rows(0)("x_id")) Then
            ExecSQL("UPDATE f_config SET x_id='_MONI00006', x_lib_tree='Monitoring\\Domaine utilisateur du proxy' WHERE x_pk=" & RSQL.Data.Rows(0)("x_pk") & ";")
        End If

        ' Purge keys set their x_id in the INSERT itself and have no repair branch, so an existing
        ' row is left untouched whatever its x_id or value.
        RSQL = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_gpao_nb_j';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('_PURG00001','TOUS','cfg','k_purge_gpao_nb_j','N','30','Purge\\NB jours a garder gpao','num','K', 920);")
        End If

        RSQL = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_log_autom_nb_j';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('_PURG00002','TOUS','cfg','k_purge_log_autom_nb_j','N','30','Purge\\NB jours a garder log autom','num','K', 920);")
        End If

        RSQL = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_liste_item_nb_j';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('_PURG00003','TOUS','cfg','k_purge_liste_item_nb_j','N','365','Purge\\NB jours a garder liste item valide','num','K', 930);")
        End If

        RSQL = New select_SQL("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_purge_inventory_nb_j';")
        If RSQL.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_id, x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) " _
                & "VALUES ('_PURG00004','TOUS','cfg','k_purge_inventory_nb_j','N','5','Purge\\NB jours a garder pour les inventaires','num','K', 931);")
        End If

        ' A missing f_user column is added with its default, and MySQL fills all existing rows
        ' with that default. The checks are independent, so a failing ALTER only leaves a line in
        ' MessageLog, because ExecSQL swallows errors, and the next check still runs.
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
            ExecSQL("ALTER TABLE f_user ADD COLUMN x_is_temporary TINYINT(1) NOT NULL DEFAULT 1;")
        End If

        ' BDd version 184
        If Not CheckColumns("x_code", "f_poste", Paramètre.Nom_BDD) Then
            ' The column is nullable with no default because the UNIQUE key added next accepts
            ' many NULLs in MySQL but would reject a second identical non-NULL default.
            ExecSQL("ALTER TABLE f_poste ADD COLUMN x_code VARCHAR(64) NULL DEFAULT NULL;")
            ' If the ADD COLUMN above failed, this still runs and its own error is just logged; on
            ' the next call CheckColumns again finds x_code missing and retries both.
            ExecSQL("ALTER TABLE f_poste ADD CONSTRAINT f_poste_code_unique UNIQUE KEY (x_code)")
        End If

        ' BDd version 189&195
        If CheckTableExists("f_log_echange_automate", Paramètre.Nom_BDD) Then
            If Not CheckColumns("x_poste", "f_log_echange_automate", Paramètre.Nom_BDD) Then
                ' Vérif le premier AUST dans la table et pof c'est lui le gagnant
                Dim RSQLMag As New modBDD.select_SQL("SELECT x_type_mag FROM f_mag WHERE x_eco_type = 'C' AND x_mag ='ST1';")
                If RSQLMag.Data.Rows.Count > 0 Then
                    ' The new x_poste default is x_type_mag from the f_mag row with x_eco_type 'C'
                    ' and x_mag 'ST1', or the literal 'ACCED_ST1' when no such row exists. MySQL
                    ' writes that default into every existing log row. Timeout 0 lifts the command
                    ' timeout for this potentially long ALTER.
                    ExecSQL("ALTER TABLE f_log_echange_automate ADD COLUMN x_poste VARCHAR(20) NULL DEFAULT '" & RSQLMag.Data.Rows(0)("x_type_mag") & "';", 0)
                Else
                    ExecSQL("ALTER TABLE f_log_echange_automate ADD COLUMN x_poste VARCHAR(20) NULL DEFAULT 'ACCED_ST1';", 0)
                End If
                ' The index is created only in the same branch as the column, so it is added once,
                ' together with x_poste.
                ExecSQL("ALTER TABLE `f_log_echange_automate` ADD INDEX `x_poste_idx` (`x_poste`);", 0)
            End If
        End If

        ' Dans la table des Postes on y insert tout nouvel AUST qu'une maj arrive (pour eviter le déclanchement d'un messagebox )
        ExecSQL("INSERT INTO f_poste (x_poste) SELECT DISTINCT mag.x_type_mag FROM f_mag mag LEFT JOIN f_poste pos ON (pos.x_poste = mag.x_type_mag) WHERE mag.x_eco_type IN ('A', 'C', 'L', 'E') AND pos.x_pk IS NULL;")
    End Sub

    ''' <summary>
    ''' Flushes and then purges binary logs older than BinLog_Days. It then walks the base tables of
    ''' DbName and applies ANALYZE, plus OPTIMIZE, InnoDB conversion or a default-collation change
    ''' as the flags allow. Weekly work (column collation and PrepareMedianWeb) is gated on
    ''' DayOfWeek, and the accumulated MessageLog is sent to the event log at the end.
    ''' </summary>
    Public Sub DatabaseMaintenance(ByVal BinLog_Days As Integer, ByVal DbName As String, Optional ByVal UpdateCollation As Boolean = False, Optional ByVal DbColl As String = "utf8mb4_0900_ai_ci", Optional ByVal DbCharset As String = "utf8mb4", Optional ByVal ConvertInnoDB As Boolean = False, Optional ByVal DoOptimize As Boolean = False)
        Dim RSQL As modBDD.select_SQL
        Dim TableName, TableEngine, TableCollation As String
        ' Taken once in the sortable "s" format, so every log line of one run carries the same
        ' timestamp rather than the time of its own step.
        Dim TimeNow As String = DateTime.Now.ToString("s")
        ' The DayOfWeek enum casts to 0 for Sunday through 6 for Saturday; the weekly branches
        ' below test for 0.
        Dim DayOfWeek As Integer = CInt(DateTime.Now.DayOfWeek)

        ' Flush bin logs
        MessageLog.Append("Flush logs" & vbCrLf)
        ' Timeout is 600 seconds for the flush and for the purge below.
        ExecSQL("FLUSH LOGS;", 600)

        ' Purge logs
        MessageLog.Append("Purge log more than " & BinLog_Days.ToString & " day(s)" & vbCrLf)
        ' BinLog_Days is interpolated as an integer; for example, 7 yields INTERVAL 7 DAY, which
        ' removes binary logs older than one week from now.
        ExecSQL("PURGE BINARY LOGS BEFORE DATE_SUB(NOW(), INTERVAL " & BinLog_Days.ToString & " DAY);", 600)

        ' Select All tables prepared
        RSQL = New modBDD.select_SQL("SELECT `TABLE_NAME` AS tablename, `ENGINE` AS tableengine, `TABLE_COLLATION` AS tablecollation FROM INFORMATION_SCHEMA.TABLES WHERE `TABLE_SCHEMA` = '" & Protect_Field(DbName) & "' AND `TABLE_TYPE` = 'BASE TABLE' ORDER BY `TABLE_NAME`")

        ' perfom maintenance on selected tables every day
        MessageLog.Append($"DoOPtimize: {DoOptimize}" & vbCrLf)
        MessageLog.Append($"ConvertInnoDB: {ConvertInnoDB}" & vbCrLf)
        MessageLog.Append($"UpdateCollation: {UpdateCollation}" & vbCrLf)
        MessageLog.Append($"DbCollation: {DbColl}" & vbCrLf)
        MessageLog.Append($"DbCharset: {DbCharset}" & vbCrLf)
        MessageLog.Append("----" & vbCrLf)

        ' Every base table of the schema is listed, but only names starting with f_ or web_ are
        ' touched; any other table is skipped.
        For Each R As DataRow In RSQL.Data.Rows
            TableName = R!tablename
            TableEngine = R!tableengine
            TableCollation = R!tablecollation
            If TableName.StartsWith("f_") Or TableName.StartsWith("web_") Then
                MessageLog.Append($"{TimeNow}: Maintenance table: {TableName}" & vbCrLf)
                ExecSQL($"ANALYZE TABLE {TableName}", 0)
                ' With DoOptimize, non-InnoDB tables are optimized on every run, while InnoDB
                ' tables are optimized only when DayOfWeek is 0. For example, on a Wednesday a
                ' MyISAM table gets OPTIMIZE and an InnoDB table does not.
                If DoOptimize And (DayOfWeek = 0 Or TableEngine <> "InnoDB") Then
                    MessageLog.Append($"{TimeNow}: Optimize table: {TableName}" & vbCrLf)
                    ExecSQL($"OPTIMIZE TABLE {TableName}", 0)
                End If
                ' Once converted, the table reports InnoDB on later runs, so this branch does not
                ' fire for it again.
                If ConvertInnoDB And TableEngine <> "InnoDB" Then
                    MessageLog.Append($"{TimeNow}: Convert table to InnoDB: {TableName}" & vbCrLf)
                    ExecSQL($"ALTER TABLE {TableName} ENGINE=InnoDB;", 0)
                End If
                ' The comparison ignores case, so 'UTF8MB4_0900_AI_CI' counts as equal to the
                ' default DbColl. Only the table default changes here; existing columns keep their
                ' collation until MigrateCharsetAndCollation runs.
                If UpdateCollation And (TableCollation.ToLower <> DbColl.ToLower) Then
                    MessageLog.Append($"{TimeNow}: Convert table to collation {DbColl}({DbCharset}) : {TableName}" & vbCrLf)
                    ExecSQL($"ALTER TABLE {TableName} DEFAULT CHARSET = {DbCharset} COLLATE={DbColl};", 0)
                End If
            End If
        Next

        ' Migrate differents columns collation types on sunday
        If UpdateCollation And DayOfWeek = 0 Then
            ' Column rewrites run only on the weekly pass and only when UpdateCollation is set.
            MigrateCharsetAndCollation(DbName, DbColl, DbCharset)
        End If

        ' Median Web maintenance
        If DayOfWeek = 0 Then
            Try
                ' A failure here is caught and logged, so the event log entry below is still
                ' written.
                PrepareMedianWeb(DbName)
            Catch ex As Exception
                MessageLog.Append("PrepareMedianWeb crash" & vbCrLf & ex.Message)
            End Try
        End If

        MessageLog.Append("----" & vbCrLf)
        ' The whole MessageLog text is written as a single DbMaintenance event.
        EventLogInfo(MessageLog.ToString(), Event_Id.DbMaintenance, Category_Id.System)
    End Sub

    ''' <summary>
    ''' Has the server generate one ALTER TABLE ... CHANGE COLUMN statement per column whose
    ''' collation is not DbColl, then runs the statements one by one. Trace chooses whether the log
    ''' is sent to the event log here or left to the caller, which is what DatabaseMaintenance
    ''' relies on when it passes no Trace.
    ''' </summary>
    Public Sub MigrateCharsetAndCollation(ByVal DbName As String, ByVal DbColl As String, ByVal DbCharset As String, Optional ByVal Trace As Boolean = False)
        Dim RSQL As select_SQL
        Dim req As String
        Dim TimeNow As String = DateTime.Now.ToString("s")

        MessageLog.Append("----" & vbCrLf)

        ' Only columns with a collation (character types) in base tables qualify, and longtext is
        ' excluded. For example, a nullable varchar(60) column c of table t with no default yields
        ' "ALTER TABLE db.t CHANGE COLUMN `c` `c` varchar(60) NULL  COLLATE <DbColl>;". The \'
        ' sequences are MySQL escapes that VB passes through unchanged, so a default value ends up
        ' quoted.
        req = String.Format("SELECT concat('ALTER TABLE ', t1.TABLE_SCHEMA, '.', t1.table_name, ' CHANGE COLUMN `', t1.column_name, '` `',t1.column_name, '` ', t1.data_type, '(' , t1.CHARACTER_MAXIMUM_LENGTH, ')', IF(IS_NULLABLE = 'YES', ' NULL ', ' NOT NULL '), IF(COLUMN_DEFAULT IS NOT NULL, CONCAT(' DEFAULT \'', COLUMN_DEFAULT, '\''), ''), ' COLLATE {2};') AS alter_query, t1.table_name,  t1.column_name" _
             & " FROM information_schema.columns t1" _
             & " JOIN information_schema.tables t2 ON (t2.TABLE_SCHEMA = t1.TABLE_SCHEMA AND t2.TABLE_NAME = t1.TABLE_NAME)" _
             & " WHERE  t1.TABLE_SCHEMA like '{0}' AND t1.COLLATION_NAME IS NOT NULL AND t1.COLLATION_NAME NOT IN ('{2}')" _
             & " AND  t2.TABLE_TYPE = 'BASE TABLE' " _
             & " AND t1.data_type <> 'longtext' ORDER BY t1.TABLE_NAME;", Protect_Field(DbName), DbCharset, Protect_Field(DbColl))

        RSQL = New select_SQL(req)

        ' An empty result only adds a log line; the loop below then simply does nothing.
        If RSQL.Data.Rows.Count = 0 Then
            MessageLog.Append("Nothing to migrate" & vbCrLf)
        End If

        For Each R As DataRow In RSQL.Data.Rows
            Try
                ' Each generated statement may take up to 7200 seconds; ExecSQL records SQL errors
                ' in MessageLog itself and returns, so the remaining columns are still processed.
                ExecSQL(R!alter_query, 7200)
            Catch ex As Exception
                MessageLog.Append(TimeNow & String.Format("{0}.{1}: failed", R!table_name, R!column_name) & vbCrLf)
            End Try
        Next

        If Trace Then
            MessageLog.Append("----" & vbCrLf)
            EventLogInfo(MessageLog.ToString(), Event_Id.DbMaintenance, Category_Id.System)
        End If
    End Sub

    ''' <summary>
    ''' Adds any missing columns to f_liste, f_item_w and f_histo, checking against the DbName
    ''' passed in rather than Paramètre.Nom_BDD. Each check is independent, so a partly upgraded
    ''' schema is completed on the next weekly run.
    ''' </summary>
    Public Sub PrepareMedianWeb(ByVal DbName As String)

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

        ' Champs supplémentaires pour la version 184 mais pas encore préparé le mod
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
    ''' Closes the connection first when it is in any state other than Closed, so Open is never
    ''' called on an already open connection. On failure it writes the accumulated MessageLog to the
    ''' event log as an error and calls Quit instead of rethrowing.
    ''' </summary>
    Public Sub OuvreConnexion()
        Try
            If Connexion.State <> ConnectionState.Closed Then
                Connexion.Close()
            End If
            Connexion.Open()
        Catch ex As Exception
            MessageLog.Append("Impossible de se connecter à la base de données : " & vbCrLf & vbCrLf & ex.Message & vbCrLf)
            EventLogErr(MessageLog.ToString(), Event_Id.Database, Category_Id.Database)
            Quit()
        End Try
    End Sub

    ''' <summary>
    ''' Runs one non-query on the shared Command with Timeout in seconds; 0 means no limit in
    ''' MySql.Data. Any error is appended to MessageLog with the statement text and not rethrown, so
    ''' callers such as CheckBDD carry on with their next statement. Finally closes the connection
    ''' on both paths.
    ''' </summary>
    Public Sub ExecSQL(ByVal TexteRequête As String, Optional ByVal Timeout As Integer = 30)
        Try
            OuvreConnexion()
            Command.CommandText = TexteRequête
            Command.CommandTimeout = Timeout
            Command.ExecuteNonQuery()
        Catch ex As Exception
            MessageLog.Append("Erreur SQL: " & ex.Message & " : " & TexteRequête & vbCrLf)
        Finally
            Connexion.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Check if table exists
    ''' </summary>
    Public Function CheckTableExists(ByVal tableName As String, ByVal bdd As String) As Boolean
        ' Restricting to BASE TABLE makes a view with the same name count as absent. LIMIT 1 makes
        ' the row count 0 or 1, so comparing it to 1 gives the answer.
        Dim req As String = "SELECT 1 as nb FROM information_schema.TABLES WHERE TABLE_SCHEMA = '" & Protect_Field(bdd) & "' AND TABLE_TYPE Like 'BASE TABLE' AND TABLE_NAME = '" & Protect_Field(tableName) & "' LIMIT 1;"
        Dim rsql As New select_SQL(req)

        Return rsql.Data.Rows.Count = 1

    End Function

    ''' <summary>
    ''' Same one-row probe against information_schema.columns; the table type is not filtered here,
    ''' so a column of a view with that name also counts as existing.
    ''' </summary>
    Public Function CheckColumns(ByVal colonne As String, ByVal tableName As String, ByVal bdd As String) As Boolean
        Dim RSQL As modBDD.select_SQL

        ' Ouvre la connexion
        RSQL = New select_SQL("SELECT 1 as nb FROM information_schema.columns WHERE COLUMN_NAME = '" & Protect_Field(colonne) & "' AND TABLE_NAME = '" & Protect_Field(tableName) & "' AND TABLE_SCHEMA = '" & Protect_Field(bdd) & "' LIMIT 1;")

        Return RSQL.Data.Rows.Count = 1

    End Function

    '''<summary>Lecture d'une propriété dans la table de config</summary>
    Public Function Config_SQL(ByVal Prop As String) As String
        Dim RSQL As select_SQL
        Dim resu As String = ""
        Try
            ' Reads x_val from the lowest-x_pk global row ('TOUS', 'cfg') for Prop, so duplicate
            ' rows resolve the same way every time. The function returns an empty string when
            ' there is no row.
            RSQL = New select_SQL("SELECT f_config.x_pk, f_config.x_val FROM f_config WHERE f_config.x_prop = '" & Protect_Field(Prop) & "' AND f_config.x_poste = 'TOUS' AND f_config.x_cle = 'cfg' ORDER BY f_config.x_pk;")
            If RSQL.Data.Rows.Count >= 1 Then
                resu = RSQL.Data.Rows(0)!x_val
            End If
            RSQL.Dispose()
        Catch ex As Exception
            ' Rethrows as a plain Exception carrying only the message text.
            Throw New Exception(ex.Message)
        End Try
        Return resu
    End Function

    ''' <summary>
    ''' Matches the user by non-empty x_email. An existing row is updated, and re-enabled, PIN-reset
    ''' or disabled and scrubbed depending on actif and force_pin. Otherwise, when actif is "1" and
    ''' no row has the same x_user, a new row is inserted. An unknown inactive user writes nothing.
    ''' </summary>
    Public Sub Check_User(ByVal CurrentUser As UserClass)
        Dim RSQL As modBDD.select_SQL
        Dim SQLStr As New StringBuilder
        Dim PrénomNom As String
        Dim salt As String
        Dim mainhash As String

        ' x_user is "prenom nom" cut to 20 characters before escaping, so a 25-character full name
        ' keeps its first 20; escaping can still lengthen the result.
        PrénomNom = Protect_Field(CurrentUser.prenom & " " & CurrentUser.nom, 20)

        ' A fresh salt is generated on each call, so mainhash differs between runs even for the
        ' same PIN; only the reactivation, force_pin and insert branches store it.
        salt = BCrypt.Net.BCrypt.GenerateSalt()
        mainhash = BCrypt.Net.BCrypt.HashPassword(CurrentUser.code_pin, salt)

        ' Vérif si l'utilisateur existe déja
        RSQL = New modBDD.select_SQL("SELECT x_pk, x_is_enabled, x_passwd, x_passwd_web FROM f_user WHERE x_email = '" & Protect_Field(CurrentUser.adresse_mail, 0) & "' AND x_email <> '';")

        ' Rows with an empty x_email are excluded from the lookup; when several rows share the
        ' address, only the first one returned is read and updated.
        If RSQL.Data.Rows.Count > 0 Then
            ' UPDATE
            SQLStr.Append("UPDATE f_user SET ")
            SQLStr.Append($" x_desc='{Protect_Field(CurrentUser.titre, 20)}', ")
            SQLStr.Append($" x_service='SOLDETRA', ")
            SQLStr.Append($" x_lang='{Protect_Field(CurrentUser.langue, 10)}', ")
            If CurrentUser.actif = "1" Then
                ' A stored x_is_enabled of 0 marks a previously disabled account, while a NULL
                ' value is treated as not disabled and falls through to the force_pin test.
                Dim wasDisabled = RSQL.Data.Rows(0)!x_is_enabled
                If Not IsDBNull(wasDisabled) AndAlso CInt(wasDisabled) = 0 Then
                    ' An account that was disabled is being re-enabled
                    ' Set the password to the PIN code
                    MessageLog.Append("  réactivé, mot de passe temporaire" & vbCrLf)
                    SQLStr.Append(" x_passwd='" & Protect_Field(CryptPassword(CurrentUser.code_pin)) & "', ")
                    SQLStr.Append($" x_passwd_web='{mainhash}',")
                    ' A reactivated account gets x_is_temporary=1 and x_retry=5, besides both
                    ' hashes rebuilt from the PIN.
                    SQLStr.Append(" x_is_temporary=1, x_retry=5, ")
                ElseIf CurrentUser.force_pin = "1" AndAlso Not PinMatches(CurrentUser.code_pin, RSQL.Data.Rows(0)) Then
                    ' The Soltavel office explicitly requested a PIN reset AND it differs from what we currently know
                    MessageLog.Append("  force_pin : PIN et mot de passe web réinitialisés" & vbCrLf)
                    ' Both hashes are rewritten only when PinMatches reports that the stored
                    ' values do not match the incoming PIN, so a repeated force_pin with an
                    ' unchanged PIN writes no new hash.
                    SQLStr.Append(" x_passwd='" & Protect_Field(CryptPassword(CurrentUser.code_pin)) & "', ")
                    SQLStr.Append($" x_passwd_web='{mainhash}',")
                End If
                ' Every fragment before this one ends with a comma, so the SET list stays valid
                ' whichever branch ran; the plain case yields "SET x_desc=..., x_service=...,
                ' x_lang=..., x_is_enabled=1".
                SQLStr.Append(" x_is_enabled=1")
            Else
                ' The account is being lost, sanitize everything
                SQLStr.Append(" x_passwd='----', ")
                SQLStr.Append(" x_passwd_web='----',")
                ' x_code_ad is cleared only where f_user has that column, because CheckColumns is
                ' asked first.
                If CheckColumns("x_code_ad", "f_user", Paramètre.Nom_BDD) Then
                    SQLStr.Append(" x_code_ad='',")
                End If
                SQLStr.Append(" x_retry=0, ")
                SQLStr.Append(" x_is_enabled=0")
            End If
            ' x_pk comes from the first row of the email lookup above.
            SQLStr.Append($" WHERE x_pk={RSQL.Data.Rows(0)!x_pk};")
            ExecSQL(SQLStr.ToString)
        ElseIf CurrentUser.actif = "1" Then
            ' INSERT - User does not exist and activated
            ' Verify there is no username with this PrénomNom and another email
            Dim RSQL2 As New modBDD.select_SQL("SELECT x_pk FROM f_user WHERE x_user = '" & PrénomNom & "';")
            ' Because x_user is built from the name alone, another account with the same name and
            ' a different email blocks the insert, and only a conflict line is logged.
            If RSQL2.Data.Rows.Count > 0 Then
                MessageLog.Append("  CONFLIT : un compte '" & PrénomNom & "' existe déjà avec un autre email, utilisateur ignoré" & vbCrLf)
            Else
                ' Column and value lists must stay aligned: 19 columns here against 19 values
                ' below, with now() for x_tcreat and a zero date for x_tlogin.
                SQLStr.Append("INSERT INTO f_user (x_user, x_passwd, x_profil, x_desc, x_service, x_tcreat, x_tlogin, x_astup, x_login, x_badge, x_inventaire, x_email, x_import_flag, x_maintenance, x_lang, x_retry, x_passwd_web, x_is_enabled, x_is_temporary) ")
                SQLStr.Append(" VALUES (")
                SQLStr.Append($" '{PrénomNom}',")
                SQLStr.Append($" '{Protect_Field(CryptPassword(CurrentUser.code_pin))}',")
                SQLStr.Append(" 'ECO-DEX',")
                SQLStr.Append($" '{Protect_Field(CurrentUser.titre, 20)}',")
                SQLStr.Append(" 'SOLDETRA',")
                SQLStr.Append(" now(),")
                SQLStr.Append(" '0000-00-00 00:00:00',")
                SQLStr.Append(" 1,")
                SQLStr.Append($" '{Protect_Field(CurrentUser.login, 30)}',")
                SQLStr.Append(" '',")
                SQLStr.Append(" 1,")
                SQLStr.Append($" '{Protect_Field(CurrentUser.adresse_mail, 320)}',")
                SQLStr.Append(" -1,")
                SQLStr.Append(" 1,")
                SQLStr.Append($" '{Protect_Field(CurrentUser.langue, 10)}',")
                SQLStr.Append(" 5,")
                SQLStr.Append($" '{mainhash}',")
                SQLStr.Append(" 1,")
                SQLStr.Append(" 0")
                SQLStr.Append(");")
                ExecSQL(SQLStr.ToString)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when x_passwd equals CryptPassword(Pin) and x_passwd_web verifies as a
    ''' BCrypt hash of Pin, using Verify without enhanced entropy as in HashPassword above. A NULL
    ''' in either column, a mismatch, or an exception from Verify (for example, a stored '----')
    ''' returns False.
    ''' </summary>
    Private Function PinMatches(ByVal Pin As String, ByVal Row As System.Data.DataRow) As Boolean
        If Not IsDBNull(Row!x_passwd) Then
            If Row!x_passwd <> CryptPassword(Pin) Then
                Return False
            End If
        Else
            Return False
        End If
        Try
            Return Not IsDBNull(Row!x_passwd_web) AndAlso
                   BCrypt.Net.BCrypt.Verify(Pin, Row!x_passwd_web, False, BCrypt.Net.HashType.SHA384)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string for Nothing or empty input. Otherwise it truncates to Cut characters
    ''' when Cut is positive and then applies MySqlHelper.EscapeString. Because truncation comes
    ''' first, Cut 5 on "O'Brien" gives "O'Bri", then "O\'Bri", six characters.
    ''' </summary>
    Public Function Protect_Field(ByVal value As String, Optional ByVal Cut As Integer = 0) As String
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
    ''' Lower-cases and trims the input, returning an empty string if nothing remains. It then
    ''' shifts each character code: the first by +5, and that shifted code becomes Entropy; each
    ''' later character moves by Entropy Mod 7, added at odd positions and subtracted at even ones.
    ''' Example: for "ab", 97 becomes 102 'f' with Entropy 102, 102 Mod 7 is 4, and 98-4 is 94 '^',
    ''' giving "f^". The result is deterministic, which is what PinMatches compares against.
    ''' </summary>
    Public Function CryptPassword(ByVal ClearPassword As String) As String
        Dim Crypted As String = ""
        Dim i As Integer = 0
        Dim nb As Integer = 0
        Dim Entropy As Integer = 0

        ClearPassword = LCase(Trim(ClearPassword))

        If String.IsNullOrEmpty(ClearPassword) Then
            Return ""
        End If

        For i = 1 To Len(ClearPassword)
            nb = Asc(Mid(ClearPassword, i, 1))
            If i = 1 Then
                nb = nb + 5
                Entropy = nb
            Else
                If i Mod 2 <> 0 Then
                    nb = nb + (Entropy Mod 7)
                Else
                    nb = nb - (Entropy Mod 7)
                End If
            End If
            Crypted = Crypted & Chr(nb)
        Next i

        Return Crypted
    End Function


    ''' <summary>
    ''' Runs one query when constructed and keeps the rows in Data. The object holds no connection
    ''' afterwards, so Dispose only releases the DataTable.
    ''' </summary>
    Public Class select_SQL
        Implements IDisposable

        Public Data As New DataTable

        'Pour la detection des appels redondants 
        Private disposedValue As Boolean

        ''' <summary>
        ''' Uses its own MySqlCommand on the shared Connexion, so the text held in Command for
        ''' ExecSQL is left untouched. The connection is opened just before Fill and closed right
        ''' after; TimeOut is in seconds.
        ''' </summary>
        Public Sub New(ByVal TexteRequête As String, Optional ByVal TimeOut As Integer = 30)
            Dim Commandes As New MySqlCommand
            Dim Adaptateur As New MySqlDataAdapter

            Commandes.Connection = Connexion
            Commandes.CommandTimeout = TimeOut

            Commandes.CommandText = TexteRequête

            OuvreConnexion()

            Adaptateur.SelectCommand = Commandes
            Adaptateur.Fill(Data)

            Connexion.Close()

        End Sub


        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    Me.Data.Dispose()
                End If
            End If
            ' disposedValue is set on every call, so a second Dispose finds it True and releases
            ' nothing again.
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Ce code est ajouté par Visual Basic pour permettre l'implémentation correcte du modèle supprimable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class


End Module
