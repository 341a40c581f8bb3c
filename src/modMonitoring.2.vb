' Posts a monitoring report to a remote HTTP endpoint as a form-encoded body, optionally through a
' proxy taken from the shared settings. Every step, the server reply and any error are written
' into the caller's log builder. The caller's heartbeat URL is turned into the report URL, and an
' empty URL skips sending. Failures never change the return value, so only the log shows whether
' the report was accepted.
Imports MailCueillette.modConstante
Imports System.IO
Imports System.Net
Imports System.Text

Module modMonitoring
    ' Cette fonction prend ces attributs :
    '                       -	token
    '                       -	poste
    '                       -	etat
    '                       -	message
    '                       -	sujet
    '                       -	progname
    '                       -	progversion
    ' Cette fonction reçois le nom de toutes les variables ci-dessus et les envoies au serveur distant.

    Public Function Send_Backup_Request(Url As String, Token As String, Poste As String, Etat As String, Message As String, Sujet As String, AppName As String, ByRef CurLog As StringBuilder) As Boolean
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse = Nothing
        Dim responseStream As Stream
        Dim responseReader As StreamReader
        Dim credential As NetworkCredential
        Dim readText As String
        Dim WebProxy As WebProxy
        Dim URIProxy As Uri
        ' Only message and sujet are URL-encoded; the other fields go in as given, so an '&' or
        ' '=' inside them would split or corrupt the form body.
        Dim Query As New List(Of String) From {
            "token=" + Token,
            "poste=" + Poste,
            "etat=" + Etat.ToString,
            "message=" + WebUtility.UrlEncode(Message),
            "sujet=" + WebUtility.UrlEncode(Sujet),
            "progname=" + AppName,
            "progversion=" + ExeVersion
            }

        Dim mess As String = String.Join("&", Query.ToArray)
        ' The byte count of this UTF-8 body, not the string length, is what ContentLength must
        ' carry below.
        Dim donnees As Byte() = Encoding.UTF8.GetBytes(mess)

        ' Example: …/heartbeat.php becomes …/report.php; a URL without that name is used
        ' unchanged.
        Url = Url.Replace("heartbeat.php", "report.php")

        CurLog.Append(AppName & " report" & vbCr)
        CurLog.Append("Url: " & Url & vbCr)
        CurLog.Append("Poste: " & Poste & vbCr)
        CurLog.Append("Etat: " & Etat & vbCr)
        CurLog.Append("Message: " & Message & vbCr)

        ' heartbeat not configured by user: Exit back
        If String.IsNullOrEmpty(Url) Then
            Return True
        End If

        request = CType(HttpWebRequest.Create(Url), HttpWebRequest)

        ' Proxy setup runs outside the Try, so a malformed ProxyAddress raises UriFormatException
        ' to the caller instead of being logged.
        If Paramètre.ProxyHTTP Then
            CurLog.Append("Proxy: Oui" & vbCr)
            If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                CurLog.Append("ProxyAddress: " & Paramètre.ProxyAddress & vbCr)
                WebProxy = New WebProxy
                URIProxy = New Uri(Paramètre.ProxyAddress)
                WebProxy.Address = URIProxy
                request.Proxy = WebProxy
            Else
                CurLog.Append("ProxyAddress: Default system" & vbCr)
                request.Proxy = WebRequest.DefaultWebProxy()
            End If
            ' The same credentials go on both the request and the proxy: the current Windows
            ' identity when no proxy user is set, otherwise the configured user, password and
            ' domain.
            If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                CurLog.Append("Proxy Identification: None" & vbCr)
                request.Credentials = CredentialCache.DefaultCredentials
                request.Proxy.Credentials = CredentialCache.DefaultCredentials
            Else
                CurLog.Append("Proxy Identification: " & Paramètre.ProxyUser & vbCr)
                credential = New NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                request.Credentials = credential
                request.Proxy.Credentials = credential
            End If
        Else
            CurLog.Append("Proxy: Non" & vbCr)
        End If

        Try
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength has to be set before GetRequestStream is opened.
            request.ContentLength = donnees.Length
            request.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"

            Dim stream = request.GetRequestStream()
            stream.Write(donnees, 0, donnees.Length)
            stream.Close()

            ' GetResponse throws a WebException with ProtocolError for error statuses, so those go
            ' straight to the Catch.
            response = CType(request.GetResponse(), HttpWebResponse)
            CurLog.Append("Status: " & CType(response.StatusCode, Integer) & vbCrLf)

            If response.StatusCode = HttpStatusCode.OK Then
                responseStream = response.GetResponseStream
                responseReader = New System.IO.StreamReader(responseStream)
                readText = responseReader.ReadToEnd()
                CurLog.Append("--------" & vbCrLf & readText.ToString & vbCrLf & "--------" & vbCrLf)
                responseReader.Close()
                responseStream.Close()
            End If
            ' Only 201 Created counts as success; a 200 reply has its body logged above and is
            ' then thrown as a WebException whose status is UnknownError, so it lands in the
            ' generic error branch.
            If response.StatusCode <> HttpStatusCode.Created Then
                Throw New WebException("Bad Status code return: " & response.StatusCode)
            Else
                CurLog.Append("Execute with success")
            End If

        Catch ex As WebException
            ' Server-rejected requests are logged with the token masked as **** both on its own
            ' and inside the echoed request body.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                CurLog.Append("Message: " & ex.Message & vbCrLf)
                CurLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "****") & vbCrLf)
                CurLog.Append("Erreur Token ou poste " & vbCrLf)
                CurLog.Append("Requete: " & If(String.IsNullOrEmpty(Token), mess, mess.Replace(Token, "****")) & vbCrLf)
            Else
                CurLog.Append("Erreur envoi des informations de monitoring: " & ex.Message & vbCrLf)
                CurLog.Append("Statut: " & ex.Status.ToString & vbCrLf)
            End If
        Finally
            If response IsNot Nothing Then response.Close()
        End Try

        ' Every return is True; WebExceptions are swallowed and other exceptions propagate, so
        ' callers must read CurLog to know the outcome.
        Return True

    End Function
End Module
