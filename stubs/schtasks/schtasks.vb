' Stand-in for the Windows Task Scheduler's schtasks.exe, as MailCueillette --install calls it. It
' schedules nothing: it keeps the tasks in a store file (SCHTASKS_STORE, else schtasks.store
' beside this exe), one CSV line a task: "host","\task path","schedule","command".
'   /Create ... /TN <name> ... /TR <command> ...   keeps the task, replacing one of the same name
'   /Query /FO CSV /V /NH                          prints the kept tasks
' Anything else gets an error line and exit code 1.
Imports System.IO

Module schtasks

    Function Main(ByVal Args As String()) As Integer
        Dim Store As String = Environment.GetEnvironmentVariable("SCHTASKS_STORE")
        If String.IsNullOrEmpty(Store) Then Store = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schtasks.store")
        Dim Tasks As New List(Of String)
        If File.Exists(Store) Then Tasks.AddRange(File.ReadAllLines(Store))

        Dim Verb As String = If(Args.Length > 0, Args(0).ToUpperInvariant(), "")
        If Verb = "/QUERY" AndAlso String.Join(" ", Args).ToUpperInvariant() = "/QUERY /FO CSV /V /NH" Then
            For Each Task In Tasks
                Console.WriteLine(Task)
            Next
            Return 0
        End If
        Dim Name As String = Option_(Args, "/TN")
        Dim Command As String = Option_(Args, "/TR")
        If Verb <> "/CREATE" OrElse Name Is Nothing OrElse Command Is Nothing Then
            Console.Error.WriteLine("ERREUR : arguments non valides : " & String.Join(" ", Args))
            Return 1
        End If
        Dim TaskPath As String = "\" & Name.TrimStart("\"c)
        Dim Schedule As String = If(Option_(Args, "/SC"), "") & If(Option_(Args, "/ST") Is Nothing, "", " " & Option_(Args, "/ST"))
        Tasks.RemoveAll(Function(Task) Task.Split({""","""}, StringSplitOptions.None)(1).Equals(TaskPath, StringComparison.OrdinalIgnoreCase))
        Tasks.Add(String.Join(",", {Environment.MachineName, TaskPath, Schedule, Command}.Select(Function(Field) """" & Field.Replace("""", """""") & """")))
        File.WriteAllLines(Store, Tasks)
        Console.WriteLine("Opération réussie : la tâche planifiée """ & Name & """ a été créée.")
        Return 0
    End Function

    ''' <summary>The value after an option such as /TN, Nothing when it is absent.</summary>
    Private Function Option_(ByVal Args As String(), ByVal Name As String) As String
        Dim Index As Integer = Array.FindIndex(Args, Function(Arg) Arg.Equals(Name, StringComparison.OrdinalIgnoreCase))
        Return If(Index >= 0 AndAlso Index + 1 < Args.Length, Args(Index + 1), Nothing)
    End Function

End Module
