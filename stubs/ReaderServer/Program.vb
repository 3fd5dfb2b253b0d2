' Stand-in for the access-control server, for local testing only.
' It answers what ManyReadersTestApp asks of its server, from the CSVs of its data folder,
' and listens on 127.0.0.1 only.
Imports System.Security.Cryptography.X509Certificates

Module Program
    Public State As ServerState
    Public ServerCertificate As X509Certificate2 = Nothing
    Public UpdatesFolder As String = ""

    Sub Main(args As String())
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"http_port", "30000"}, {"https_port", "30001"}, {"ws_port", "30002"}, {"update_port", "443"},
            {"user", "admin"}, {"pass", "admin"}, {"data", ""}, {"updates", ""}, {"cert", ""}, {"cert_pass", ""}}
        For Each a As String In args
            Dim s As String = a.TrimStart("/"c, "-"c)
            Dim iEq As Integer = s.IndexOf("="c)
            If iEq <= 0 OrElse Not settings.ContainsKey(s.Substring(0, iEq)) Then
                Console.WriteLine("Unknown argument: " & a)
                Console.WriteLine("Use: ReaderServer.exe [/http_port=30000] [/ws_port=30002] [/https_port=30001] [/update_port=443] " &
                                  "[/data=<folder>] [/updates=<folder>] [/user=admin] [/pass=admin] [/cert=<pfx>] [/cert_pass=<password>]")
                Environment.Exit(2)
            End If
            settings(s.Substring(0, iEq)) = s.Substring(iEq + 1)
        Next

        Dim sHome As String = FindHomeFolder()
        Dim sData As String = If(settings("data") <> "", settings("data"), Path.Combine(sHome, "data"))
        UpdatesFolder = Path.GetFullPath(If(settings("updates") <> "", settings("updates"), Path.Combine(sHome, "updates")))
        If Not Directory.Exists(sData) Then
            Console.WriteLine("Data folder not found: " & sData)
            Environment.Exit(2)
        End If
        State = New ServerState(Path.GetFullPath(sData), settings("user"), settings("pass"))
        Log("Data folder " & State.DataFolder & ", updates folder " & UpdatesFolder & ", login " & settings("user"))

        Dim iHttp As Integer = CInt(settings("http_port"))
        Dim iHttps As Integer = CInt(settings("https_port"))
        Dim iWs As Integer = CInt(settings("ws_port"))
        Dim iUpdate As Integer = CInt(settings("update_port"))

        StartListener(iHttp, False, "HTTP (and raw reader stream)")
        If settings("cert") <> "" Then
            ServerCertificate = New X509Certificate2(settings("cert"), settings("cert_pass"), X509KeyStorageFlags.Exportable)
            Log("Certificate " & ServerCertificate.Subject)
            StartListener(iHttps, True, "HTTPS (and wss reader stream)")
            If iUpdate > 0 AndAlso iUpdate <> iHttps AndAlso iUpdate <> iHttp Then StartListener(iUpdate, True, "HTTPS update route")
        Else
            Log("No /cert= given: HTTPS, wss and the update route are off")
        End If
        If iWs <> iHttp AndAlso Not (ServerCertificate IsNot Nothing AndAlso iWs = iHttps) Then
            StartListener(iWs, False, "websocket reader stream")
        End If

        Streams.RunBroadcaster()
    End Sub

    ''' <summary>The folder holding ReaderServer.vbproj, found upwards from the exe; the current folder if none.</summary>
    Private Function FindHomeFolder() As String
        Dim d As DirectoryInfo = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While d IsNot Nothing
            If File.Exists(Path.Combine(d.FullName, "ReaderServer.vbproj")) Then Return d.FullName
            d = d.Parent
        End While
        Return Directory.GetCurrentDirectory()
    End Function

    Private Sub StartListener(iPort As Integer, bTls As Boolean, sWhat As String)
        Dim listener As New TcpListener(IPAddress.Loopback, iPort)
        Try
            listener.Start()
        Catch ex As Exception
            Log("Cannot listen on 127.0.0.1:" & iPort & " for " & sWhat & ": " & ex.Message)
            Return
        End Try
        Log("Listening on 127.0.0.1:" & iPort & " for " & sWhat)
        Dim t As New Thread(Sub()
                                While True
                                    Dim client As TcpClient = listener.AcceptTcpClient()
                                    Dim tc As New Thread(Sub() Connection.Handle(client, bTls))
                                    tc.IsBackground = True
                                    tc.Start()
                                End While
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Log(sMessage As String)
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & "  " & sMessage)
    End Sub
End Module
