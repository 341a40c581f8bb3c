' Holds program-wide shared state: one MySQL connection, one command and one settings object,
' public so every module uses the same instances. It also defines the numeric category and event
' identifiers.
Imports MySql.Data.MySqlClient

Public Module modConstante
    Public Connexion As New MySqlConnection
    Public MySQLStrBuild As MySqlConnectionStringBuilder
    Public Command As New MySqlCommand
    Public Paramètre As New modParamètres("median", "localhost", "root", "root", "3306", False, False, "", "", "", "", "X:\Median\Partage\Log\Purge\", "30", True, "2", False, "utf8mb4_0900_ai_ci", "utf8mb4", False, False, "", "D:\Median\Partage", "suivi_production", "")

    ''' <summary>
    ''' Categories from 30 upward are ten apart, so CycleType.EventId can add a step value (0, 1, 5
    ''' or 9) and stay in that category's block: Coupe 70 plus Repartie 5 gives 75.
    ''' </summary>
    Public Enum Category_Id
        General = 1
        Presence = 2
        System = 3
        Database = 4
        Attente = 30
        Remplissage = 40
        CycleDeNuit = 50
        Cueillette = 60
        Coupe = 70
        Retour = 80
    End Enum
    Public Enum Event_Id
        General = 1
        Presence = 2
        DebutMaintenance = 3
        FinMaintenance = 4
        Database = 5
        PingPong = 6
        Backup = 8
        UpdateFail = 9
        PurgeBackup = 12
        SyncUser = 15
        DbMaintenance = 18
        ServeurCheck = 19
        ToolVersions = 21
        ProductionStats = 22
        DataCheck = 23
        Cycle = 20
        PointArret = 90
        ErrOnduleur = 91
        Inconnu = 99
    End Enum

End Module
