Imports System.Net
Imports System.Net.Sockets

' Runs the stand-in reader server (stubs/ReaderServer) on free loopback ports, on a copy of its data folder.
Public Class StandInServer
    Implements IDisposable

    ''' <summary>
    ''' Both ports come from FreePort when the instance is built, and field initializers run before
    ''' the constructor body, so the constructor can reuse them for WebsocketPort.
    ''' </summary>
    Public ReadOnly HttpPort As Integer = FreePort()
    Public ReadOnly HttpsPort As Integer = FreePort()
    Public ReadOnly WebsocketPort As Integer
    ''' <summary>
    ''' The "N" format gives 32 hex digits without hyphens, so each instance gets its own folder;
    ''' Dispose deletes it recursively, along with the updates folder inside it.
    ''' </summary>
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "mr_srv_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UpdatesFolder As String = Path.Combine(DataFolder, "updates")
    ''' <summary>
    ''' Output lines arrive on another thread from the process's output event, so every read and
    ''' write locks this list.
    ''' </summary>
    Private ReadOnly m_lines As New List(Of String)
    Private ReadOnly m_process As Process

    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()

    ' bTls: HTTPS and the secure websocket (on the HTTPS port) with the certificate that stubs/ReaderServer/setup-tls.sh makes;
    ' bUpdates: also the update route on port 443, which the program's fixed update address (updates.example) reaches here.
    Public Sub New(Optional bRawStream As Boolean = False, Optional bTls As Boolean = False, Optional bUpdates As Boolean = False)
        ' A raw stream shares the HTTP port and TLS shares the HTTPS port; bRawStream wins when
        ' both flags are set, and only neither gets a third free port.
        WebsocketPort = If(bRawStream, HttpPort, If(bTls, HttpsPort, FreePort()))
        ' Creating UpdatesFolder also creates DataFolder above it, which has to exist before
        ' File.Copy writes the CSV copies into it.
        Directory.CreateDirectory(UpdatesFolder)
        For Each sFile In Directory.GetFiles(Path.Combine(RepoRoot, "stubs", "ReaderServer", "data"), "*.csv")
            File.Copy(sFile, Path.Combine(DataFolder, Path.GetFileName(sFile)))
        Next
        Dim sStub As String = Path.Combine(RepoRoot, "stubs", "ReaderServer")
        ' Placeholders are out of order: {5} appends the certificate arguments at the end when TLS
        ' or updates are on, {6} is 443 or 0, and {7} is the updates folder.
        Dim psi As New ProcessStartInfo("mono", String.Format("""{0}"" /http_port={1} /ws_port={2} /https_port={3} /update_port={6} /data=""{4}"" /updates=""{7}""{5}",
            Path.Combine(sStub, "bin", "Debug", "net48", "ReaderServer.exe"), HttpPort, WebsocketPort, HttpsPort, DataFolder,
            If(bTls OrElse bUpdates, " /cert=""" & Path.Combine(sStub, "cert", "server.pfx") & """ /cert_pass=readerserver-local", ""), If(bUpdates, 443, 0), UpdatesFolder)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        m_process = Process.Start(psi)
        ' The handler is attached before BeginOutputReadLine, so no line is missed; a Nothing Data
        ' marks the end of the stream.
        AddHandler m_process.OutputDataReceived, Sub(s, e)
                                                      If e.Data Is Nothing Then Return
                                                      SyncLock m_lines
                                                          m_lines.Add(e.Data)
                                                      End SyncLock
                                                  End Sub
        m_process.BeginOutputReadLine()
        ' A line containing "Versions hash" is taken as the sign that the server is ready; the
        ' constructor returns after 20 seconds either way.
        WaitFor(Function() Lines().Any(Function(l) l.Contains("Versions hash")), 20)
    End Sub

    ''' <summary>
    ''' Returns a copy, so callers can enumerate it while more lines arrive.
    ''' </summary>
    Public Function Lines() As List(Of String)
        SyncLock m_lines
            Return New List(Of String)(m_lines)
        End SyncLock
    End Function

    Public Function CountLines(sText As String) As Integer
        Return Lines().Where(Function(l) l.Contains(sText)).Count()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for exit lets the process let go of the data folder before it is deleted.
        If Not m_process.HasExited Then m_process.Kill()
        m_process.WaitForExit(5000)
        Directory.Delete(DataFolder, True)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 makes the system pick a free port; stopping the listener releases it for the
        ' server to bind.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return iPort
    End Function

    ' Waits for the condition, pumping the message loop so that forms made on this thread stay live.
    Public Shared Function WaitFor(condition As Func(Of Boolean), iSeconds As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' The condition is checked before the clock, so an already true condition returns at once;
        ' otherwise it polls every 50 ms, about 400 times for 20 seconds.
        Do Until condition()
            If sw.Elapsed.TotalSeconds > iSeconds Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Shared Function FindRepoRoot() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Climbs from the test binaries' folder to the one holding the solution file; at the drive
        ' root Parent is Nothing and the loop throws.
        Do Until File.Exists(Path.Combine(d.FullName, "ManyReaders.slnx"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function
End Class
