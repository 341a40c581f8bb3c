' Loads the program's database, proxy, purge and share settings from an appSettings file that sits
' beside the executable. Construction opens the file first. Each key missing from the file is then
' added with its constructor default, and every field takes whatever value the file holds. The
' whole file is saved afterwards, so a first run writes out a complete file. An older IhmPaths key
' is migrated into DossierPartage during the same pass.
Imports System.Configuration
Public Class modParamètres
#Region "DECLARATION"
    ''' <summary>
    ''' Opened once by InitFichierParam and shared by every method below; nothing else may touch it
    ''' before that call.
    ''' </summary>
    Dim config As Configuration

    Private _Nom_BDD As String
    Private _Adresse_IP_BDD As String
    Private _Login_BDD As String
    Private _MotDePasse_BDD As String
    ''' <summary>
    ''' Port, purge days and binlog days are kept as the text stored in the file; callers convert
    ''' them to numbers themselves.
    ''' </summary>
    Private _Port_BDD As String
    Private _CueilletteTC2 As Boolean
    Private _ProxyHTTP As Boolean
    Private _ProxyUser As String
    Private _ProxyPass As String
    Private _ProxyDomain As String
    Private _ProxyAddress As String
    Private _PurgeDir As String
    Private _PurgeDay As String
    Private _PurgeArchive As Boolean
    Private _BinLogDay As String
    Private _TableCollate As Boolean
    Private _DbCollation As String
    Private _DbCharset As String
    Private _ConvertInnoDB As Boolean
    Private _DoOptimize As Boolean
    Private _TlsVersion As String
    Private _DossierPartage As String
    Private _SuiviProdBDD As String
    Private _DataCheckDisabled As String

#End Region
#Region "PROPRIETE(GET SET)"
    ''' <summary>
    ''' Setters change only the in-memory field, not the .param file; the file keeps the value that
    ''' was loaded at construction.
    ''' </summary>
    Public Property Nom_BDD() As String
        Get
            Return _Nom_BDD
        End Get
        Set(value As String)
            _Nom_BDD = value
        End Set
    End Property
    Public Property Adresse_IP_BDD() As String
        Get
            Return _Adresse_IP_BDD
        End Get
        Set(value As String)
            _Adresse_IP_BDD = value
        End Set
    End Property
    Public Property Login_BDD() As String
        Get
            Return _Login_BDD
        End Get
        Set(value As String)
            _Login_BDD = value
        End Set
    End Property
    Public Property MotDePasse_BDD() As String
        Get
            Return _MotDePasse_BDD
        End Get
        Set(value As String)
            _MotDePasse_BDD = value
        End Set
    End Property
    Public Property Port_BDD() As String
        Get
            Return _Port_BDD
        End Get
        Set(value As String)
            _Port_BDD = value
        End Set
    End Property
    Public Property CueilletteTC2() As Boolean
        Get
            Return _CueilletteTC2
        End Get
        Set(value As Boolean)
            _CueilletteTC2 = value
        End Set
    End Property
    Public Property ProxyHTTP() As Boolean
        Get
            Return _ProxyHTTP
        End Get
        Set(value As Boolean)
            _ProxyHTTP = value
        End Set
    End Property
    Public Property ProxyUser() As String
        Get
            Return _ProxyUser
        End Get
        Set(value As String)
            _ProxyUser = value
        End Set
    End Property
    Public Property ProxyPass() As String
        Get
            Return _ProxyPass
        End Get
        Set(value As String)
            _ProxyPass = value
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return _ProxyDomain
        End Get
        Set(value As String)
            _ProxyDomain = value
        End Set
    End Property
    Public Property ProxyAddress() As String
        Get
            Return _ProxyAddress
        End Get
        Set(value As String)
            _ProxyAddress = value
        End Set
    End Property
    Public Property PurgeDir() As String
        Get
            Return _PurgeDir
        End Get
        Set(value As String)
            _PurgeDir = value
        End Set
    End Property
    Public Property PurgeDay() As String
        Get
            Return _PurgeDay
        End Get
        Set(value As String)
            _PurgeDay = value
        End Set
    End Property
    Public Property PurgeArchive() As Boolean
        Get
            Return _PurgeArchive
        End Get
        Set(value As Boolean)
            _PurgeArchive = value
        End Set
    End Property
    Public Property BinLogDay() As String
        Get
            Return _BinLogDay
        End Get
        Set(value As String)
            _BinLogDay = value
        End Set
    End Property
    Public Property TableCollate() As Boolean
        Get
            Return _TableCollate
        End Get
        Set(value As Boolean)
            _TableCollate = value
        End Set
    End Property

    Public Property DbCollation() As String
        Get
            Return _DbCollation
        End Get
        Set(value As String)
            _DbCollation = value
        End Set
    End Property

    Public Property DbCharset() As String
        Get
            Return _DbCharset
        End Get
        Set(value As String)
            _DbCharset = value
        End Set
    End Property

    Public Property ConvertInnoDB() As Boolean
        Get
            Return _ConvertInnoDB
        End Get
        Set(value As Boolean)
            _ConvertInnoDB = value
        End Set
    End Property

    Public Property DoOptimize() As Boolean
        Get
            Return _DoOptimize
        End Get
        Set(value As Boolean)
            _DoOptimize = value
        End Set
    End Property

    Public Property TlsVersion() As String
        Get
            Return _TlsVersion
        End Get
        Set(value As String)
            _TlsVersion = value
        End Set
    End Property

    Public Property DossierPartage() As String
        Get
            Return _DossierPartage
        End Get
        Set(value As String)
            _DossierPartage = value
        End Set
    End Property

    Public Property SuiviProdBDD() As String
        Get
            Return _SuiviProdBDD
        End Get
        Set(value As String)
            _SuiviProdBDD = value
        End Set
    End Property
    Public Property DataCheckDisabled() As String
        Get
            Return _DataCheckDisabled
        End Get
        Set(value As String)
            _DataCheckDisabled = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Arguments are defaults only: when a key already exists in the file, its stored value wins
    ''' over the argument passed here.
    ''' </summary>
    Public Sub New(Optional Nom_BDD As String = "median", Optional Adresse_IP_BDD As String = "localhost",
                   Optional Login_BDD As String = "root", Optional MotDePasse_BDD As String = "root",
                   Optional Port_BDD As String = "3306", Optional CueilletteTC2 As Boolean = False,
                   Optional ProxyHTTP As Boolean = False, Optional ProxyUser As String = "",
                   Optional ProxyPass As String = "", Optional ProxyDomain As String = "",
                   Optional ProxyAddress As String = "", Optional PurgeDir As String = "X:\Median\Partage\Log\Purge\",
                   Optional PurgeDay As String = "30", Optional PurgeArchive As Boolean = True, Optional BinLogDay As String = "2",
                   Optional TableCollate As Boolean = False, Optional DbCollation As String = "utf8mb4_0900_ai_ci",
                   Optional DbCharset As String = "utf8mb4", Optional ConvertInnoDB As Boolean = False,
                   Optional DoOptimize As Boolean = False, Optional TlsVersion As String = "", Optional DossierPartage As String = "D:\Median\Partage",
                   Optional SuiviProdBDD As String = "suivi_production", Optional DataCheckDisabled As String = "")
        ' Must run first, because every AffecteParamètre call below reads and writes config.
        Call InitFichierParam()
        AffecteParamètre("Adresse_IP_BDD", Adresse_IP_BDD, _Adresse_IP_BDD)
        AffecteParamètre("Login_BDD", Login_BDD, _Login_BDD)
        AffecteParamètre("MotDePasse_BDD", MotDePasse_BDD, _MotDePasse_BDD)
        AffecteParamètre("Nom_BDD", Nom_BDD, _Nom_BDD)
        AffecteParamètre("Port_BDD", Port_BDD, _Port_BDD)
        ' Boolean settings pass through the String parameter as "True"/"False" and are converted
        ' back on return; a file value that is not a valid Boolean raises InvalidCastException at
        ' this point.
        AffecteParamètre("CueilletteTC2", CueilletteTC2, _CueilletteTC2)
        AffecteParamètre("ProxyHTTP", ProxyHTTP, _ProxyHTTP)
        AffecteParamètre("ProxyUSER", ProxyUser, _ProxyUser)
        AffecteParamètre("ProxyPASS", ProxyPass, _ProxyPass)
        AffecteParamètre("ProxyDOMAIN", ProxyDomain, _ProxyDomain)
        AffecteParamètre("ProxyADDRESS", ProxyAddress, _ProxyAddress)
        AffecteParamètre("PurgeDir", PurgeDir, _PurgeDir)
        AffecteParamètre("PurgeDay", PurgeDay, _PurgeDay)
        AffecteParamètre("PurgeArchive", PurgeArchive, _PurgeArchive)
        AffecteParamètre("BinLogDay", BinLogDay, _BinLogDay)
        AffecteParamètre("TableCollate", TableCollate, _TableCollate)
        AffecteParamètre("DbCollation", DbCollation, _DbCollation)
        AffecteParamètre("DbCharset", DbCharset, _DbCharset)
        AffecteParamètre("ConvertInnoDB", ConvertInnoDB, _ConvertInnoDB)
        AffecteParamètre("DoOptimize", DoOptimize, _DoOptimize)
        AffecteParamètre("TlsVersion", TlsVersion, _TlsVersion)
        ' DossierPartageInitial runs before the DossierPartage key is read, so a migrated IhmPaths
        ' value becomes the default that gets stored when the key is absent.
        AffecteParamètre("DossierPartage", DossierPartageInitial(DossierPartage), _DossierPartage)
        AffecteParamètre("SuiviProdBDD", SuiviProdBDD, _SuiviProdBDD)
        AffecteParamètre("DataCheckDisabled", DataCheckDisabled, _DataCheckDisabled)

        ' Full mode writes every setting, including the defaults just added and the removal of
        ' IhmPaths, so the file on disk matches the fields.
        config.Save(ConfigurationSaveMode.Full)
    End Sub


    ' Convertit l'ancien paramètre IhmPaths en liste de répertoires parents séparés par ;
    Private Function DossierPartageInitial(DefaultValue As String) As String
        'Récupération de IhmPaths de configuration, contient chemins de Dossier des apps, ou valeur par defaut
        Dim setting As KeyValueConfigurationElement = config.AppSettings.Settings.Item("IhmPaths")
        If setting Is Nothing Then Return DefaultValue
        ' The old key is removed even when DossierPartage already exists; the removal reaches disk
        ' only through the save at the end of the constructor.
        config.AppSettings.Settings.Remove("IhmPaths")

        'si déja une valeur dans le parametre, ne pas ecraser
        If config.AppSettings.Settings.Item("DossierPartage") IsNot Nothing Then Return DefaultValue

        ' Example: "C:\Apps\A\;c:\apps\B;D:\X" gives trimmed paths "C:\Apps\A", "c:\apps\B" and
        ' "D:\X", whose parents are "C:\Apps", "c:\apps" and "D:\". The case-insensitive Distinct
        ' keeps the first spelling, so the result is "C:\Apps;D:\".
        Dim SplitValue = setting.Value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
        ' The trailing backslash is trimmed first; otherwise GetDirectoryName of "C:\Apps\A\"
        ' would return "C:\Apps\A" rather than its parent.
        Dim DossiersParents = SplitValue.Select(Function(p) IO.Path.GetDirectoryName(p.Trim.TrimEnd("\"))) 'prend uniquement le parent
        ' Entries with no parent directory are dropped instead of producing empty segments in the
        ' joined list.
        Dim DossiersNonVides = DossiersParents.Where(Function(p) String.IsNullOrEmpty(p) = False)
        Dim distinctDir = DossiersNonVides.Distinct(StringComparer.OrdinalIgnoreCase) 'Garde les valeurs uniques

        Return String.Join(";", distinctDir)
    End Function

#Region "FICHIER"
    Private Sub InitFichierParam()
        ' Argument 0 is the program path as launched, so "C:\App\prog.exe" maps to
        ' "C:\App\prog.exe.param"; a file that does not exist yet is created when it is first
        ' saved.
        Dim filename As String = Environment.GetCommandLineArgs()(0) & ".param"
        Dim map As New ExeConfigurationFileMap()
        map.ExeConfigFilename = filename
        config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
    End Sub

    ''' <summary>
    ''' Adds the key with Valeur only when it is missing, then always reads the stored value back.
    ''' It writes nothing to disk itself; saving is left to the caller.
    ''' </summary>
    Private Sub AffecteParamètre(Clé As String, Valeur As String, ByRef Variable As String)
        ' Si la clé n'existe pas
        If config.AppSettings.Settings.Item(Clé) Is Nothing Then
            ' enregistre le défaut
            config.AppSettings.Settings.Add(Clé, Valeur)
        End If
        ' restitue depuis le fichier param
        Variable = config.AppSettings.Settings.Item(Clé).Value
    End Sub

    ''' <summary>
    ''' The key must already exist, because Item returns Nothing for an unknown key. Unlike the
    ''' constructor, this saves immediately and writes only the modified entries.
    ''' </summary>
    Private Sub ModifieParamètre(ByVal Clé As String, ByVal Valeur As String)
        config.AppSettings.Settings.Item(Clé).Value = Valeur
        config.Save(ConfigurationSaveMode.Modified)
    End Sub


#End Region
End Class
