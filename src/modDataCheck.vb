Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports MySql.Data.MySqlClient

''' <summary>Contrôle des données de la base : chaque contrôle compte ses anomalies, une ligne par anomalie.</summary>
Public Module modDataCheck

    ' =====================================================================================
    ' Contrôles
    ' =====================================================================================

    ''' <summary>
    ''' Noms des contrôles désactivés (paramètre DataCheckDisabled), séparés par ";" comme les
    ''' dossiers de DossierPartage. "*" est gardé comme un nom : l'appelant le teste.
    ''' </summary>
    Public Function DisabledChecks(ByVal Setting As String) As HashSet(Of String)
        Return New HashSet(Of String)((If(Setting, "")).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(Name) Name.Trim()).Where(Function(Name) Name <> ""), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Les contrôles du programme, moins ceux désactivés. Chaque SELECT rend une ligne par anomalie.
    ''' </summary>
    Public Function LoadDataChecks(ByVal Disabled As HashSet(Of String)) As List(Of DataCheck)
        Dim Checks As New List(Of DataCheck) From {
            New DataCheck With {.Name = "item_w_orphelin", .Label = "Lignes f_item_w (mode S) sans leur f_item",
                .Sql = "SELECT itw.x_pk FROM f_item_w itw LEFT JOIN f_item itm ON itm.x_liste = itw.x_liste AND itm.x_mode = itw.x_mode WHERE itw.x_mode = 'S' AND itm.x_liste IS NULL"},
            New DataCheck With {.Name = "item_orphelin", .Label = "Lignes f_item (mode S) sans leur f_liste",
                .Sql = "SELECT itm.x_pk FROM f_item itm LEFT JOIN f_liste lst ON lst.x_liste = itm.x_liste AND lst.x_mode = itm.x_mode WHERE itm.x_mode = 'S' AND lst.x_liste IS NULL"},
            New DataCheck With {.Name = "automate_sans_poste", .Label = "Automates de f_mag sans ligne f_poste",
                .Sql = "SELECT DISTINCT mag.x_type_mag FROM f_mag mag LEFT JOIN f_poste pos ON pos.x_poste = mag.x_type_mag WHERE mag.x_eco_type IN ('A', 'C', 'L', 'E') AND pos.x_pk IS NULL"},
            New DataCheck With {.Name = "email_en_double", .Label = "Adresses e-mail portées par plusieurs comptes f_user",
                .Sql = "SELECT x_email FROM f_user WHERE x_email <> '' GROUP BY x_email HAVING COUNT(*) > 1"}
        }
        Checks.RemoveAll(Function(Check) Disabled.Contains(Check.Name))
        Return Checks
    End Function

    ''' <summary>
    ''' Exécute chaque contrôle sur sa propre connexion (pas OuvreConnexion, qui arrête le
    ''' programme en cas d'échec). Un contrôle en erreur garde son message, les autres tournent.
    ''' </summary>
    Public Function RunDataChecks(ByVal Checks As List(Of DataCheck), ByVal Disabled As HashSet(Of String), ByVal ConnectionString As String) As DataCheckReport
        Dim Report As New DataCheckReport With {.Checks = Checks, .Disabled = Disabled.OrderBy(Function(Name) Name, StringComparer.OrdinalIgnoreCase).ToList()}
        Using Connection As New MySqlConnection(ConnectionString)
            For Each Check As DataCheck In Checks
                Try
                    ' The connection is opened inside the try, so a database that cannot be
                    ' reached marks every check as failed instead of ending the run.
                    If Connection.State <> ConnectionState.Open Then Connection.Open()
                    Using Commande As New MySqlCommand(Check.Sql, Connection)
                        Using Reader = Commande.ExecuteReader()
                            Dim Count As Integer = 0
                            While Reader.Read()
                                Count += 1
                            End While
                            Check.Count = Count
                        End Using
                    End Using
                Catch ex As Exception
                    Check.Error = ex.Message
                End Try
            Next
        End Using
        Return Report
    End Function

    ''' <summary>"V" quand chaque contrôle a tourné sans rien trouver, sinon "W".</summary>
    Public Function DataCheckState(ByVal Report As DataCheckReport) As String
        Return If(Report.Checks.All(Function(Check) Check.Error Is Nothing AndAlso Check.Count = 0), "V", "W")
    End Function

    ''' <summary>Une ligne par contrôle dans le texte de l'événement, puis les contrôles désactivés.</summary>
    Public Sub DescribeDataCheck(ByVal Report As DataCheckReport, ByVal Log As StringBuilder)
        For Each Check As DataCheck In Report.Checks
            Log.Append("  " & Check.Name & " (" & Check.Label & ") : " & If(Check.Error Is Nothing, Check.Count & " anomalie(s)", "ERREUR " & Check.Error) & vbCrLf)
        Next
        If Report.Disabled.Count > 0 Then
            Log.Append("  Contrôles désactivés : " & String.Join(", ", Report.Disabled) & vbCrLf)
        End If
    End Sub

    ' =====================================================================================
    ' Sérialisation
    ' =====================================================================================

    Public Class DataCheck
        <JsonPropertyName("name")> Public Property Name As String
        <JsonPropertyName("label")> Public Property Label As String
        <JsonIgnore> Public Property Sql As String
        <JsonPropertyName("count")> Public Property Count As Integer?
        <JsonPropertyName("error")> Public Property [Error] As String
    End Class

    Public Class DataCheckReport
        <JsonPropertyName("checks")> Public Property Checks As List(Of DataCheck)
        <JsonPropertyName("disabled")> Public Property Disabled As List(Of String)
    End Class

    Public Function DataCheckJson(ByVal Report As DataCheckReport) As String
        ' Null properties are left out: a failed check has no count, a check that ran has no error.
        Dim Options As New JsonSerializerOptions With {.DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull}
        Return JsonSerializer.Serialize(Report, Options)
    End Function

End Module
