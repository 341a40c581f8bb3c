Imports System.IO
Imports MySql.Data.MySqlClient

''' <summary>
''' A database of its own on the local MariaDB, made from stubs/median.sql, with the login that the
''' README gives the program (not root, a password of 12 characters or more).
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    ''' <summary>
    ''' Shared by every instance; CREATE USER IF NOT EXISTS reuses an existing user without changing
    ''' its password.
    ''' </summary>
    Public Const Login As String = "mc_test"
    Public Const Password As String = "Cueillette-Test-2026"
    ''' <summary>
    ''' "mc_" plus 12 hex digits of a GUID, a plain identifier that the SQL below uses unquoted.
    ''' </summary>
    Public ReadOnly Name As String = "mc_" & Guid.NewGuid().ToString("N").Substring(0, 12)

    Public Sub New()
        ' As root: the database gets the same utf8mb4_general_ci collation that ProgramRun writes
        ' as DbCollation, and the login is granted rights on all databases.
        AsRoot("CREATE DATABASE " & Name & " CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;" &
               "CREATE USER IF NOT EXISTS '" & Login & "'@'localhost' IDENTIFIED BY '" & Password & "';" &
               "GRANT ALL ON *.* TO '" & Login & "'@'localhost';")
        ' Loads the schema into the new database by naming it as the mysql client's argument.
        AsRoot(File.ReadAllText(Path.Combine(RepoRoot(), "stubs", "median.sql")), Name)
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            ' A TCP login without SSL; AllowPublicKeyRetrieval lets the connector log in when the
            ' server wants its RSA key.
            Return New MySqlConnectionStringBuilder With {.Server = "localhost", .Database = Name, .UserID = Login,
                .Password = Password, .SslMode = MySqlSslMode.Disabled, .AllowPublicKeyRetrieval = True}.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Opens a new connection for each call; one string may hold several statements separated by
    ''' ";", as NightCycleTimeOutCountsTheBoxesLeft uses.
    ''' </summary>
    Public Sub Execute(ByVal Sql As String)
        Using Connection As New MySqlConnection(ConnectionString), Commande As New MySqlCommand(Sql, Connection)
            Connection.Open()
            Commande.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, typed as the connector gives it (Long for
    ''' COUNT(*)).
    ''' </summary>
    Public Function Scalar(ByVal Sql As String) As Object
        Using Connection As New MySqlConnection(ConnectionString), Commande As New MySqlCommand(Sql, Connection)
            Connection.Open()
            Return Commande.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The mysql client as root, through the server's socket.</summary>
    Public Shared Sub AsRoot(ByVal Sql As String, Optional ByVal Database As String = "")
        ' The SQL goes through stdin, which is closed so the client reaches the end of its input
        ' and exits; stdout is not redirected.
        Using Client = Process.Start(New ProcessStartInfo("mysql", Database) With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True})
            Client.StandardInput.Write(Sql)
            Client.StandardInput.Close()
            ' Stderr is read to the end before WaitForExit, so a full pipe cannot leave the client
            ' waiting forever.
            Dim Errors = Client.StandardError.ReadToEnd()
            Client.WaitForExit()
            If Client.ExitCode <> 0 Then Throw New InvalidOperationException("mysql: " & Errors)
        End Using
    End Sub

    Public Shared Function RepoRoot() As String
        Dim Folder = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up the parent folders of the output directory until one holds stubs/median.sql.
        While Not File.Exists(Path.Combine(Folder, "stubs", "median.sql"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Drops only the database; the shared login stays for the other instances.
        AsRoot("DROP DATABASE IF EXISTS " & Name & ";")
    End Sub
End Class
