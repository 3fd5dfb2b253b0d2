' Stand-in for the access-control server, for local testing only.
' The reader stream (cReaderStream): a websocket (RFC 6455, written here) or the raw TCP stream
' ("GET reader_stream?guid=.. HTTP/1.0", then the reader writes "hi" every 500 ms). Each gets
' &versions_hash=<hash> on connect, every 20 s, and as soon as a table's data changes.
Imports System.Security.Cryptography

Public Class StreamClient
    Public ReadOnly Stream As Stream
    Public ReadOnly IsWebSocket As Boolean
    Public ReadOnly Reader As ReaderInfo
    Private ReadOnly m_writeLock As New Object

    Public Sub New(s As Stream, bWebSocket As Boolean, r As ReaderInfo)
        Stream = s
        IsWebSocket = bWebSocket
        Reader = r
    End Sub

    Public ReadOnly Property Description As String
        Get
            Return If(IsWebSocket, "websocket", "raw TCP") & " stream of reader " & Reader.Id & " '" & Reader.Name & "'"
        End Get
    End Property

    ''' <summary>Sends a text message; False if the connection is gone.</summary>
    Public Function Send(sText As String) As Boolean
        Try
            SyncLock m_writeLock
                If IsWebSocket Then
                    WriteFrame(&H1, Encoding.UTF8.GetBytes(sText))
                Else
                    Dim ba As Byte() = Encoding.ASCII.GetBytes(sText)
                    Stream.Write(ba, 0, ba.Length)
                End If
                Stream.Flush()
            End SyncLock
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Writes one unmasked server frame with FIN set.</summary>
    Public Sub WriteFrame(iOpcode As Integer, payload As Byte())
        SyncLock m_writeLock
            Dim head As New List(Of Byte) From {CByte(&H80 Or iOpcode)}
            If payload.Length < 126 Then
                head.Add(CByte(payload.Length))
            ElseIf payload.Length < 65536 Then
                head.Add(126) : head.Add(CByte(payload.Length >> 8)) : head.Add(CByte(payload.Length And &HFF))
            Else
                head.Add(127)
                For i As Integer = 7 To 0 Step -1
                    head.Add(CByte((CLng(payload.Length) >> (8 * i)) And &HFF))
                Next
            End If
            Stream.Write(head.ToArray(), 0, head.Count)
            Stream.Write(payload, 0, payload.Length)
            Stream.Flush()
        End SyncLock
    End Sub
End Class

Public Module Streams
    Private ReadOnly m_clients As New List(Of StreamClient)

    ''' <summary>Serves GET /reader_stream?guid=..: a websocket if the request asks to upgrade, else the raw TCP stream.</summary>
    Public Sub Serve(s As Stream, req As HttpRequest, bTls As Boolean)
        Dim bWebSocket As Boolean = req.Header("Upgrade").ToLower() = "websocket"
        Dim sGuid As String = req.QueryValue("guid")
        If bWebSocket Then
            Dim sAccept As String
            Using sha As SHA1 = SHA1.Create()
                ' The handshake answers any request carrying Upgrade: websocket; unlike RFC 6455,
                ' it does not check Sec-WebSocket-Version or the Connection header, and no 400 is
                ' sent when the key is missing.
                sAccept = Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(req.Header("Sec-WebSocket-Key") & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
            End Using
            Dim ba As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf &
                                                       "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & sAccept & vbCrLf & vbCrLf)
            s.Write(ba, 0, ba.Length)
            s.Flush()
        End If

        Dim r As ReaderInfo = State.FindByGuid(sGuid)
        If r Is Nothing Then
            Log("Stream refused: invalid guid " & sGuid & If(bWebSocket, If(bTls, " (wss)", " (ws)"), " (raw TCP)"))
            Dim rejected As New StreamClient(s, bWebSocket, New ReaderInfo)
            rejected.Send("invalid guid")
            If bWebSocket Then rejected.WriteFrame(&H8, New Byte() {&H3, &HE8})
            Return
        End If

        Dim sc As New StreamClient(s, bWebSocket, r)
        SyncLock m_clients
            m_clients.Add(sc)
        End SyncLock
        Log("Connected: " & sc.Description & If(bTls, " over TLS", ""))
        Try
            sc.Send("&versions_hash=" & State.VersionsHash())
            If bWebSocket Then
                ReadWebSocket(sc)
            Else
                Dim buf(1023) As Byte
                While s.Read(buf, 0, buf.Length) > 0 ' the reader's "hi" every 500 ms
                End While
            End If
        Catch
        Finally
            SyncLock m_clients
                m_clients.Remove(sc)
            End SyncLock
            Log("Disconnected: " & sc.Description)
        End Try
    End Sub

    ''' <summary>Reads masked client frames: ping gets pong, close gets close, data frames are ignored.</summary>
    Private Sub ReadWebSocket(sc As StreamClient)
        Do
            Dim h As Byte() = ReadExactly(sc.Stream, 2)
            Dim iOpcode As Integer = h(0) And &HF
            ' Unmasked client frames are accepted here by XOR-ing with a zero mask, whereas RFC
            ' 6455 has the server close the connection on them.
            Dim bMasked As Boolean = (h(1) And &H80) <> 0
            Dim lLength As Long = h(1) And &H7F
            If lLength = 126 Then
                Dim x As Byte() = ReadExactly(sc.Stream, 2)
                lLength = (CLng(x(0)) << 8) Or x(1)
            ElseIf lLength = 127 Then
                Dim x As Byte() = ReadExactly(sc.Stream, 8)
                lLength = 0
                For i As Integer = 0 To 7
                    lLength = (lLength << 8) Or x(i)
                Next
            End If
            ' A frame longer than 16 MiB ends the loop without a close frame being sent; RFC 6455
            ' sets no such limit.
            If lLength > 16 * 1024 * 1024 Then Return
            Dim mask As Byte() = If(bMasked, ReadExactly(sc.Stream, 4), New Byte() {0, 0, 0, 0})
            Dim payload As Byte() = ReadExactly(sc.Stream, CInt(lLength))
            For i As Integer = 0 To payload.Length - 1
                payload(i) = payload(i) Xor mask(i Mod 4)
            Next
            ' Text, binary and continuation frames are dropped, so fragmented messages are never
            ' reassembled, and pong frames from the client are ignored as well.
            Select Case iOpcode
                Case &H8 ' close
                    sc.WriteFrame(&H8, payload.Take(2).ToArray())
                    Return
                Case &H9 ' ping
                    sc.WriteFrame(&HA, payload)
            End Select
        Loop
    End Sub

    Private Function ReadExactly(s As Stream, iCount As Integer) As Byte()
        Dim ba(iCount - 1) As Byte
        Dim iDone As Integer = 0
        While iDone < iCount
            Dim n As Integer = s.Read(ba, iDone, iCount - iDone)
            If n <= 0 Then Throw New EndOfStreamException()
            iDone += n
        End While
        Return ba
    End Function

    ''' <summary>Polls the data every second; sends the versions hash to every stream when it changes, and every 20 s.</summary>
    Public Sub RunBroadcaster()
        Dim sLast As String = State.VersionsHash()
        Dim dtLastSend As DateTime = DateTime.Now
        Log("Versions hash " & sLast)
        Do
            Thread.Sleep(1000)
            Dim sHash As String
            Try
                sHash = State.VersionsHash()
            Catch ex As Exception
                Log("Cannot read the data folder: " & ex.Message)
                Continue Do
            End Try
            Dim bChanged As Boolean = sHash <> sLast
            If bChanged Then Log("Data changed: versions hash " & sHash)
            If bChanged OrElse (DateTime.Now - dtLastSend).TotalSeconds >= 20 Then
                sLast = sHash
                dtLastSend = DateTime.Now
                Dim clients As List(Of StreamClient)
                SyncLock m_clients
                    clients = m_clients.ToList()
                End SyncLock
                For Each sc In clients
                    If Not sc.Send("&versions_hash=" & sHash) Then
                        Try
                            sc.Stream.Close()
                        Catch
                        End Try
                    End If
                Next
                If bChanged Then Log("Sent versions hash to " & clients.Count & " stream(s)")
            End If
        Loop
    End Sub
End Module
