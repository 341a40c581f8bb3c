' Collects today's and yesterday's production counts (cut and picked) from one MySQL schema and
' serializes them as JSON. CollectProductionStats reads both dates from the database server, then
' queries f_compteur_api. It queries f_compteur_du_jour only when either day lacks an API cut
' value. It then merges both into one DayStats per day, noting the source table of each value.
' Failures are recorded as text in ProductionStats.Errors rather than thrown, except the error
' numbers in AbsentErrors, which are ignored silently. ProductionStatsJson then turns the result
' into JSON with null properties left out.
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Module modProductionStats

    Public Const SourceApi As String = "f_compteur_api"
    Public Const SourceDuJour As String = "f_compteur_du_jour"
    Private ReadOnly AbsentErrors As Integer() = {1049, 1146}

    Public Function CollectProductionStats(Schema As String) As ProductionStats
        ' The schema name is concatenated into the SQL between backticks, so only letters, digits
        ' and underscores are accepted; null or empty input throws as well.
        If String.IsNullOrEmpty(Schema) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(Schema, "^[A-Za-z0-9_]+$") Then
            Throw New ArgumentException("SuiviProdBDD invalide : '" & Schema & "'")
        End If

        Dim stats As New ProductionStats()

        Dim day0 As String, day1 As String
        ' Both dates come from the server's CURDATE() as 'yyyy-MM-dd' strings; they later serve as
        ' dictionary keys matched against the 'jour' column of each query.
        Using w As New modBDD.select_SQL("SELECT DATE_FORMAT(CURDATE(), '%Y-%m-%d') AS d0, DATE_FORMAT(CURDATE() - INTERVAL 1 DAY, '%Y-%m-%d') AS d1", 30)
            day0 = CStr(w.Data.Rows(0)("d0"))
            day1 = CStr(w.Data.Rows(0)("d1"))
        End Using

        Dim api As New Dictionary(Of String, Tuple(Of Long?, Long?))
        Try
            ' Each row holds one day's SUM per counter id; SUM yields NULL when that day has no
            ' row for a counter, so Item1 or Item2 may be empty.
            Using w As New modBDD.select_SQL(
                    "SELECT x_date_j AS jour, " &
                    "SUM(CASE WHEN x_id_compteur = '01Cmp' THEN x_compteur END) AS cut, " &
                    "SUM(CASE WHEN x_id_compteur = '70Cmp' THEN x_compteur END) AS picked " &
                    "FROM `" & Schema & "`.f_compteur_api " &
                    "WHERE x_date_j IN ('" & day0 & "', '" & day1 & "') AND x_id_compteur IN ('01Cmp', '70Cmp') " &
                    "GROUP BY x_date_j", 30)
                For Each row As DataRow In w.Data.Rows
                    api(CStr(row("jour"))) = Tuple.Create(ToLong(row("cut")), ToLong(row("picked")))
                Next
            End Using
        Catch ex As MySql.Data.MySqlClient.MySqlException When AbsentErrors.Contains(ex.Number)
        Catch ex As Exception
            AddError(stats, SourceApi, ex)
        End Try

        Dim du_jour As New Dictionary(Of String, Long?)
        ' For example, if the API has a cut for today but no row for yesterday, the fallback query
        ' runs and supplies yesterday's cut.
        If Not HasCut(api, day0) OrElse Not HasCut(api, day1) Then
            Try
                Using w As New modBDD.select_SQL(
                        "SELECT DATE_FORMAT(x_chrono, '%Y-%m-%d') AS jour, SUM(x_Coupe) AS cut " &
                        "FROM `" & Schema & "`.f_compteur_du_jour " &
                        "WHERE x_chrono >= '" & day1 & "' AND (x_poste LIKE 'ACCED%' OR x_poste LIKE 'AIDE\_CU%') " &
                        "GROUP BY jour", 30)
                    For Each row As DataRow In w.Data.Rows
                        du_jour(CStr(row("jour"))) = ToLong(row("cut"))
                    Next
                End Using
            Catch ex As MySql.Data.MySqlClient.MySqlException When AbsentErrors.Contains(ex.Number)
            Catch ex As Exception
                AddError(stats, SourceDuJour, ex)
            End Try
        End If

        ' Cut prefers the API value and falls back to f_compteur_du_jour; Picked comes only from
        ' the API, so it stays null when there is no API row.
        For Each d As String In {day0, day1}
            Dim entry As New DayStats With {.Day = d}

            Dim a As Tuple(Of Long?, Long?) = Nothing
            api.TryGetValue(d, a)
            If a IsNot Nothing Then
                If a.Item1.HasValue Then
                    entry.Cut = a.Item1
                    entry.CutSource = SourceApi
                ElseIf du_jour.ContainsKey(d) AndAlso du_jour(d).HasValue Then
                    entry.Cut = du_jour(d)
                    entry.CutSource = SourceDuJour
                End If

                If a.Item2.HasValue Then
                    entry.Picked = a.Item2
                    entry.PickedSource = SourceApi
                End If
            Else
                If du_jour.ContainsKey(d) AndAlso du_jour(d).HasValue Then
                    entry.Cut = du_jour(d)
                    entry.CutSource = SourceDuJour
                End If
            End If

            ' A day is always added, even with no data, giving exactly two entries in the order
            ' today, yesterday.
            stats.Days.Add(entry)
        Next

        Return stats
    End Function

    Private Function HasCut(Api As Dictionary(Of String, Tuple(Of Long?, Long?)), Day As String) As Boolean
        Return Api.ContainsKey(Day) AndAlso Api(Day).Item1.HasValue
    End Function

    Private Function ToLong(Value As Object) As Long?
        ' DBNull from a NULL SUM becomes Nothing, so a missing count is kept apart from zero.
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return Nothing
        End If
        Return Convert.ToInt64(Value)
    End Function

    Private Sub AddError(Stats As ProductionStats, Source As String, ex As Exception)
        ' Errors stays Nothing until the first failure, so the serializer omits the "errors" key
        ' when nothing failed.
        If Stats.Errors Is Nothing Then
            Stats.Errors = New List(Of String)()
        End If
        Stats.Errors.Add(Source & " : " & ex.Message)
    End Sub

    Public Function ProductionStatsJson(Stats As ProductionStats) As String
        ' WhenWritingNull drops null Cut, Picked and source fields as well as Errors from the
        ' output.
        Dim options As New JsonSerializerOptions With {.DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull}
        Return JsonSerializer.Serialize(Stats, options)
    End Function

    Public Class ProductionStats
        <JsonPropertyName("days")> Public Property Days As New List(Of DayStats)
        <JsonPropertyName("errors")> Public Property Errors As List(Of String)
    End Class

    Public Class DayStats
        <JsonPropertyName("date")> Public Property Day As String
        <JsonPropertyName("cut")> Public Property Cut As Long?
        <JsonPropertyName("cutSource")> Public Property CutSource As String
        <JsonPropertyName("picked")> Public Property Picked As Long?
        <JsonPropertyName("pickedSource")> Public Property PickedSource As String
    End Class

End Module
