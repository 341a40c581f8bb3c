' Stand-in for the monitoring web service that MailCueillette reports to. It is not the real
' service: an HttpListener on 127.0.0.1 that takes the posted form, answers as the program expects
' and keeps what it was sent.
'   mono Monitoring.exe <port> <token> <users.json> <record file>
' heartbeat.php and report.php answer 201 Created and append the posted fields, decoded, to the
' record file as one JSON object a line (the page under "page"); sync-user.php answers 200 with
' the users file (a JSON array of UserClass). A token other than <token> gets 403 on every page.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json

Module Monitoring

    Sub Main(ByVal Args As String())
        Dim Token As String = Args(1)
        Dim UsersFile As String = Args(2)
        Dim RecordFile As String = Args(3)
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add("http://127.0.0.1:" & Args(0) & "/")
        Listener.Start()
        Console.WriteLine("Monitoring stand-in listening on 127.0.0.1:" & Args(0))
        Do
            Dim Context = Listener.GetContext()
            Dim Fields As New Dictionary(Of String, String)
            Using Reader As New StreamReader(Context.Request.InputStream, Encoding.UTF8)
                For Each Pair In Reader.ReadToEnd().Split("&"c)
                    Dim Egal = Pair.IndexOf("="c)
                    If Egal > 0 Then Fields(Pair.Substring(0, Egal)) = WebUtility.UrlDecode(Pair.Substring(Egal + 1))
                Next
            End Using
            Dim Page = Context.Request.Url.AbsolutePath.TrimStart("/"c)
            Dim Body As String = ""
            Dim Sent As String = Nothing
            If Not Fields.TryGetValue("token", Sent) OrElse Sent <> Token Then
                Context.Response.StatusCode = 403
            ElseIf Page = "sync-user.php" Then
                Context.Response.StatusCode = 200
                Body = File.ReadAllText(UsersFile)
            ElseIf Page = "heartbeat.php" OrElse Page = "report.php" Then
                Context.Response.StatusCode = 201
                Fields("page") = Page
                File.AppendAllText(RecordFile, JsonSerializer.Serialize(Fields) & vbLf)
            Else
                Context.Response.StatusCode = 404
            End If
            Dim Bytes = Encoding.UTF8.GetBytes(Body)
            Context.Response.ContentLength64 = Bytes.Length
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        Loop
    End Sub

End Module
