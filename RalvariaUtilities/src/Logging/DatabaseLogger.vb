' Log messages are queued in memory and written in batches to a database table by a background
' timer, with insert failures written to a daily text file. Callers only enqueue a LogEntry. A
' timer started by the shared constructor fires every 100 ms. Once SetLogProcessedHandler has
' supplied a database, each tick inserts the entries queued at that moment inside one transaction.
' Committed entries go to the registered delegate, while a failed batch is rolled back and retried
' later. All state is shared, so one queue, one insert command and one table name serve the whole
' process.
Imports System.IO
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports Ralvaria.Utilities.Logging
Imports System.Collections.Concurrent
Imports System.Data.Common

Namespace Logging
''' <summary>
''' Serializable log record that is queued in memory and then becomes one row of the log table.
''' </summary>
<DataContract(Namespace:="XPE_API")>
Public Class LogEntry
    <DataMember>
    Public iID As Integer = -1
    <DataMember>
    Public iType As LOG_TYPE
    <DataMember>
    Public iSource As LOG_SOURCE
    <DataMember>
    Public sMsg As String
    <DataMember>
    Public created_at As DateTime
    <DataMember>
    Public updated_at As DateTime

    Public Sub New(logType As LOG_TYPE, msg As String, source As LOG_SOURCE)
        iSource = source
        iType = logType
        sMsg = msg
        ' Holds the UTC clock time without marking it as UTC, so at 14:00 UTC on a UTC+2 machine
        ' created_at reads 14:00, not 16:00; the two timestamps read the clock separately and may
        ' differ by a few ticks.
        created_at = New DateTime(System.DateTime.UtcNow.Ticks, DateTimeKind.Unspecified)
        updated_at = New DateTime(System.DateTime.UtcNow.Ticks, DateTimeKind.Unspecified)
    End Sub

    ''' <summary>
    ''' Any value not listed falls back to "Error", so an unknown type reads as an error in the file
    ''' log text.
    ''' </summary>
    Public Shared Function GetLogTypeName(ByVal iType As LOG_TYPE) As String
        Select Case iType
            Case LOG_TYPE.NONE
                Return "None"
            Case LOG_TYPE.ERROR
                Return "Error"
            Case LOG_TYPE.WARNING
                Return "Warning"
            Case LOG_TYPE.INFO
                Return "Info"
            Case LOG_TYPE.DEBUG
                Return "Debug"
            Case LOG_TYPE.VERBOSE
                Return "Verbose"
            Case Else
                Return "Error"
        End Select
    End Function

    Public Shared Function GetLogSourceName(ByVal iSource As LOG_SOURCE) As String
        Select Case iSource
            Case LOG_SOURCE.DESKTOP_APPLICATION
                Return "Application"
            Case LOG_SOURCE.SERVICE
                Return "Service"
            Case LOG_SOURCE.HANDHELD_SERVER
                Return "Handheld Server"
            Case LOG_SOURCE.RFID
                Return "RFID"
            Case LOG_SOURCE.DATA_MANAGER
                Return "Data Manager"
            Case LOG_SOURCE.XPRESS_REPORTS
                Return "Reports"
            Case LOG_SOURCE.DATABASE
                Return "Database"
            Case Else
                Return "Unknown"
        End Select
    End Function
End Class

'shared instance of database logger 
Public Module DatabaseLogger
    ''' <summary>
    ''' Touching LogQueueHandler here runs its shared constructor the first time, which starts the
    ''' queue timer.
    ''' </summary>
    Public Sub AddToDatabaseLog(ByVal sMsg As String, ByVal iType As LOG_TYPE, ByVal iSource As LOG_SOURCE)
        LogQueueHandler.AddToDatabaseLog(sMsg, iType, iSource)
    End Sub
End Module

Public Class LogQueueHandler

    ''' <summary>
    ''' Receives only the entries committed in one batch, each with its iID already filled in.
    ''' </summary>
    Public Shared LogProcessedHandler As LogProcessedDelegate = Nothing
    Public Delegate Sub LogProcessedDelegate(lst As List(Of LogEntry))
    Private Shared logQueue As New ConcurrentQueue(Of LogEntry)
    Private Shared tmr_logQueue As System.Threading.Timer = Nothing
    Private Shared m_sDataPathForLogFiles As String = ""
    ''' <summary>
    ''' Built on first insert with the table name current at that moment; a later
    ''' SetLogProcessedHandler call does not rebuild it.
    ''' </summary>
    Private Shared ds_ServerLogInsert As DbCommand = Nothing
    Private Shared m_tableName As String = ""
    Private Shared m_db As cDb = Nothing
    ''' <summary>
    ''' Read and written only under SyncLock on the timer object, so only one tick at a time runs a
    ''' batch.
    ''' </summary>
    Private Shared bProcessing As Boolean = False 'protecting timer reentry

    Shared Sub New()
        If tmr_logQueue Is Nothing Then
            ' Timer callbacks run on pool threads and can overlap when a batch takes longer than
            ' 100 ms, which is why bProcessing exists.
            tmr_logQueue = New System.Threading.Timer(AddressOf ProcessNextLogQueueIfPossible, Nothing, 100, 100)
        End If
    End Sub

    ''' <summary>
    ''' Entries queued before a database is set wait in the queue until SetLogProcessedHandler
    ''' supplies one.
    ''' </summary>
    Public Shared Sub AddToDatabaseLog(sMsg As String, iType As LOG_TYPE, iSource As LOG_SOURCE)
        'do not process immediately here!
        logQueue.Enqueue(New LogEntry(iType, sMsg, iSource))
    End Sub

    ''' <summary>
    ''' Leaves m_tableName unchanged; if it is still empty, the first insert sets it to
    ''' "server_logs".
    ''' </summary>
    Public Shared Sub SetLogProcessedHandler(lp As LogProcessedDelegate, db As cDb, sDataPathForLogFiles As String)
        m_sDataPathForLogFiles = sDataPathForLogFiles
        m_db = db
        LogProcessedHandler = lp
    End Sub

    Public Shared Sub SetLogProcessedHandler(lp As LogProcessedDelegate, db As cDb, sTableName As String, sDataPathForLogFiles As String)
        m_sDataPathForLogFiles = sDataPathForLogFiles
        m_db = db
        m_tableName = sTableName
        LogProcessedHandler = lp
    End Sub

    Private Shared Sub ProcessNextLogQueueIfPossible(state As Object)
        'timer não pode ser reentrante
        SyncLock tmr_logQueue
            ' A tick that arrives while another batch is running returns at once.
            If bProcessing Then Return
            bProcessing = True
        End SyncLock

        ' Without a database the queue keeps growing and each tick only releases the flag.
        If m_db Is Nothing Then
            SyncLock tmr_logQueue
                bProcessing = False
            End SyncLock
            Return
        End If

        Dim bGood As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim txn As DbTransaction = Nothing
        Dim lgProcessed As New List(Of LogEntry)
        Dim i As Integer = 0

        'limita número de logs a serem processados cada vez que é chamado, se não o sistema corre o risco de ficar em loop infinito se volumoso volume de logs for inserido
        'timer será executado em seguida...poderá demorar um pouco até terminar
        Dim iLogsToHandle As Integer = 0
        ' The count snapshot bounds the batch: with 5 entries queued and 3 more added during the
        ' run, this run handles 5 and the next tick handles the 3.
        iLogsToHandle = logQueue.Count
        If iLogsToHandle = 0 Then
            SyncLock tmr_logQueue
                bProcessing = False
            End SyncLock
            Return
        End If

        Try
            Dim sError As String = "" '(ignore error during connection attempt)
            ' Any exception from creating or opening the connection reaches the Catch before
            ' anything is dequeued, so no entry is lost.
            conn = m_db.CreateDbConnection(sError)
            conn.Open()

            'commit after processing all messages in a batch...
            txn = conn.BeginTransaction()

            ' Stops at the first failed insert, so the rest of the batch waits for a later tick.
            While i < iLogsToHandle AndAlso bGood <> False
                Dim le As LogEntry = Nothing
                ' Peeking instead of dequeuing leaves a failing entry at the head of the queue, so
                ' it is tried first on the next tick.
                If logQueue.TryPeek(le) = False Then
                    'no more messages available to process...pause then try again
                    Threading.Thread.Sleep(100)
                Else
                    'ok, process then dequeue
                    bGood = ProcessLogQueueMessage(le, conn, txn)
                    If bGood Then
                        lgProcessed.Add(le) 'save as sucessfully processed
                        ' Only this callback dequeues, and bProcessing keeps it to one run at a
                        ' time, so the entry just peeked is still at the head and is the one
                        ' removed.
                        Do While logQueue.TryDequeue(le) = False
                            'dequeue it only if sucessful returnstatus...
                            'until it works again
                            'we are calling here because we already know there is a message there
                        Loop
                    End If
                    i += 1
                End If
            End While
        Catch ex As Exception
            ' Failures to connect or to begin the transaction mark the whole batch as not
            ' committed.
            bGood = False
        Finally
            'commit/rollback entire batch
            If Not txn Is Nothing Then
                Try
                    ' All inserts of a batch are committed together or rolled back together; a
                    ' failed commit also clears bGood, so those entries are queued again.
                    If bGood = True Then txn.Commit() Else txn.Rollback()
                    txn.Dispose()
                    txn = Nothing
                Catch ex As Exception
                    bGood = False
                End Try
            End If

            'close/dispose DB connection
            If Not conn Is Nothing Then
                ' Closes only an opened connection; a connection that failed to open is just
                ' disposed.
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
            End If

        End Try

        ' Entries of a batch that was not committed go back on the queue, to be tried again.
        If Not bGood Then lgProcessed.ForEach(AddressOf logQueue.Enqueue) : lgProcessed.Clear()

        ' The handler runs after the commit, on the timer thread, while bProcessing is still set,
        ' so a slow handler delays the next batch.
        If lgProcessed.Count > 0 Then
            If Not LogProcessedHandler Is Nothing Then LogProcessedHandler(lgProcessed)
        End If

        ' Released last, so no other tick starts a batch until the handler has returned.
        SyncLock tmr_logQueue
            bProcessing = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' le is updated in place: on success its iID holds the new row's identity.
    ''' </summary>
    Private Shared Function ProcessLogQueueMessage(ByRef le As LogEntry, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim bGood As Boolean = False

        Try

            ' The default is stored in the shared field, so it is applied only once.
            If String.IsNullOrEmpty(m_tableName) Then
                'no table name provided; use default
                m_tableName = "server_logs"
            End If


            If ds_ServerLogInsert Is Nothing Then
                ' The command is created once and reused across connections by reassigning
                ' Connection and Transaction before each execute.
                ds_ServerLogInsert = m_db.NewDbCommand("INSERT INTO " & m_tableName & " (source,type,data,acknowledged,updated_at,created_at) VALUES(@source,@type,@data,@acknowledged,@updated_at,@created_at)", conn)
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("source", DbType.Int32, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("type", DbType.Int32, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("data", DbType.String, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("acknowledged", DbType.Boolean, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("created_at", DbType.DateTime, Nothing))
            End If

            ds_ServerLogInsert.Connection = conn
            ds_ServerLogInsert.Transaction = trans
            ds_ServerLogInsert.Parameters("source").Value = le.iSource
            ds_ServerLogInsert.Parameters("type").Value = le.iType
            ds_ServerLogInsert.Parameters("data").Value = le.sMsg
            ' Error entries are stored unacknowledged and all other types as acknowledged.
            If le.iType = LOG_TYPE.ERROR Then
                ds_ServerLogInsert.Parameters("acknowledged").Value = False
            Else
                ds_ServerLogInsert.Parameters("acknowledged").Value = True
            End If
            ds_ServerLogInsert.Parameters("updated_at").Value = le.updated_at
            ds_ServerLogInsert.Parameters("created_at").Value = le.created_at
            ds_ServerLogInsert.ExecuteNonQuery()
            ' Reads the identity on the same connection and transaction right after the insert, so
            ' it belongs to this row.
            le.iID = m_db.ExecuteScalarQuery(m_db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, "")

            bGood = True

        Catch ex As Exception
            'if there is an error, log it to file!
            AddToFileLog("Error adding to log file:" & ex.Message & vbCrLf & LogEntry.GetLogSourceName(le.iSource) & " " & LogEntry.GetLogTypeName(le.iType) & vbCrLf & le.sMsg)
            ' A False result stops the batch and rolls back every insert made in it; the failed
            ' entry has already been written to the file log.
            bGood = False
        End Try

        Return bGood
    End Function

    'log functionality..............................
    Private Shared Function AddToFileLog(ByVal sMsg As String, Optional ByRef sFile As String = "", Optional ByRef sDir As String = "", Optional ByRef sErr As String = "", Optional ByRef boolDebugPrint As Boolean = True, Optional ByRef bAddDirDepth As Boolean = True, Optional ByRef sDateFormat As String = "yyyy_MM_dd") As Boolean

        ' Returns True only after the line is written; any failure sets sErr and is rethrown
        ' rather than returned as False.
        Dim boolRet As Boolean = False

        Try
            'if log dir is passed then write to dir requested
            If sDir = "" Then
                'append current day of month
                Dim sDepth As String = ""
                If bAddDirDepth = True Then
                    ' With the default "yyyy_MM_dd" this adds one folder per day; only a format
                    ' with dashes, such as "yyyy-MM-dd", is split by the Replace below into year,
                    ' month and day folders.
                    sDepth = Format(Now(), sDateFormat) + "\"
                End If

                ' The Replace collapses the doubled backslash that appears when the data path
                ' already ends in one.
                sDir = (m_sDataPathForLogFiles + "\log\").Replace("\\", "\") + sDepth.Replace("-", "\")
            End If

            If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            ' One file per calendar day, so every entry written on the same day is appended to the
            ' same file.
            If sFile = "" Then sFile = "LOG-" + Format(Now(), "yyyy-MM-dd") + ".txt"

            Dim SW As StreamWriter

            'Pass the file path to the stream writer.
            SW = New StreamWriter(sDir + sFile, True)

            'Write line and close.
            SW.WriteLine(Format(Now(), "yyyy-MM-dd.HH:mm:ss") + ": " + sMsg)
            SW.Close()

            boolRet = True
        Catch exp As System.Exception
            sErr = exp.Message
            ' Thrown from inside ProcessLogQueueMessage's Catch, this escapes to the batch's
            ' Catch, which also marks the batch as failed.
            Throw exp
        End Try

        Return boolRet
    End Function
End Class
End Namespace
