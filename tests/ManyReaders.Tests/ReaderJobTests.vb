Imports System.Collections.Concurrent
Imports ManyReadersTestApp
Imports Ralvaria.Encryption

' cLightReader against the stand-in server, made and started the way the main window does it.
<Collection("stand-in server")>
Public Class ReaderJobTests
    ''' <summary>
    ''' Builds a reader aimed at the test server's ports, records each event it raises as a short
    ''' text such as "sync True", and starts its stream, so tests only need to wait for texts.
    ''' </summary>
    Private Class ReaderUnderTest
        Implements IDisposable
        Public ReadOnly Reader As cLightReader
        ''' <summary>
        ''' A ConcurrentQueue is used because the reader raises events on its own threads while the
        ''' test thread reads and drains the queue.
        ''' </summary>
        Public ReadOnly Events As New ConcurrentQueue(Of String)

        Public Sub New(srv As StandInServer, sName As String, Optional sPassword As String = "admin", Optional iID As Integer = -1,
                       Optional sCredential As String = "", Optional args As cLightReader.ActivitySendArguments = Nothing, Optional bUseSSL As Boolean = False)
            ' The defaults of ID -1 and an empty credential make the reader register itself. The
            ' login name is always admin, and only the password varies.
            Reader = New cLightReader("127.0.0.1", srv.HttpPort, srv.HttpsPort, srv.WebsocketPort, bUseSSL, sName, DeviceManagement.GenerateHash(sName),
                                      "admin", sPassword, iID, sCredential, 0, 0, ":memory:", If(args, New cLightReader.ActivitySendArguments()), False, Path.GetTempPath())
            AddHandler Reader.ReaderSetupRun, Sub(s, bRet, sMsg) Events.Enqueue("setup " & bRet)
            AddHandler Reader.ReaderStreamConnected, Sub(s) Events.Enqueue("stream on")
            AddHandler Reader.SynchronizationDone, Sub(s, bOk, sMsg) Events.Enqueue("sync " & bOk)
            AddHandler Reader.InvalidCredential, Sub(s) Events.Enqueue("invalid credential")
            AddHandler Reader.ActivitiesSent, Sub(s, n) Events.Enqueue("sent " & n)
            ' The stream starts only after every handler is attached, so no early event is lost.
            Reader.StartReaderStream()
        End Sub

        Public Function Saw(sEvent As String, Optional iSeconds As Integer = 30) As Boolean
            ' Entries are never removed by Saw, so once an event has been seen, every later check
            ' for it also returns True.
            Return StandInServer.WaitFor(Function() Events.Contains(sEvent), iSeconds)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub ReaderRegistersStreamsAndKeepsTheServersDataUpToDate()
        Using srv As New StandInServer(), r As New ReaderUnderTest(srv, "Reader 101")
            Assert.True(r.Saw("setup True"))
            Assert.True(r.Reader.ID > 0)
            Assert.True(r.Saw("stream on"))
            Assert.True(r.Saw("sync True"))
            ' These counts are the rows the server hands out from its data folder after the first
            ' sync.
            Assert.Equal(8, r.Reader.GetTableCount("users"))
            Assert.Equal(5, r.Reader.GetZoneOccupancyCount())
            Assert.Equal(4, r.Reader.GetTableCount("muster_activities"))
            Assert.Equal(6, r.Reader.GetTableCount("zones"))
            Assert.Equal(5, r.Reader.GetTableCount("doors"))
            Assert.Equal(3, r.Reader.GetTableCount("readers"))

            ' A row added on the server reaches the reader through the stream's new versions hash.
            File.AppendAllText(Path.Combine(srv.DataFolder, "users.csv"), "9,Ivy,,Irons,2,E1009,0,0,,,1,,,,,0," & vbLf)
            ' The appended line gives user 9, so the count rising from 8 to 9 proves the update
            ' was pulled without a restart.
            Assert.True(StandInServer.WaitFor(Function() r.Reader.GetTableCount("users") = 9, 30))
        End Using
    End Sub

    <Fact>
    Public Sub RawTcpStreamConnectsAndSyncs()
        Using srv As New StandInServer(bRawStream:=True), r As New ReaderUnderTest(srv, "Reader 102")
            Assert.True(r.Saw("stream on"))
            Assert.True(r.Saw("sync True"))
            ' The check uses ≥ 1 because a reconnect can log more than one connection line.
            Assert.True(srv.CountLines("Connected: raw TCP stream of reader " & r.Reader.ID) >= 1)
        End Using
    End Sub

    <Fact>
    Public Sub ReaderWorksOverTls()
        ' The stand-in's certificate is trusted by this machine (stubs/ReaderServer/setup-tls.sh); the reader checks it.
        Using srv As New StandInServer(bTls:=True), r As New ReaderUnderTest(srv, "Reader 109", bUseSSL:=True)
            ' With SSL on, the base URL uses https even before any request is made.
            Assert.StartsWith("https://", r.Reader.BuildBaseURL())
            Assert.True(r.Saw("setup True"))
            Assert.True(r.Saw("stream on"))
            Assert.True(r.Saw("sync True"))
            Assert.Equal(8, r.Reader.GetTableCount("users"))
            r.Reader.RunActivityOnThread(New cLightReader.ActivitySendArguments With {.NumActivities = 2})
            Assert.True(r.Saw("sent 2"))
            ' Each activity logs one line containing the reader's quoted name followed by " #", so
            ' two activities give two lines.
            Assert.Equal(2, srv.CountLines("'Reader 109' #"))
            Assert.Equal(1, srv.CountLines("Connected: websocket stream of reader " & r.Reader.ID & " 'Reader 109' over TLS"))
            ' The reader must connect without any failed handshake along the way.
            Assert.Equal(0, srv.CountLines("TLS handshake failed"))
        End Using
    End Sub

    <Fact>
    Public Sub ActivitiesAndEnrollmentsReachTheServer()
        Using srv As New StandInServer(), r As New ReaderUnderTest(srv, "Reader 103")
            Assert.True(r.Saw("sync True"))
            r.Reader.RunActivityOnThread(New cLightReader.ActivitySendArguments With {.NumActivities = 3, .bSendDeniedToo = True})
            Assert.True(r.Saw("sent 3"))
            Assert.Equal(3, srv.CountLines("'Reader 103' #"))
            ' With denied activities enabled, every one of the three logged lines is marked either
            ' ALLOW or DENY.
            Assert.Equal(3, srv.Lines().Where(Function(l) l.Contains("'Reader 103' #") AndAlso (l.Contains(" ALLOW") OrElse l.Contains(" DENY"))).Count())

            Dim events As String = ""
            ' Draining the queue means the next wait can only be satisfied by events from the
            ' second run.
            While r.Events.TryDequeue(events)
            End While
            r.Reader.RunActivityOnThread(New cLightReader.ActivitySendArguments With {.NumActivities = 2, .bSendEnroll = True, .bEnrollImages = True})
            Assert.True(r.Saw("sent 2"))
            ' Each enrollment creates a user whose name starts with "Test Test", the reader's ID
            ' and a dash, so two activities give two such lines.
            Assert.Equal(2, srv.CountLines("create_user 'Test Test " & r.Reader.ID & "-"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsReportedAndSetupKeepsTrying()
        Using srv As New StandInServer(), r As New ReaderUnderTest(srv, "Reader 104", sPassword:="wrong")
            Assert.True(r.Saw("setup False"))
            ' At least two refusals within 25 seconds shows the reader retried setup after the
            ' first failure, while its ID stays -1.
            Assert.True(StandInServer.WaitFor(Function() srv.CountLines("Setup refused") >= 2, 25))
            Assert.Equal(-1, r.Reader.ID)
        End Using
    End Sub

    <Fact>
    Public Sub ReaderTheServerForgotRegistersAgain()
        ' A saved id and credential the server does not know (it restarted): the stream's "invalid guid" sets it up again.
        Using srv As New StandInServer(), r As New ReaderUnderTest(srv, "Reader 105", iID:=77, sCredential:="stale")
            Assert.True(r.Saw("invalid credential"))
            Assert.True(r.Saw("setup True"))
            ' Registering again replaces the saved credential "stale" with the one the server
            ' returned.
            Assert.NotEqual("stale", r.Reader.Credential)
            Assert.True(r.Saw("sync True"))
        End Using
    End Sub

    <Fact>
    Public Sub StaleCredentialOnDownloadSetsTheReaderUpAgain()
        Using srv As New StandInServer()
            Dim sSetupCredential As String
            Using first As New ReaderUnderTest(srv, "Reader 106")
                Assert.True(first.Saw("setup True"))
                ' The first reader's credential is kept after it is disposed, to be planted into
                ' another reader below.
                sSetupCredential = first.Reader.Credential
            End Using
            Dim sErr As String = ""
            Using r As New ReaderUnderTest(srv, "Reader 107")
                Assert.True(r.Saw("setup True"))
                ' The list download answers "invalid credential" to a credential the server never gave this reader.
                GetType(cLightReader).GetField("m_sReaderCredential", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(r.Reader, sSetupCredential)
                r.Reader.SynchronizeLists(Nothing, "", sErr)
                Assert.True(r.Saw("invalid credential"))
                ' Two guid lines for Reader 107 means the refusal triggered a second setup after
                ' the first one.
                Assert.True(StandInServer.WaitFor(Function() srv.CountLines("'Reader 107' guid") >= 2, 20))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DisposedReaderStopsTalkingToTheServer()
        Using srv As New StandInServer()
            ' No Using block here, because the reader is disposed partway through and r.Reader.ID
            ' is still read afterwards.
            Dim r As New ReaderUnderTest(srv, "Reader 108")
            Assert.True(r.Saw("sync True"))
            r.Dispose()
            Assert.True(StandInServer.WaitFor(Function() srv.CountLines("Disconnected: websocket stream of reader " & r.Reader.ID) = 1, 10))
            Dim iLines As Integer = srv.CountLines("'Reader 108'")
            ' The stream's watchdog would reconnect within 10 s, and a pending setup would run again.
            Threading.Thread.Sleep(15000)
            ' Any reconnect or setup attempt after disposal would add a line naming the reader, so
            ' the count must not change.
            Assert.Equal(iLines, srv.CountLines("'Reader 108'"))
        End Using
    End Sub

    <Fact>
    Public Sub ReaderNameWithAmpersandAndPlusReachesTheServerWhole()
        Using srv As New StandInServer(), r As New ReaderUnderTest(srv, "R&D + 111")
            Assert.True(r.Saw("setup True"))
            ' & and + are characters that URL or form encoding could split or turn into a space,
            ' so the server must log the full name exactly once.
            Assert.Equal(1, srv.CountLines("'R&D + 111' guid"))
        End Using
    End Sub

    ' A reader with a saved id and credential on a port where only what the test sets up listens.
    Private Shared Function NewReader(iPort As Integer) As cLightReader
        ' A saved ID of 1 and credential "x" mean no setup is needed before streaming, and every
        ' port is the one the test controls.
        Return New cLightReader("127.0.0.1", iPort, iPort, iPort, False, "Reader 110", DeviceManagement.GenerateHash("Reader 110"), "admin", "admin", 1, "x",
                                0, 0, ":memory:", New cLightReader.ActivitySendArguments(), False, Path.GetTempPath())
    End Function

    ' Answers the next requests on a free port with these replies, one each, then closes; returns the port.
    Private Shared Function ServeReplies(ParamArray sReplies As String()) As Integer
        ' Port 0 lets the system pick a free port, which is read back once the listener has
        ' started.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Task.Run(Sub()
                     For Each sReply In sReplies
                         Using c = l.AcceptTcpClient(), s = c.GetStream()
                             ' The pause lets the request arrive, because DataAvailable reports
                             ' only bytes already received and the loop reads just those.
                             Threading.Thread.Sleep(500)
                             Dim buf(65535) As Byte
                             While s.DataAvailable
                                 s.Read(buf, 0, buf.Length)
                             End While
                             ' The HTTP/1.0 reply has no Content-Length. Shutting down the send
                             ' side marks the end of the body, so the client must read until the
                             ' connection closes.
                             Dim ba As Byte() = System.Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & vbCrLf & sReply)
                             s.Write(ba, 0, ba.Length)
                             c.Client.Shutdown(Net.Sockets.SocketShutdown.Send)
                         End Using
                     Next
                     ' After the last reply the listener stops, so any further request is refused.
                     l.Stop()
                 End Sub)
        Return CType(l.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    <Fact>
    Public Sub SetupErrorInASuccessReplyIsAFailure()
        ' HTTP 200 with an error body, as plain text or as JSON without a credential.
        Using r As cLightReader = NewReader(ServeReplies("error : invalid login", "{""result"":""error"",""message"":""invalid login""}"))
            Dim sErr As String = ""
            ' Each call uses up one reply, first the plain-text error and then the JSON one, and
            ' both must count as failures despite the 200 status.
            Assert.False(r.DoReaderSetup("admin", "wrong", r.Name, sErr))
            Assert.False(r.DoReaderSetup("admin", "wrong", r.Name, sErr))
        End Using
    End Sub

    <Fact>
    Public Sub ListDownloadWithoutAContentLengthIsReadWhole()
        Using r As cLightReader = NewReader(ServeReplies(New String("z"c, 600000)))
            Dim ba As Byte() = Nothing
            r.DownloadFileBinary(ba, "/all_lists", "&reader_id=1", "")
            ' 600000 bytes is far more than one 65536-byte read, so the full length only comes
            ' back if the download reads until the connection closes.
            Assert.Equal(600000, ba.Length)
        End Using
    End Sub

    <Fact>
    Public Sub RawStreamMakesOneConnectionAfterTheServerWasDown()
        ' Nothing listens for two watchdog ticks; then one connection arrives, not one per tick.
        Dim iPort As Integer = StandInServer.FreePort()
        Using r As cLightReader = NewReader(iPort)
            r.StartReaderStream()
            ' For 21 seconds nothing listens on the port, which covers two ticks of the stream's
            ' watchdog.
            Threading.Thread.Sleep(21000)
            Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, iPort)
            l.Start()
            Threading.Thread.Sleep(3000)
            Dim lst As New List(Of Net.Sockets.TcpClient)
            ' Pending counts the connection attempts queued in the 3 seconds since the listener
            ' started; exactly one must have arrived.
            While l.Pending()
                lst.Add(l.AcceptTcpClient())
            End While
            Dim iConnections As Integer = lst.Count
            lst.ForEach(Sub(c) c.Close())
            l.Stop()
            Assert.Equal(1, iConnections)
        End Using
    End Sub
End Class

''' <summary>
''' Both classes that use the test server join this collection, so their tests run one after another
''' and never alongside tests from any other collection.
''' </summary>
<CollectionDefinition("stand-in server", DisableParallelization:=True)>
Public Class StandInServerCollection
End Class
