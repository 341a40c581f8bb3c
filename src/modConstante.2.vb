' Keeps program-wide shared state: one settings object, a single MySQL connection and command that
' all callers share, and fixed numeric codes for events and their categories.
Imports MySql.Data.MySqlClient

Public Module modConstante
	''' <summary>
	''' Constructing this reads or creates the .param file; these arguments only seed keys the file
	''' lacks, so values already in the file win.
	''' </summary>
	Public Paramètre As New modParamètres("median", "localhost", "root", "root", "3306", "ftp.files.example", "demo-ftp", "CHANGE_ME", False, False, False, "C", False, False, "", "", "", "", "X:\Median\Partage\Log\Purge\", "30", "2", False, "utf8mb4_0900_ai_ci", "utf8mb4", False, False, "")
	Public MySQLStrBuild As MySqlConnectionStringBuilder
	Public Connexion As New MySqlConnection
	Public Command As New MySqlCommand
	Public Enum Event_Id
		General = 1
		Presence = 2
		DebutMaintenance = 3
		FinMaintenance = 4
		Database = 5
		PingPong = 6
		Backup = 8
		PurgeBackup = 12
		SyncUser = 15
		DbMaintenance = 18
		ServeurCheck = 19
		Cycle = 20
		CYNDemarre = 50
		CYNFini = 51
		CYNReparti = 55
		CYNTimeOut = 59
		CuDemarree = 60
		CuFinie = 61
		CuRepartie = 65
		CuTimeOut = 69
		CoDemarree = 70
		CoFinie = 71
		CoRepartie = 75
		CoTimeOut = 79
		PointArret = 90
		ErrOnduleur = 91
		Inconnu = 99
	End Enum
	Public Enum Category_Id
		General = 1
		Presence = 2
		System = 3
		Database = 4
		CycleDeNuit = 50
		Cueillette = 60
		Coupe = 70
		Retour = 80
	End Enum

End Module
