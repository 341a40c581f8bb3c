Imports System.Configuration

''' <summary>
''' Groups database, FTP, proxy, purge and table-maintenance settings behind plain properties;
''' numbers such as Port_BDD, PurgeDay and BinLogDay are held as text, so callers parse them.
''' </summary>
Public Class modParamètres

    ''' <summary>
    ''' Kept open after construction so ModifieParamètre can write back to the same file.
    ''' </summary>
    Private config As Configuration

    'Section BDD MySQLS
    Private _Nom_BDD As String
    Public Property Nom_BDD As String
        Get
            Return _Nom_BDD
        End Get
        Set(value As String)
            _Nom_BDD = value
        End Set
    End Property

    Private _Adresse_IP_BDD As String
    Public Property Adresse_IP_BDD As String
        Get
            Return _Adresse_IP_BDD
        End Get
        Set(value As String)
            _Adresse_IP_BDD = value
        End Set
    End Property

    Private _Login_BDD As String
    Public Property Login_BDD As String
        Get
            Return _Login_BDD
        End Get
        Set(value As String)
            _Login_BDD = value
        End Set
    End Property

    ''' <summary>
    ''' Passed in by the constructor and stored as plain text in the .param file, as are PassFTP and
    ''' ProxyPass.
    ''' </summary>
    Private _MotDePasse_BDD As String
    Public Property MotDePasse_BDD As String
        Get
            Return _MotDePasse_BDD
        End Get
        Set(value As String)
            _MotDePasse_BDD = value
        End Set
    End Property

    Private _Port_BDD As String
    Public Property Port_BDD As String
        Get
            Return _Port_BDD
        End Get
        Set(value As String)
            _Port_BDD = value
        End Set
    End Property

    Private _AdresseFTP As String
    Public Property AdresseFTP As String
        Get
            Return _AdresseFTP
        End Get
        Set(value As String)
            _AdresseFTP = value
        End Set
    End Property

    Private _UserFTP As String
    Public Property UserFTP As String
        Get
            Return _UserFTP
        End Get
        Set(value As String)
            _UserFTP = value
        End Set
    End Property

    Private _PassFTP As String
    Public Property PassFTP As String
        Get
            Return _PassFTP
        End Get
        Set(value As String)
            _PassFTP = value
        End Set
    End Property

    ''' <summary>
    ''' Boolean settings are stored in the file as the text True or False; the constructor converts
    ''' that text back when loading, so a value such as yes makes construction fail with
    ''' InvalidCastException.
    ''' </summary>
    Private _CueilletteTC2 As Boolean
    Public Property CueilletteTC2 As Boolean
        Get
            Return _CueilletteTC2
        End Get
        Set(value As Boolean)
            _CueilletteTC2 = value
        End Set
    End Property

    Private _SansFTP As Boolean
    Public Property SansFTP As Boolean
        Get
            Return _SansFTP
        End Get
        Set(value As Boolean)
            _SansFTP = value
        End Set
    End Property

    Private _AvecHTTP As Boolean
    Public Property AvecHTTP As Boolean
        Get
            Return _AvecHTTP
        End Get
        Set(value As Boolean)
            _AvecHTTP = value
        End Set
    End Property

    Private _SFTP As Boolean
    Public Property SFTP As Boolean
        Get
            Return _SFTP
        End Get
        Set(value As Boolean)
            _SFTP = value
        End Set
    End Property

    Private _LettreDisque As String
    Public Property LettreDisque As String
        Get
            Return _LettreDisque
        End Get
        Set(value As String)
            _LettreDisque = value
        End Set
    End Property

    Private _ProxyHTTP As Boolean
    Public Property ProxyHTTP As Boolean
        Get
            Return _ProxyHTTP
        End Get
        Set(value As Boolean)
            _ProxyHTTP = value
        End Set
    End Property

    Private _ProxyUser As String
    Public Property ProxyUser As String
        Get
            Return _ProxyUser
        End Get
        Set(value As String)
            _ProxyUser = value
        End Set
    End Property

    Private _ProxyPass As String
    Public Property ProxyPass As String
        Get
            Return _ProxyPass
        End Get
        Set(value As String)
            _ProxyPass = value
        End Set
    End Property

    Private _ProxyDomain As String
    Public Property ProxyDomain As String
        Get
            Return _ProxyDomain
        End Get
        Set(value As String)
            _ProxyDomain = value
        End Set
    End Property

    Private _ProxyAddress As String
    Public Property ProxyAddress As String
        Get
            Return _ProxyAddress
        End Get
        Set(value As String)
            _ProxyAddress = value
        End Set
    End Property

    Private _PurgeDir As String
    Public Property PurgeDir As String
        Get
            Return _PurgeDir
        End Get
        Set(value As String)
            _PurgeDir = value
        End Set
    End Property

    ''' <summary>
    ''' The default "30", like the BinLogDay default "2", stays a string; nothing here checks that
    ''' it is numeric.
    ''' </summary>
    Private _PurgeDay As String
    Public Property PurgeDay As String
        Get
            Return _PurgeDay
        End Get
        Set(value As String)
            _PurgeDay = value
        End Set
    End Property

    Private _BinLogDay As String
    Public Property BinLogDay As String
        Get
            Return _BinLogDay
        End Get
        Set(value As String)
            _BinLogDay = value
        End Set
    End Property


    ' update DB table structure
    Private _TableCollate As Boolean
    Public Property TableCollate As Boolean
        Get
            Return _TableCollate
        End Get
        Set(value As Boolean)
            _TableCollate = value
        End Set
    End Property

    ''' <summary>
    ''' The default collation utf8mb4_0900_ai_ci pairs with the utf8mb4 default of DbCharset;
    ''' nothing here checks that the two stay consistent if one is edited in the file.
    ''' </summary>
    Private _DbCollation As String
    Public Property DbCollation As String
        Get
            Return _DbCollation
        End Get
        Set(value As String)
            _DbCollation = value
        End Set
    End Property

    Private _DbCharset As String
    Public Property DbCharset As String
        Get
            Return _DbCharset
        End Get
        Set(value As String)
            _DbCharset = value
        End Set
    End Property

    Private _ConvertInnoDB As Boolean
    Public Property ConvertInnoDB As Boolean
        Get
            Return _ConvertInnoDB
        End Get
        Set(value As Boolean)
            _ConvertInnoDB = value
        End Set
    End Property

    Private _DoOptimize As Boolean
    Public Property DoOptimize As Boolean
        Get
            Return _DoOptimize
        End Get
        Set(value As Boolean)
            _DoOptimize = value
        End Set
    End Property

    ' MySQL Tls parameter
    Private _TlsVersion As String
    ''' <summary>
    ''' Defaults to empty text, which is seeded into the file as an empty value.
    ''' </summary>
    Public Property TlsVersion As String
        Get
            Return _TlsVersion
        End Get
        Set(value As String)
            _TlsVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Example: with PurgeDay=15 already in the file and the default "30" passed, _PurgeDay becomes
    ''' "15"; on a first run with no file, each loaded key is added with its argument and the
    ''' property equals that argument.
    ''' </summary>
    Public Sub New(Optional Nom_BDD As String = "median", Optional Adresse_IP_BDD As String = "localhost", Optional Login_BDD As String = "root", Optional MotDePasse_BDD As String = "root", Optional Port_BDD As String = "3306", Optional AdresseFTP As String = "ftp.files.example", Optional UserFTP As String = "demo-ftp",
                   Optional PassFTP As String = "CHANGE_ME", Optional CueilletteTC2 As Boolean = False, Optional SansFTP As Boolean = False, Optional SFTP As Boolean = False, Optional LettreDisque As String = "C",
                   Optional AvecHTTP As Boolean = False, Optional ProxyHTTP As Boolean = False, Optional ProxyUser As String = "", Optional ProxyPass As String = "", Optional ProxyDomain As String = "", Optional ProxyAddress As String = "",
                   Optional PurgeDir As String = "X:\Median\Partage\Log\Purge\", Optional PurgeDay As String = "30", Optional BinLogDay As String = "2",
                   Optional TableCollate As Boolean = False, Optional DbCollation As String = "utf8mb4_0900_ai_ci", Optional DbCharset As String = "utf8mb4",
                   Optional ConvertInnoDB As Boolean = False, Optional DoOptimize As Boolean = False, Optional TlsVersion As String = "")

        ' Must come first: config is Nothing until this runs, and every AffecteParamètre call
        ' below reads through it.
        Me.InitFichierParam()

        'BaseSQL
        AffecteParamètre("Adresse_IP_BDD", Adresse_IP_BDD, Me._Adresse_IP_BDD)
        AffecteParamètre("Login_BDD", Login_BDD, Me._Login_BDD)
        AffecteParamètre("MotDePasse_BDD", MotDePasse_BDD, Me._MotDePasse_BDD)
        AffecteParamètre("Nom_BDD", Nom_BDD, Me._Nom_BDD)

        AffecteParamètre("Adresse_FTP", AdresseFTP, Me._AdresseFTP)
        AffecteParamètre("User_FTP", UserFTP, Me._UserFTP)
        AffecteParamètre("PassFTP", PassFTP, Me._PassFTP)
        ' These Boolean fields go through a String ByRef parameter, so VB passes a converted
        ' temporary and copies the result back into the field after the call.
        AffecteParamètre("CueilletteTC2", CueilletteTC2, Me._CueilletteTC2)
        AffecteParamètre("SansFTP", SansFTP, Me._SansFTP)
        AffecteParamètre("SFTP", SFTP, Me._SFTP)
        AffecteParamètre("LettreDisque", LettreDisque, Me._LettreDisque)
        AffecteParamètre("AvecHTTP", AvecHTTP, Me._AvecHTTP)
        AffecteParamètre("ProxyHTTP", ProxyHTTP, Me._ProxyHTTP)
        ' The file keys are spelled ProxyUSER, ProxyPASS, ProxyDOMAIN and ProxyADDRESS, which is
        ' how they are added to the .param file.
        AffecteParamètre("ProxyUSER", ProxyUser, Me._ProxyUser)
        AffecteParamètre("ProxyPASS", ProxyPass, Me._ProxyPass)
        AffecteParamètre("ProxyDOMAIN", ProxyDomain, Me._ProxyDomain)
        AffecteParamètre("ProxyADDRESS", ProxyAddress, Me._ProxyAddress)

        AffecteParamètre("PurgeDir", PurgeDir, Me._PurgeDir)
        AffecteParamètre("PurgeDay", PurgeDay, Me._PurgeDay)
        AffecteParamètre("BinLogDay", BinLogDay, Me._BinLogDay)

        AffecteParamètre("TableCollate", TableCollate, Me._TableCollate)
        AffecteParamètre("DbCollation", DbCollation, Me._DbCollation)
        AffecteParamètre("DbCharset", DbCharset, Me._DbCharset)
        AffecteParamètre("ConvertInnoDB", ConvertInnoDB, Me._ConvertInnoDB)
        AffecteParamètre("DoOptimize", DoOptimize, Me._DoOptimize)

        AffecteParamètre("TlsVersion", TlsVersion, Me._TlsVersion)

        ' Minimal mode writes the keys added above, so a first run leaves a file listing the
        ' seeded defaults for later editing; a run that added nothing leaves the content as it
        ' was.
        config.Save(ConfigurationSaveMode.Minimal)

    End Sub

    ''' <summary>
    ''' Builds the path from the first command-line element, the program's own path, so Tool.exe
    ''' becomes Tool.exe.param. Opening a file that does not exist yet gives an empty configuration,
    ''' which Save later creates on disk.
    ''' </summary>
    Private Sub InitFichierParam()
        ' Fichier de config
        Dim ConfigFile As String = System.Environment.GetCommandLineArgs(0) + ".param"
        ' Fichier de config
        Dim configFileMap = New ExeConfigurationFileMap With {
            .ExeConfigFilename = ConfigFile
        }
        config = ConfigurationManager.OpenMappedExeConfiguration(configFileMap, ConfigurationUserLevel.None)
    End Sub

    ''' <summary>
    ''' Adds the key with Valeur only when it is absent, then always reads the value back from the
    ''' configuration, so an existing entry overrides Valeur; a newly added key stays in memory
    ''' until config is saved.
    ''' </summary>
    Private Sub AffecteParamètre(Clé As String, Valeur As String, ByRef Variable As String)
        If IsNothing(config.AppSettings.Settings(Clé)) Then
            config.AppSettings.Settings.Add(Clé, Valeur)
        End If
        Variable = config.AppSettings.Settings(Clé).Value
    End Sub

    ''' <summary>
    ''' Requires the key to exist already, since Settings(Clé) yields Nothing for an unknown key and
    ''' setting Value on it throws. Modified mode then writes the change to the .param file at once,
    ''' but the matching backing field is not updated here.
    ''' </summary>
    Private Sub ModifieParamètre(Clé As String, Valeur As String)
        config.AppSettings.Settings(Clé).Value = Valeur
        config.Save(ConfigurationSaveMode.Modified)
    End Sub

End Class
