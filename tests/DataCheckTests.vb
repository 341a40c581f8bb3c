Imports System.Text
Imports Xunit

''' <summary>
''' Calls modDataCheck directly, without running the built program, so each step of a data check can
''' be asserted on its own.
''' </summary>
Public Class DataCheckTests

    <Fact>
    Public Sub DisabledSettingNamesChecksAndStarIsKept()
        ' Splitting drops the empty entry between the two separators, and trimming leaves
        ' "item_orphelin", "EMAIL_EN_DOUBLE" and "*", so the count is 3; the set ignores case, so
        ' the upper-case name still matches email_en_double.
        Dim Disabled = DisabledChecks(" item_orphelin ;;EMAIL_EN_DOUBLE; * ")
        Assert.Equal(3, Disabled.Count)
        Assert.Contains("*", Disabled)
        ' "*" matches no check name and removes nothing, and the remaining two checks keep their
        ' declaration order.
        Assert.Equal({"item_w_orphelin", "automate_sans_poste"}, LoadDataChecks(Disabled).Select(Function(Check) Check.Name))
        ' A null setting becomes an empty string and then an empty set, so all four checks are
        ' kept.
        Assert.Equal(4, LoadDataChecks(DisabledChecks(Nothing)).Count)
    End Sub

    <Fact>
    Public Sub RunFindsRowsKeepsSqlErrorsAndReportsWarning()
        Using Db As New TestDatabase()
            Dim Disabled = DisabledChecks("automate_sans_poste")
            Dim Clean = RunDataChecks(LoadDataChecks(Disabled), Disabled, Db.ConnectionString)
            Assert.Equal("V", DataCheckState(Clean))

            ' Only L1 and L2 have mode S, so item_orphelin counts 2; dropping f_user makes the
            ' last check's SELECT fail while the other checks still run.
            Db.Execute("INSERT INTO f_item (x_liste, x_mode) VALUES ('L1', 'S'), ('L2', 'S'), ('L3', 'I')")
            Db.Execute("DROP TABLE f_user")
            Dim Report = RunDataChecks(LoadDataChecks(Disabled), Disabled, Db.ConnectionString)

            Assert.Equal(2, Report.Checks.Single(Function(Check) Check.Name = "item_orphelin").Count)
            Assert.Equal(0, Report.Checks.Single(Function(Check) Check.Name = "item_w_orphelin").Count)
            Dim Failed = Report.Checks.Single(Function(Check) Check.Name = "email_en_double")
            Assert.Contains("f_user", Failed.Error)
            Assert.Equal("W", DataCheckState(Report))

            Dim Log As New StringBuilder()
            DescribeDataCheck(Report, Log)
            Assert.Contains("item_orphelin (Lignes f_item (mode S) sans leur f_liste) : 2 anomalie(s)", Log.ToString())
            Assert.Contains("email_en_double", Log.ToString())
            Assert.Contains("automate_sans_poste", Log.ToString())

            Dim Json = Text.Json.JsonDocument.Parse(DataCheckJson(Report)).RootElement
            Assert.Equal("automate_sans_poste", Json.GetProperty("disabled")(0).GetString())
            Dim Checks = Json.GetProperty("checks").EnumerateArray().ToList()
            Assert.Equal(2, Checks.Single(Function(C) C.GetProperty("name").GetString() = "item_orphelin").GetProperty("count").GetInt32())
            Dim FailedJson = Checks.Single(Function(C) C.GetProperty("name").GetString() = "email_en_double")
            ' The failed check never sets Count, so WhenWritingNull leaves "count" out of its JSON
            ' object.
            Assert.False(FailedJson.TryGetProperty("count", Nothing))
            Assert.Contains("f_user", FailedJson.GetProperty("error").GetString())
        End Using
    End Sub
End Class
