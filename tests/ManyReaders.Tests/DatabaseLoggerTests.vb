Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Threading
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

' The log queue is shared by every cDb, so these tests run alone.
<CollectionDefinition("log queue", DisableParallelization:=True)>
Public Class LogQueueCollection
End Class

<Collection("log queue")>
Public Class DatabaseLoggerTests
    Implements IDisposable

    ''' <summary>
    ''' m_sDir serves as the database file's base name and as the log folder. It is also appended to
    ''' every message, so LIKE '% dir' picks out only this test's entries.
    ''' </summary>
    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), "dblog_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_db As New cDb("Data Source=" & m_sDir & ".db", cDb.dbTypeSQLite)
    ''' <summary>
    ''' The handler is called from the queue's thread, so what it hears is collected in a
    ''' ConcurrentBag.
    ''' </summary>
    Private ReadOnly m_heard As New ConcurrentBag(Of LogEntry)

    Public Sub New()
        ' CreateLogFile returns "" on success, having made the server_logs table.
        Assert.Equal("", m_db.CreateLogFile("Data Source=" & m_sDir & ".db", "server_logs"))
        ' Each processed batch is handed to the handler as a list of entries, which are added to
        ' m_heard.
        LogQueueHandler.SetLogProcessedHandler(Sub(lst) lst.ForEach(AddressOf m_heard.Add), m_db, "server_logs", m_sDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing Nothing stops the handler. The pause gives a batch already underway time to
        ' finish before the file is deleted.
        LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, m_sDir)
        Thread.Sleep(300) ' a batch already running ends
        SQLiteConnection.ClearAllPools()
        File.Delete(m_sDir & ".db")
        If Directory.Exists(m_sDir) Then Directory.Delete(m_sDir, True)
    End Sub

    Private Shared Function Within5s(check As Func(Of Boolean)) As Boolean
        ' Within5s polls every 50 ms and checks once more at the end, so it reports the final
        ' state even after a timeout.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Not check() AndAlso sw.ElapsedMilliseconds < 5000
            Thread.Sleep(50)
        End While
        Return check()
    End Function

    ' Adds an entry and waits for the handler to hear of it (so all queued before it went too).
    Private Function LogAndHear(sMsg As String, iType As LOG_TYPE) As LogEntry
        DatabaseLogger.AddToDatabaseLog(sMsg, iType, LOG_SOURCE.DATABASE)
        Assert.True(Within5s(Function() m_heard.Any(Function(e) e.sMsg = sMsg)))
        Return m_heard.First(Function(e) e.sMsg = sMsg)
    End Function

    <Fact>
    Public Sub EntriesReachTheLogTableAndTheHandler()
        Dim leError As LogEntry = LogAndHear("error " & m_sDir, LOG_TYPE.ERROR)
        Dim leInfo As LogEntry = LogAndHear("info " & m_sDir, LOG_TYPE.INFO)
        Dim lst As New List(Of DbParameter) From {m_db.NewDbParameter("d", DbType.String, "% " & m_sDir)}
        Dim dt As DataTable = m_db.GetDataTableBySQL("SELECT id, source, type, acknowledged, data FROM server_logs WHERE data LIKE @d ORDER BY id", lst)
        ' Source and type are stored as their enum numbers. The ERROR entry stays unacknowledged
        ' and the INFO entry is stored acknowledged; the ids are the ones the handler heard.
        Assert.Equal($"{leError.iID}|6|1|False|error {m_sDir};{leInfo.iID}|6|4|True|info {m_sDir}",
                     String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub EntriesOfARolledBackBatchStayQueuedAndUnheard()
        LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, m_sDir) ' both entries wait for one batch
        ' The trigger aborts any insert whose data starts with "refused". A batch holding such an
        ' entry therefore fails as a whole and is rolled back.
        m_db.ExecuteNonQuery("CREATE TRIGGER refuse BEFORE INSERT ON server_logs WHEN NEW.data LIKE 'refused%' BEGIN SELECT RAISE(ABORT, 'refused'); END")
        DatabaseLogger.AddToDatabaseLog("kept " & m_sDir, LOG_TYPE.INFO, LOG_SOURCE.DATABASE)
        DatabaseLogger.AddToDatabaseLog("refused " & m_sDir, LOG_TYPE.INFO, LOG_SOURCE.DATABASE)
        ' Both entries are already queued, so they go together in the first batch after the
        ' handler is set again, and that batch fails.
        LogQueueHandler.SetLogProcessedHandler(Sub(lst) lst.ForEach(AddressOf m_heard.Add), m_db, "server_logs", m_sDir)
        Thread.Sleep(500)
        ' Once the trigger is gone, the still-queued entries can be written. LogAndHear waits
        ' until the later "after" entry is heard, by which time those went too.
        m_db.ExecuteNonQuery("DROP TRIGGER refuse")
        LogAndHear("after " & m_sDir, LOG_TYPE.INFO)
        Dim lstParams As New List(Of DbParameter) From {m_db.NewDbParameter("d", DbType.String, "% " & m_sDir)}
        Dim dt As DataTable = m_db.GetDataTableBySQL("SELECT id, data FROM server_logs WHERE data LIKE @d ORDER BY id", lstParams)
        ' All three entries reach the table; none were lost to the rolled-back batch.
        Assert.Equal("refused|kept|after", String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r("data").ToString().Split(" "c)(0))))
        ' The handler heard exactly the stored rows with their stored ids, so nothing from the
        ' failed attempt was reported.
        Assert.Equal(String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r("id")}|{r("data")}")),
                     String.Join(";", m_heard.Where(Function(e) e.sMsg.EndsWith(m_sDir)).OrderBy(Function(e) e.iID).Select(Function(e) $"{e.iID}|{e.sMsg}")))
    End Sub

    <Fact>
    Public Sub EntriesTheDatabaseCannotTakeGoToTheLogFile()
        LogAndHear("before " & m_sDir, LOG_TYPE.INFO)
        ' With the table gone, every insert fails.
        m_db.ExecuteNonQuery("DROP TABLE server_logs")
        DatabaseLogger.AddToDatabaseLog("lost " & m_sDir, LOG_TYPE.WARNING, LOG_SOURCE.DATABASE)
        ' The fallback file sits under m_sDir, in log/yyyy_MM_dd/LOG-yyyy-MM-dd.txt for the
        ' current date.
        Dim sFile As String = Path.Combine(m_sDir, "log", Format(Now, "yyyy_MM_dd"), "LOG-" & Format(Now, "yyyy-MM-dd") & ".txt")
        Assert.True(Within5s(Function() File.Exists(sFile)))
        ' The handler is stopped and running work is allowed to finish before the file is read.
        LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, m_sDir)
        Thread.Sleep(300)
        Dim sText As String = File.ReadAllText(sFile)
        Assert.Contains("no such table: server_logs", sText)
        ' The file records both the SQLite error and the entry itself, under a "Database Warning"
        ' heading.
        Assert.Contains("Database Warning" & vbCrLf & "lost " & m_sDir, sText)
    End Sub
End Class
