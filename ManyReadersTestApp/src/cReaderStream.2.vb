Option Compare Text

Imports System.Threading
Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Text.RegularExpressions
Imports WebSocket4Net
Imports Ralvaria.Utilities.modByteFunctions
Imports System.Security.Authentication

Public Class cReaderStream
    Private m_tRunningThread As Thread = Nothing
    Private m_sServerIP As String = ""
    Private m_iPort As Integer = 0
    Private m_iSSLPort As Integer = 0
    Private m_iWebsocketPort As Integer = 0
    Private m_sName As String = ""
    Private m_sDeviceID As String = ""
    Private m_bLiveStreamConnected As Boolean = False


    'Define the events that this class will raise.

    Public Event ServerVersionReceived(sVersion As String)
    Public Event ReaderStreamConnected()
    Public Event ReaderStreamDisconnected()

    ''' <summary>
    ''' The IPv4 address or web address of the server that is running stream. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property sServerIP() As String
        Set(ByVal sIP As String)
            m_sServerIP = sIP
        End Set
        Get
            Return m_sServerIP
        End Get
    End Property

    ''' <summary>
    ''' The port number that the reader stream server will be listening on.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property iServerPort() As Integer
        Set(ByVal iPort As Integer)
            m_iPort = iPort
        End Set
        Get
            Return m_iPort
        End Get
    End Property

    Public Property iWebsocketPort() As Integer
        Set(ByVal iWSPort As Integer)
            m_iWebsocketPort = iWSPort
        End Set
        Get
            Return m_iWebsocketPort
        End Get
    End Property

    ''' <summary>
    ''' This should be the Domain value from the mReader object that is using this reader stream
    ''' Use the SetReaderStreamID method in the mReader object to set it. READ ONLY
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property sName() As String
        Get
            Return m_sName
        End Get
    End Property

    Private Sub CreateReaderStreamThread()
        ' Any current thread and websocket are torn down first, which may raise
        ' ReaderStreamDisconnected. The new thread is not started here; StartReaderStream does
        ' that.
        AbortReaderStream()
        ' Equal websocket and plain ports select the raw TCP client. Any other websocket port
        ' selects WebSocket4Net.
        If m_iWebsocketPort = m_iPort Then
            m_tRunningThread = New Thread(AddressOf RunReaderStreamThread)
            m_tRunningThread.Name = "Reader Stream Thread"
        Else
            m_tRunningThread = New Thread(AddressOf RunWebsocketClient)
            m_tRunningThread.Name = "Websocket Client Thread"
        End If

        m_tRunningThread.IsBackground = True
    End Sub

    Private m_tWatchdogCheckerTimer As Threading.Timer = Nothing
    ''' <summary>
    ''' Only received data and a watchdog start or restart refresh this; opening a connection does not.
    ''' </summary>
    Private m_dtLastUpdate As Date = Now
    Private dtLastUpdateLock As New Object
    Private m_tsAliveTime As New TimeSpan(0, 1, 0) ' This value defines the maximum amount of time that this reader stream object will wait without hearing from a module. If time elapses with no updates at this time, the reader stream thread will be aborted and restarted.
    Private m_sLastMessage As String = ""

    Sub New(ByVal sServerIP As String, ByVal iPort As Integer, ByVal iSSLPort As Integer, ByVal iWebsocketPort As Integer, ByVal sDeviceID As String, ByVal sName As String)
        m_sServerIP = sServerIP
        m_iPort = iPort
        m_iSSLPort = iSSLPort
        m_iWebsocketPort = iWebsocketPort
        m_sName = sName
        m_sDeviceID = sDeviceID

        ' Create the thread and assign the method as the one that will run in the thread
        CreateReaderStreamThread()

        ' Create the timer object that will call the watchdog function which detects when the reader stream thread has stopped running and re-starts it.
        Dim tcallback As New TimerCallback(Sub(a)
                                               CheckToRestartReaderStream()
                                           End Sub)

        ' The first tick comes after 10 s and ticks repeat every 10 s. The constructor never
        ' starts the stream; the first tick sees m_bLiveStreamConnected False and starts it.
        m_tWatchdogCheckerTimer = New Threading.Timer(tcallback, Nothing, 10000, 10000)
    End Sub

    Private Sub CheckToRestartReaderStream()
        ' Static guard shared by every tick of this instance. Timer callbacks run on pool threads
        ' and can overlap, most of all during the 30 s wait below, and a tick that finds the flag
        ' set returns at once. The Finally clears it even when a restart throws.
        Static bCheckRunning As Boolean = False
        If bCheckRunning = False Then
            Try
                bCheckRunning = True
                ' A stream counts as stale only after more than m_tsAliveTime (1 minute) with no
                ' received data. With 10 s ticks, a silent stream is restarted about 60 to 70 s
                ' after its last message.
                If m_bLiveStreamConnected Then
                    ' Get the last time we recieved a message
                    Dim dtLastMessage As Date = Now
                    SyncLock dtLastUpdateLock
                        dtLastMessage = m_dtLastUpdate
                    End SyncLock

                    ' Check if we have passed the allowable time without updates.
                    If Now - dtLastMessage > m_tsAliveTime Then
                        ' If so, abort this thread and start a new one.
                        Me.AbortReaderStream()

                        'wait for 30 seconds before restarting.
                        System.Threading.Thread.Sleep(30000)

                        CreateReaderStreamThread()
                        Me.StartReaderStream()

                        ' Reset the time so we don't immediately detect another stoppage.
                        SyncLock dtLastUpdateLock
                            m_dtLastUpdate = Now
                        End SyncLock
                    End If
                Else
                    ' While not connected, every tick aborts the running thread and starts a fresh
                    ' one. A TCP thread therefore gets about 10 s of 500 ms retries before it is
                    ' replaced.
                    CreateReaderStreamThread()
                    Me.StartReaderStream()

                    ' Reset the time so a new connection is not judged stale at once.
                    SyncLock dtLastUpdateLock
                        m_dtLastUpdate = Now
                    End SyncLock
                End If
            Catch ex As Exception
            Finally
                bCheckRunning = False
            End Try
        End If

    End Sub

    ''' <summary>
    ''' This method should be called by mReader to stop the watchdog timer that monitors the reader stream.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StopCheckerTimer()
        If Not m_tWatchdogCheckerTimer Is Nothing Then
            ' Stop the timer from calling again, and destroy the timer object.
            m_tWatchdogCheckerTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            m_tWatchdogCheckerTimer.Dispose()
            m_tWatchdogCheckerTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Call this method to start the thread of execution IF the data is not currently being read in the reader stream by another object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartReaderStream()
        m_tRunningThread.Start()
    End Sub


    ''' <summary>
    ''' Call this method to force the command thread_stream to stop. Note that it may ne a few seconds before the thread running the stream actually aborts. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AbortReaderStream()
        ' The event is raised only on a change from connected to disconnected, and before the
        ' thread is aborted, so the abort path in RunReaderStreamThread does not raise it again.
        If m_bLiveStreamConnected Then
            m_bLiveStreamConnected = False
            RaiseEvent ReaderStreamDisconnected()
        End If

        Try
            If Not IsNothing(ws) Then
                ws.Close()

                ws.Dispose()
            End If
        Catch ex As Exception
            ' exceptions are expected if the websocket was not initialized properly.  
            ws = Nothing
        End Try

        If Not m_tRunningThread Is Nothing Then
            Try
                m_tRunningThread.Abort()
            Catch ex As Exception
            End Try
            m_tRunningThread = Nothing
        End If
    End Sub

    Public ReadOnly Property Connected
        Get
            Return m_bLiveStreamConnected
        End Get
    End Property

    Public Sub WebSocketClientMessage(sender As Object, e As WebSocket4Net.MessageReceivedEventArgs)
        'check for server version
        Dim sMsg As String = e.Message
        Dim sParsedVersion As String = ParseURL(sMsg, "versions_hash")

        If Not String.IsNullOrEmpty(sParsedVersion) Then
            RaiseEvent ServerVersionReceived(sParsedVersion)
        End If

        ' Set this time as when we heard from the module last.
        SyncLock dtLastUpdateLock
            m_dtLastUpdate = Now
        End SyncLock

        'Too many guids...this can happen when the reader starts faster then expected.
        If sMsg.ToLower.Contains("invalid guid") Then
            Thread.Sleep(5000)
        End If

    End Sub

    Public Sub WebsocketConnectionClosed(sender As Object, e As EventArgs)
        m_bLiveStreamConnected = False
        RaiseEvent ReaderStreamDisconnected()
    End Sub
    Public Sub WebsocketConnectionError(sender As Object, e As EventArgs)
        m_bLiveStreamConnected = False
        RaiseEvent ReaderStreamDisconnected()
    End Sub
    Public Sub WebsocketConnectionOpened(sender As Object, e As EventArgs)
        m_bLiveStreamConnected = True
        RaiseEvent ReaderStreamConnected()
    End Sub


    Private ws As WebSocket4Net.WebSocket = Nothing

    Private Sub RunWebsocketClient()
        Dim sProtocol As String = "ws://"

        If m_iWebsocketPort = m_iSSLPort Then
            sProtocol = "wss://"
        End If

        ws = New WebSocket4Net.WebSocket(sProtocol & m_sServerIP & ":" & m_iWebsocketPort & "/reader_stream?guid=" & m_sDeviceID, "", WebSocketVersion.Rfc6455)


        ' Untrusted, broken-chain and name-mismatched certificates are all refused, and only TLS
        ' 1.2 is offered.
        ws.Security.AllowUnstrustedCertificate = False
        AddHandler ws.MessageReceived, AddressOf WebSocketClientMessage
        AddHandler ws.Closed, AddressOf WebsocketConnectionClosed
        AddHandler ws.Error, AddressOf WebsocketConnectionError
        AddHandler ws.Opened, AddressOf WebsocketConnectionOpened

        ws.Security.AllowCertificateChainErrors = False
        ws.Security.EnabledSslProtocols = SslProtocols.Tls12
        ws.Security.AllowNameMismatchCertificate = False
        ' Pings keep the connection up but do not refresh m_dtLastUpdate. Only MessageReceived
        ' does, so a server that sends no messages is restarted by the watchdog.
        ws.EnableAutoSendPing = True
        ws.NoDelay = True

        ws.Open()

        ' Open returns before the connection is made, and events arrive on library threads. This
        ' loop only keeps the thread alive until AbortReaderStream aborts it.
        Do While True
            Thread.Sleep(1000)
        Loop

    End Sub

    Private Sub RunReaderStreamThread()
        Dim oClient As TcpClient = Nothing
        Dim iCount As Integer = 0
        Do While 1 = 1
            If oClient Is Nothing Then
                oClient = StartNetworkStream()
            End If

            If oClient Is Nothing Then
                ' If there is some error connecting to the server, we should set the connection flag to false so that the current list is destroyed. 
                If m_bLiveStreamConnected Then
                    RaiseEvent ReaderStreamDisconnected()
                End If

                m_bLiveStreamConnected = False

            Else
                Try
                    Dim nStream As NetworkStream = oClient.GetStream()
                    System.Threading.Thread.Sleep(50)



                    'poke stream
                    Dim bTemp() As Byte = Encoding.ASCII.GetBytes("hi")
                    ' send counter up when receiving data or poking.
                    iCount += 1
                    nStream.Write(bTemp, 0, bTemp.Length)

                    If m_bLiveStreamConnected = False Then
                        RaiseEvent ReaderStreamConnected()
                    End If
                    m_bLiveStreamConnected = True

                    If nStream.DataAvailable Then
                        ' Set this time as when we heard from the module last.
                        SyncLock dtLastUpdateLock
                            m_dtLastUpdate = Now
                        End SyncLock

                        Dim bBuffer(4095) As Byte
                        ' read whatever amount of data is available, up to 4096 bytes
                        Dim iBytesRead As Integer = nStream.Read(bBuffer, 0, bBuffer.Length)
                        If iBytesRead > 0 Then
                            ReDim Preserve bBuffer(iBytesRead - 1)
                            Dim sLine As String = ByteArrayToString(bBuffer, 0, -1)
                            Dim sParsedVersion As String = ParseURL(sLine, "versions_hash")

                            If Not String.IsNullOrEmpty(sParsedVersion) Then
                                RaiseEvent ServerVersionReceived(sParsedVersion)
                            End If
                        End If

                    End If
                Catch ex As ThreadAbortException
                    ' This catch must stay ahead of the general Exception catch. The abort is
                    ' raised again when this block ends, so the socket is closed here.
                    m_bLiveStreamConnected = False

                    If Not oClient Is Nothing Then
                        oClient.Close()
                    End If

                    oClient = Nothing

                    ' The thread has been aborted, exit the loop and end the thread.
                    Exit Do

                Catch ex As Exception
                    ' Any read or write failure drops the client, and the next pass reconnects
                    ' through StartNetworkStream.
                    If Not oClient Is Nothing Then
                        oClient.Close()
                    End If
                    oClient = Nothing

                    If m_bLiveStreamConnected Then
                        RaiseEvent ReaderStreamDisconnected()
                    End If
                    m_bLiveStreamConnected = False


                End Try

            End If

            ' Current implementation requires reader stream to loop very often...too often
            Thread.Sleep(500)
        Loop

    End Sub


    Private Function StartNetworkStream() As TcpClient
        Dim oClient As TcpClient = Nothing
        Dim sData As String
        Dim bHeartBeat() As Byte
        Dim nStream As NetworkStream
        Try
            ' Dotted quads go through IPAddress.Parse; anything else is resolved as a host name by
            ' TcpClient.
            If Not Regex.IsMatch(m_sServerIP, "^(?:[0-9]{1,3}\.){3}[0-9]{1,3}$") Then
                oClient = New TcpClient(m_sServerIP, m_iPort)
            Else
                Try
                    'is a numeric
                    Dim IP As IPAddress = IPAddress.Parse(m_sServerIP)
                    oClient = New TcpClient
                    oClient.Connect(IP, m_iPort)
                Catch ex As Exception
                    'ignore
                End Try
            End If
            ' A failed parse or connect leaves no connected client, so this throws and the outer
            ' catch returns Nothing. The caller treats Nothing as not connected.
            nStream = oClient.GetStream()


            sData = "GET reader_stream?guid=" & m_sDeviceID & " HTTP/1.0" & vbCrLf
            sData = sData & vbCrLf
            bHeartBeat = Encoding.ASCII.GetBytes(sData)
            nStream.Write(bHeartBeat, 0, bHeartBeat.Length)
        Catch ex As Exception
            If Not oClient Is Nothing Then oClient.Close()
            oClient = Nothing
        End Try

        Return oClient

    End Function

    ''' <summary>
    ''' Returns the value of an "&amp;name=" pair, or an empty string when it is absent. For
    ''' example, in "a=1&amp;versions_hash=abc&amp;x=2" the match is at 4, the value starts at 4 +
    ''' 13 + 2 = 19 and ends before the "&amp;" at 22, giving "abc". A pair at the very start, with
    ''' no "&amp;" before it, is not found.
    ''' </summary>
    Private Function ParseURL(sURL As String, sSection As String) As String
        Dim iPosStart As Integer = 0
        Dim iPosEnd As Integer = 0
        Dim sReturn As String = ""

        ' Option Compare Text makes this InStr case-insensitive, so "&VERSIONS_HASH=" also
        ' matches.
        iPosStart = InStr(sURL, "&" & sSection & "=")
        If iPosStart > 0 Then
            iPosStart = iPosStart + Len(sSection) + 2
            iPosEnd = InStr(iPosStart, sURL, "&")
            If iPosEnd <= 0 Then
                iPosEnd = Len(sURL) + 1
            End If
            sReturn = Mid(sURL, iPosStart, iPosEnd - iPosStart)
        End If

        Return sReturn

    End Function


End Class
