' Sends one status report for an application to a web endpoint as a form-encoded POST and records
' every step in a caller-supplied log. The request body is built first. The target URL is then
' rewritten, and the proxy and credentials are chosen from the Paramètre settings. The response
' status and body, or the failure details, are appended to CurLog, which is the caller's only view
' of the outcome.
Imports System.IO
Imports System.Net
Imports System.Text

Module modMonitoring

    ''' <summary>
    ''' Returns True on every path, including an empty URL and a failed send, so callers must read
    ''' CurLog to learn what happened; CurLog is ByRef and receives lines separated by vbCr before
    ''' the send and by vbCrLf after it.
    ''' </summary>
    Public Function Send_Backup_Request(Url As String, Token As String, Poste As String, Etat As String, Message As String, Sujet As String, AppName As String, ByRef CurLog As StringBuilder) As Boolean
        Dim oReq As HttpWebRequest
        Dim oResp As HttpWebResponse = Nothing
        Dim oResponseStream As Stream
        Dim oReponse As String

        ' The message and subject are URL-encoded, so an &, = or + inside them stays part of
        ' the value.
        Dim lstparam As New List(Of String) From {
            "token=" & Token,
            "poste=" & Poste,
            "etat=" & Etat,
            "message=" & WebUtility.UrlEncode(Message),
            "sujet=" & WebUtility.UrlEncode(Sujet),
            "progname=" & AppName,
            "progversion=" & ExeVersion}

        ' Joins the pairs in list order, e.g. "token=abc&poste=P1&etat=OK&message=...". Token,
        ' Poste, Etat, AppName and ExeVersion go in unencoded, so they must not contain & or =
        ' themselves.
        Dim oReqString As String = String.Join("&", lstparam.ToArray)
        ' The body is encoded as UTF-8 bytes because ContentLength below must be a byte count; an
        ' accented character such as é counts as two bytes.
        Dim oPostData As Byte() = Encoding.UTF8.GetBytes(oReqString)

        ' A URL aimed at heartbeat.php is redirected to report.php on the same path, e.g.
        ' ".../heartbeat.php" becomes ".../report.php"; any other URL is used unchanged.
        Url = Url.Replace("heartbeat.php", "report.php")

        CurLog.Append(AppName & " report" & vbCr)
        CurLog.Append("Url: " & Url & vbCr)
        CurLog.Append("Poste: " & Poste & vbCr)
        CurLog.Append("Etat: " & Etat & vbCr)
        CurLog.Append("Message: " & Message & vbCr)

        ' With an empty URL nothing is sent and only the header lines above are logged.
        If Not String.IsNullOrEmpty(Url) Then
            oReq = CType(HttpWebRequest.Create(Url), HttpWebRequest)
            If Paramètre.ProxyHTTP Then
                ' on veut utiliser un proxy
                CurLog.Append("Proxy: Oui" & vbCr)
                ' est-ce qu'on surcharge l'adresse/port/protocole
                If Not String.IsNullOrEmpty(Paramètre.ProxyAddress) Then
                    CurLog.Append("ProxyAddress: " & Paramètre.ProxyAddress & vbCr)
                    Dim oNewProxy As New WebProxy()
                    ' An address that is not an absolute URI raises UriFormatException here,
                    ' outside the Try below, so it reaches the caller instead of being logged.
                    Dim oNewUri As New System.Uri(Paramètre.ProxyAddress)
                    oNewProxy.Address = oNewUri
                    oReq.Proxy = oNewProxy
                Else
                    CurLog.Append("ProxyAddress: Default system" & vbCr)
                    oReq.Proxy = WebRequest.DefaultWebProxy()
                End If

                ' un user est renseigné pour l'identification
                If String.IsNullOrEmpty(Paramètre.ProxyUser) Then
                    CurLog.Append("Proxy Identification: None" & vbCr)
                    ' With no proxy user configured, the process's default credentials are used
                    ' for both the target server and the proxy.
                    oReq.Credentials = CredentialCache.DefaultCredentials()
                    oReq.Proxy.Credentials = CredentialCache.DefaultCredentials()
                Else
                    CurLog.Append("Proxy Identification: " & Paramètre.ProxyUser & vbCr)
                    ' The same configured account authenticates against both the target server and
                    ' the proxy.
                    Dim oCredential As New NetworkCredential(Paramètre.ProxyUser, Paramètre.ProxyPass, Paramètre.ProxyDomain)
                    oReq.Credentials = oCredential
                    oReq.Proxy.Credentials = oCredential
                End If
            Else
                CurLog.Append("Proxy: Non" & vbCr)
            End If


            Try
                oReq.Method = "POST"
                oReq.ContentType = "application/x-www-form-urlencoded"
                'and the length of the content to the request
                oReq.ContentLength = oPostData.Length
                oReq.UserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:131.0) Gecko/20100101 Firefox/131.0"

                'Write the data to the request stream
                Dim oWriteStream As Stream = oReq.GetRequestStream()
                oWriteStream.Write(oPostData, 0, oPostData.Length)
                ' Closing the request stream completes the body before GetResponse sends the
                ' request.
                oWriteStream.Close()

                'get the response and associated stream
                oResp = CType(oReq.GetResponse(), HttpWebResponse)
                ' GetResponse itself throws a WebException with ProtocolError for 4xx and 5xx
                ' replies, so only other statuses reach this line.
                CurLog.Append("Status: " & oResp.StatusCode & vbCrLf)
                'if we recieved an HTTP 200 message (OK!) then continue
                If oResp.StatusCode = HttpStatusCode.OK Then
                    'get response stream
                    oResponseStream = oResp.GetResponseStream()
                    'create the stream reader
                    Dim oStreamReadRsp As New StreamReader(oResponseStream)
                    'read the response stream into a local string
                    oReponse = oStreamReadRsp.ReadToEnd()
                    'close the response stream
                    CurLog.Append("--------" & vbCrLf & oReponse & vbCrLf & "--------" & vbCrLf)
                    oStreamReadRsp.Close()
                    oResponseStream.Close()
                End If

                ' Any status other than 201 Created, including 200 after its body has been logged,
                ' is turned into a WebException; created from a message only, its Status is not
                ' ProtocolError, so the second branch of the Catch logs it.
                If oResp.StatusCode <> HttpStatusCode.Created Then
                    Throw New System.Net.WebException("Bad Status code return: " & oResp.StatusCode)
                End If
                CurLog.Append("Execute with success")
            Catch ex As WebException
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    CurLog.Append("Message: " & ex.Message & vbCrLf)
                    ' The token is masked as *** in the log, and the full request string is logged
                    ' with the token value replaced.
                    CurLog.Append("Token: " & If(String.IsNullOrEmpty(Token), "", "***") & vbCrLf)
                    CurLog.Append("Erreur Token ou poste " & vbCrLf)
                    CurLog.Append("Requete: " & If(String.IsNullOrEmpty(Token), oReqString, oReqString.Replace("token=" & Token, "token=***")) & vbCrLf)
                Else
                    CurLog.Append("Erreur envoi des informations de monitoring: " & ex.Message & vbCrLf)
                    CurLog.Append("Statut: " & ex.Status.ToString & vbCrLf)
                End If
            Finally
                ' Runs on every path, so a response that was obtained is released even when the
                ' status check throws.
                If oResp IsNot Nothing Then oResp.Close()
            End Try
        End If

        Return True
    End Function

End Module
