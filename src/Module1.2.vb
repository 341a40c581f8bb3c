' Command-line notifier that stores a station's current order in the MySQL configuration table,
' reports it to a remote monitoring service over HTTP POST, and logs each step to the Windows
' event log. Main parses one argument shaped like site+digit_order into a site, an equipment
' number and an order. It then sets the process-wide TLS protocol and calls Save_State and
' Upload_Fichier, in that order. Upload_Fichier maps the order to a state letter, subject, message
' and event ids, then hands off to a heartbeat, backup, user-sync, purge, disk-report or
' database-maintenance routine. All routines share the module-level MessageLog, EventId and
' CategoryId, and each event-log entry carries the whole text MessageLog holds at that moment.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Environment
Imports System.Text
Imports System.Text.Json
Imports MailCueillette.modBDD
Imports MailCueillette.modConstante
Imports System.IO.File
Imports MySql.Data.MySqlClient

Module Module1

    ''' <summary>
    ''' Single-letter state sent as the etat form field. Upload_Fichier overwrites it in every
    ''' branch with V, T, W, E, P, M, or Z for an unrecognised order, so this default is only seen
    ''' before that routine runs.
    ''' </summary>
    Public EtatPulse As String = "V"
    Public ProgramName As String = "MailCueillette"
    ''' <summary>
    ''' Version read from the executing assembly's metadata. It is sent as progversion in every POST
    ''' and is the first line written to MessageLog.
    ''' </summary>
    Public ExeVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
    Private ReadOnly sSource As String = ProgramName
    Private ReadOnly sLog As String = "Application"
    Private ReadOnly sMachine As String = "."
    ''' <summary>
    ''' Event-log writer shared by the EventLogInfo, EventLogWarning and EventLogErr helpers. Its
    ''' Source is only set in Main, so those helpers are meant to run after Main has assigned it.
    ''' </summary>
    Dim PrescEvent As New EventLog
    ''' <summary>
    ''' Text accumulated over the whole run and never cleared. Every routine appends to it, and each
    ''' event-log entry writes all of it, so a later entry repeats the lines from earlier steps.
    ''' </summary>
    Public MessageLog As New StringBuilder
    ''' <summary>
    ''' Event and category ids chosen by Upload_Fichier for the current order and read back by
    ''' Send_heartbeat_Request when it writes its entry. VB names are case-insensitive, so the
    ''' CategoryID assignments in Upload_Fichier set this same CategoryId field.
    ''' </summary>
    Public EventId As Integer = 1
    Public CategoryId As Integer = 1
    Public Hostname As String = System.Net.Dns.GetHostName()

    ''' <summary>
    ''' Trailing characters accepted as an equipment number. Only the single characters one to nine
    ''' match, so a site code ending in 0, such as Site10, keeps its full name and gets equipment 1.
    ''' </summary>
    Public ReadOnly EquipmentNumber As String() =
            {
            "1", "2", "3", "4", "5", "6", "7", "8", "9"
            }

    ''' <summary>
    ''' Entry point. Args(0) from GetCommandLineArgs is the executable path, so user arguments start
    ''' at index 1. The event source is prepared before anything else so that database failures can
    ''' already be logged, and every fatal branch logs first and then stops the process with End.
    ''' </summary>
    Public Sub Main()

        Dim Args As String() = GetCommandLineArgs()
        Dim sSite As String
        Dim sSiteOrigin As String
        Dim sEquipNo As String
        Dim sOrdre As String
        Console.WriteLine("Start " & ProgramName)
        MessageLog.Append("Version: " & ExeVersion & Chr(13) & Chr(10))
        ' Vérifier l'existence de la source de journal d'événements
        If Not EventLog.SourceExists(sSource, sMachine) Then
            ' Registering a missing source writes to the system registry and normally needs
            ' administrator rights. It happens only on a run where the source does not exist yet,
            ' and later runs reuse it.
            EventLog.CreateEventSource(sSource, sLog)
        End If
        PrescEvent.Source = sSource

        ' The database is only initialised when an address is configured. A failure ends the
        ' process: InvalidOperationException is logged as event 1, category 3, and any other
        ' exception as event 5, category 4.
        If Paramètre.Adresse_IP_BDD <> "" Then
            Try
                Call InitBDD()
                Call CheckBDD()
            Catch ex As InvalidOperationException
                EventLogErr("Error: System.InvalidOperationException" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, 1, 3)
                End
            Catch ex As Exception
                EventLogErr("Error: " & ex.Message, 5, 4)
                End
            End Try

        End If

        ' A length below 2 means no user argument at all. Exactly two user arguments (length 3)
        ' are read as a site prefix followed by site_order, and any other count reads only the
        ' first user argument.
        If Args.Length < 2 Then
            Console.WriteLine("Please provide one argument")
            MessageLog.Append("Not enougth arguments, please add one " & Chr(13) & Chr(10) & " eg: Site1_Command")
            EventLogErr(MessageLog.ToString(), 2, 0)
            End
        ElseIf Args.Length = 3 Then
            MessageLog.Append("Arguments: 3" & Chr(13) & Chr(10))
            ' For example, with arguments My and Site2_CuFinie, IndexOf("_") is 5, Left keeps
            ' Site2, and sSite becomes "My Site2". The argument needs an underscore, because Left
            ' with the -1 returned by IndexOf raises an error.
            sSite = Args(1) & " " & Left(Args(2), Args(2).IndexOf("_"))
            ' The code is kept untrimmed, digit included, for Save_State, which matches it against
            ' f_poste.x_code.
            sSiteOrigin = sSite

            ' A trailing digit from one to nine is split off as the equipment number, so "My
            ' Site2" gives equipment 2 and site "My Site". Without a matching digit the site stays
            ' whole and the equipment is 1.
            If EquipmentNumber.Contains(Right(sSite, 1)) Then
                sEquipNo = Right(sSite, 1)
                sSite = Left(sSite, sSite.Length - 1)
            Else
                sEquipNo = "1"
            End If
            ' Mid counts from 1 while IndexOf counts from 0, so IndexOf + 2 starts just after the
            ' underscore. For Site2_CuFinie, 5 + 2 = 7 gives CuFinie.
            sOrdre = Mid(Args(2), Args(2).IndexOf("_") + 2)

        Else
            MessageLog.Append("Arguments: 2" & Chr(13) & Chr(10))
            ' Same parsing on a single argument. For example, Site3_Presence gives site code
            ' Site3, equipment 3, site Site and order Presence.
            sSite = Left(Args(1), Args(1).IndexOf("_"))
            sSiteOrigin = sSite

            If EquipmentNumber.Contains(Right(sSite, 1)) Then
                sEquipNo = Right(sSite, 1)
                sSite = Left(sSite, sSite.Length - 1)
            Else
                sEquipNo = "1"
            End If
            sOrdre = Mid(Args(1), Args(1).IndexOf("_") + 2)

        End If

        ' ----------- Configuration du service ----------
        Net.ServicePointManager.Expect100Continue = True

        ' set the security protocol version
        Dim TLSVersion As String = Paramètre.TlsVersion

        ' ServicePointManager applies the protocol to the whole process, so it has to be set here,
        ' before Upload_Fichier creates any HttpWebRequest. An empty or unrecognised value falls
        ' back to the system default, and the choice is recorded in MessageLog.
        If Not String.IsNullOrEmpty(TLSVersion) Then
            Select Case TLSVersion
                Case "1.1"
                    MessageLog.Append("TlsVersion: 1.1" & Chr(13) & Chr(10))
                    Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11
                Case "1.2"
                    MessageLog.Append("TlsVersion: 1.2" & Chr(13) & Chr(10))
                    Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Case "1.3"
                    MessageLog.Append("TlsVersion: 1.3" & Chr(13) & Chr(10))
                    Net.ServicePointManager.SecurityProtocol = 12288
                Case Else
                    MessageLog.Append("TlsVersion: System Default (unmatch " & TLSVersion & ")" & Chr(13) & Chr(10))
                    Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
            End Select
        Else
            MessageLog.Append("TlsVersion: System Default" & Chr(13) & Chr(10))
            Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
        End If

        ' Save_State runs first, so the order is stored in the database before any network work
        ' starts. Only IOException is caught here, and it ends the process with event 1, category
        ' 3.
        Try
            Call Save_State(sOrdre, sSiteOrigin)
            Call Upload_Fichier(sOrdre, sSite, sEquipNo)
        Catch ex As IO.IOException
            EventLogErr("Error: System.IO.IOException" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, 1, 3)
            End
        End Try

    End Sub

    ''' <summary>
    ''' Upsert of one f_config row keyed by poste, cle and prop. A select on those three values
    ''' decides between an INSERT with type C and ordre 0, or an UPDATE of x_val only, so x_lib_tree
    ''' keeps the label from the first insert. Libelle is concatenated as given. The callers pass
    ''' doubled backslashes, which MySQL's string-literal escaping stores as single ones, so
    ''' Monitoring\\Status\\Ordre is stored as Monitoring\Status\Ordre.
    ''' </summary>
    Private Sub Create_Or_Update_Config(Poste As String, Cle As String, Prop As String, Value As String, Libelle As String)
        Dim Config_Exist As New select_SQL("SELECT x_pk FROM f_config WHERE x_poste='" & MySqlHelper.EscapeString(Poste) & "' AND x_cle='" & MySqlHelper.EscapeString(Cle) & "' AND x_prop='" & MySqlHelper.EscapeString(Prop) & "'", 30)
        If Config_Exist.Data.Rows.Count = 0 Then
            ExecSQL("INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('" & MySqlHelper.EscapeString(Poste) & "','" & MySqlHelper.EscapeString(Cle) & "','" & MySqlHelper.EscapeString(Prop) & "','C','" & MySqlHelper.EscapeString(Value) & "','" & Libelle & "','','', 0);", 30)
        Else
            ExecSQL("UPDATE f_config SET x_val = '" & MySqlHelper.EscapeString(Value) & "' WHERE x_poste='" & MySqlHelper.EscapeString(Poste) & "' AND x_cle='" & MySqlHelper.EscapeString(Cle) & "' AND x_prop='" & MySqlHelper.EscapeString(Prop) & "'", 30)
        End If

    End Sub

    ''' <summary>
    ''' Stores the latest order and its timestamp under cle status for the poste whose x_code equals
    ''' the site code with its digit. When no f_poste row matches, nothing is written.
    ''' Date.Now.ToString follows the machine's current culture, so the stored date format depends
    ''' on it.
    ''' </summary>
    Private Sub Save_State(Ordre As String, Site As String)
        Dim Get_Poste_Name As New select_SQL("SELECT x_poste FROM f_poste WHERE x_code='" & MySqlHelper.EscapeString(Site) & "'", 30)
        If Get_Poste_Name.Data.Rows.Count > 0 Then
            Call Create_Or_Update_Config(Get_Poste_Name.Data.Rows(0).Item("x_poste"), "status", "k_ordre", Ordre, "Monitoring\\Status\\Ordre")
            Call Create_Or_Update_Config(Get_Poste_Name.Data.Rows(0).Item("x_poste"), "status", "k_ordre_date", Date.Now.ToString(), "Monitoring\\Status\\Ordre date")
        End If

    End Sub

    ''' <summary>
    ''' Turns an order into a state letter, subject, message and event and category ids, then sends
    ''' it through the routine that matches the order. Cueillette arrives as the equipment number
    ''' and is then reused to build a file name, which is why sCueillette keeps the original digit.
    ''' </summary>
    Private Sub Upload_Fichier(Ordre As String, Site As String, Cueillette As String)
        Dim sCueillette As String
        Dim Url As String
        Dim Token As String
        Dim Message As String
        Dim Sujet As String
        Dim Poste As String
        Dim SiteDec As String

        sCueillette = Cueillette ' Dans sCueillette je garde le numéro de la cueillette
        Url = ""
        Token = ""
        Poste = Site & "_" & Cueillette ' Le champ Poste correspond au nom du site plus le numéro de cueillette
        ' The equipment number in brackets, such as [3], goes into subjects and messages so each
        ' alert shows which equipment it concerns.
        SiteDec = "[" & Cueillette & "]"
        Message = ""
        Sujet = "Sujet non défini"

        If Cueillette <> "" Then
            ' For example, order CuFinie with equipment 3 gives /CuFinie3. With an empty equipment
            ' number, only the order follows the slash.
            Cueillette = "/" & Ordre & Cueillette ' Construction du nom du fichier
        Else
            Cueillette = "/" & Ordre
        End If
        Dim DetailInventaire As select_SQL
        Dim DetailPlateau As select_SQL

        Dim SignalTimeOut As Boolean = False
        ' Only these two site names trigger the plateau count for CuTimeOut; every other site
        ' takes the shorter CuTimeOut branch without a count.
        If Site = "DortavioS" Or Site = "Belvinia Ralbetec" Then
            SignalTimeOut = True
        End If
        ' EventId is reset so that each branch sets its own value. CategoryId is not reset, so the
        ' final Else branch leaves it at its current value, which is 1 on a fresh start.
        EventId = 0
        ' The branches are tested in order and the first match wins. The CYNTimeOut and CuTimeOut
        ' branches also need a database address. Without one, those orders fall through to the
        ' final Else branch and are reported with state Z and event 99.
        If Ordre = "CYNTimeOut" And Paramètre.Adresse_IP_BDD <> "" Then
            If Not Paramètre.CueilletteTC2 Then ' CueilletteTC2 est mis à True pour activer le mode qui prend en compte le cloisonnement hopital/clinique
                ' Counts the distinct stocked addresses in the storage areas linked through f_mag
                ' to the ST area of this equipment, such as ST3. That count is the remaining-boxes
                ' figure used in the file name suffix (b.txt), the subject and the message.
                DetailInventaire = New select_SQL("select distinct(x_adr) from f_stock where x_mag in (select m.x_mag from f_espace e inner join f_mag m on m.x_type_mag=e.x_poste where e.x_mag='ST" & sCueillette & "' and x_eco_type='T' and x_inhiber='0')", 30)
                Cueillette = Cueillette & "_" & DetailInventaire.Data.Rows.Count.ToString & "b.txt" ' Il faut mettre a jour le nom du fichier compte tenu du recalcul
            Else
                ' With CueilletteTC2 set, the storage areas are found through the postes that own
                ' both the ST area and a DC area, all with x_alloc = 1 and x_service = 0, instead
                ' of through f_mag's x_type_mag link.
                DetailInventaire = New select_SQL("select distinct(x_adr) from f_stock where x_mag in (select x_mag from f_espace where x_alloc=1 and x_service=0 and x_poste in (select x_poste from f_espace where x_mag='ST" & sCueillette & "' and x_poste in (select x_poste from f_espace where x_alloc=1 and x_service=0 and x_mag like 'DC%')))", 30)
                Cueillette = Cueillette & "_" & DetailInventaire.Data.Rows.Count.ToString & "b.txt" ' Il faut mettre a jour le nom du fichier compte tenu du recalcul
            End If

            EtatPulse = "E"
            Sujet = "Cycle de Nuit " & SiteDec & " Alerte TimeOut (" & DetailInventaire.Data.Rows.Count.ToString & " boites restantes)"
            Message = "Cycle de Nuit " & SiteDec & " Alerte TimeOut sur " & Site & ", " & DetailInventaire.Data.Rows.Count.ToString & " boites restantes"
            EventId = 59
            CategoryID = 50
        ElseIf Ordre = "CuTimeOut" And SignalTimeOut And Paramètre.Adresse_IP_BDD <> "" Then
            ' Counts the distinct plateaux still open in f_liste (state V or W, plateau id not 0).
            ' The same count goes into the file name with a p.txt suffix, the subject and the
            ' message. The address column drops the last four characters of x_adr_pilulier.
            DetailPlateau = New select_SQL("SELECT distinct(x_id_plateau), left(x_adr_pilulier, length(x_adr_pilulier)-4) AS x_adr FROM f_liste WHERE x_id_plateau<>0 AND (x_etat='V' or x_etat='W') ORDER BY x_id_plateau", 30)
            Cueillette = Cueillette & "_" & DetailPlateau.Data.Rows.Count.ToString & "p.txt"
            EtatPulse = "E"
            Sujet = "Cueillette " & SiteDec & " Alerte Timeout (" & DetailPlateau.Data.Rows.Count.ToString & " plateaux restants)"
            Message = "Cueillette  " & SiteDec & " Alerte TimeOut sur " & Site & ", " & DetailPlateau.Data.Rows.Count.ToString & " plateaux restants"
            EventId = 69
            CategoryID = 60
        ElseIf Ordre = "CuTimeOut" And Not SignalTimeOut And Paramètre.Adresse_IP_BDD <> "" Then
            EtatPulse = "E"
            Sujet = "Cueillette " & SiteDec & "Alerte TimeOut"
            Message = "Cueillette  " & SiteDec & " Alerte TimeOut sur " & Site
            EventId = 69
            CategoryID = 60
        ElseIf Ordre = "CuDemarree" Then
            EtatPulse = "T"
            Sujet = "Cueillette " & SiteDec & " démarrée"
            Message = "Cueillette " & SiteDec & " démarrée sur " & Site
            EventId = 60
            CategoryID = 60
        ElseIf Ordre = "CuRepartie" Then
            EtatPulse = "W"
            Sujet = "Cueillette " & SiteDec & " repartie"
            Message = "Cueillette " & SiteDec & " repartie sur " & Site
            EventId = 65
            CategoryID = 60
        ElseIf Ordre = "CuFinie" Then
            EtatPulse = "V"
            Sujet = "Cueillette " & SiteDec & " terminée"
            Message = "Cueillette " & SiteDec & " terminée sur " & Site
            EventId = 61
            CategoryID = 60
        ElseIf Ordre = "CoDemarree" Then
            EtatPulse = "T"
            Sujet = "Coupe " & SiteDec & " démarrée"
            Message = "Coupe " & SiteDec & " démarrée sur " & Site
            EventId = 70
            CategoryID = 70
        ElseIf Ordre = "CoTimeOut" Then
            EtatPulse = "E"
            Sujet = "Coupe " & SiteDec & "Alerte TimeOut"
            Message = "Coupe " & SiteDec & " Alerte TimeOut sur " & Site
            EventId = 79
            CategoryID = 70
        ElseIf Ordre = "CoRepartie" Then
            EtatPulse = "W"
            Sujet = "Coupe " & SiteDec & " repartie"
            Message = "Coupe " & SiteDec & " repartie sur " & Site
            EventId = 75
            CategoryID = 70
        ElseIf Ordre = "CoFinie" Then
            EtatPulse = "V"
            Sujet = "Coupe " & SiteDec & " terminée"
            Message = "Coupe " & SiteDec & " terminée sur " & Site
            EventId = 71
            CategoryID = 70
        ElseIf Ordre = "CYNDemarre" Then
            EtatPulse = "T"
            Sujet = "Cycle de Nuit " & SiteDec & " démarré"
            Message = "Cycle de nuit " & SiteDec & " démarre sur " & Site
            EventId = 50
            CategoryID = 50
        ElseIf Ordre = "CYNReparti" Then
            EtatPulse = "W"
            Sujet = "Cycle de Nuit " & SiteDec & " reparti"
            Message = "Cycle de nuit " & SiteDec & " reparti sur " & Site
            EventId = 55
            CategoryID = 50
        ElseIf Ordre = "CYNFini" Then
            EtatPulse = "V"
            Sujet = "Cycle de Nuit " & SiteDec & " terminé"
            Message = "Cycle de nuit " & SiteDec & " terminé sur " & Site
            EventId = 51
            CategoryID = 50
        ElseIf Ordre = "PointArret" Then
            EtatPulse = "W"
            Sujet = "Point d'arrêt"
            Message = "Point d'arrêt"
            EventId = 90
            CategoryID = 3
        ElseIf Ordre = "ErrOnduleur" Then
            EtatPulse = "E"
            Sujet = "Perte alimentation serveur"
            Message = "Perte de l'alimentation du serveur"
            EventId = 91
            CategoryID = 1
        ElseIf Ordre = "Presence" Then
            EtatPulse = "P"
            Sujet = "Envoi notification de présence"
            Message = "Notification de présence"
            EventId = 2
            CategoryID = 2
        ElseIf Ordre = "Maintenance" Then
            EtatPulse = "M"
            Sujet = "Maintenance équipement en cours"
            Message = "Notification de maintenance en cours"
            EventId = 3
            CategoryID = 1
        ElseIf Ordre = "FinMaintenance" Then
            EtatPulse = "V"
            Sujet = "Maintenance équipement terminée"
            Message = "Notification de maintenance terminée"
            EventId = 4
            CategoryID = 1
        ElseIf Ordre = "SyncUser" Then
            EtatPulse = "V"
            Sujet = "Synchronisation Utilisateur"
            Message = "Notification synchronisation des utilisateurs"
            EventId = 15
            CategoryID = 3
        ElseIf Ordre = "BackupOk" Then
            EtatPulse = "V"
            Sujet = "Synchronisation Backup"
            Message = "Le backup a été réalisé avec succès"
            EventId = 8
            CategoryID = 3
        ElseIf Ordre = "BackupFail" Then
            EtatPulse = "E"
            Sujet = "Synchronisation Backup"
            Message = "Le backup a échoué"
            EventId = 8
            CategoryID = 3
        ElseIf Ordre = "BackupPurge" Then
            EtatPulse = "V"
            Sujet = "Backup log echange automate"
            Message = "Backup automate realisé avec succes"
            EventId = 12
            CategoryID = 3
        Else
            ' Unrecognised orders get state Z and event 99. DatabaseMaintenance, MigrateCollation
            ' and SystemCheck also land here because no branch above names them, but the dispatch
            ' further down still routes them by name.
            EtatPulse = "Z"
            Sujet = "Appel MailCueillette non définit"
            Message = "La cueillette en état inconnu, ordre: " & Ordre
            Cueillette = Cueillette & ".txt"
            EventId = 99
        End If

        MessageLog.Append("Ordre: " & Ordre & Chr(13) & Chr(10))
        ' The monitoring URL and token come from the configuration through Config_SQL. Every order
        ' stops here with an information entry when the URL is empty, including the database-only
        ' orders that never post to it.
        Url = Config_SQL("k_eco_monitoring")
        Token = Config_SQL("k_eco_monitoring_token")

        If String.IsNullOrEmpty(Url) Then
            MessageLog.Append("L'URL de monitoring n'est pas renseigné dans la base")
            EventLogInfo(MessageLog.ToString())
            Exit Sub
        End If

        ' Dispatch on the order name: dedicated routines handle user sync, backup results, log
        ' purge, database maintenance, charset migration and the disk report. Everything else,
        ' unknown orders included, goes to the heartbeat. Only the heartbeat receives the EventId
        ' chosen above; the other routines write their own fixed event ids.
        If Ordre = "SyncUser" Then
            'Dans ce cas la c'est une notification pour la synchro ldap
            Call Sync_User_request(Url, Token, Poste, EtatPulse, Message, Sujet)
        ElseIf Ordre = "BackupOk" Or Ordre = "BackupFail" Then
            'Dans ce cas la c'est une notification pour le backup
            Call Send_Backup_Request(Url, Token, Poste, EtatPulse, Message, Sujet)
        ElseIf Ordre = "BackupPurge" Then
            'Dans ce cas la c'est une notification pour la purge des log
            Call Sync_Purge_request(Url, Token, Poste, EtatPulse, Message, Sujet)
        ElseIf Ordre = "DatabaseMaintenance" Then
            'Optimization de la table
            Call DatabaseMaintenance(Paramètre.BinLogDay, Paramètre.Nom_BDD, Paramètre.TableCollate, Paramètre.DbCollation, Paramètre.DbCharset, Paramètre.ConvertInnoDB, Paramètre.DoOptimize)
        ElseIf Ordre = "MigrateCollation" Then
            'Migration du charset et de la collation
            Call MigrateCharsetAndCollation(Paramètre.Nom_BDD, Paramètre.DbCollation, Paramètre.DbCharset, True)
        ElseIf Ordre = "SystemCheck" Then
            'C'est une remonté d'information du poste
            Call System_Check_Request(Url, Token, Poste)
        Else
            Call Send_heartbeat_Request(Url, Token, Poste, EtatPulse, Message, Sujet, EventId)
        End If

    End Sub

    ''' <summary>
    ''' Builds a report from every drive the system lists and posts it to report.php, derived from
    ''' the configured heartbeat URL, with state V and program name DISKREPORT. Success requires
    ''' status 201 Created. Any other status, and any failure that Compose_HTTP_Request turns into
    ''' HttpQueryException, is logged as error event 19, category 3.
    ''' </summary>
    Private Sub System_Check_Request(Url As String, Token As String, Poste As String)

        Dim allDrives As DriveInfo() = DriveInfo.GetDrives
        Dim DriveReportMessage As String = ""
        ' If the configured URL does not contain heartbeat.php, Replace leaves it unchanged and
        ' the report goes to that same URL.
        Dim ReportUrl As String = Url.Replace("heartbeat.php", "report.php")
        For Each d As DriveInfo In allDrives
            Try
                MessageLog.Append(String.Format("Drive {0}", d.Name) & Chr(13) & Chr(10))
                MessageLog.Append(String.Format("  Drive type: {0}", d.DriveType) & Chr(13) & Chr(10))
                ' Label, format and sizes are only logged for ready drives, because reading them
                ' on a drive that is not ready raises IOException.
                If d.IsReady = True Then
                    MessageLog.Append(String.Format("  Volume label: {0}", d.VolumeLabel) & Chr(13) & Chr(10))
                    MessageLog.Append(String.Format("  File system: {0}", d.DriveFormat) & Chr(13) & Chr(10))
                    MessageLog.Append(String.Format("  Available space to current user: {0, 10}", BytesToString(d.AvailableFreeSpace)) & Chr(13) & Chr(10))
                    MessageLog.Append(String.Format("  Total available space:           {0, 10}", BytesToString(d.TotalFreeSpace)) & Chr(13) & Chr(10))
                    MessageLog.Append(String.Format("  Total size of drive:             {0, 10}", BytesToString(d.TotalSize)) & Chr(13) & Chr(10))
                End If
                ' One line per drive, with fields separated by semicolons: name without its
                ' backslash, type, label, format, then free space for the user, total free space
                ' and size, all in raw bytes. For example, C:\ becomes C. On a drive that is not
                ' ready, VolumeLabel raises IOException here, so that drive gets no line even
                ' though its name and type were already logged.
                DriveReportMessage = DriveReportMessage & String.Format("{0};{1};{2};{3};{4};{5};{6}" & Chr(13) & Chr(10), d.Name.Replace("\", String.Empty), d.DriveType, d.VolumeLabel, d.DriveFormat, d.AvailableFreeSpace, d.TotalFreeSpace, d.TotalSize)
            Catch ex As IOException
                MessageLog.Append("Error:" & ex.Message & Chr(13) & Chr(10))
            End Try
        Next d
        Dim ParamList As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=V",
            "message=" & DriveReportMessage,
            "sujet=blank",
            "progname=DISKREPORT",
            "progversion=" & ExeVersion
        }
        Dim response As System.Net.HttpWebResponse = Nothing
        Try
            MessageLog.Append("Send disk report to the Monitoring" & Chr(13) & Chr(10))
            response = Compose_HTTP_Request(ReportUrl, ParamList)
            ' Compose_HTTP_Request returns any response that arrived without a WebException. Only
            ' 201 counts as success here, so a 200 is turned into an HttpQueryException and
            ' handled by the same catch as network errors.
            If response.StatusCode <> HttpStatusCode.Created Then
                Throw New HttpQueryException("Bad Status code return: " & response.StatusCode, Nothing)
            Else
                MessageLog.Append("Execute with success")
                EventLogInfo(MessageLog.ToString(), 19, 3)
            End If
        Catch ex As HttpQueryException
            MessageLog.Append("Message: " & ex.Message & Chr(13) & Chr(10))
            ' The token itself never reaches the log: it is shown as **** when present, or as
            ' nothing when empty.
            MessageLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "****") & Chr(13) & Chr(10))
            MessageLog.Append("Erreur Token ou poste " & Chr(13) & Chr(10))
            EventLogErr(MessageLog.ToString(), 19, 3)
            Console.WriteLine(ex.Message)
        Finally
            ' The caller owns the response returned by Compose_HTTP_Request, so it is closed here
            ' on every path.
            If response IsNot Nothing Then response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Archives and deletes old automaton exchange logs, cleans or moves aged rows in several other
    ''' tables, and finally posts a PURGEMYSQL report. Retention for the exchange logs comes from
    ''' Paramètre.PurgeDay. The other retentions come from f_config keys, falling back to 30 days
    ''' for table cleanup and inventories and 365 days for validated lists and items. Optional
    ''' tables are checked with CheckTableExists first, so missing ones are skipped.
    ''' </summary>
    Private Sub Sync_Purge_request(Url As String, Token As String, Poste As String, Etat As String, Message As String, Sujet As String)

        Dim PurgeDay As Integer = Paramètre.PurgeDay
        Dim PurgeDayTable As Integer = 30 'Default 30 day for the stock level report
        Dim InventoryDay As Integer = 30
        Dim ListeItemDay As Integer = 365
        Dim FileCount As Integer = 1
        Dim FileTarget As String
        Dim ParamList As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat.ToString,
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=PURGEMYSQL",
            "progversion=" & ExeVersion
        }
        Dim PurgeHistoryQuery As select_SQL
        Dim PurgeStockModel As select_SQL
        Dim PurgeDetailHistoryQuery As select_SQL
        Dim PurgeDetailHistoryRow As DataRow
        Dim ZipFileBytes As Byte()

        Dim ReportUrl As String = Url.Replace("heartbeat.php", "report.php")

        Dim config_select As New select_SQL("SELECT x_val FROM f_config WHERE x_cle = 'cfg' AND x_poste = 'TOUS' AND x_prop='k_gp_nb_j_table';", 30)
        If config_select.Data.Rows.Count > 0 Then
            ' x_val is converted to Integer implicitly, and the found value replaces the 30-day
            ' default used by the f_gpao and f_wsclient_erreur cleanups below.
            PurgeDayTable = config_select.Data.Rows(0).Item("x_val")
            MessageLog.Append("Number of day found in the database: " & PurgeDayTable & Chr(13) & Chr(10))
        Else
            MessageLog.Append("Number of day by default (key k_gp_nb_j_table not found in the database): " & PurgeDayTable & Chr(13) & Chr(10))
        End If

        Dim config_select_list_item_nb_j As New select_SQL("SELECT x_val FROM f_config WHERE x_cle = 'cfg' AND x_poste = 'TOUS' AND x_prop='k_purge_liste_item_nb_j';", 30)
        If config_select_list_item_nb_j.Data.Rows.Count > 0 Then
            ListeItemDay = config_select_list_item_nb_j.Data.Rows(0).Item("x_val")
        End If

        Dim config_select_inventory_nb_j As New select_SQL("SELECT x_val FROM f_config WHERE x_cle = 'cfg' AND x_poste = 'TOUS' AND x_prop='k_purge_inventory_nb_j';", 30)
        If config_select_inventory_nb_j.Data.Rows.Count > 0 Then
            InventoryDay = config_select_inventory_nb_j.Data.Rows(0).Item("x_val")
        End If

        If CheckTableExists("f_log_echange_automate", Paramètre.Nom_BDD) Then
            ' Each storage area of eco type T or C gets one archive folder under
            ' Paramètre.PurgeDir, named after its x_type_mag. The folder is created when it is
            ' missing.
            PurgeStockModel = New select_SQL("SELECT x_mag, x_type_mag FROM f_mag WHERE x_eco_type IN ('T', 'C');", 30)
            MessageLog.Append("Number of days to keep: " & PurgeDay & Chr(13) & Chr(10))
            For Each PurgeStockModelRow As DataRow In PurgeStockModel.Data.Rows
                FileCount = 1
                MessageLog.Append("ACCED: " & PurgeStockModelRow("x_type_mag") & Chr(13) & Chr(10))

                Try
                    FileTarget = System.IO.Path.Combine(Paramètre.PurgeDir, PurgeStockModelRow("x_type_mag"))
                    If Not IO.Directory.Exists(FileTarget) Then
                        MessageLog.Append("--> Create folder " & FileTarget & Chr(13) & Chr(10))
                        IO.Directory.CreateDirectory(FileTarget)
                    End If
                    ' The oldest x_chrono for this poste, formatted as yyyymmdd-hhmmss, names the
                    ' zip file as <type>-<timestamp>.zip in that area's folder.
                    PurgeHistoryQuery = New select_SQL("SELECT date_format(min(x_chrono), '%Y%m%d-%H%i%s') AS zipdate FROM f_log_echange_automate WHERE x_poste = '" & Protect_Field(PurgeStockModelRow("x_type_mag"), 0) & "';", 3600)

                    If PurgeHistoryQuery.Data.Rows.Count > 0 Then
                        Dim FileZip As String = System.IO.Path.Combine(FileTarget, PurgeStockModelRow("x_type_mag") & "-" & PurgeHistoryQuery.Data.Rows(0).Item("zipdate") & ".zip")
                        MessageLog.Append("--> Create zip file " & FileZip & Chr(13) & Chr(10))
                        Using outputFilestream As Stream = OpenWrite(FileZip)
                            Using archive As New IO.Compression.ZipArchive(outputFilestream, IO.Compression.ZipArchiveMode.Create, False)
                                ' Each pass reads up to 5000 rows older than PurgeDay days and
                                ' deletes each row once it is written, so the next pass sees the
                                ' following rows. The loop stops when a pass finds nothing, or at
                                ' the check after 60 passes. One run therefore archives at most 60
                                ' × 5000 = 300000 rows per area, and the rest waits for the next
                                ' run.
                                While (1)
                                    PurgeDetailHistoryQuery = New select_SQL("SELECT x_pk, date_format(now(), '%Y-%m-%d') as zipdate, date_format(x_chrono, '%Y-%m-%d') as logdate, date_format(x_chrono, '%Y-%m-%d_%H-%i-%s') as chrono, x_poste, x_variable, x_valeur FROM f_log_echange_automate WHERE x_poste = '" & Protect_Field(PurgeStockModelRow("x_type_mag"), 0) & "' AND x_chrono < date_sub(now() , INTERVAL " & PurgeDay & " day) LIMIT 5000", 1200)
                                    MessageLog.Append("--> (" & FileCount & ") number of lines: " & PurgeDetailHistoryQuery.Data.Rows.Count & Chr(13) & Chr(10))
                                    If PurgeDetailHistoryQuery.Data.Rows.Count = 0 Or FileCount > 60 Then
                                        PurgeDetailHistoryQuery.Dispose()
                                        Exit While
                                    End If
                                    For Each PurgeDetailHistoryRow In PurgeDetailHistoryQuery.Data.Rows
                                        Try
                                            ' Entry name is pk, chrono and the variable with its
                                            ' dots removed, so variable a.b.c becomes abc. The
                                            ' leading pk keeps the names distinct inside one
                                            ' archive.
                                            Dim FileName As String = PurgeDetailHistoryRow("x_pk") & "__" & PurgeDetailHistoryRow("chrono") & "__" & Microsoft.VisualBasic.Strings.Replace(PurgeDetailHistoryRow("x_variable"), ".", "") & ".xml"
                                            Dim ZipEntry As ZipArchiveEntry = archive.CreateEntry(FileName)
                                            Using fileDaTa As MemoryStream = New MemoryStream()
                                                Using entryStream As Stream = ZipEntry.Open()
                                                    ' Write the File DaTa into the entry
                                                    ZipFileBytes = (New UTF8Encoding(True)).GetBytes(PurgeDetailHistoryRow("x_valeur"))
                                                    ' The XML text is written to a MemoryStream and then
                                                    ' copied into the entry. GetBytes on UTF8Encoding
                                                    ' does not add the byte-order mark, so each entry
                                                    ' holds plain UTF-8 text.
                                                    fileDaTa.Write(ZipFileBytes, 0, ZipFileBytes.Length)
                                                    fileDaTa.Seek(0, SeekOrigin.Begin)
                                                    fileDaTa.CopyTo(entryStream)
                                                End Using
                                            End Using
                                            ' The row is deleted only after its entry was written.
                                            ' If writing fails, the catch below skips the delete,
                                            ' so the row stays in the table and a later pass
                                            ' selects it again.
                                            Call ExecSQL("DELETE FROM f_log_echange_automate WHERE x_pk =" & PurgeDetailHistoryRow("x_pk") & ";", 3600)
                                        Catch ex2 As Exception
                                            MessageLog.Append("Error when create the file: " & ex2.Message & Chr(13) & Chr(10))
                                        End Try
                                    Next
                                    FileCount += 1
                                End While
                            End Using
                        End Using
                    Else
                        MessageLog.Append("No content to add on ZIP file for " & PurgeStockModelRow("x_type_mag") & Chr(13) & Chr(10))
                    End If

                Catch ex1 As Exception
                    ' An error in one area is logged together with its inner exception message,
                    ' and the loop moves on to the next area.
                    MessageLog.Append("Error " & ex1.Message & Chr(13) & Chr(10))
                    If ex1.InnerException IsNot Nothing Then
                        MessageLog.Append(ex1.InnerException.Message)
                    End If
                End Try
            Next
        End If
        ' Inventory lists (mode I, state S or I) older than InventoryDay are removed children
        ' first. f_item_w and f_item are matched through f_liste, so f_liste must still hold those
        ' lists while they run, and its own delete comes last. A value of 0 or less turns this
        ' step off.
        If InventoryDay > 0 Then
            ' Inventory
            MessageLog.Append("Erase old inventories (" & InventoryDay.ToString & " day(s)): " & Chr(13) & Chr(10))
            Call ExecSQL("DELETE FROM f_item_w WHERE x_mode = 'I' AND x_liste IN (SELECT f_liste.x_liste FROM f_liste WHERE x_mode = 'I' AND x_etat IN ('S', 'I') AND x_tcreat <= DATE_SUB(NOW(), INTERVAL " & InventoryDay.ToString & " DAY));", 1200)
            Call ExecSQL("DELETE FROM f_item WHERE x_mode = 'I' AND x_liste IN (SELECT f_liste.x_liste FROM f_liste WHERE x_mode = 'I' AND x_etat IN ('S', 'I') AND x_tcreat <= DATE_SUB(NOW(), INTERVAL " & InventoryDay.ToString & " DAY));", 1200)
            Call ExecSQL("DELETE FROM f_liste WHERE x_mode = 'I' AND x_etat IN ('S', 'I') AND x_tcreat <= DATE_SUB(NOW(), INTERVAL " & InventoryDay.ToString & " DAY);", 1200)
        Else
            MessageLog.Append("Erase old inventories is disabled: " & Chr(13) & Chr(10))
        End If

        MessageLog.Append("Clean the stock level request (gpao = K): " & Chr(13) & Chr(10))
        ' The f_gpao cleanups all use PurgeDayTable. K and D requests are removed by age alone, S
        ' rows only when quantity and balance are both 0, and rows in state T whatever their
        ' movement type.
        Call ExecSQL("DELETE FROM f_gpao WHERE x_type_mvt = 'K' AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeDayTable & " DAY);", 3600)


        MessageLog.Append("Clean the pillbox complement (gpao = D): " & Chr(13) & Chr(10))
        Call ExecSQL("DELETE FROM f_gpao WHERE x_type_mvt = 'D' AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeDayTable & " DAY);", 3600)

        MessageLog.Append("Clean the quantity 0 non  (gpao = S): " & Chr(13) & Chr(10))
        Call ExecSQL("DELETE FROM f_gpao WHERE x_type_mvt = 'S' AND x_qte = 0 AND x_solde = 0 AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeDayTable & " DAY);", 3600)

        MessageLog.Append("Clean the state T  (gpao = ALL): " & Chr(13) & Chr(10))
        Call ExecSQL("DELETE FROM f_gpao WHERE x_etat = 'T' AND x_chrono < DATE_SUB(now(), INTERVAL " & PurgeDayTable & " DAY);", 3600)

        If CheckTableExists("f_wsclient_erreur", Paramètre.Nom_BDD) Then
            MessageLog.Append("Clean the f_wsclient_erreur: " & Chr(13) & Chr(10))
            Call ExecSQL("DELETE FROM f_wsclient_erreur WHERE x_chrono < DATE_SUB(now(), INTERVAL " & PurgeDayTable & " DAY);", 3600)
        End If

        If CheckTableExists("f_item_valide", Paramètre.Nom_BDD) Then
            MessageLog.Append("Move the f_item_valide to z_item_valide (" & ListeItemDay.ToString & "): " & Chr(13) & Chr(10))
            ' Rows with no list (x_pk_liste 0) are deleted before copying, so they never reach the
            ' archive table.
            Call ExecSQL("DELETE FROM f_item_valide WHERE x_pk_liste = 0;", 3600)
            If Not CheckTableExists("z_item_valide", Paramètre.Nom_BDD) Then
                Call ExecSQL("CREATE TABLE z_item_valide LIKE f_item_valide;", 600)
            End If
            ' Incremental copy: only rows with x_pk above the highest already in z_item_valide are
            ' inserted, with 0 when that table is empty. For example, if the archive's highest pk
            ' is 1200, rows 1201 and up are copied. This relies on x_pk increasing over time.
            Dim cntpk As New select_SQL("SELECT IFNULL(max(x_pk),0) AS x_pk FROM z_item_valide", 30)
            Call ExecSQL(String.Format("INSERT INTO z_item_valide SELECT * FROM f_item_valide WHERE x_pk > {0}", cntpk.Data.Rows(0).Item("x_pk")), 3600)
            ' Items are deleted by the age of their list in f_liste_valide, so this block has to
            ' run before the f_liste_valide block below removes those lists.
            Call ExecSQL("DELETE FROM f_item_valide WHERE x_pk_liste IN (SELECT x_pk FROM f_liste_valide WHERE x_chrono < DATE_SUB(now(), INTERVAL " & ListeItemDay.ToString & " DAY));", 3600)
        End If

        If CheckTableExists("f_liste_valide", Paramètre.Nom_BDD) Then
            If Not CheckTableExists("z_liste_valide", Paramètre.Nom_BDD) Then
                Call ExecSQL("CREATE TABLE z_liste_valide LIKE f_liste_valide;", 600)
            End If

            MessageLog.Append("Move the f_liste_valide to z_liste_valide (" & ListeItemDay.ToString & "): " & Chr(13) & Chr(10))
            ' Same incremental copy for lists: rows above the highest x_pk already in
            ' z_liste_valide are appended, and then lists older than ListeItemDay are deleted from
            ' the source table.
            Dim cntpk As New select_SQL("SELECT IFNULL(max(x_pk),0) AS x_pk FROM z_liste_valide", 30)
            Call ExecSQL(String.Format("INSERT INTO z_liste_valide SELECT * FROM f_liste_valide WHERE x_pk > {0}", cntpk.Data.Rows(0).Item("x_pk")), 3600)
            Call ExecSQL("DELETE FROM f_liste_valide WHERE x_chrono < DATE_SUB(now(), INTERVAL " & ListeItemDay.ToString & " DAY);", 3600)
        End If

        ' This table uses a fixed 30-day retention, not one read from configuration.
        If CheckTableExists("f_item_svg", Paramètre.Nom_BDD) Then
            MessageLog.Append("Clean the f_item_svg (30 days): " & Chr(13) & Chr(10))
            Call ExecSQL("DELETE FROM f_item_svg WHERE x_chrono < DATE_SUB(now(), INTERVAL 30 DAY);", 3600)
        End If

        If CheckTableExists("f_item_w", Paramètre.Nom_BDD) Then
            MessageLog.Append("Check orphans f_item_w and delete them: ")
            ' Orphans in mode S are f_item_w rows whose list and mode have no f_item row, and they
            ' are deleted one pk per statement. This check runs before the f_item orphan check, so
            ' f_item_w rows whose parents that later step removes stay until the next run.
            Dim orphans As New select_SQL("SELECT itw.x_pk FROM f_item_w itw LEFT JOIN f_item itm ON itm.x_liste = itw.x_liste AND itm.x_mode = itw.x_mode WHERE itw.x_mode = 'S' AND itm .x_liste IS null;", 30)
            MessageLog.Append("Found " & orphans.Data.Rows.Count & " record(s)" & Chr(13) & Chr(10))
            For Each orphan As DataRow In orphans.Data.Rows
                Call ExecSQL("DELETE FROM f_item_w WHERE x_pk = " & orphan.Item("x_pk"), 600)
            Next
        End If

        If CheckTableExists("f_item", Paramètre.Nom_BDD) Then
            MessageLog.Append("Check orphans f_item and delete them: ")
            Dim orphans As New select_SQL("SELECT itm.x_pk FROM f_item itm LEFT JOIN f_liste lst ON lst.x_liste = itm.x_liste AND lst.x_mode = itm.x_mode WHERE itm.x_mode = 'S' AND lst.x_liste IS null;", 30)
            MessageLog.Append("Found " & orphans.Data.Rows.Count & " record(s)" & Chr(13) & Chr(10))
            For Each orphan As DataRow In orphans.Data.Rows
                Call ExecSQL("DELETE FROM f_item WHERE x_pk = " & orphan.Item("x_pk"), 600)
            Next
        End If

        ' The two log tables below use fixed retentions of 10 and 30 days, not values read from
        ' configuration.
        If CheckTableExists("f_log_printer", Paramètre.Nom_BDD) Then
            MessageLog.Append("Delete f_log_printer: 10 days retention")
            Call ExecSQL("DELETE FROM f_log_printer WHERE x_chrono < date_sub(now(), interval 10 day)", 600)
        End If

        If CheckTableExists("f_log_echange_riedl", Paramètre.Nom_BDD) Then
            MessageLog.Append("Delete f_log_echange_riedl: 30 days retention")
            Call ExecSQL("DELETE FROM f_log_echange_riedl WHERE x_chrono < date_sub(now(), interval 30 day)", 3600)
        End If

        Try
            MessageLog.Append("Send user notification to the Monitoring" & Chr(13) & Chr(10))
            ' The report goes to report.php with the state passed in. As with the disk report,
            ' only 201 counts as success, and both outcomes are logged as event 12, category 3.
            Using response As System.Net.HttpWebResponse = Compose_HTTP_Request(ReportUrl, ParamList)
            If response.StatusCode <> HttpStatusCode.Created Then
                Throw New HttpQueryException("Bad Status code return: " & response.StatusCode, Nothing)
            Else
                MessageLog.Append("Execute with success")
                EventLogInfo(MessageLog.ToString(), 12, 3)
            End If
            End Using
        Catch ex As HttpQueryException
            MessageLog.Append("Message: " & ex.Message & Chr(13) & Chr(10))
            MessageLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "****") & Chr(13) & Chr(10))
            MessageLog.Append("Erreur Token ou poste " & Chr(13) & Chr(10))
            EventLogErr(MessageLog.ToString(), 12, 3)
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the form to sync-user.php, derived from the heartbeat URL, expects a JSON array of
    ''' users on 200 OK, and passes each user to Check_User. It then sets a default French language
    ''' on two profiles and disables one fixed account. A separate report to report.php is sent
    ''' afterwards, whatever the outcome of the first request.
    ''' </summary>
    Private Sub Sync_User_request(Url As String, Token As String, Poste As String, Etat As String, Message As String, Sujet As String)
        ' Synchro the user from the monitoring to the local database
        Dim request As System.Net.HttpWebRequest
        Dim response_json As System.Net.HttpWebResponse = Nothing
        Dim response_report As System.Net.HttpWebResponse = Nothing
        Dim cred As NetworkCredential
        Dim resp_stream As IO.Stream
        Dim content As String
        Dim utilisateur As UserClass
        Dim ReportUrl As String

        ' id du message de logs
        EventId = 15

        ' Set message début
        MessageLog.Append("User report" & Chr(13))
        MessageLog.Append("Url: " & Url & Chr(13))
        MessageLog.Append("Poste: " & Poste & Chr(13))
        MessageLog.Append("Etat: " & Etat & Chr(13))
        MessageLog.Append("Message: " & Message & Chr(13))

        Dim ParamList As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat.ToString,
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=SOLDETRAUSER",
            "progversion=" & ExeVersion
        }


        ' The same key=value&key=value body built from ParamList serves both the sync request and,
        ' through Compose_HTTP_Request, the report that follows.
        Dim string_message As String = String.Join("&", ParamList.ToArray())
        Dim utf8_message As Byte() = Encoding.UTF8.GetBytes(string_message)
        ReportUrl = Url.Replace("heartbeat.php", "report.php")
        Url = Url.Replace("heartbeat.php", "sync-user.php")

        If Not String.IsNullOrEmpty(Url) Then
            request = HttpWebRequest.Create(Url)
            ' With ProxyHTTP set, the request uses the configured proxy address, or the system
            ' default proxy when none is given. Without a proxy user, the process's default
            ' credentials serve both server and proxy; otherwise one NetworkCredential built from
            ' the configured user, password and domain serves both. Without ProxyHTTP, the request
            ' keeps its default proxy setting.
            If Paramètre.ProxyHTTP Then
                MessageLog.Append("Proxy: Oui" & Chr(13))
                If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                    MessageLog.Append("ProxyAddress: " & Paramètre.ProxyAddress & Chr(13))
                    Dim myProxy As New WebProxy()
                    Dim newUri As New Uri(Paramètre.ProxyAddress)
                    myProxy.Address = newUri
                    request.Proxy = myProxy
                Else
                    MessageLog.Append("ProxyAddress: Default system" & Chr(13))
                    request.Proxy = WebRequest.DefaultWebProxy
                End If
                If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                    MessageLog.Append("Proxy Identification: None" & Chr(13))
                    request.Credentials = CredentialCache.DefaultCredentials
                    request.Proxy.Credentials = CredentialCache.DefaultCredentials

                Else
                    MessageLog.Append("Proxy Identification: " & Paramètre.ProxyUser & Chr(13))
                    cred = New NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                    request.Credentials = cred
                    request.Proxy.Credentials = cred
                End If
            Else
                MessageLog.Append("Proxy: Non" & Chr(13))
            End If
            Try
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = utf8_message.Length
                request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"
                Dim stream_request As IO.Stream = request.GetRequestStream
                stream_request.Write(utf8_message, 0, utf8_message.Length)
                stream_request.Close()
                response_json = request.GetResponse
                MessageLog.Append("Status: " & response_json.StatusCode & Chr(13) & Chr(10))
                ' Users are only synchronised on 200 OK. Any other status that arrives without an
                ' exception skips the user list but still appends the success line.
                If response_json.StatusCode = HttpStatusCode.OK Then
                    resp_stream = response_json.GetResponseStream
                    Dim reader As New IO.StreamReader(resp_stream)
                    content = reader.ReadToEnd()
                    reader.Close()
                    resp_stream.Close()
                    ' The body is deserialised straight into UserClass objects. Each user is
                    ' logged as OK when actif is "1" and as Disable otherwise, and is handed to
                    ' Check_User in both cases.
                    Dim UserCollection = System.Text.Json.JsonSerializer.Deserialize(Of UserClass())(content)
                    MessageLog.Append("--------" & Chr(13) & Chr(10))
                    For Each utilisateur In UserCollection
                        If utilisateur.actif = "1" Then
                            MessageLog.Append("- " & utilisateur.prenom & " " & utilisateur.nom & " -> OK" & Chr(13) & Chr(10))
                        Else
                            MessageLog.Append("- " & utilisateur.prenom & " " & utilisateur.nom & " -> Disable" & Chr(13) & Chr(10))
                        End If
                        Call Check_User(utilisateur)
                    Next
                    MessageLog.Append("--------" & Chr(13) & Chr(10))
                    MessageLog.Append("Put lang fr_FR to ECO-DEX profil" & Chr(13) & Chr(10))
                    ' These updates run after Check_User has handled every user, so any row on
                    ' those profiles left with an empty x_lang also gets fr_FR.
                    Call ExecSQL("UPDATE f_user SET x_lang = 'fr_FR' WHERE x_profil = 'ECO-DEX' AND x_lang='';", 600)
                    MessageLog.Append("Put lang fr_FR to SOLDETRA profil" & Chr(13) & Chr(10))
                    Call ExecSQL("UPDATE f_user SET x_lang = 'fr_FR' WHERE x_profil = 'SOLDETRA' AND x_lang='';", 600)
                    MessageLog.Append("Disable ecopilote user to be conform with RGPD also HAS and ARS compliance" & Chr(13) & Chr(10))
                    Call ExecSQL("UPDATE f_user SET x_lang = 'en_GB', x_passwd='----', x_is_enabled=0, x_passwd_web='----' WHERE x_user = 'ecopilote';", 600)
                    MessageLog.Append("--------" & Chr(13) & Chr(10))
                End If
                MessageLog.Append("Execute with success")

            Catch ex As WebException
                ' ProtocolError means the server answered with an error status, which is logged as
                ' a token or poste problem with the token masked in the request line. Other
                ' statuses are connection-level failures. Both write error event 9, category 1,
                ' and the report below is attempted either way.
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    MessageLog.Append("Message: " & ex.Message & Chr(13) & Chr(10))
                    MessageLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "****") & Chr(13) & Chr(10))
                    MessageLog.Append("Erreur Token ou poste " & Chr(13) & Chr(10))
                    MessageLog.Append("Requete: " & string_message.Replace("token=" & Token, "token=****") & Chr(13) & Chr(10))
                    EventLogErr(MessageLog.ToString(), 9, 1)
                    Console.WriteLine("Error Token or Poste, check event log")
                Else
                    MessageLog.Append("Erreur envoi des informations de monitoring: " & ex.Message & Chr(13) & Chr(10))
                    MessageLog.Append("Statut: " & ex.Status.ToString & Chr(13) & Chr(10))
                    EventLogErr(MessageLog.ToString(), 9, 1)
                    Console.WriteLine("Error sending to the monitoring, check event log")
                End If
            Finally
                If response_json IsNot Nothing Then response_json.Close()
            End Try
            Try
                MessageLog.Append("Send user notification to the Monitoring" & Chr(13) & Chr(10))
                response_report = Compose_HTTP_Request(ReportUrl, ParamList)
                If response_report.StatusCode <> HttpStatusCode.Created Then
                    Throw New HttpQueryException("Bad Status code return: " & response_report.StatusCode, Nothing)
                Else
                    MessageLog.Append("Execute with success")
                    EventLogInfo(MessageLog.ToString(), 15, 3)
                End If
            Catch ex As HttpQueryException
                MessageLog.Append("Message: " & ex.Message & Chr(13) & Chr(10))
                MessageLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "****") & Chr(13) & Chr(10))
                MessageLog.Append("Erreur Token ou poste " & Chr(13) & Chr(10))
                MessageLog.Append("Requete: " & string_message.Replace("token=" & Token, "token=****") & Chr(13) & Chr(10))
                EventLogErr(MessageLog.ToString(), 15, 3)
                Console.WriteLine(ex.Message)
            Finally
                If response_report IsNot Nothing Then response_report.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Posts the backup result to report.php with program name MYSQLBACKUP and logs event 8,
    ''' category 3. The proxy handling is the same as in Sync_User_request.
    ''' </summary>
    Private Sub Send_Backup_Request(Url As String, Token As String, Poste As String, Etat As String, Message As String, Sujet As String)
        MessageLog.Append("Backup report" & Chr(13))
        MessageLog.Append("Url: " & Url & Chr(13))
        MessageLog.Append("Poste: " & Poste & Chr(13))
        MessageLog.Append("Etat: " & Etat & Chr(13))
        MessageLog.Append("Message: " & Message & Chr(13))
        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim cred As NetworkCredential
        Dim resp_stream As IO.Stream
        Dim Content As String
        Dim ParamList As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat.ToString,
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=MYSQLBACKUP",
            "progversion=" & ExeVersion
        }
        Dim string_message As String = String.Join("&", ParamList.ToArray())
        Dim utf8_message As Byte() = Encoding.UTF8.GetBytes(string_message)

        Url = Url.Replace("heartbeat.php", "report.php")
        If Not String.IsNullOrEmpty(Url) Then
            request = HttpWebRequest.Create(Url)
            If Paramètre.ProxyHTTP Then
                MessageLog.Append("Proxy: Oui" & Chr(13))
                If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                    MessageLog.Append("ProxyAddress: " & Paramètre.ProxyAddress & Chr(13))
                    Dim myProxy As New WebProxy()
                    Dim newUri As New Uri(Paramètre.ProxyAddress)
                    myProxy.Address = newUri
                    request.Proxy = myProxy
                Else
                    MessageLog.Append("ProxyAddress: Default system" & Chr(13))
                    request.Proxy = WebRequest.DefaultWebProxy
                End If
                If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                    MessageLog.Append("Proxy Identification: None" & Chr(13))
                    request.Credentials = CredentialCache.DefaultCredentials
                    request.Proxy.Credentials = CredentialCache.DefaultCredentials

                Else
                    MessageLog.Append("Proxy Identification: " & Paramètre.ProxyUser & Chr(13))
                    cred = New NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                    request.Credentials = cred
                    request.Proxy.Credentials = cred
                End If
            Else
                MessageLog.Append("Proxy: Non" & Chr(13))
            End If
            Try
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = utf8_message.Length
                request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"
                Dim stream_request As IO.Stream = request.GetRequestStream
                stream_request.Write(utf8_message, 0, utf8_message.Length)
                stream_request.Close()
                response = request.GetResponse
                MessageLog.Append("Status: " & response.StatusCode & Chr(13) & Chr(10))

                ' A 200 body is logged, but only 201 Created counts as success. Any other status
                ' raises a WebException built from a message alone, whose Status is UnknownError,
                ' so the catch logs it through the connection-error branch rather than the token
                ' branch.
                If response.StatusCode = HttpStatusCode.OK Then
                    resp_stream = response.GetResponseStream
                    Dim reader As New IO.StreamReader(resp_stream)
                    Content = reader.ReadToEnd()
                    MessageLog.Append("--------" & Chr(13) & Chr(10) & Content.ToString & Chr(13) & Chr(10) & "--------" & Chr(13) & Chr(10))
                    reader.Close()
                    resp_stream.Close()
                End If
                If response.StatusCode <> HttpStatusCode.Created Then
                    Throw New WebException("Bad Status code return: " & response.StatusCode)
                Else
                    MessageLog.Append("Execute with success")
                    EventLogInfo(MessageLog.ToString(), 8, 3)
                End If
            Catch ex As WebException
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    MessageLog.Append("Message: " & ex.Message & Chr(13) & Chr(10))
                    MessageLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "****") & Chr(13) & Chr(10))
                    MessageLog.Append("Erreur Token ou poste " & Chr(13) & Chr(10))
                    MessageLog.Append("Requete: " & string_message.Replace("token=" & Token, "token=****") & Chr(13) & Chr(10))
                    EventLogErr(MessageLog.ToString(), 8, 3)
                    Console.WriteLine("Error Token or Poste, check event log")
                Else
                    MessageLog.Append("Erreur envoi des informations de monitoring: " & ex.Message & Chr(13) & Chr(10))
                    MessageLog.Append("Statut: " & ex.Status.ToString & Chr(13) & Chr(10))
                    EventLogErr(MessageLog.ToString(), 8, 3)
                    Console.WriteLine("Error sending to the monitoring, check event log")
                End If
            Finally
                If response IsNot Nothing Then response.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Posts the order's state, code, message and program identity to the configured heartbeat URL.
    ''' Unlike the other senders, it sets Proxy to Nothing when ProxyHTTP is off, so the system
    ''' proxy is not used. Both outcomes are logged with the module-level EventId and CategoryId
    ''' chosen in Upload_Fichier. A server error status is written only as a warning, while other
    ''' failures are written as errors.
    ''' </summary>
    Private Sub Send_heartbeat_Request(Url As String, Token As String, Poste As String, Etat As String, Message As String, Sujet As String, EtatCode As Integer)

        MessageLog.Append("Url: " & Url & Chr(13))
        MessageLog.Append("Poste: " & Poste & Chr(13))
        MessageLog.Append("Etat: " & Etat & "(" & EtatCode & ")" & Chr(13))
        MessageLog.Append("Message: " & Message & Chr(13))

        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim cred As NetworkCredential
        Dim resp_stream As IO.Stream
        Dim Content As String
        ' EtatCode is sent as code, so the monitoring receives the same number the event log uses,
        ' such as 61 for CuFinie.
        Dim ParamList As List(Of String) = New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat.ToString,
            "code=" & EtatCode.ToString,
            "message=" & Message,
            "sujet=" & Sujet,
            "progname=" & ProgramName,
            "progversion=" & ExeVersion
        }
        Dim string_message As String = String.Join("&", ParamList.ToArray())
        Dim utf8_message As Byte() = Encoding.UTF8.GetBytes(string_message)

        If Not String.IsNullOrEmpty(Url) Then
            request = HttpWebRequest.Create(Url)
            If Paramètre.ProxyHTTP Then
                MessageLog.Append("Proxy: Oui" & Chr(13))
                If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                    MessageLog.Append("ProxyAddress: " & Paramètre.ProxyAddress & Chr(13))
                    Dim myProxy As New WebProxy()
                    Dim newUri As New Uri(Paramètre.ProxyAddress)
                    myProxy.Address = newUri
                    request.Proxy = myProxy
                Else
                    MessageLog.Append("ProxyAddress: Default system" & Chr(13))
                    request.Proxy = WebRequest.DefaultWebProxy
                End If
                If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                    MessageLog.Append("Proxy Identification: None" & Chr(13))
                    request.Credentials = CredentialCache.DefaultCredentials
                    request.Proxy.Credentials = CredentialCache.DefaultCredentials

                Else
                    MessageLog.Append("Proxy Identification: " & Paramètre.ProxyUser & Chr(13))
                    cred = New NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                    request.Credentials = cred
                    request.Proxy.Credentials = cred
                End If
            Else
                request.Proxy = Nothing
                MessageLog.Append("Proxy: Non" & Chr(13))
            End If
            Try
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = utf8_message.Length
                request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"
                Dim stream_request As IO.Stream = request.GetRequestStream
                stream_request.Write(utf8_message, 0, utf8_message.Length)
                stream_request.Close()
                response = Nothing
                response = request.GetResponse
                MessageLog.Append("Status: " & response.StatusCode & Chr(13) & Chr(10))

                If response.StatusCode = HttpStatusCode.OK Then
                    resp_stream = response.GetResponseStream
                    Dim reader As New IO.StreamReader(resp_stream)
                    Content = reader.ReadToEnd()
                    MessageLog.Append("--------" & Chr(13) & Chr(10) & Content.ToString & Chr(13) & Chr(10) & "--------" & Chr(13) & Chr(10))
                    reader.Close()
                    resp_stream.Close()
                End If
                ' As in Send_Backup_Request, a 200 response is logged but then handled as a
                ' failure through the connection-error branch, because only 201 counts as success.
                If response.StatusCode <> HttpStatusCode.Created Then
                    Throw New WebException("Bad Status code return: " & response.StatusCode)
                Else
                    MessageLog.Append("Execute with success")
                    EventLogInfo(MessageLog.ToString(), EventId, CategoryId)
                End If
            Catch ex As WebException
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    MessageLog.Append("Message: " & ex.Message & Chr(13) & Chr(10))
                    MessageLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "****") & Chr(13) & Chr(10))
                    MessageLog.Append("Erreur Token ou poste " & Chr(13) & Chr(10))
                    MessageLog.Append("Requete: " & string_message.Replace("token=" & Token, "token=****") & Chr(13) & Chr(10))
                    EventLogWarning(MessageLog.ToString(), EventId, CategoryId)
                    Console.WriteLine("Error Token or Poste, check event log")
                Else
                    MessageLog.Append("Erreur envoi des informations de monitoring: " & ex.Message & Chr(13) & Chr(10))
                    MessageLog.Append("Statut: " & ex.Status.ToString & Chr(13) & Chr(10))
                    EventLogErr(MessageLog.ToString(), EventId, CategoryId)
                    Console.WriteLine("Error sending to the monitoring, check event log")
                End If
            Finally
                If response IsNot Nothing Then response.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shared POST helper for the report calls. It builds the form body, applies the same proxy
    ''' settings as Sync_User_request, and returns the response without checking its status.
    ''' WebExceptions become HttpQueryException with the original kept as inner exception, and
    ''' ProtocolError maps to the token or poste message. The caller must close the returned
    ''' response.
    ''' </summary>
    Public Function Compose_HTTP_Request(UrlQuery As String, ParamList As List(Of String)) As System.Net.HttpWebResponse
        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse
        Dim cred As NetworkCredential
        Dim string_message As String = String.Join("&", ParamList.ToArray())
        Dim utf8_message As Byte() = Encoding.UTF8.GetBytes(string_message)
        request = HttpWebRequest.Create(UrlQuery)
        If Paramètre.ProxyHTTP Then
            MessageLog.Append("Proxy: Oui" & Chr(13))
            If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                MessageLog.Append("ProxyAddress: " & Paramètre.ProxyAddress & Chr(13))
                Dim myProxy As New WebProxy()
                Dim newUri As New Uri(Paramètre.ProxyAddress)
                myProxy.Address = newUri
                request.Proxy = myProxy
            Else
                MessageLog.Append("ProxyAddress: Default system" & Chr(13))
                request.Proxy = WebRequest.DefaultWebProxy
            End If
            If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                MessageLog.Append("Proxy Identification: None" & Chr(13))
                request.Credentials = CredentialCache.DefaultCredentials
                request.Proxy.Credentials = CredentialCache.DefaultCredentials
            Else
                MessageLog.Append("Proxy Identification: " & Paramètre.ProxyUser & Chr(13))
                cred = New NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                request.Credentials = cred
                request.Proxy.Credentials = cred
            End If
        Else
            MessageLog.Append("Proxy: Non" & Chr(13))
        End If

        Try
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = utf8_message.Length
            request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"
            Dim stream_request As IO.Stream = request.GetRequestStream
            stream_request.Write(utf8_message, 0, utf8_message.Length)
            stream_request.Close()
            response = request.GetResponse
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                Throw New HttpQueryException("Error Token or Poste, check event log", ex)
            Else
                Throw New HttpQueryException("Error sending to the monitoring, check event log", ex)
            End If
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Formats a byte count with base-1024 suffixes and one decimal. The suffix index is floor(log
    ''' base 1024): 1536 gives 1.058, so place is 1, 1536/1024 = 1.5, and the result is 1.5KB. Zero
    ''' is returned early because Log(0) is negative infinity. Long values stay below 1024^7, so
    ''' place never goes past the EB index 6. The decimal separator follows the current culture.
    ''' </summary>
    Private Function BytesToString(ByVal byteCount As Long) As String
        Dim suf() As String = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        If (byteCount = 0) Then
            Return "0" & suf(0)
        End If
        ' The absolute value drives the suffix choice, and Math.Sign puts the minus sign back
        ' afterwards, so -2048 gives -2KB.
        Dim bytes As Long = Math.Abs(byteCount)
        Dim place As Integer = Convert.ToInt32(Math.Floor(Math.Log(bytes, 1024)))
        Dim num As Double = Math.Round(bytes / Math.Pow(1024, place), 1)
        Return (Math.Sign(byteCount) * num).ToString() + suf(place)
    End Function

    ''' <summary>
    ''' Reads the whole response body as text with StreamReader's default UTF-8 decoding, which also
    ''' recognises a byte-order mark, and closes the stream. The response itself is still the
    ''' caller's to close.
    ''' </summary>
    Public Function Decode_Body_Response(HttpResp As HttpWebResponse) As String

        Dim resp_stream As IO.Stream = HttpResp.GetResponseStream
        Dim reader As New IO.StreamReader(resp_stream)
        Dim Contenu As String = reader.ReadToEnd()

        reader.Close()
        resp_stream.Close()

        Return Contenu

    End Function

    ''' <summary>
    ''' The three writers differ only in entry type. They default to event 1, category 0, and write
    ''' through PrescEvent, whose Source Main sets at startup.
    ''' </summary>
    Public Sub EventLogInfo(Message As String, Optional EventID As Integer = 1, Optional CategoryId As Short = 0)
        PrescEvent.WriteEntry(Message, EventLogEntryType.Information, EventID, CategoryId)
    End Sub

    Public Sub EventLogWarning(Message As String, Optional EventID As Integer = 1, Optional CategoryId As Short = 0)
        PrescEvent.WriteEntry(Message, EventLogEntryType.Warning, EventID, CategoryId)
    End Sub

    Public Sub EventLogErr(Message As String, Optional EventID As Integer = 1, Optional CategoryId As Short = 0)
        PrescEvent.WriteEntry(Message, EventLogEntryType.Error, EventID, CategoryId)
    End Sub

End Module
