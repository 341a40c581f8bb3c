' Collects version information for tools deployed under one or more shared station folders and
' serializes it as JSON. CollectToolVersions turns each existing root into one wildcard pattern
' per tool kind. ScanKind expands each pattern through ExpandPattern and passes each distinct
' folder to a kind-specific scanner, then stamps the returned entries with the kind. The HMI
' scanner hashes executables that have a .config beside them, the PLC scanner reads boot project
' files and their side files, and the robot scanner keeps the archive whose am.ini carries the
' latest date. Failures become entries with an Error text instead of exceptions, so one unreadable
' folder does not stop the others.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

''' <summary>Versions des outils installés (IHM, automate, robot), par station (dossiers partagés WSTXXXX).</summary>
Public Module modToolVersions

    ' Types d'outils collectés (valeur de la clé "kind" du JSON)
    Public Const KindHmi As String = "hmi"
    Public Const KindPlc As String = "plc"
    Public Const KindRobot As String = "robot"

    ' Patterns standard sous chaque dossier partagé (WSTXXXX)
    Private Const HmiPattern As String = "IHM*"
    ''' <summary>
    ''' Two segments: first a folder matching Programme*Automate* under the root, then every
    ''' subfolder inside it, each of which becomes one instance.
    ''' </summary>
    Private Const PlcPattern As String = "Programme*Automate*\*"
    Private Const RobotPattern As String = "Programme*Robot*\*"

    ' Marqueur d'obsolescence : "old"/"OLD"/"Old" comme segment isolé (entouré de séparateurs).
    Private ReadOnly OldMarker As New Regex("(?<![a-z])old(?![a-z])", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The lookarounds forbid a letter on either side, and IgnoreCase extends [a-z] to capitals, so
    ''' "Prog_old" and "OLD2" match while "Golden" and "folder" do not.
    ''' </summary>
    Public Function IsOld(ByVal Name As String) As Boolean
        Return OldMarker.IsMatch(Name)
    End Function

    ' =====================================================================================
    ' Collecte
    ' =====================================================================================

    ''' <summary>
    ''' Parcourt tous les dossiers partagés (séparés par ";") et collecte les versions
    ''' des trois outils. Les dossiers et archives marqués obsolètes ("old") sont ignorés.
    ''' </summary>
    Public Function CollectToolVersions(ByVal SharedFolders As String) As List(Of ToolVersionEntry)
        Dim Entries As New List(Of ToolVersionEntry)

        Dim Roots As New List(Of String)
        ' A null list is treated as empty, and empty pieces between consecutive ";" are dropped.
        For Each Racine As String In (If(SharedFolders, "")).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            ' Trimming the trailing backslash keeps Path.Combine and Path.GetFileName consistent,
            ' e.g. " \\srv\WST0001\ " becomes "\\srv\WST0001".
            Dim Root = Racine.Trim().TrimEnd("\"c)
            If Root = "" Then Continue For
            If Directory.Exists(Root) Then
                Roots.Add(Root)
            Else
                ' A missing root is reported once, under the hmi kind, and is left out of all
                ' three scans.
                Entries.Add(New ToolVersionEntry With {.Kind = KindHmi, .Folder = Root, .Error = "Dossier introuvable : " & Root})
            End If
        Next

        ' Output order is all HMI entries, then PLC, then robot, each group following the order of
        ' the roots.
        Entries.AddRange(ScanKind(KindHmi, Roots.Select(Function(Folder) Path.Combine(Folder, HmiPattern)).ToList(), AddressOf ScanHmiFolder))
        Entries.AddRange(ScanKind(KindPlc, Roots.Select(Function(Folder) Path.Combine(Folder, PlcPattern)).ToList(), AddressOf ScanPlcFolder))
        Entries.AddRange(ScanKind(KindRobot, Roots.Select(Function(Folder) Path.Combine(Folder, RobotPattern)).ToList(), AddressOf ScanRobotFolder))

        Return Entries
    End Function

    ''' <summary>
    ''' Applique un scanner de module à chaque pattern (avec dédoublonnage). Une
    ''' exception sur un pattern ne bloque pas les autres : la ligne d'erreur est
    ''' rattachée au pattern en cours.
    ''' </summary>
    Private Function ScanKind(ByVal Kind As String, ByVal Patterns As List(Of String), _
                              ByVal Scanner As Func(Of String, List(Of ToolVersionEntry))) As List(Of ToolVersionEntry)
        Dim Entries As New List(Of ToolVersionEntry)
        ' Deduplication spans all patterns of one kind and compares full paths case-insensitively,
        ' so a root listed twice is scanned once.
        Dim Deja As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Pattern As String In Patterns
            Dim Dossiers As List(Of String)
            Try
                Dossiers = ExpandPattern(Pattern)
            Catch ex As Exception
                ' The error row carries the pattern itself as its path, because no concrete folder
                ' was resolved.
                Entries.Add(New ToolVersionEntry With {.Kind = Kind, .Folder = Pattern, .Error = ex.Message})
                Continue For
            End Try
            For Each Dossier As String In Dossiers
                If Deja.Add(Path.GetFullPath(Dossier)) Then
                    For Each Entree As ToolVersionEntry In Scanner(Dossier)
                        ' Scanners never set Kind themselves; it is assigned here for every entry
                        ' they return.
                        Entree.Kind = Kind
                        Entries.Add(Entree)
                    Next
                End If
            Next
        Next
        Return Entries
    End Function

    ''' <summary>
    ''' Développe un pattern "base\segments..." (wildcards "*"/"?" par segment) en
    ''' liste de dossiers existants.
    ''' </summary>
    Private Function ExpandPattern(ByVal Pattern As String) As List(Of String)
        ' For "\\srv\WST0001\Programme*Automate*\*" the root is "\\srv\WST0001", which leaves the
        ' segments "Programme*Automate*" and "*".
        Dim Racine = Path.GetPathRoot(Pattern)
        Dim Segments = Pattern.Substring(Racine.Length).Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim BaseFolder = Racine
        Dim I = 0
        ' Leading segments without wildcards are joined into a literal base folder; expansion
        ' starts at the first segment holding "*" or "?".
        While I < Segments.Length AndAlso Segments(I).IndexOfAny({"*"c, "?"c}) < 0
            BaseFolder = Path.Combine(BaseFolder, Segments(I))
            I += 1
        End While
        If Not Directory.Exists(BaseFolder) Then
            ' Throwing here lets ScanKind record an error row for the pattern instead of returning
            ' an empty list silently.
            Throw New DirectoryNotFoundException("Dossier introuvable : " & BaseFolder)
        End If

        Dim Res As New List(Of String) From {BaseFolder}
        ' Breadth-first expansion: each segment replaces the current folder list with the matching
        ' children of every folder in it.
        For J As Integer = I To Segments.Length - 1
            Dim Segment = Segments(J)
            Dim Suiv As New List(Of String)
            For Each Base In Res
                If Segment.IndexOfAny({"*"c, "?"c}) >= 0 Then
                    ' Children marked old are discarded, and sorting keeps the output order stable
                    ' across runs.
                    Dim Trouves = Directory.GetDirectories(Base, Segment).Where(Function(Dossier) Not IsOld(Path.GetFileName(Dossier))).ToArray()
                    Array.Sort(Trouves, StringComparer.OrdinalIgnoreCase)
                    Suiv.AddRange(Trouves)
                ElseIf Directory.Exists(Path.Combine(Base, Segment)) Then
                    Suiv.Add(Path.Combine(Base, Segment))
                End If
            Next
            ' If no folder matches a segment, the list becomes empty and the pattern yields no
            ' entries and no error.
            Res = Suiv
        Next
        Return Res
    End Function

    ' =====================================================================================
    ' Scanners par module
    ' =====================================================================================

    Private Function ScanHmiFolder(ByVal Folder As String) As List(Of ToolVersionEntry)
        Dim Instance = Path.GetFileName(Folder)
        Dim Entries As New List(Of ToolVersionEntry)
        Dim Executables() As String
        Try
            ' The extension check repeats the search pattern, because the pattern alone can also
            ' return names whose extension only starts with ".exe"; an executable counts only if
            ' "name.exe.config" exists beside it.
            Executables = Directory.GetFiles(Folder, "*.exe").
                Where(Function(F) F.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(F & ".config")).
                OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase).ToArray()
        Catch ex As Exception
            Entries.Add(New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Error = ex.Message})
            Return Entries
        End Try
        If Executables.Length = 0 Then
            ' A folder with no qualifying executable still produces one row, so it stays visible
            ' in the report.
            Entries.Add(New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Error = "Aucun .exe accompagné de son .exe.config"})
            Return Entries
        End If
        For Each Exe In Executables
            Dim Entree As New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Exe = Path.GetFileName(Exe)}
            ' Failures are caught per executable, so fields read before the failure are kept
            ' alongside the error text.
            Try
                Dim Fichier As New FileInfo(Exe)
                Entree.Modified = Utc(Fichier.LastWriteTimeUtc)
                Entree.Size = Fichier.Length
                ' FileVersion can be null for an executable without a version resource, and the
                ' property is then left out of the JSON.
                Entree.FileVersion = FileVersionInfo.GetVersionInfo(Exe).FileVersion
                Entree.Sha256 = Sha256Of(Exe)
            Catch ex As Exception
                Entree.Error = ex.Message
            End Try
            Entries.Add(Entree)
        Next
        Return Entries
    End Function

    Private Function ScanPlcFolder(ByVal Folder As String) As List(Of ToolVersionEntry)
        Dim Instance = Path.GetFileName(Folder)
        Dim Entries As New List(Of ToolVersionEntry)
        Dim BootDir = Path.Combine(Folder, "_Boot")
        ' Without a _Boot folder the instance yields no entry at all, not even an error row.
        If Not Directory.Exists(BootDir) Then Return Entries
        Try
            ' Port_*.app files are gathered from the Plc subfolder of every runtime folder and
            ' grouped by file name, ignoring case.
            Dim Possibles As IEnumerable(Of IGrouping(Of String, FileInfo)) =
                Directory.GetDirectories(BootDir, "TwinCAT RT*").
                    Where(Function(RT) Directory.Exists(Path.Combine(RT, "Plc"))).
                    SelectMany(Function(RT) New DirectoryInfo(Path.Combine(RT, "Plc")).GetFiles("Port_*.app")).
                    GroupBy(Function(F) F.Name, StringComparer.OrdinalIgnoreCase)
            ' When the same port file exists under several runtime folders, only the most recently
            ' written copy is kept; the result is sorted by name.
            Dim Fichiers = Possibles.Select(Function(G) G.OrderByDescending(Function(F) F.LastWriteTimeUtc).First()).
                OrderBy(Function(F) F.Name, StringComparer.OrdinalIgnoreCase).ToList()
            If Fichiers.Count = 0 Then
                Entries.Add(New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Error = "Aucun projet de démarrage (_Boot\TwinCAT RT*\Plc\Port_*.app)"})
                Return Entries
            End If
            ' The runtime version is read once per instance and shared by every port entry.
            Dim Runtime = TwinCatVersion(Path.Combine(BootDir, "TargetDescription.xml"))
            For Each Fichier In Fichiers
                Dim Nom = Path.GetFileNameWithoutExtension(Fichier.Name)
                Dim Entree As New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Runtime = Runtime, .Modified = Utc(Fichier.LastWriteTimeUtc), .Size = Fichier.Length}
                Dim Port As Integer
                ' The port number is the text after the first underscore, so "Port_851" gives 851;
                ' when that text is not an integer, Port stays null.
                If Integer.TryParse(Nom.Substring(Nom.IndexOf("_"c) + 1), Port) Then
                    Entree.Port = Port
                End If
                ' Side files share the base name and directory of the chosen .app file.
                Dim Crc = Path.Combine(Fichier.DirectoryName, Nom & ".crc")
                If File.Exists(Crc) Then
                    Dim Octets = File.ReadAllBytes(Crc)
                    ' En-tête 4 octets, puis le CRC32 (type DWORD).
                    If Octets.Length >= 8 Then Entree.Checksum = BitConverter.ToUInt32(Octets, 4).ToString("X8")
                End If
                Dim Cid = Path.Combine(Fichier.DirectoryName, Nom & ".cid")
                If File.Exists(Cid) Then
                    Dim Octets = File.ReadAllBytes(Cid)
                    ' 16 octets, un GUID au format classique.
                    If Octets.Length = 16 Then Entree.CompileId = New Guid(Octets).ToString()
                End If
                Entries.Add(Entree)
            Next
        Catch ex As Exception
            ' Entries built before the exception are kept, and the error row is appended after
            ' them.
            Entries.Add(New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Error = ex.Message})
        End Try
        Return Entries
    End Function

    Private Function TwinCatVersion(ByVal FilePath As String) As String
        Try
            If Not File.Exists(FilePath) Then Return Nothing
            ' The first TargetVersion element anywhere in the document is used; the name has no
            ' namespace, so only elements without one match.
            Dim TargetVersion = XDocument.Load(FilePath).Descendants("TargetVersion").FirstOrDefault()
            If TargetVersion Is Nothing Then Return Nothing
            ' Child values are joined in fixed order and missing or empty ones are skipped, e.g.
            ' Version 3, Revision 1, Build 4024 and no Subbuild give "3.1.4024".
            Return String.Join(".", {"Version", "Revision", "Build", "Subbuild"}.Select(Function(N) CStr(TargetVersion.Element(N))).
                Where(Function(V) Not String.IsNullOrEmpty(V)))
        Catch
            ' Any read or parse failure yields Nothing, so the runtime field is omitted instead of
            ' failing the instance.
            Return Nothing
        End Try
    End Function

    Private Function ScanRobotFolder(ByVal Folder As String) As List(Of ToolVersionEntry)
        Dim Instance = Path.GetFileName(Folder)
        Dim Entries As New List(Of ToolVersionEntry)
        Dim Meilleure As ToolVersionEntry = Nothing
        Dim MeilleureDate = ""
        Dim PremiereErreur As String = Nothing
        Dim Candidats As New List(Of String)
        Try
            Candidats.AddRange(Directory.GetFiles(Folder, "*.zip"))
            ' Candidates are zip archives directly in the folder, plus subfolders that contain an
            ' am.ini.
            Candidats.AddRange(Directory.GetDirectories(Folder).Where(Function(D) File.Exists(Path.Combine(D, "am.ini"))))
            ' The old marker is checked on the name without extension, so "backup_old.zip" is
            ' excluded.
            Candidats.RemoveAll(Function(C) IsOld(Path.GetFileNameWithoutExtension(C)))
        Catch ex As Exception
            Entries.Add(New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Error = ex.Message})
            Return Entries
        End Try
        For Each Candidat In Candidats
            Try
                Dim Ini = ReadAmIni(Candidat)
                ' A zip without a root-level am.ini is skipped without recording an error.
                If Ini Is Nothing Then Continue For
                Dim Raw As String = Nothing
                Ini.TryGetValue("Archive.Date", Raw)
                Dim Date_ = If(Raw, "")
                ' An ordinal comparison follows chronological order because the date format has
                ' fixed-width fields; a missing date becomes "" and loses to any dated candidate,
                ' and on a tie the earlier candidate is kept.
                If Meilleure Is Nothing OrElse String.CompareOrdinal(Date_, MeilleureDate) > 0 Then
                    Meilleure = New ToolVersionEntry With {
                        .Instance = Instance, .Folder = Folder,
                        .Archive = Path.GetFileName(Candidat),
                        .ArchiveDate = ArchiveDateText(Raw),
                        .Modified = Utc(If(File.Exists(Candidat), File.GetLastWriteTimeUtc(Candidat), Directory.GetLastWriteTimeUtc(Candidat))),
                        .RobotName = IniValue(Ini, "Roboter.RobName"),
                        .Serial = IniValue(Ini, "Roboter.IRSerialNr"),
                        .SoftwareVersion = IniValue(Ini, "Version.Version")}
                    MeilleureDate = Date_
                End If
            Catch ex As Exception
                ' Only the first failure is kept, and it is reported only when no candidate could
                ' be read.
                If PremiereErreur Is Nothing Then PremiereErreur = Path.GetFileName(Candidat) & " : " & ex.Message
            End Try
        Next
        ' Each robot folder yields at most one entry; a folder with no candidates yields none.
        If Meilleure IsNot Nothing Then
            Entries.Add(Meilleure)
        ElseIf PremiereErreur IsNot Nothing Then
            Entries.Add(New ToolVersionEntry With {.Instance = Instance, .Folder = Folder, .Error = "Archive illisible : " & PremiereErreur})
        End If
        Return Entries
    End Function

    Private Function ReadAmIni(ByVal Candidate As String) As Dictionary(Of String, String)
        Dim Content As String
        ' A folder candidate is read directly; any other path is opened as a zip archive.
        If Directory.Exists(Candidate) Then
            Content = File.ReadAllText(Path.Combine(Candidate, "am.ini"))
        Else
            ' FileShare.ReadWrite allows the archive to be read while another process has it open
            ' for writing.
            Using Stream = New FileStream(Candidate, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using Zip = New ZipArchive(Stream, ZipArchiveMode.Read)
                    ' Only an am.ini at the archive root matches, because the full entry path is
                    ' compared, not just the file name.
                    Dim Entry = Zip.Entries.FirstOrDefault(Function(E) String.Equals(E.FullName, "am.ini", StringComparison.OrdinalIgnoreCase))
                    If Entry Is Nothing Then Return Nothing
                    Using Reader = New StreamReader(Entry.Open())
                        Content = Reader.ReadToEnd()
                    End Using
                End Using
            End Using
        End If

        ' Fichier au format .ini : sections [x], lignes clé=valeur, sections
        ' et clés insensibles à la casse. On aplatit en dictionnaire section.clé -> valeur.
        Dim Ini = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Section = ""
        ' Splitting on both CR and LF and dropping empty pieces handles CRLF and LF line endings
        ' alike.
        For Each Ligne In Content.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim Row = Ligne.Trim()
            If Row.StartsWith("[") AndAlso Row.EndsWith("]") Then
                Section = Row.Substring(1, Row.Length - 2)
            ElseIf Row.Contains("=") Then
                ' The line is split at the first "=", so values may contain "="; keys before any
                ' section get a leading "." and a repeated key keeps its last value.
                Dim Egal = Row.IndexOf("="c)
                Ini(Section & "." & Row.Substring(0, Egal).Trim()) = Row.Substring(Egal + 1).Trim()
            End If
        Next
        Return Ini
    End Function

    Private Function IniValue(ByVal Ini As Dictionary(Of String, String), ByVal Key As String) As String
        Dim Value As String = Nothing
        ' An empty value is treated like a missing key, so the JSON field is omitted.
        Return If(Ini.TryGetValue(Key, Value) AndAlso Value <> "", Value, Nothing)
    End Function

    Private Function ArchiveDateText(ByVal Raw As String) As String
        If String.IsNullOrEmpty(Raw) Then Return Nothing
        Dim Date_ As DateTime
        ' A date written as "yyyy-MM-dd_HH-mm-ss" is reformatted as "yyyy-MM-dd HH:mm:ss"; any
        ' other text is returned unchanged.
        Return If(DateTime.TryParseExact(Raw, "yyyy-MM-dd_HH-mm-ss", CultureInfo.InvariantCulture, DateTimeStyles.None, Date_),
                  Date_.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                  Raw)
    End Function

    Private Function Utc(ByVal Value As DateTime) As String
        ' No conversion is done and the "Z" is literal, which is why callers pass LastWriteTimeUtc
        ' values.
        Return Value.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)
    End Function

    Private Function Sha256Of(ByVal FilePath As String) As String
        ' Sharing read, write and delete allows hashing an executable that is in use.
        Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using Sha As New System.Security.Cryptography.SHA256CryptoServiceProvider()
                ' The result is 64 lowercase hex digits with the separators that BitConverter adds
                ' removed.
                Return BitConverter.ToString(Sha.ComputeHash(Stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    ' =====================================================================================
    ' Sérialisation
    ' =====================================================================================

    Public Class ToolVersionEntry
        ''' <summary>
        ''' Set by ScanKind for every scanned entry; a missing root gets "hmi".
        ''' </summary>
        <JsonPropertyName("kind")> Public Property Kind As String
        <JsonPropertyName("instance")> Public Property Instance As String
        <JsonPropertyName("path")> Public Property Folder As String
        <JsonPropertyName("exe")> Public Property Exe As String
        <JsonPropertyName("modified")> Public Property Modified As String
        ''' <summary>
        ''' Nullable so that rows without a file, such as error rows, leave the field out of the
        ''' JSON.
        ''' </summary>
        <JsonPropertyName("size")> Public Property Size As Long?
        <JsonPropertyName("sha256")> Public Property Sha256 As String
        <JsonPropertyName("fileVersion")> Public Property FileVersion As String
        <JsonPropertyName("port")> Public Property Port As Integer?
        <JsonPropertyName("checksum")> Public Property Checksum As String
        <JsonPropertyName("compileId")> Public Property CompileId As String
        <JsonPropertyName("runtime")> Public Property Runtime As String
        <JsonPropertyName("archive")> Public Property Archive As String
        <JsonPropertyName("archiveDate")> Public Property ArchiveDate As String
        <JsonPropertyName("robotName")> Public Property RobotName As String
        <JsonPropertyName("serial")> Public Property Serial As String
        <JsonPropertyName("softwareVersion")> Public Property SoftwareVersion As String
        ''' <summary>
        ''' A non-null value marks a row that failed; other fields on it may be partly filled or
        ''' empty.
        ''' </summary>
        <JsonPropertyName("error")> Public Property [Error] As String
    End Class

    Public Class ToolVersionsReport
        ''' <summary>
        ''' Wrapping the list gives the JSON a top-level object with a single "tools" array.
        ''' </summary>
        <JsonPropertyName("tools")> Public Property Tools As List(Of ToolVersionEntry)
    End Class

    Public Function ToolVersionsJson(ByVal Entries As List(Of ToolVersionEntry)) As String
        ' Skipping nulls means each row shows only the fields its kind filled, e.g. port and
        ' checksum appear only on PLC rows.
        Dim Options As New JsonSerializerOptions With {.DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull}
        Return JsonSerializer.Serialize(New ToolVersionsReport With {.Tools = Entries}, Options)
    End Function

End Module
