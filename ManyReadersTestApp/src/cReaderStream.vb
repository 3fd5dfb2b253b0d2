' Keeps one live connection to a server's reader stream and reports connect, disconnect, server
' version and rejected-credential events. The link is either a raw TCP loop or a WebSocket client,
' chosen when the worker thread is built. A ten-second watchdog timer drives all reconnects: it
' restarts the worker when the link is down, or stops it when no data has arrived for a minute and
' then waits out a cooldown. The receive paths and the watchdog share the connected flag, the
' last-update time (under a lock), and a cancellation source plus stop event that end the worker's
' wait loop.
Imports Ralvaria.Utilities.modByteFunctions
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports WebSocket4Net
Imports System.Web
Imports SuperSocket.ClientEngine
Imports System.Text.RegularExpressions
Imports System.Net

Public Class cReaderStream
    ''' <summary>
    ''' These events are raised on the worker thread, the timer thread or inside WebSocket
    ''' callbacks, so handlers cannot assume any particular thread.
    ''' </summary>
    Public Event ServerVersionReceived(sVersion As String)
    Public Event ReaderStreamConnected()
    Public Event ReaderStreamDisconnected()
    Public Event InvalidCredential()

#Region "Local Variables"
    Private m_tRunningThread As Thread = Nothing

    Private m_sServerIP As String = ""
    Private m_iPort As Integer = 0
    Private m_iSSLPort As Integer = 0
    Private m_iWebsocketPort As Integer = 0
    Private m_sName As String = ""
    Private m_sDeviceID As String = ""

    ''' <summary>
    ''' Written by the worker, the WebSocket handlers and the watchdog; the watchdog restarts the
    ''' stream whenever it reads False.
    ''' </summary>
    Private m_bLiveStreamConnected As Boolean = False

    Private ws As WebSocket = Nothing

    Private m_cts As CancellationTokenSource = Nothing
    Private m_stopEvent As New ManualResetEventSlim(False)

    Private m_tWatchdogCheckerTimer As Timer = Nothing
    ''' <summary>
    ''' Starts at construction time, so a fresh instance gets a full alive period before it counts
    ''' as stale.
    ''' </summary>
    Private m_dtLastUpdate As DateTime = Now()
    Private dtLastUpdateLock As New Object()

    ''' <summary>
    ''' Nothing here is DateTime.MinValue and means no cooldown is running.
    ''' </summary>
    Private m_dtReconnectCooldownStart As DateTime = Nothing
    Private Const RECONNECT_COOLDOWN_SECONDS As Integer = 30

    ''' <summary>
    ''' A connected stream with no received data for longer than this is stopped by the watchdog.
    ''' </summary>
    Private m_tsAliveTime As TimeSpan = New TimeSpan(0, 1, 0)

    Private m_sLastMessage As String = ""

#End Region

#Region "Properties"
    Public Property sServerIP As String
        Get
            Return (m_sServerIP)
        End Get
        Set(value As String)
            m_sServerIP = value
        End Set
    End Property

    Public Property iServerPort As Integer
        Get
            Return (m_iPort)
        End Get
        Set(value As Integer)
            m_iPort = value
        End Set
    End Property

    ''' <summary>
    ''' Setting ports only takes effect when the watchdog next builds a thread, because the TCP or
    ''' WebSocket choice is made there.
    ''' </summary>
    Public Property iWebsocketPort As Integer
        Get
            Return (m_iWebsocketPort)
        End Get
        Set(value As Integer)
            m_iWebsocketPort = value
        End Set
    End Property

    Public ReadOnly Property sName As String
        Get
            Return (m_sName)
        End Get
    End Property
#End Region

#Region "Constructor and Destructor"
    Private Sub CreateReaderStreamThread()
        ' Equal ports select the raw TCP loop: port 8080 with WebSocket port 8080 gives TCP, while
        ' WebSocket port 8443 gives the WebSocket client.
        If (m_iWebsocketPort = m_iPort) Then
            m_tRunningThread = New Thread(AddressOf RunReaderStreamThread)
            m_tRunningThread.Name = "Reader Stream Thread"
        Else
            m_tRunningThread = New Thread(AddressOf RunWebsocketClient)
            m_tRunningThread.Name = "Websocket Client Thread"
        End If

        ' A background thread does not keep the process alive on exit.
        m_tRunningThread.IsBackground = True

    End Sub
    ''' <summary>
    ''' The worker thread is created but not started; it runs once StartReaderStream is called or
    ''' when the first watchdog tick finds the stream disconnected.
    ''' </summary>
    Public Sub New(ByVal sServerIP As String, ByVal iPort As Integer, iSSLPort As Integer, ByVal iWebsocketPort As Integer, sDeviceID As String, sName As String)

        m_sServerIP = sServerIP
        m_iPort = iPort
        m_iSSLPort = iSSLPort
        m_iWebsocketPort = iWebsocketPort
        m_sName = sName
        m_sDeviceID = sDeviceID

        CreateReaderStreamThread()


        Dim CheckerTimerCallback As New TimerCallback(AddressOf CheckToRestartReaderStream)
        ' First tick after 10 seconds, then every 10 seconds.
        m_tWatchdogCheckerTimer = New Timer(CheckerTimerCallback, Nothing, 10000, 10000)

    End Sub

    Private Sub CheckToRestartReaderStream()

        ' Shared across calls, so a tick that arrives while an earlier one is still running
        ' (StopReaderStream can block up to 2 seconds in Join) returns at once.
        Static bCheckRunning As Boolean = False
        If bCheckRunning Then Return
        Try
            bCheckRunning = True
            If m_dtReconnectCooldownStart <> Nothing Then

                Dim secondsSinceReconnect = (Now - m_dtReconnectCooldownStart).TotalSeconds
                ' With 10-second ticks, a stale stop at time T is followed by ticks at about T+10
                ' and T+20 that exit here, so the restart comes roughly 30 to 40 seconds later.
                If secondsSinceReconnect < RECONNECT_COOLDOWN_SECONDS Then
                    Exit Sub
                Else

                    m_dtReconnectCooldownStart = Nothing
                End If
            End If

            If m_bLiveStreamConnected Then
                Dim dtLastUpdateLocal As DateTime = Now
                SyncLock dtLastUpdateLock
                    dtLastUpdateLocal = m_dtLastUpdate
                End SyncLock

                ' Only a stale stream is stopped here; the restart is left to a later tick once
                ' the cooldown has run out.
                If (Now - dtLastUpdateLocal) > m_tsAliveTime Then
                    StopReaderStream()
                    m_dtReconnectCooldownStart = Now
                End If
            Else

                ' A Thread can be started only once, so each reconnect needs a new thread. Picking
                ' the thread also follows the current ports. The old thread and websocket are stopped
                ' first, so they do not keep trying next to the new ones.
                StopReaderStream()
                CreateReaderStreamThread()
                StartReaderStream()

                SyncLock dtLastUpdateLock
                    m_dtLastUpdate = Now
                End SyncLock
            End If
        Catch ex As Exception
        Finally
            bCheckRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Change to Infinite stops further ticks before Dispose. The stream itself keeps running until
    ''' StopReaderStream is called.
    ''' </summary>
    Public Sub StopCheckerTimer()
        If m_tWatchdogCheckerTimer IsNot Nothing Then
            m_tWatchdogCheckerTimer.Change(Timeout.Infinite,
                                           Timeout.Infinite)

            m_tWatchdogCheckerTimer.Dispose()
            m_tWatchdogCheckerTimer = Nothing

        End If


    End Sub

    Public Sub StartReaderStream()

        ' A cancelled source stays cancelled, so every start needs a new one, and the stop event
        ' is cleared so the worker's waits do not end at once.
        m_cts = New Threading.CancellationTokenSource()
        m_stopEvent.Reset()
        ' Needs an unstarted thread from CreateReaderStreamThread; a Thread object cannot be
        ' started twice.
        m_tRunningThread.Start()

    End Sub

    Public Sub StopReaderStream()
        If m_bLiveStreamConnected Then
            m_bLiveStreamConnected = False
            RaiseEvent ReaderStreamDisconnected()
        End If
        If m_cts IsNot Nothing Then m_cts.Cancel()
        ' Cancelling the token and setting the event both end the worker's wait loops, whichever
        ' mode is running.
        m_stopEvent.Set()

        Try
            If ws IsNot Nothing Then
                ' Handlers are detached before Close so the Closed event cannot raise
                ' ReaderStreamDisconnected a second time or touch the next session.
                RemoveHandler ws.MessageReceived, AddressOf WebSocketClientMessage
                RemoveHandler ws.Closed, AddressOf WebsocketConnectionClosed
                RemoveHandler ws.Error, AddressOf WebsocketConnectionError
                RemoveHandler ws.Opened, AddressOf WebsocketConnectionOpened
                ws.Close()
                ws.Dispose()
                ws = Nothing
            End If
        Catch ex As Exception

        End Try
        If (m_tRunningThread IsNot Nothing AndAlso m_tRunningThread.IsAlive) Then
            ' Waits up to 2 seconds for the worker to leave its loop.
            m_tRunningThread.Join(2000)
            m_tRunningThread = Nothing
        End If
    End Sub

    Public Sub AbortReaderStream()
        StopReaderStream()

    End Sub

    Public ReadOnly Property Connected()

        Get
            Return (m_bLiveStreamConnected)
        End Get
    End Property

    Public Sub WebSocketClientMessage(ByVal sender As Object, ByVal e As MessageReceivedEventArgs)

        Dim sMessage As String

        sMessage = e.Message

        Dim sNewVersion As String = ParseURL(sMessage, "versions_hash")
        ' Version hashes arrive as "&versions_hash=..." fields inside the message text.
        If (Not String.IsNullOrEmpty(sNewVersion)) Then RaiseEvent ServerVersionReceived(sNewVersion)


        ' Any received message counts as activity for the watchdog's one-minute staleness check.
        SyncLock dtLastUpdateLock
            m_dtLastUpdate = Now()
        End SyncLock


        ' Matched case-insensitively. After the stop the flag is False with no cooldown, so the
        ' next watchdog tick reconnects with the same device id.
        If (sMessage.ToLower.Contains("invalid guid")) Then
            RaiseEvent InvalidCredential()
            StopReaderStream()
        End If

    End Sub
    Public Sub WebsocketConnectionClosed(ByVal sender As Object, ByVal e As EventArgs)
        m_bLiveStreamConnected = False
        RaiseEvent ReaderStreamDisconnected()
        ' Ends RunWebsocketClient's wait loop so that thread exits; the watchdog then builds a new
        ' one.
        m_stopEvent.Set()
    End Sub

    Public Sub WebsocketConnectionError(ByVal sender As Object, ByVal e As EventArgs)
        m_bLiveStreamConnected = False
        RaiseEvent ReaderStreamDisconnected()
        m_stopEvent.Set()
    End Sub

    Public Sub WebsocketConnectionOpened(ByVal sender As Object, ByVal e As EventArgs)
        m_bLiveStreamConnected = True
        RaiseEvent ReaderStreamConnected()
    End Sub
    Private Sub RunWebsocketClient()


        Dim tok = m_cts.Token
        Dim sURL As String = "ws://"

        If m_iWebsocketPort = m_iSSLPort Then
            sURL = "wss://"
        End If
        sURL += m_sServerIP & ":" & m_iWebsocketPort & "/reader_stream" & "?guid=" & m_sDeviceID
        ws = New WebSocket(sURL, "", WebSocketVersion.Rfc6455)
        ' Certificate checks stay strict: untrusted roots, chain errors and host-name mismatches
        ' are all rejected, and only TLS 1.2 is allowed.
        ws.Security.AllowUnstrustedCertificate = False

        AddHandler ws.MessageReceived, AddressOf WebSocketClientMessage
        AddHandler ws.Closed, AddressOf WebsocketConnectionClosed
        AddHandler ws.Error, AddressOf WebsocketConnectionError
        AddHandler ws.Opened, AddressOf WebsocketConnectionOpened

        ws.Security.AllowCertificateChainErrors = False
        ws.Security.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls12
        ws.Security.AllowNameMismatchCertificate = False
        ws.EnableAutoSendPing = True
        ws.NoDelay = True
        ws.Open()


        Try
            ' Messages and state changes come through the handlers, so this thread only waits in
            ' one-second steps until the stop event is set or the token is cancelled.
            While Not tok.IsCancellationRequested
                If m_stopEvent.Wait(1000, tok) OrElse tok.IsCancellationRequested Then Exit While
            End While
        Catch ex As OperationCanceledException

        End Try


    End Sub
    Private Sub RunReaderStreamThread()
        Dim tok = m_cts.Token
        Dim oClient As TcpClient = Nothing
        Dim iWriteCount As Integer = 0
        While Not tok.IsCancellationRequested

            ' Reconnection is attempted on every pass while there is no client, about every 500
            ' ms.
            If oClient Is Nothing Then oClient = StartNetworkStream()
            If oClient Is Nothing Then
                If m_bLiveStreamConnected Then
                    RaiseEvent ReaderStreamDisconnected()
                End If
                m_bLiveStreamConnected = False
            Else
                Try
                    Dim ns As NetworkStream = oClient.GetStream()

                    ' Each pass writes a short probe; a write to a dropped connection throws, and
                    ' the general catch then discards the client.
                    Dim byteMessage As Byte() = System.Text.Encoding.ASCII.GetBytes("hi")
                    iWriteCount += 1

                    ns.Write(byteMessage, 0, byteMessage.Length)
                    If Not m_bLiveStreamConnected Then
                        RaiseEvent ReaderStreamConnected()
                    End If
                    m_bLiveStreamConnected = True

                    ' The watchdog timestamp is refreshed only when data arrives, not on a
                    ' successful write, so a silent server still counts as stale.
                    If ns.DataAvailable Then

                        SyncLock dtLastUpdateLock
                            m_dtLastUpdate = Now()
                        End SyncLock

                        Dim incomingBuf(4095) As Byte
                        Dim bytesRead As Integer = ns.Read(incomingBuf, 0, incomingBuf.Length)
                        If bytesRead > 0 Then
                            ' Trims the array to the bytes actually read; 37 bytes read leaves
                            ' indices 0 to 36.
                            ReDim Preserve incomingBuf(bytesRead - 1)
                            Dim message As String = ByteArrayToString(incomingBuf, 0, -1)
                            Dim sVersion As String = ParseURL(message, "versions_hash")

                            If (Not String.IsNullOrEmpty(sVersion)) Then RaiseEvent ServerVersionReceived(sVersion)

                        End If
                    End If
                Catch ex As OperationCanceledException
                    m_bLiveStreamConnected = False
                    If oClient IsNot Nothing Then oClient.Close()
                    oClient = Nothing
                    Exit While
                Catch ex As Exception
                    If oClient IsNot Nothing Then oClient.Close()
                    oClient = Nothing
                    If m_bLiveStreamConnected Then
                        RaiseEvent ReaderStreamDisconnected()
                    End If
                    m_bLiveStreamConnected = False
                End Try
            End If
            Try
                ' Paces the loop at about 500 ms; a cancelled token throws here and ends the loop.
                m_stopEvent.Wait(500, tok)
            Catch ex As OperationCanceledException
                Exit While
            End Try


        End While
        If oClient IsNot Nothing Then
            Try
                oClient.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Function StartNetworkStream() As TcpClient

        Dim client As TcpClient = Nothing
        Try

            ' A string of four dot-separated 1-3 digit groups is parsed as an address; anything
            ' else is passed to TcpClient as a host name to resolve.
            If (Not Regex.IsMatch(m_sServerIP, "^(?:[0-9]{1,3}\.){3}[0-9]{1,3}$")) Then
                client = New TcpClient(m_sServerIP, m_iPort)
            Else
                Try
                    Dim serverIp As IPAddress = IPAddress.Parse(m_sServerIP)
                    client = New TcpClient()
                    client.Connect(serverIp, m_iPort)
                Catch exx As Exception

                End Try
            End If

            Dim stream As NetworkStream = client.GetStream()
            ' A request line for the reader_stream path with the device id, followed by the blank
            ' line that ends an HTTP/1.0 request.
            Dim sSendHTTPREq As String = "GET reader_stream?guid=" & m_sDeviceID + " HTTP/1.0" & vbCrLf

            sSendHTTPREq += vbCrLf

            Dim request As Byte() = Text.Encoding.ASCII.GetBytes(sSendHTTPREq)
            stream.Write(request, 0, request.Length)
        Catch ex As Exception
            If client IsNot Nothing Then client.Close()
            client = Nothing
        End Try
        ' Returns a connected client with the request already sent, or Nothing on any failure.
        Return (client)
    End Function

    Private Function ParseURL(ByVal sURL As String, ByVal sSection As String) As String

        Dim iStart As Integer = 0, iEnd As Integer = 0
        Dim sRetVal As String = ""

        ' The search is case-insensitive and needs a leading "&", so a field at the very start of
        ' the string is not found and "" is returned.
        iStart = InStr(sURL, "&" & sSection & "=", vbTextCompare)
        If (iStart > 0) Then
            ' Worked example: in "a=1&versions_hash=ab12&x=2", the match is at 4, so iStart
            ' becomes 4+13+2=19, the next "&" is at 23, and Mid returns the 4 characters "ab12".
            iStart = iStart + (Len(sSection) + 2)
            iEnd = InStr(iStart, sURL, "&", vbTextCompare)
            ' With no "&" after the value, the value runs to the end of the string.
            If (iEnd <= 0) Then iEnd = Len(sURL) + 1
            sRetVal = Mid(sURL, iStart, iEnd - iStart)
        End If
        Return (sRetVal)

    End Function
#End Region

End Class
