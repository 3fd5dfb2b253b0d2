' Stand-in for the access-control server, for local testing only.
' One accepted connection: TLS if it came to a TLS port, then one HTTP request routed to the reader setup,
' the list download, the activity post, the update routes or the reader stream (websocket or raw TCP).
Imports System.Net.Security
Imports System.Security.Authentication
Imports Ionic.Zip

Public Module Connection

    Public Sub Handle(client As TcpClient, bTls As Boolean)
        Dim s As Stream = Nothing
        Try
            client.ReceiveTimeout = 30000
            client.SendTimeout = 30000
            s = client.GetStream()
            If bTls Then
                Dim ssl As New SslStream(s, False)
                ssl.AuthenticateAsServer(ServerCertificate, False, SslProtocols.Tls12, False)
                s = ssl
            End If
            Dim req As HttpRequest = HttpRequest.Read(s)
            If req Is Nothing Then Return
            Dim sPath As String = req.PathOnly
            If bTls Then Log("TLS: " & req.Method & " " & sPath)

            If req.Method = "GET" AndAlso sPath = "/reader_stream" Then
                client.ReceiveTimeout = 0
                Streams.Serve(s, req, bTls)
            ElseIf req.Method = "POST" AndAlso sPath = "/reader_setup" Then
                ReaderSetup(s, req)
            ElseIf req.Method = "POST" AndAlso sPath = "/all_lists" Then
                AllLists(s, req)
            ElseIf req.Method = "POST" AndAlso sPath = "/" Then
                Activities(s, req)
            ElseIf req.Method = "POST" AndAlso Text.RegularExpressions.Regex.IsMatch(sPath, "^/api/v1/downloads/products/[^/]+/latest$") Then
                Updates.Latest(s, req)
            ElseIf req.Method = "GET" AndAlso sPath.StartsWith("/updates/") Then
                Updates.Download(s, req)
            Else
                ' Any method or path not matched above gets 404, including a known path asked with
                ' another method, where an HTTP server would normally answer 405 with an Allow
                ' header.
                Log("404 " & req.Method & " " & req.Target)
                HttpRequest.RespondText(s, 404, "not found")
            End If
        Catch ex As Exception
            If TypeOf ex Is AuthenticationException OrElse TypeOf ex.InnerException Is AuthenticationException Then
                Log("TLS handshake failed: " & ex.Message)
            End If
        Finally
            Try
                If s IsNot Nothing Then s.Close()
                client.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>POST /reader_setup: &amp;badge_no=&amp;pass=&amp;guid=&amp;name= (DoReaderSetup); badge_no, pass and name are form-encoded.</summary>
    Private Sub ReaderSetup(s As Stream, req As HttpRequest)
        Dim sBody As String = req.BodyText()
        Dim decode As Func(Of String, String) = Function(sField) Uri.UnescapeDataString(ServerState.ParseURL(sBody, sField).Replace("+", " "))
        Dim sUser As String = decode("badge_no")
        Dim sGuid As String = ServerState.ParseURL(sBody, "guid")
        Dim sName As String = decode("name")
        If Not State.LoginOk(sUser, decode("pass")) Then
            Log("Setup refused (bad login '" & sUser & "') for " & sName & " guid " & sGuid)
            HttpRequest.RespondText(s, 401, "invalid login")
            Return
        End If
        If sGuid = "" Then
            Log("Setup refused (no guid) for " & sName)
            HttpRequest.RespondText(s, 400, "missing guid")
            Return
        End If
        Dim r As ReaderInfo = State.Register(sGuid, sName)
        Log("Setup: reader " & r.Id & " '" & r.Name & "' guid " & r.Guid & " registered")
        HttpRequest.RespondText(s, 200, "success : &credential=" & r.Credential & "&reader_id=" & r.Id)
    End Sub

    ''' <summary>
    ''' POST /all_lists (SynchronizeLists): a zip, encrypted with the reader's credential, holding headers.txt with every
    ''' table's version and &lt;table&gt;.csv for each table whose version differs from the one the reader posted.
    ''' </summary>
    Private Sub AllLists(s As Stream, req As HttpRequest)
        Dim sSigned As String = ""
        Dim r As ReaderInfo = State.CheckSignature(req.BodyText(), sSigned)
        If r Is Nothing Then
            Log("Download refused: invalid credential (reader_id " & ServerState.ParseURL(req.BodyText(), "reader_id") & ")")
            HttpRequest.RespondText(s, 200, "invalid credential")
            Return
        End If
        Dim tables As SortedDictionary(Of String, String) = State.GetTables()
        Dim sent As New List(Of String)
        Dim baZip As Byte()
        Using zip As New ZipFile()
            zip.Password = r.Credential
            zip.Encryption = EncryptionAlgorithm.PkzipWeak
            zip.AddEntry("headers.txt", Encoding.UTF8.GetBytes(ServerState.VersionsHeader(tables) & "&users_offset=0&more_user_data=0"))
            For Each kv In tables
                If ServerState.ParseURL(sSigned, kv.Key) = ServerState.TableVersion(kv.Value) Then Continue For
                zip.AddEntry(kv.Key & ".csv", Encoding.UTF8.GetBytes(kv.Value))
                sent.Add(kv.Key)
            Next
            Using ms As New MemoryStream()
                zip.Save(ms)
                baZip = ms.ToArray()
            End Using
        End Using
        Log("Download: reader " & r.Id & " '" & r.Name & "' gets " & baZip.Length & " bytes, tables changed: " &
            If(sent.Count = 0, "none", String.Join(" ", sent)))
        HttpRequest.Respond(s, 200, "application/zip", baZip, "Content-Disposition: attachment; filename=all_lists.zip" & vbCrLf)
    End Sub

    ''' <summary>POST / (SendAnActivity): signed lines of &amp;request=ACCESS or &amp;request=create_user.</summary>
    Private Sub Activities(s As Stream, req As HttpRequest)
        Dim sSigned As String = ""
        Dim r As ReaderInfo = State.CheckSignature(req.BodyText(), sSigned)
        If r Is Nothing Then
            Log("Activities refused: invalid credential (reader_id " & ServerState.ParseURL(req.BodyText(), "reader_id") & ")")
            HttpRequest.RespondText(s, 401, "invalid credential")
            Return
        End If
        For Each sLine In sSigned.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim sRequest As String = ServerState.ParseURL(sLine, "request")
            If sRequest = "" Then Continue For
            Dim sText As String
            If sRequest.ToLower() = "create_user" Then
                sText = "create_user '" & ServerState.ParseURL(sLine, "first_name") & " " & ServerState.ParseURL(sLine, "last_name") &
                        "' badge " & ServerState.ParseURL(sLine, "badge_no") & " door " & ServerState.ParseURL(sLine, "door_id") &
                        " group " & ServerState.ParseURL(sLine, "group_id") & " image " & ServerState.ParseURL(sLine, "message_content").Length & " chars"
            Else
                sText = sRequest & " user " & ServerState.ParseURL(sLine, "user_id") & " badge " & ServerState.ParseURL(sLine, "badge_no") &
                        " door " & ServerState.ParseURL(sLine, "door_id") & " zone " & ServerState.ParseURL(sLine, "zone_1_id") &
                        "->" & ServerState.ParseURL(sLine, "zone_2_id") & " enter_exit " & ServerState.ParseURL(sLine, "enter_exit") &
                        " " & ServerState.ParseURL(sLine, "message_content")
            End If
            Dim iCount As Integer = Interlocked.Increment(r.ActivityCount)
            Dim sEntry As String = "reader " & r.Id & " '" & r.Name & "' #" & iCount & " " & ServerState.ParseURL(sLine, "timestamp") & " " & sText
            Log("Activity: " & sEntry)
            State.AppendActivityLog(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sEntry)
        Next
        HttpRequest.RespondText(s, 200, "success")
    End Sub
End Module
