Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread
Imports System.ComponentModel
Imports System.Net
Imports System.IO.Ports
Imports Ralvaria.Encryption
Imports System.Web
Imports Newtonsoft.Json
Imports Ionic.Zip
Imports Ralvaria.Utilities
Imports CsvHelper
Imports System.Data.SQLite

Public Class cLightReader
    Implements IDisposable

#Region "           IDisposable"
    ''' <summary>
    ''' Set after the first call to Dispose(Boolean), so later calls skip the cleanup; it is set
    ''' even when disposing is False, in which case nothing was torn down.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only the managed path (disposing True) tears anything down: the reader stream first, then
    ''' the two periodic timers and the setup timer, then the database connection. Stopping the
    ''' timers before closing the connection keeps a new tick from starting a sync or send on a
    ''' closed connection. Work already queued on the thread pool is not waited for.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                'A removed reader stops talking to the server.
                StopReaderStream()
                ' StopPeriodicSync and StopPeriodicActivities each set Change to Infinite before
                ' Dispose, so no new tick starts after they return; a tick that is already running
                ' continues.
                StopPeriodicSync()
                StopPeriodicActivities()
                If m_tmrReaderSetup IsNot Nothing Then m_tmrReaderSetup.Dispose()
                If Me.m_readerDBConnection IsNot Nothing Then
                    Me.m_readerDBConnection.Close()
                End If
                Me.m_readerDBConnection = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
#Region "           Startup"
    ''' <summary>
    ''' When True, RunSynchronization writes each downloaded sync archive to the data path as
    ''' all_lists_&lt;reader id&gt;.zip before unpacking it.
    ''' </summary>
    Private m_bDebugDatabases As Boolean = False
    ''' <summary>
    ''' This default is computed when the instance is built, but the constructor always replaces it
    ''' with its sDataPath argument. The path is joined to file names by plain concatenation, so it
    ''' must end with a separator for files to land inside the folder.
    ''' </summary>
    Private m_sDataPath As String = modGeneral.GetAndCreateAppDataPath(True)
    Private m_sServerIP As String = ""
    ''' <summary>
    ''' Plain HTTP port; BuildBaseURL uses it when m_bUseSSL is False.
    ''' </summary>
    Private m_iPort As Integer = 30000
    ''' <summary>
    ''' HTTPS port; BuildBaseURL uses it when m_bUseSSL is True.
    ''' </summary>
    Private m_iSSLPort As Integer = 30001
    ''' <summary>
    ''' Only handed to cReaderStream; no request built in this class uses it.
    ''' </summary>
    Private m_iWebsocketPort As Integer = 30002

    ''' <summary>
    ''' Arguments that the periodic activity timer passes to each RunSendActivity call. The timer
    ''' keeps the object it was created with, so SetSendActivityArgs only reaches a running timer
    ''' after StartPeriodicActivities runs again.
    ''' </summary>
    Private sendActivityArgs As New ActivitySendArguments
    Private m_iNumActivitiesSent As Integer = 0

    ''' <summary>
    ''' Options for one SendAnActivity batch. bSendEnroll chooses create_user records over ACCESS
    ''' records, and NumActivities is the number of records in the batch. bSendDeniedToo lets
    ''' roughly one ACCESS record in five be a DENY, and bEnrollImages attaches the Base64 image to
    ''' enroll records.
    ''' </summary>
    Public Class ActivitySendArguments
        Public bSendDeniedToo As Boolean = False
        Public NumActivities As Integer = 1
        Public bSendEnroll As Boolean = False
        Public bEnrollImages As Boolean = True
    End Class
    Private m_bUseSSL As Boolean = False
    Private m_sName As String = ""
    ''' <summary>
    ''' Sent with setup, to the reader stream and, while the reader id is -1, in sync requests. The
    ''' constructor leaves it empty when the given GUID contains a space.
    ''' </summary>
    Private m_sGUID As String = ""
    ''' <summary>
    ''' -1 means not yet known. DoReaderSetup, or a sync's lookup of the readers row by guid, fills
    ''' it in and raises ReaderIDSet.
    ''' </summary>
    Private m_iReaderID As Int32 = -1
    ''' <summary>
    ''' Empty until setup succeeds. It salts the request hash in AddCredential and is the password
    ''' for reading the downloaded sync archive. HandleInvalidCredential clears it, which puts the
    ''' reader back into setup.
    ''' </summary>
    Private m_sReaderCredential As String = ""
    ''' <summary>
    ''' Sent as &amp;version= at the end of every sync request body.
    ''' </summary>
    Private m_sApplicationVersion As String = "3.3"
    Private m_sUsername As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' Seconds between forced syncs; 0 or less means no periodic sync timer is created.
    ''' </summary>
    Private m_iForceUpdateInterval As Integer = 0
    ''' <summary>
    ''' Seconds between periodic activity sends; 0 or less means no activity timer is created.
    ''' </summary>
    Private m_iiSendAcivityIntervalInSeconds As Integer = 0

    ReadOnly Property ID As Integer
        Get
            Return m_iReaderID
        End Get
    End Property
    ReadOnly Property Name As String
        Get
            Return m_sName
        End Get
    End Property
    ReadOnly Property GUID As String
        Get
            Return m_sGUID
        End Get
    End Property
    ReadOnly Property Credential As String
        Get
            Return m_sReaderCredential
        End Get
    End Property
    Private m_sDatabaseFilePath As String = ""
    ''' <summary>
    ''' The database file the reader was created with (":memory:" for an in-memory database).
    ''' </summary>
    ReadOnly Property DatabaseFilePath As String
        Get
            Return m_sDatabaseFilePath
        End Get
    End Property
    Private ReadOnly Property Versions As String
        Get
            Return GetAllVersions()
        End Get
    End Property
    Public ReadOnly Property NumActivitiesSent As Integer
        Get
            Return m_iNumActivitiesSent
        End Get
    End Property
    ''' <summary>
    ''' Created once by StartReaderStreamStopReaderSetupTimer and dropped by StopReaderStream; while
    ''' it is not Nothing, no second stream is created.
    ''' </summary>
    Private objReaderStream As cReaderStream = Nothing

    ''' <summary>
    ''' Fires RunReaderSetup every 10 seconds while the reader has no credential; it is disposed
    ''' once setup succeeds or the stream starts.
    ''' </summary>
    Private m_tmrReaderSetup As Threading.Timer = Nothing

    ''' <summary>
    ''' Events are raised on whatever thread does the work: thread-pool threads for syncs and queued
    ''' sends, timer threads for periodic work and setup, and whichever thread cReaderStream raises
    ''' its own events on. Handlers that touch UI must marshal their own calls.
    ''' </summary>
    Public Event SynchronizationStart(ByVal sender As Object, ByVal sMsg As String)
    Public Event SynchronizationDone(ByVal sender As Object, ByVal bSuccess As Boolean, sMsg As String)
    Public Event InvalidCredential(ByVal sender As Object)
    Public Event DownloadProgress(ByVal sender As Object, ByVal iRead As Integer, ByVal iTotal As Integer)
    Public Event ServerVersionReceived(ByVal sender As Object, ByVal sVersion As String)
    Public Event ReaderIDSet(ByVal sender As Object, ByVal iReaderID As Integer)
    Public Event ReaderStreamConnected(ByVal sender As Object)
    Public Event ReaderStreamDisconnected(ByVal sender As Object)
    Public Event ReaderSetupRun(ByVal sender As Object, ByVal bRet As Boolean, ByVal sMsg As String)

    Public Event ActivitiesSent(ByVal sender As Object, ByVal iNumActivities As Integer)
    Public Event ActivitiesSendStarting(ByVal sender As Object)
    ''' <summary>
    ''' Raised once for each table that had inserts, updates or deletes, carrying the affected ids.
    ''' It is raised once more at the end of every successful sync with the name "pictures" and
    ''' Nothing for all three lists, so handlers must accept Nothing.
    ''' </summary>
    Public Event TableUpdated(ByVal sender As Object, ByVal sTableName As String, ByVal lstInserted As List(Of Integer), ByVal lstUpdated As List(Of Integer), ByVal lstDeleted As List(Of Integer))


    ''' <summary>
    ''' RunSyncOnThread reads and sets m_bRunningASync together under this lock, so only one
    ''' RunSyncProc is queued at a time; RunSyncProc clears the flag under the same lock.
    ''' </summary>
    Private m_bRunningASyncLockObject As Object = New Object
    Private m_bRunningASync As Boolean = False
    ''' <summary>
    ''' Set by RunSynchronization when the headers report more_user_data above zero. RunSyncProc
    ''' then queues another sync at once, and that sync sends the stored users_offset to fetch the
    ''' next page of users.
    ''' </summary>
    Private m_bMoreUserDataAvailable As Boolean = False

    ''' <summary>
    ''' Guards m_bRunningActivity the same way m_bRunningASyncLockObject guards m_bRunningASync.
    ''' </summary>
    Private m_bSendingActivityLockObject = New Object
    'Sending activities and a synchronization share the reader's one database connection, so they take turns.
    Private m_readerDBLockObject As Object = New Object
    ''' <summary>
    ''' True from the moment RunActivityOnThread queues a send until RunSendActivity finishes. The
    ''' periodic timer calls RunSendActivity directly and never sets it, but that call still clears
    ''' it when it ends.
    ''' </summary>
    Private m_bRunningActivity As Boolean = False

    Private m_tMainThread As Thread = Nothing
    ''' <summary>
    ''' Periodic sync timer, created by StartPeriodicSync and disposed by StopPeriodicSync; Nothing
    ''' while no periodic sync is scheduled.
    ''' </summary>
    Private m_tTimerThread As Threading.Timer = Nothing
    ''' <summary>
    ''' Periodic activity timer, created by StartPeriodicActivities and disposed by
    ''' StopPeriodicActivities.
    ''' </summary>
    Private m_tTimerThreadActivities As Threading.Timer = Nothing
    ''' <summary>
    ''' The last server version message seen; a sync is queued only when a newly received message
    ''' differs from it.
    ''' </summary>
    Private m_sLastMessage As String = ""

    ''' <summary>
    ''' The one connection every query in this class uses. Only syncs and activity sends take
    ''' m_readerDBLockObject; the query methods further down use this connection without taking it.
    ''' </summary>
    Private m_readerDBConnection As SQLite.SQLiteConnection = Nothing
    ''' <summary>
    ''' Maps the name of each .zip entry in a sync, followed by the name of a .jpg inside it, to
    ''' that image's uncompressed size. Each sync adds or overwrites keys, and nothing here removes
    ''' them.
    ''' </summary>
    Private m_photoHash As New Dictionary(Of String, Long)
    ''' <summary>
    ''' Holds the outcome of the last connect or disconnect event from the stream;
    ''' GetReaderStreamStatus reads it.
    ''' </summary>
    Private m_bReaderStreamStatus As Boolean = False

    ''' <summary>
    ''' Rows per transaction in UpdateDatabaseFromCSVFile. With 500, data rows 1–500 commit together
    ''' after row 500, rows 501–1000 commit after row 1000, and any remainder commits at the end.
    ''' </summary>
    Private Const TRANSACTION_SIZE As Integer = 500

    ''' <summary>
    ''' Takes effect at once, whether or not the stream is connected. A positive value restarts the
    ''' activity timer with the new period and the current sendActivityArgs; anything else stops it.
    ''' </summary>
    Public Sub SetSendActivityInterval(ByVal iInterval As Integer)

        m_iiSendAcivityIntervalInSeconds = iInterval
        If m_iiSendAcivityIntervalInSeconds > 0 Then
            StartPeriodicActivities()
        Else
            StopPeriodicActivities()
        End If

    End Sub
    ''' <summary>
    ''' Replaces the object used by timers created from now on; a running timer keeps the previous
    ''' object until it is restarted.
    ''' </summary>
    Public Sub SetSendActivityArgs(ByVal args As ActivitySendArguments)
        sendActivityArgs = args
    End Sub

    ''' <summary>
    ''' Works like SetSendActivityInterval for forced syncs. StartPeriodicSync disposes any existing
    ''' timer before creating a new one, so repeated calls leave a single timer.
    ''' </summary>
    Public Sub SetUpdateInterval(ByVal iInterval As Integer)
        m_iForceUpdateInterval = iInterval
        If m_iForceUpdateInterval > 0 Then
            StartPeriodicSync()
        Else
            StopPeriodicSync()
        End If
    End Sub

    ''' <summary>
    ''' Stores the settings and opens the reader's SQLite database right away, creating or
    ''' rebuilding tables to match the built-in schemas. No network work starts until
    ''' StartReaderStream. The periodic timers start only once the stream connects or a
    ''' Set...Interval call starts them. sDBFile goes straight into the connection string, so
    ''' ":memory:" gives a database that lives only as long as this connection.
    ''' </summary>
    Public Sub New(sServerIP As String, iPort As Integer, iSSLPort As Integer, iWebsocketPort As Integer, bUseSSL As Boolean,
                   sReaderName As String, sReaderGUID As String, sUsername As String, sPassword As String, iReaderID As Integer,
                   sReaderCredential As String, ByVal iForceUpdateIntervalInSeconds As Integer, iSendAcivityIntervalInSeconds As Integer,
                   sDBFile As String, args As ActivitySendArguments, bDebugDatabases As Boolean, sDataPath As String)


        m_sDataPath = sDataPath
        m_bDebugDatabases = bDebugDatabases
        m_sServerIP = sServerIP
        m_iSSLPort = iSSLPort
        m_iWebsocketPort = iWebsocketPort
        m_iPort = iPort
        m_bUseSSL = bUseSSL
        m_sName = sReaderName
        ' A GUID containing a space stops in an attached debugger and is not stored, leaving
        ' m_sGUID empty.
        If sReaderGUID.Contains(" ") Then
            System.Diagnostics.Debugger.Break()
        Else
            m_sGUID = sReaderGUID
        End If
        m_iReaderID = iReaderID
        m_sReaderCredential = sReaderCredential
        m_sUsername = sUsername
        m_sPassword = sPassword
        m_iForceUpdateInterval = iForceUpdateIntervalInSeconds
        m_iiSendAcivityIntervalInSeconds = iSendAcivityIntervalInSeconds
        sendActivityArgs = args
        Dim sErr As String = ""

        m_sDatabaseFilePath = sDBFile
        ' Synchronous=FULL has SQLite flush to disk at each commit, which the 500-row batching in
        ' UpdateDatabaseFromCSVFile spreads over many rows.
        m_readerDBConnection = New SQLite.SQLiteConnection("Data Source=" + sDBFile + ";Compress=False;Synchronous=FULL;Version=3;")
        m_readerDBConnection.Open()
        ' Any schema error is collected in sErr and not reported; the instance is still built.
        CreateDatabaseTables(m_readerDBConnection, sErr)

    End Sub
    Private Function GetDBConnection() As SQLiteConnection
        Dim sErr As String = ""
        m_readerDBConnection = New SQLite.SQLiteConnection(String.Format("Data Source=c:\ralvaria\MobileReader.db3; Version=3;"))
        m_readerDBConnection.Open()
        CreateDatabaseTables(m_readerDBConnection, sErr)
        Return m_readerDBConnection
    End Function


    ''' <summary>
    ''' Entry point for network work. Without a credential it starts periodic setup; otherwise it
    ''' opens the stream at once.
    ''' </summary>
    Public Sub StartReaderStream()

        'If the reader has never been set up, we need to check 
        StartReaderSetupTimer()

    End Sub
    ''' <summary>
    ''' A fresh setup timer replaces any earlier one. Due time 0 makes the first attempt run
    ''' immediately on a timer thread, and later attempts follow every 10 seconds until setup
    ''' succeeds.
    ''' </summary>
    Private Sub StartReaderSetupTimer()

        If String.IsNullOrEmpty(m_sReaderCredential) Then
            If m_tmrReaderSetup IsNot Nothing Then m_tmrReaderSetup.Dispose()
            ' The state argument is Nothing; RunReaderSetup does not read it.
            m_tmrReaderSetup = New Threading.Timer(AddressOf RunReaderSetup, Nothing, 0, 10000)
        Else
            StartReaderStreamStopReaderSetupTimer()
        End If

    End Sub
    ''' <summary>
    ''' Stops the stream's checker timer, aborts the stream and drops the reference, so the next
    ''' StartReaderStreamStopReaderSetupTimer builds a new cReaderStream. It does not raise
    ''' ReaderStreamDisconnected itself or change m_bReaderStreamStatus.
    ''' </summary>
    Public Sub StopReaderStream()
        If objReaderStream IsNot Nothing Then
            objReaderStream.StopCheckerTimer()
            objReaderStream.AbortReaderStream()
            objReaderStream = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Creates and starts the stream only when none exists, then always stops and disposes the
    ''' setup timer. It is called both from StartReaderSetupTimer and from inside the setup timer's
    ''' own callback after a successful setup.
    ''' </summary>
    Private Sub StartReaderStreamStopReaderSetupTimer()

        If objReaderStream Is Nothing Then
            objReaderStream = New cReaderStream(m_sServerIP, m_iPort, m_iSSLPort, m_iWebsocketPort, m_sGUID, m_sName)
            ' Removing each handler before adding it keeps a handler from being attached twice to
            ' the same stream object.
            RemoveHandler objReaderStream.ServerVersionReceived, AddressOf HandleServerVersionsReceived
            AddHandler objReaderStream.ServerVersionReceived, AddressOf HandleServerVersionsReceived
            RemoveHandler objReaderStream.ReaderStreamConnected, AddressOf HandleReaderStreamConnected
            AddHandler objReaderStream.ReaderStreamConnected, AddressOf HandleReaderStreamConnected
            RemoveHandler objReaderStream.ReaderStreamDisconnected, AddressOf HandleReaderStreamDisconnected
            AddHandler objReaderStream.ReaderStreamDisconnected, AddressOf HandleReaderStreamDisconnected
            RemoveHandler objReaderStream.InvalidCredential, AddressOf HandleInvalidCredential
            AddHandler objReaderStream.InvalidCredential, AddressOf HandleInvalidCredential
            ' This calls StartReaderStream on the stream object, not the method of the same name
            ' in this class.
            objReaderStream.StartReaderStream()
        End If

        'Stop the timer
        If m_tmrReaderSetup IsNot Nothing Then
            ' Change to Infinite stops further ticks before the timer is disposed.
            m_tmrReaderSetup.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            m_tmrReaderSetup.Dispose()
            m_tmrReaderSetup = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Shape of a JSON setup reply. DoReaderSetup reads it when the reply is not in the "success :
    ''' " text form, and only credential and reader_id are used.
    ''' </summary>
    Private Class SetupResult
        Public result As String
        Public message As String
        Public credential As String
        Public reader_id As Integer
        Public timestamp As DateTime
    End Class

    Private Class ReaderFromCSV
        Public Property id As Integer
        Public Property name As String
        Public Property door_id As Integer
        Public Property guid As String
    End Class

    ''' <summary>
    ''' Timer callback for setup. The Static flag is per instance. It makes a tick skip its attempt
    ''' while the previous attempt is still waiting on its HTTP post, which can take up to 15
    ''' seconds against a 10-second period. Exceptions are swallowed.
    ''' </summary>
    Private Sub RunReaderSetup(s As Object)

        Static bDoingSetup As Boolean = False
        Dim sErr As String
        If Not bDoingSetup Then
            bDoingSetup = True
            sErr = ""
            Try
                Dim bRet As Boolean
                bRet = DoReaderSetup(m_sUsername, m_sPassword, m_sName, sErr)
                ' Raised after every attempt, successful or not, with the server's reply text as
                ' the message.
                RaiseEvent ReaderSetupRun(Me, bRet, sErr)
                If bRet Then
                    ' On success the stream starts, and this very timer is disposed from inside
                    ' its own callback.
                    StartReaderStreamStopReaderSetupTimer()
                End If

            Catch ex As Exception

            Finally
                ' Reset in Finally so that an exception from setup or from an event handler does
                ' not block later attempts.
                bDoingSetup = False
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Stream handler. The event is always passed on, but a sync is queued only when the version
    ''' text has changed since the last message, so a repeated identical message causes no download.
    ''' </summary>
    Public Sub HandleServerVersionsReceived(ByVal sMessage As String)
        RaiseEvent ServerVersionReceived(Me, sMessage)
        If sMessage <> m_sLastMessage Then
            m_sLastMessage = sMessage
            RunSyncOnThread()
        End If
    End Sub
    ''' <summary>
    ''' Test-and-set under the lock: only the caller that flips m_bRunningActivity from False to
    ''' True queues a send. Calls made while a send is in flight are dropped, not deferred.
    ''' </summary>
    Public Sub RunActivityOnThread(ByVal actArgs As cLightReader.ActivitySendArguments)
        'Are we running a long download in the background? If so, let it go, we'll be back soon enough
        Dim bRunningActivity As Boolean = False
        SyncLock m_bSendingActivityLockObject
            bRunningActivity = m_bRunningActivity
            m_bRunningActivity = True
        End SyncLock
        If Not bRunningActivity Then

            ThreadPool.QueueUserWorkItem(AddressOf RunSendActivity, actArgs)

        End If

    End Sub
    ''' <summary>
    ''' Same pattern for syncs. A dropped request is not remembered; the next one comes from the
    ''' periodic timer, a changed version message or more_user_data. The empty-string state argument
    ''' is not used.
    ''' </summary>
    Public Sub RunSyncOnThread()
        'Are we running a long download in the background? If so, let it go, we'll be back soon enough
        Dim bRunningASync As Boolean = False
        SyncLock m_bRunningASyncLockObject
            bRunningASync = m_bRunningASync
            m_bRunningASync = True
        End SyncLock
        If Not bRunningASync Then

            ThreadPool.QueueUserWorkItem(AddressOf RunSyncProc, "")

        End If

    End Sub

    'The server no longer knows the reader's credential or guid: forget the credential and set the reader up again.
    Private Sub HandleInvalidCredential()
        ' Clearing the credential makes StartReaderSetupTimer choose the setup path. The stream is
        ' not stopped, so the setup timer and the stream run side by side until setup succeeds; at
        ' that point the existing stream is kept rather than recreated.
        m_sReaderCredential = ""
        StartReaderSetupTimer()

        RaiseEvent InvalidCredential(Me)
    End Sub
    ''' <summary>
    ''' Only the sync timer stops on disconnect; the activity timer keeps running.
    ''' </summary>
    Private Sub HandleReaderStreamDisconnected()
        RaiseEvent ReaderStreamDisconnected(Me)
        m_bReaderStreamStatus = False
        StopPeriodicSync()
    End Sub
    ''' <summary>
    ''' A connect restarts both timers from scratch, so their first ticks come one full interval
    ''' after each connect.
    ''' </summary>
    Private Sub HandleReaderStreamConnected()
        RaiseEvent ReaderStreamConnected(Me)
        m_bReaderStreamStatus = True
        StartPeriodicSync()
        StartPeriodicActivities()
    End Sub

    Public Function GetReaderStreamStatus() As Boolean
        Return m_bReaderStreamStatus
    End Function
    ''' <summary>
    ''' The first tick comes one interval after creation; with 30 seconds, both the due time and the
    ''' period are 30000 ms. Each tick goes through RunSyncOnThread, so ticks that arrive during a
    ''' running sync are dropped.
    ''' </summary>
    Private Sub StartPeriodicSync()
        If m_tTimerThread IsNot Nothing Then StopPeriodicSync()
        If m_iForceUpdateInterval > 0 Then
            m_tTimerThread = New Threading.Timer(Sub() RunSyncOnThread(), Nothing, m_iForceUpdateInterval * 1000, m_iForceUpdateInterval * 1000)
        End If
    End Sub
    Private Sub StopPeriodicSync()

        If m_tTimerThread IsNot Nothing Then
            m_tTimerThread.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            m_tTimerThread.Dispose()
            m_tTimerThread = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Unlike the sync timer, each tick calls RunSendActivity directly without the
    ''' m_bRunningActivity check. Ticks can therefore overlap when a send takes longer than the
    ''' interval; m_readerDBLockObject makes them run one after another.
    ''' </summary>
    Private Sub StartPeriodicActivities()
        If m_tTimerThreadActivities IsNot Nothing Then
            StopPeriodicActivities()
        End If
        If m_iiSendAcivityIntervalInSeconds > 0 Then
            m_tTimerThreadActivities = New Threading.Timer(AddressOf RunSendActivity, sendActivityArgs, m_iiSendAcivityIntervalInSeconds * 1000, m_iiSendAcivityIntervalInSeconds * 1000)
        End If
    End Sub

    Private Sub StopPeriodicActivities()
        If m_tTimerThreadActivities IsNot Nothing Then
            m_tTimerThreadActivities.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            m_tTimerThreadActivities.Dispose()
            m_tTimerThreadActivities = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Posts the badge number, password, guid and name to /reader_setup with the 15-second default
    ''' timeout, and accepts two reply forms. One is text containing "success : " (in any case) with
    ''' &amp;credential= and &amp;reader_id= fields; the other is a JSON object with credential and
    ''' reader_id. Either form that yields a credential stores it and the id, then raises
    ''' ReaderIDSet. sErr always ends up holding the raw reply.
    ''' </summary>
    Public Function DoReaderSetup(sLogin As String, sPass As String, sReaderName As String, ByRef sErr As String) As Boolean
        Dim sRet As String = ""
        Dim bRet As Boolean = False

        ' Login, password and name are URL-encoded; the GUID is sent without encoding.
        Dim sPostParams As String = "&badge_no=" & HttpUtility.UrlEncode(sLogin) & "&pass=" & HttpUtility.UrlEncode(sPass) & "&guid=" & m_sGUID & "&name=" & HttpUtility.UrlEncode(sReaderName)
        Dim sFullURL As String = ""
        sFullURL = BuildBaseURL() & "/reader_setup"

        Dim baPostData = System.Text.Encoding.ASCII.GetBytes(sPostParams)
        ' The post's own result is overwritten below; only the reply text decides success. A
        ' failed post leaves sRet empty, which falls through to the JSON branch and ends with
        ' False.
        bRet = OriginalHttpPost(sFullURL, baPostData, sRet, -1)

        Dim sCredential As String
        Dim sReaderID As String


        ' InStr is 1-based and returns 0 when the text is absent, so > 0 means the marker appears
        ' anywhere in the lower-cased reply.
        If InStr(sRet.ToLower, "success : ") > 0 Then
            ' ParseURL needs each field to be preceded by "&". A missing field returns "", and the
            ' stored value is kept.
            sCredential = ParseURL(sRet, "credential")
            sReaderID = ParseURL(sRet, "reader_id")
            If Not String.IsNullOrEmpty(sCredential) Then
                m_sReaderCredential = sCredential
            End If
            If Not String.IsNullOrEmpty(sReaderID) Then
                ' The text is converted to Integer implicitly, so a non-numeric reader_id throws
                ' out of this method; RunReaderSetup catches that.
                m_iReaderID = sReaderID
            End If
            RaiseEvent ReaderIDSet(Me, m_iReaderID)

            bRet = True
            sErr = sRet
        Else
            bRet = False
            Try
                ' An empty reply deserializes to Nothing and non-JSON throws; either way the empty
                ' Catch leaves bRet False.
                Dim results As SetupResult = JsonConvert.DeserializeObject(Of SetupResult)(sRet)
                If Not String.IsNullOrEmpty(results.credential) Then
                    m_sReaderCredential = results.credential
                    m_iReaderID = results.reader_id
                    RaiseEvent ReaderIDSet(Me, m_iReaderID)
                    bRet = True
                End If
                sErr = ""
            Catch
            End Try
            sErr = sRet
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Upserts one row of the versions table by name: it counts the existing rows, then updates or
    ''' inserts. Single quotes are doubled so names and versions containing apostrophes stay
    ''' literal. Errors go to a local sErr and are not reported. conn and trans let a sync write the
    ''' version inside a table's transaction.
    ''' </summary>
    Public Sub SetTableVersion(ByVal sList As String, ByVal sDownloadedVersion As String, conn As DbConnection, trans As DbTransaction)
        Dim sSQL As String = "SELECT Count(*) from versions where name = '" & Replace(sList, "'", "''") & "'"
        Dim sErr As String = ""
        ' A failed count returns Nothing, which CInt turns into 0, so a failed lookup leads to an
        ' insert attempt.
        Dim iCount As Integer = CInt(ExecuteScalarQuery(sSQL, sErr, conn, trans))

        If iCount > 0 Then
            Dim sQuery As String = "UPDATE versions set version = '" & Replace(sDownloadedVersion, "'", "''") & "' WHERE name='" & Replace(sList, "'", "''") & "'"
            sErr = ""
            ExecuteNonQuery(sQuery, sErr, conn, trans)
        Else
            Dim sQuery As String = "Insert into versions (name, version) values('" & Replace(sList, "'", "''") & "','" & Replace(sDownloadedVersion, "'", "''") & "')"
            sErr = ""
            ExecuteNonQuery(sQuery, sErr, conn, trans)
        End If

    End Sub
    ''' <summary>
    ''' Builds the version part of every sync request. Names and versions from the versions table
    ''' are trimmed into a Hashtable, and each known table's version is then appended as
    ''' &amp;name=version. A table with no row sends nothing after its "=", because a missing
    ''' Hashtable key gives Nothing and &amp; treats that as empty. items and catalog_items are
    ''' always sent empty.
    ''' </summary>
    Public Function GetAllVersions() As String
        Const sSQL As String = "SELECT * FROM VERSIONS"
        Dim versions As DataRowCollection = Me.GetDataRowsBySQL(sSQL, m_readerDBConnection, Nothing)
        Dim hTable As New Hashtable
        For Each item As DataRow In versions
            ' A later row with the same trimmed name overwrites an earlier one.
            hTable.Item(NullToString(item("name"), "").Trim) = NullToString(item("version"), "").Trim
        Next
        Return "&readers=" & hTable.Item("readers") & "&reader_profiles=" & hTable.Item("reader_profiles") & "&roles=" _
          & hTable.Item("roles") & "&certificates_users=" & hTable.Item("certificates_users") & "&certificates_groups=" & hTable.Item("certificates_groups") & "&certificates=" _
          & hTable.Item("certificates") & "&doors=" & hTable.Item("doors") & "&companies=" & hTable.Item("companies") & "&fingerprints=" _
          & hTable.Item("fingerprints") & "&groups=" & hTable.Item("groups") & "&groups_zones=" & hTable.Item("groups_zones") & "&users_zones=" _
          & hTable.Item("users_zones") & "&zones=" & hTable.Item("zones") & "&users=" & hTable.Item("users") & "&users_last_zone=" _
          & hTable.Item("users_last_zone") & "&messages=" & hTable.Item("messages") & "&muster_activities=" & hTable.Item("muster_activities") & "&items=" _
          & "&catalog_items=" & "&certificate_info_1=" & hTable.Item("certificate_info_1") & "&certificate_info_2=" & hTable.Item("certificate_info_2") & "&badges=" _
          & hTable.Item("badges") & "&groups_users=" & hTable.Item("groups_users") & "&timezones=" & hTable.Item("timezones") & "&timezone_intervals=" _
          & hTable.Item("timezone_intervals") & "&timezones_users=" & hTable.Item("timezones_users") & "&groups_readers=" & hTable.Item("groups_readers") & "&badge_types=" _
          & hTable.Item("badge_types") & "&watch_lists=" & hTable.Item("watch_lists") & "&events=" & hTable.Item("events") & "&events_users=" & hTable.Item("events_users") & "&events_groups=" _
          & hTable.Item("events_groups") & "&events_companies=" & hTable.Item("events_companies") & "&events_zones=" & hTable.Item("events_zones") & "&event_activities=" & hTable.Item("event_activities")

    End Function
    ''' <summary>
    ''' Returns the POST body for /all_lists, not a URL; sURLIn is not used. The body always starts
    ''' "/&amp;reader_id=" and adds &amp;reader_guid= only while the id is -1. It then appends a
    ''' random &amp;r= value, all table versions and the application version.
    ''' </summary>
    Private Function AppendReaderInfoToURL(ByVal sURLIn As String) As String
        Dim sURL As String = "/" & "&reader_id=" & m_iReaderID & ""
        If m_iReaderID = -1 Then
            sURL = sURL & "&reader_guid=" & m_sGUID
        End If

        ' Rnd returns a new value in [0, 1) on each call, so two otherwise equal request bodies
        ' differ, and so do their credential hashes.
        sURL = sURL & "&r=" & Rnd() & GetAllVersions() & "&version=" & m_sApplicationVersion

        Return sURL
    End Function

    ''' <summary>
    ''' Encodes the text as UTF-16 little-endian (UnicodeEncoding), hashes it with
    ''' cMD5Crypt.RunMd5HashAsByteArray and returns the hash bytes as Base64 text.
    ''' </summary>
    Public Function GenerateHash(ByVal SourceText As String) As String
        'Create an encoding object to ensure the encoding standard for the source text
        Dim Ue As New UnicodeEncoding()
        'Retrieve a byte array based on the source text
        Dim ByteSourceText As Byte() = Ue.GetBytes(SourceText)
        'Compute the hash value from the source
        Dim ByteHash As Byte() = cMD5Crypt.RunMd5HashAsByteArray(ByteSourceText)
        'And convert it to String format for return
        GenerateHash = Convert.ToBase64String(ByteHash)
    End Function
    ''' <summary>
    ''' Appends &amp;credential= carrying a hash of a fixed prefix, the reader credential and the
    ''' body as it stands. The hash therefore covers every character already in sData, and anything
    ''' appended afterwards is outside it. The url argument is not used.
    ''' </summary>
    Private Sub AddCredential(url As String, ByRef sData As String)
        Dim sCred As String = ""

        sCred = GenerateHash("_1234567890_" & m_sReaderCredential & sData).Replace(" ", "+")
        sData = sData & "&credential=" & sCred

    End Sub
    ''' <summary>
    ''' Returns the trimmed version for a name, or "" when there is no row or the lookup fails;
    ''' callers treat "" as never set. It serves both table versions and bookkeeping names such as
    ''' users_offset and last_user_number.
    ''' </summary>
    Public Function GetTableVersion(ByVal sTable As String) As String
        Dim sSQL As String = "Select * from versions where name='" & Replace(sTable, "'", "''") & "'"

        Dim dRows As DataRowCollection
        Dim sRet As String = ""
        Try
            dRows = GetDataRowsBySQL(sSQL, m_readerDBConnection, Nothing)
            If dRows Is Nothing OrElse dRows.Count <= 0 Then
                sRet = ""
            Else
                sRet = dRows(0).Item("version")
                sRet = sRet.Trim
            End If

        Catch ex As Exception
            sRet = ""
        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' Builds the /all_lists request body from the reader info, the versions and users_offset
    ''' (which defaults to 0), signs it with AddCredential and downloads the reply with a 120-second
    ''' timeout. It returns False only when the download throws; an empty or missing body still
    ''' returns True and is caught by RunSynchronization. sZipFileName receives the
    ''' Content-Disposition header.
    ''' </summary>
    Public Function SynchronizeLists(ByRef baData As Byte(), ByRef sZipFileName As String, ByRef sErr As String) As Boolean

        Dim surl As String = AppendReaderInfoToURL("")

        Dim sUserOffSet As String = GetTableVersion("users_offset")
        If sUserOffSet = "" Then
            sUserOffSet = "0"
        End If

        Const FILE_UPDATE_URL As String = "/all_lists"
        surl = surl & "&users_offset=" & sUserOffSet

        ' Spaces become %20 before signing, so the credential hash covers the escaped text the
        ' server receives.
        surl = surl.Replace(" ", "%20")
        AddCredential(FILE_UPDATE_URL, surl)
        Try
            ' DownloadFileBinary prefixes the base URL, so the request goes to <base>/all_lists
            ' with surl as the POST body.
            DownloadFileBinary(baData, FILE_UPDATE_URL, surl, sZipFileName, 120000)
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sleeps for a random 10 to iMaxDelay-1 milliseconds, because Random.Next excludes its upper
    ''' bound; with 500 that is 10–499 ms.
    ''' </summary>
    Private Sub FuzzDelay(Optional ByVal iMaxDelay As Integer = 200)
        Dim random As New Random
        Sleep(random.Next(10, iMaxDelay))
    End Sub
    ''' <summary>
    ''' Thread-pool and timer entry for one send. After the random delay it sends inside
    ''' m_readerDBLockObject, so a send never overlaps a sync on the shared connection. Exceptions
    ''' are swallowed, and m_bRunningActivity is cleared afterwards in every case so the next
    ''' RunActivityOnThread can queue again.
    ''' </summary>
    Private Sub RunSendActivity(obj As Object)
        Try
            FuzzDelay(500)
            SyncLock m_readerDBLockObject
                SendAnActivity(obj)
            End SyncLock
        Catch ex As Exception
        End Try
        SyncLock m_bSendingActivityLockObject
            m_bRunningActivity = False
        End SyncLock
    End Sub
    ''' <summary>
    ''' Thread-pool entry for one sync: it raises SynchronizationStart, runs RunSynchronization
    ''' under m_readerDBLockObject and swallows exceptions. The running flag is cleared before the
    ''' more_user_data check, so the follow-up RunSyncOnThread is able to queue the next page.
    ''' </summary>
    Private Sub RunSyncProc(obj As Object)
        Try

            RaiseEvent SynchronizationStart(Me, "RunSyncProc")
            Dim sErr As String = ""
            SyncLock m_readerDBLockObject
                RunSynchronization(sErr)
            End SyncLock

        Catch ex As Exception
        End Try
        SyncLock m_bRunningASyncLockObject
            m_bRunningASync = False
        End SyncLock

        If m_bMoreUserDataAvailable Then
            RunSyncOnThread()
        End If
    End Sub

    ''' <summary>
    ''' Returns count cryptographically random bytes; a count of 0 gives an empty array.
    ''' </summary>
    Function GetRandomBytes(ByVal count As Integer) As Byte()
        Dim bytes(0 To count - 1) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return bytes
    End Function

    ''' <summary>
    ''' Fills 4 random bytes and masks off the sign bit to get a value from 0 to Int32.MaxValue. It
    ''' redraws until the value is below maxValue - minValue, then adds minValue, so the result lies
    ''' in minValue to maxValue-1. For 100 and 1000000 the range is 999900, giving 100 to 999999.
    ''' </summary>
    Function GetCryptoRandomNumber(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If minValue >= maxValue Then
            Throw New ArgumentException("minValue must be less than maxValue")
        End If

        ' The range is computed in Long so that extreme arguments, such as Int32.MinValue to
        ' Int32.MaxValue, do not overflow.
        Dim range As Long = CLng(maxValue) - CLng(minValue)

        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            Dim buffer(0 To 3) As Byte
            Dim result As Integer
            Do
                rng.GetBytes(buffer)
                result = BitConverter.ToInt32(buffer, 0) And Int32.MaxValue
            Loop While result >= range
            Return CInt(result Mod range) + minValue
        End Using
    End Function

    ''' <summary>
    ''' Picks each character with one random byte taken modulo the alphabet size. The alphabet is 62
    ''' letters and digits, or 85 once the 23 symbols are added. For example, byte 200 gives 200 mod
    ''' 62 = 14, which is "o". With includeSpecialChars False only letters and digits appear.
    ''' </summary>
    Public Function GetRandomString(length As Integer, Optional includeSpecialChars As Boolean = True) As String
        If length <= 0 Then
            Throw New ArgumentException("Length must be greater than zero")
        End If

        Dim baseChars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        If includeSpecialChars Then baseChars += "!@#$%^&*()_-+=<>?/{}[]|"

        Dim charArray As Char() = baseChars.ToCharArray
        Dim numChars As Integer = charArray.Length
        Dim sb As New StringBuilder(length)

        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            Dim buffer(0) As Byte

            For i As Integer = 0 To length - 1
                rng.GetBytes(buffer)
                Dim index As Integer = buffer(0) Mod numChars
                sb.Append(charArray(index))
            Next
        End Using

        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Saves the image into memory in its own RawFormat, and returns Nothing if saving throws.
    ''' </summary>
    Private Function ImageToByteArray(img As Image) As Byte()
        Try
            Using mstream As New MemoryStream()
                img.Save(mstream, img.RawFormat)
                Return mstream.ToArray()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#Region "           ActivityResend"

    ''' <summary>
    ''' Picks a random threshold from 1 to max(id) and returns the first id at or above it. With
    ''' max(id) = 10, abs(random()) % 10 + 1 yields 1–10. An empty table makes max(id) NULL, so no
    ''' row comes back and -1 is returned. The callers here pass only the literal names doors and
    ''' groups.
    ''' </summary>
    Private Function GetRandomRecordID(ByVal sTable As String) As Integer
        Dim sSQL As String = ""
        Dim sColumnName As String = "id"

        'HINT: Could probably do all this with a single query, but trying to manage the risk of some number of records not having these values or something

        sSQL = "SELECT id from " & sTable & " WHERE id >= (abs(random()) % (SELECT max(id) FROM " & sTable & ") + 1) LIMIT 1"
        Dim dRows As DataRowCollection = GetDataRowsBySQL(sSQL, m_readerDBConnection, Nothing)
        If dRows Is Nothing OrElse dRows.Count <> 1 Then
            Return -1 ' shouldn't happen if we have records, could happen if this table is blank
        Else
            Return NullToInteger(dRows.Item(0).Item(sColumnName))
        End If
    End Function

    ''' <summary>
    ''' Builds one batch of NumActivities records as lines of &amp;key=value pairs ending in CRLF,
    ''' signs the whole text with AddCredential and posts it to the server root. Enroll mode sends
    ''' create_user records for generated test users; otherwise the batch is ACCESS records for
    ''' random badges at random doors. ActivitiesSent is raised only when the post succeeds, and an
    ''' early exit sends nothing.
    ''' </summary>
    Private Sub SendAnActivity(ByVal objArgs As Object)

        Dim args As ActivitySendArguments = Nothing
        ' Anything other than ActivitySendArguments leaves args Nothing, and the first use below
        ' throws; RunSendActivity catches that.
        If TypeOf objArgs Is ActivitySendArguments Then
            args = CType(objArgs, ActivitySendArguments)
        End If

        'Just do this thing...
        RaiseEvent ActivitiesSendStarting(Me)


        Dim stb As New StringBuilder

        Dim iLastEmployeeNumber As Integer = 0


        If args.bSendEnroll Then
            ' last_user_number in the versions table carries the numbering across batches. A
            ' missing or non-numeric value starts from 0, so the first user is numbered 1.
            Dim sLastEmployeeno As String = GetTableVersion("last_user_number")
            If Not String.IsNullOrWhiteSpace(sLastEmployeeno) Then
                Integer.TryParse(sLastEmployeeno, iLastEmployeeNumber)
            End If

            Dim door_id As Integer = -1
            For i As Integer = 0 To args.NumActivities - 1
                iLastEmployeeNumber += 1
                door_id = GetRandomRecordID("doors")
                Dim group_id As Integer = GetRandomRecordID("groups")
                stb.Append("&request=create_user")

                stb.Append("&user_id=" & -1)
                stb.Append("&id=" & -1)
                stb.Append("&door_id=" & door_id)
                stb.Append("&reader_id=" & m_iReaderID)
                stb.Append("&timestamp=" & Format(Now(), "yyyy-MM-dd HH:mm:ss"))
                ' The resource image is encoded for every record, but its Base64 text is attached
                ' only when bEnrollImages is True.
                Dim img As Image = My.Resources.GHOST
                Dim ba() As Byte = ImageToByteArray(img)
                Dim sBAS64Img As String = ""
                If args.bEnrollImages Then
                    sBAS64Img = Convert.ToBase64String(ba)
                End If
                stb.Append("&message_content=")
                stb.Append(sBAS64Img)
                stb.Append("&first_name=Test")
                stb.Append("&last_name=Test")
                ' This text is appended right after "Test", so for reader 7 and user number 42 the
                ' last name becomes "Test 7-42".
                stb.Append(" " & m_iReaderID & "-" & iLastEmployeeNumber)
                stb.Append("&middle_name=" & GetRandomString(12, False))

                stb.Append("&group_id=1")
                stb.Append("&role_id=2")
                stb.Append("&enter_exit=6")

                ' A badge number from 100 to 999999.
                stb.Append("&badge_no=" & GetCryptoRandomNumber(100, 1000000))

                stb.Append(vbCrLf)
            Next
        Else

            For i As Integer = 0 To args.NumActivities - 1
                Dim in_out As Integer = 0
                Dim badge_id As Integer = -1
                Dim user_id As Integer = -1
                Dim door_id As Integer = -1
                Dim zone_start As Integer = -1
                Dim zone_end As Integer = -1
                Dim sBadgeNo As String = ""
                Dim bAllowAccess As Boolean = False
                Dim sMessage As String = "ALLOW"

                ' Picks one badge that has a user and a non-empty badge number other than -1,
                ' starting from a random id threshold as GetRandomRecordID does. When the
                ' threshold lands past the last qualifying badge, no row comes back and the whole
                ' batch is abandoned.
                Dim sSQL As String = "select users.id as user_id, users.first_name, users.last_name, badges.id as badge_id, badges.badge_no as badge_no " & _
                         " from badges " & _
                         " inner join users on users.id=badges.user_id" &
                         " where badges.badge_no IS NOT NULL and badges.badge_no <> '' and badges.badge_no <> '-1'" &
                         " AND badges.id >= (abs(random()) % (SELECT max(id) FROM badges) + 1) LIMIT 1"

                Dim dRows As DataRowCollection = GetDataRowsBySQL(sSQL, m_readerDBConnection, Nothing)
                If dRows Is Nothing OrElse dRows.Count <> 1 Then
                    ' Exit Sub also drops the records already built in this batch, and nothing is
                    ' posted.
                    Exit Sub ' shouldn't happen if we have records, could happen if this table is blank
                Else
                    user_id = NullToInteger(dRows.Item(0).Item("user_id"))
                    badge_id = NullToInteger(dRows.Item(0).Item("badge_id"))
                    sBadgeNo = NullToString(dRows.Item(0).Item("badge_no"), "")
                End If
                ' Picks a random door whose zone_2_id exists in zones, using the same threshold
                ' scheme; no row ends the batch just as a missing badge does.
                sSQL = "select doors.id as door_id, doors.zone_1_id, doors.zone_2_id " & _
                      " from doors" & _
                      " inner join zones on zones.id=doors.zone_2_id" &
                      " inner join zones zout on zout.id=doors.zone_2_id and doors.id >= (abs(random()) % (SELECT max(id) FROM doors) + 1) LIMIT 1"
                dRows = GetDataRowsBySQL(sSQL, m_readerDBConnection, Nothing)
                If dRows Is Nothing OrElse dRows.Count <> 1 Then
                    Exit Sub
                Else
                    door_id = NullToInteger(dRows.Item(0).Item("door_id"))
                    zone_start = NullToInteger(dRows.Item(0).Item("zone_1_id"))
                    zone_end = NullToInteger(dRows.Item(0).Item("zone_2_id"))
                End If
                ' Random.Next(1, 100) gives 1–99, so entry (in_out 1) is chosen for 51–99, which
                ' is 49 of the 99 values.
                If GetRandom(1, 100) > 50 Then
                    in_out = 1
                Else
                    in_out = 0
                End If

                ' With GetRandom(1, 100) <= 80, 80 of the 99 possible values allow access.
                If args.bSendDeniedToo Then
                    'Determine if accespt - allow 80% through
                    bAllowAccess = GetRandom(1, 100) <= 80
                Else
                    bAllowAccess = True
                End If

                If bAllowAccess Then
                    sMessage = ("ALLOW")
                Else
                    sMessage = ("DENY")
                End If
                stb.Append("&request=ACCESS")


                stb.Append("&user_id=" & user_id)
                stb.Append("&door_id=" & door_id)
                stb.Append("&reader_id=" & m_iReaderID)
                stb.Append("&timestamp=" & Format(Now(), "yyyy-MM-dd HH:mm:ss"))
                stb.Append("&enter_exit=" & in_out)
                ' An entry reports the door's zone_1 and zone_2 as they are stored; an exit swaps
                ' the two.
                If in_out = 1 Then
                    stb.Append("&zone_2_id=" & zone_end)
                    stb.Append("&zone_1_id=" & zone_start)
                Else
                    stb.Append("&zone_2_id=" & zone_start)
                    stb.Append("&zone_1_id=" & zone_end)
                End If
                stb.Append("&badge_no=" & sBadgeNo)
                stb.Append("&badge_id=" & badge_id)
                stb.Append("&message_content=" & sMessage)


                stb.Append(vbCrLf)

            Next
        End If
        Dim sErr As String = ""
        ' postData holds every record of the batch, one per CRLF-terminated line.
        Dim postData As String = stb.ToString


        AddCredential("", postData)
        Dim sUri As String = BuildBaseURL()
        Dim baPostData = System.Text.Encoding.ASCII.GetBytes(postData)
        ' The post uses the 15-second default timeout; the reply text goes into sErr and is not
        ' examined.
        If OriginalHttpPost(sUri, baPostData, sErr, -1) Then
            ' The counter is saved only after a successful post, so a failed batch reuses the same
            ' numbers next time. The Integer passed to the String parameter is stored as its
            ' decimal text.
            If args.bSendEnroll Then SetTableVersion("last_user_number", iLastEmployeeNumber, m_readerDBConnection, Nothing)
            RaiseEvent ActivitiesSent(Me, args.NumActivities)
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Posts bBytes as form data with keep-alive and redirects off, and a default 15-second timeout
    ''' for both the request and each read. The reply is read in 4096-byte chunks into sOut as
    ''' ASCII. Returns True when no exception occurs and False otherwise; on failure sOut is left as
    ''' it was. The Finally block aborts the request and closes the response in every case.
    ''' </summary>
    Public Function OriginalHttpPost(ByVal sURL As String, ByRef bBytes() As Byte, ByRef sOut As String, Optional iTimeout As Integer = -1) As Boolean
        Dim bRetVal As Boolean = False

        Dim request As HttpWebRequest = Nothing
        Dim sResponse As System.Net.WebResponse = Nothing
        Dim urlStream As Stream
        Dim buffer As Byte() = New Byte(0 To 4096) {}
        Dim bytesRead As Integer
        Dim ms As New MemoryStream


        Try

            request = HttpWebRequest.Create(sURL)
            If iTimeout < 0 Then
                iTimeout = 15000
            End If
            request.Timeout = iTimeout

            ' KeepAlive False closes the connection after each post.
            request.KeepAlive = False

            request.ReadWriteTimeout = iTimeout
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = bBytes.Length
            request.AllowAutoRedirect = False

            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(bBytes, 0, bBytes.Length)
            requestStream.Close()

            sResponse = request.GetResponse()
            ' When HaveResponse is False, sOut keeps its previous value and the method still
            ' returns True.
            If request.HaveResponse Then

                urlStream = sResponse.GetResponseStream()
                Do
                    bytesRead = urlStream.Read(buffer, 0, 4096)
                    If bytesRead > 0 Then
                        ms.Write(buffer, 0, bytesRead)
                    End If
                Loop While bytesRead > 0
                ' ASCII decoding turns every byte above 127 into "?".
                sOut = System.Text.Encoding.ASCII.GetString(ms.ToArray, 0, ms.Length)
                urlStream.Close()
                sResponse.Close()
            End If

            bRetVal = True

        Catch ex As Exception
            bRetVal = False
        Finally
            If request IsNot Nothing Then
                request.Abort()
            End If
            request = Nothing
            If sResponse IsNot Nothing Then
                sResponse.Close()
            End If
            sResponse = Nothing
        End Try

        Return bRetVal
    End Function
    Private Function AcceptAllCertifications(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Generate a random number between two numbers
    ''' </summary>
    ''' <param name="Min"></param>
    ''' <param name="Max"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRandom(ByVal Min As Integer, ByVal Max As Integer) As Integer
        ' One Random per instance, created on the first call and reused. Max is exclusive, so
        ' GetRandom(1, 100) returns 1–99.
        Static Generator As System.Random = New System.Random()
        Return Generator.Next(Min, Max)
    End Function

    Public Sub UpdateUsersLastZone(ByVal iUserID As Integer, ByVal iZoneEnteringID As Integer, conn As Common.DbConnection, trans As Common.DbTransaction)
    End Sub
#Region "           SYNC"
    ''' <summary>
    ''' One full sync. It downloads the archive and unwraps it, applies zones first, and records
    ''' users_offset and every version named in headers.txt. Each other CSV is then applied as a
    ''' table, photo sizes are noted from nested zips, and the reader id is looked up if unknown.
    ''' Finally it raises SynchronizationDone and sets m_bMoreUserDataAvailable. It must run under
    ''' m_readerDBLockObject, as RunSyncProc does.
    ''' </summary>
    Private Function RunSynchronization(ByRef sErr As String) As Boolean

        Dim sRetVal As String = ""

        ' Cleared first, so a failed sync never triggers an immediate follow-up.
        m_bMoreUserDataAvailable = False

        'Download the latest CSV files.
        'First, get the list of all latest versions from the handheld's database
        Dim bRet As Boolean

        Dim baData() As Byte = Nothing
        Dim sZip As String = ""
        bRet = SynchronizeLists(baData, sZip, sErr)
        If Not bRet Then
            sErr = "Error Downloading Sync File " & sErr

            RaiseEvent SynchronizationDone(Me, False, sErr)


            Return False
        End If
        If m_bDebugDatabases Then
            ' With reader id 7 the file is all_lists_7.zip inside m_sDataPath.
            File.WriteAllBytes(m_sDataPath & "all_lists_" & m_iReaderID & ".zip", baData)
        End If
        ' Reached when the server sent nothing, when the credential check in DownloadFileBinary
        ' ended the read, or when a TrustFailure made the download return early. Unlike the other
        ' failures, this path raises no SynchronizationDone.
        If (baData Is Nothing) OrElse baData.Length = 0 Then
            sErr = "Empty ZIP From Server"
            Return False
        End If

        Try
            Dim stream As New MemoryStream(baData)

            Dim zF As Ionic.Zip.ZipFile
            zF = New Ionic.Zip.ZipFile
            zF.UseZip64WhenSaving = Zip64Option.AsNecessary
            zF.BufferSize = Integer.MaxValue
            zF.FullScan = False
            zF.CodecBufferSize = 32
            zF = ZipFile.Read(stream)
            ' The reader credential is the password for reading entries; a wrong password surfaces
            ' as a ZipException, which the Catch at the end handles.
            zF.Password = m_sReaderCredential
            ' An archive that holds exactly one entry ending in .zip is a wrapper: its inner zip
            ' replaces baData and is opened below. Any other archive is processed as it is.
            If zF IsNot Nothing AndAlso zF.Entries IsNot Nothing AndAlso zF.Entries.Count = 1 AndAlso zF.Entries(0).FileName.EndsWith(".zip") Then
                'Unpack the true zip content
                Dim baData2() As Byte = Nothing
                Dim zeoneentry As ZipEntry = zF.Entries(0)
                Using zms As New MemoryStream
                    ' Extract uses zF.Password, the credential, for the wrapper's entry; the
                    ' wrapper is disposed once its content has been copied out.
                    zeoneentry.Extract(zms)
                    baData2 = zms.ToArray
                    zF.Dispose()
                    zF = Nothing
                End Using
                If baData2 IsNot Nothing Then
                    baData = baData2
                End If
            End If

            Using mem As New MemoryStream(baData)

                Dim iNumTables As Integer = 0

                Try
                    'Connect to the zip file.  The file entries are references to the file on disk as required.
                    zF = New Ionic.Zip.ZipFile
                    zF.UseZip64WhenSaving = Zip64Option.AsNecessary
                    zF.BufferSize = Integer.MaxValue
                    zF.FullScan = False
                    zF.CodecBufferSize = 32
                    ' The unwrapped archive's entries are read with the same credential as
                    ' password.
                    zF = ZipFile.Read(mem)
                    zF.Password = m_sReaderCredential
                Catch ex As Exception
                    sErr = "Error, Can't Read Sync File. " & ex.Message
                    RaiseEvent SynchronizationDone(Me, False, sErr)
                    Sleep(500)  ' I wish I knew not to do this. It works. Dont ask.

                    Return False
                End Try
                iNumTables += 1

                Dim sHeaders As String = ""

                Dim sZones As String = ""

                ' This first pass over the entries only picks out headers.txt and zones.csv,
                ' matching names without regard to case, so their order inside the archive does
                ' not matter.
                For Each e In zF.Entries
                    ' See if this is the "headers" file
                    ExtractEntryToStringInMemory("headers.txt", e, sHeaders)
                    ' Get the zone serialized data, if present
                    ExtractEntryToStringInMemory("zones.csv", e, sZones)

                Next

                'Process the zones if we got 'em, before anyting else
                If Not String.IsNullOrEmpty(sZones) Then
                    ' The headers are passed in so the zones version can be stored once its rows
                    ' have been applied.
                    ExtractAndUpdateList(sZones, sHeaders, "zones", m_readerDBConnection)
                End If

                ' users_offset from the headers is stored even if no users file follows;
                ' SynchronizeLists sends it back on the next request.
                Dim sVersion = ParseURL(sHeaders, "users_offset")
                If Not String.IsNullOrEmpty(sVersion) Then
                    SetTableVersion("users_offset", sVersion, m_readerDBConnection, Nothing)
                End If


                ' The headers form a query string. Spaces and "+" are escaped first so
                ' ParseQueryString keeps them literally instead of turning "+" into a space, and
                ' CRLFs are removed so they do not end up inside values. For
                ' "&users=12&users_count=40" it yields users with 12, plus users_count, which the
                ' loop skips.
                Dim HeaderValues As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(sHeaders.Replace(" ", "%20").Replace("+", "%2b").Replace(vbCrLf, ""))
                For Each key As String In HeaderValues.Keys
                    If key Is Nothing OrElse key.EndsWith("_count") OrElse key.StartsWith("server_version") OrElse key.StartsWith("server_type") OrElse key.StartsWith("license_number") Then
                        'not a table version we want.
                        Continue For
                    End If

                    Dim sTName As String = key.ToLower
                    Dim sValue As String = HeaderValues(key)
                    ' Every remaining key becomes a versions row under its lower-cased name,
                    ' whether or not a CSV for it follows. ExtractAndUpdateList writes the same
                    ' value again after a successful apply.
                    Select Case sTName

                        Case "headers", "zones"
                        Case Else
                            SetTableVersion(sTName, sValue.Trim, m_readerDBConnection, Nothing)
                    End Select


                Next

                Dim trans As DbTransaction = Nothing

                ' Second pass: every .csv entry except zones updates the table named by its file
                ' name without ".csv", and every .zip entry is scanned for photo sizes.
                For Each e In zF.Entries


                    If e.FileName.ToLower.EndsWith(".csv") Then
                        ' Replace removes ".csv" wherever it occurs in the name, so "users.csv"
                        ' maps to the table users.
                        Dim sFileName As String = e.FileName.Replace(".csv", "")
                        If sFileName = "zones" Then
                            Continue For
                        End If

                        Dim sData As String = ""
                        Dim baDataInner() As Byte = Nothing
                        'Should stash the files in a hash or something so we can verify a nd download them later.
                        Using mInnerStream As New MemoryStream
                            e.Extract(mInnerStream)
                            baDataInner = mInnerStream.ToArray
                        End Using

                        ' UBound + 1 is the byte count, so an empty entry decodes to "", and
                        ' ExtractAndUpdateList skips it.
                        sData = System.Text.Encoding.UTF8.GetString(baDataInner, 0, UBound(baDataInner) + 1)
                        'Don't download the photos yet
                        ExtractAndUpdateList(sData, sHeaders, sFileName, m_readerDBConnection)

                    ElseIf e.FileName.ToLower.EndsWith(".zip") Then
                        Dim ba() As Byte
                        Using mInnerStream As New MemoryStream
                            e.Extract(mInnerStream)
                            ba = mInnerStream.ToArray
                        End Using


                        ' zF is reused for the nested zip, but the For Each keeps walking the
                        ' entries collection it started with, because For Each evaluates its
                        ' collection only once.
                        Using mInMemoryFile As New MemoryStream(ba)
                            Try
                                'Connect to the zip file.  The file entries are references to the file on disk as required.
                                zF = New Ionic.Zip.ZipFile
                                zF.UseZip64WhenSaving = Zip64Option.AsNecessary
                                zF.BufferSize = Integer.MaxValue
                                zF.FullScan = False
                                zF.CodecBufferSize = 32
                                ' No password is set on the nested zip; only entry names and sizes
                                ' are read, and nothing is extracted.
                                zF = ZipFile.Read(mInMemoryFile)

                                For Each pfile In zF.Entries
                                    If pfile.FileName.ToLower.EndsWith(".jpg") Then
                                        ' For an outer entry photos.zip holding 12.jpg, the key is
                                        ' "photos.zip12.jpg".
                                        m_photoHash(e.FileName & pfile.FileName) = pfile.UncompressedSize
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                        End Using
                    End If
                Next
                ' While the id is still unknown, it is taken from the readers row whose guid
                ' matches. A missing row gives Nothing, which CInt turns into 0, so the id becomes
                ' 0 and ReaderIDSet fires with 0.
                If m_iReaderID = -1 Then
                    Dim iiReaderID As Integer = CInt(ExecuteScalarQuery("SELECT id from readers where guid='" & Replace(m_sGUID, "'", "''") & "'", sErr, m_readerDBConnection, trans))
                    If m_iReaderID <> iiReaderID Then
                        m_iReaderID = iiReaderID
                        RaiseEvent ReaderIDSet(Me, m_iReaderID)
                    End If
                End If

                If trans IsNot Nothing Then
                    trans.Commit()
                    trans = Nothing
                End If
                RaiseEvent TableUpdated(Me, "pictures", Nothing, Nothing, Nothing)


                RaiseEvent SynchronizationDone(Me, True, sRetVal)

                ' more_user_data may carry the line ending of headers.txt; the trims strip CR, LF
                ' and CR again so TryParse sees only the digits. A value above 0, such as "1",
                ' sets the flag that makes RunSyncProc queue another sync.
                Dim sMU As String = ParseURL(sHeaders, "more_user_data")

                sMU = sMU.TrimEnd(vbCr)
                sMU = sMU.TrimEnd(vbLf)
                sMU = sMU.TrimEnd(vbCr)

                If Not String.IsNullOrEmpty(sMU) Then
                    Dim idx As Integer = -1
                    If Integer.TryParse(sMU, idx) Then
                        If idx > 0 Then
                            m_bMoreUserDataAvailable = True
                        End If
                    End If

                End If


            End Using
        Catch ex As ZipException
            ' Only ZipException is handled here. Other exceptions propagate to RunSyncProc, which
            ' swallows them without raising SynchronizationDone.
            sErr = "Error unpacking sync file"
            RaiseEvent SynchronizationDone(Me, False, sErr)

            Return (False)
        End Try

        Return True


    End Function

    ''' <summary>
    ''' Applies one table's CSV text inside a transaction, which UpdateDatabaseFromCSVFile commits
    ''' and renews every 500 rows. On success it raises TableUpdated when any ids changed and stores
    ''' the table's version taken from the headers. On failure this method writes no version. Empty
    ''' text does nothing.
    ''' </summary>
    Private Sub ExtractAndUpdateList(ByVal sZipData As String, sHeaders As String, sTableName As String, conn As Common.DbConnection)

        ' The version is read from the headers before the rows are applied and is stored only
        ' after they succeed.
        Dim sVersion As String = ParseURL(sHeaders, sTableName)
        Dim trans As Common.DbTransaction = Nothing
        If Not String.IsNullOrEmpty(sZipData) Then

            Dim lstInserted As New List(Of Integer)
            Dim lstUpdated As New List(Of Integer)

            Dim lstDeleted As New List(Of Integer)

            sZipData = sZipData.Trim
            ' trans is passed ByRef, and the callee commits and clears it. On success it is
            ' therefore Nothing when SetTableVersion runs, so the version is written outside a
            ' transaction. The Commit below only acts on the early return for an error header.
            trans = conn.BeginTransaction

            ' bEmptyDB False makes every row look up its id first; iCount is passed as a literal
            ' and its result is discarded.
            Dim bRet As Boolean = UpdateDatabaseFromCSVFile(sZipData, sTableName, False, "", 1, conn, trans, "", lstInserted, lstUpdated, lstDeleted)

            If bRet Then
                ' TableUpdated fires only when at least one id was inserted, updated or deleted.
                If lstInserted.Count > 0 Or lstUpdated.Count > 0 Or lstDeleted.Count > 0 Then
                    RaiseEvent TableUpdated(Me, sTableName, lstInserted, lstUpdated, lstDeleted)
                End If
                SetTableVersion(sTableName, sVersion.Trim, conn, trans)
            End If
        End If


        If trans IsNot Nothing Then
            trans.Commit()
            trans = Nothing
        End If

    End Sub

#End Region
#Region "           Queries To The Database"

    ''' <summary>
    ''' Counts users_last_zone rows that are in hazard zones not marked outside and whose zone id is
    ''' not -1. A failed query makes ExecuteScalarQuery return Nothing, which CInt turns into 0, so
    ''' -1 comes back only when the conversion itself throws.
    ''' </summary>
    Public Function GetZoneOccupancyCount() As Integer
        Dim sErr As String = ""
        Dim iRet As Integer = -1
        Try
            Const sSQL As String = "SELECT COUNT(ulz.user_id) FROM users_last_zone ulz INNER JOIN zones on zones.id = ulz.zone_id WHERE zones.id <> -1 AND zones.is_hazard_area <> 0 and zones.zone_outside = 0"

            iRet = CInt(ExecuteScalarQuery(sSQL, sErr, m_readerDBConnection))
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return iRet
    End Function
    ''' <summary>
    ''' Counts the rows with a non-NULL id; sTableName goes into the SQL as it is. As with
    ''' GetZoneOccupancyCount, a failed query yields 0 rather than -1.
    ''' </summary>
    Public Function GetTableCount(ByVal sTableName As String) As Integer
        Dim sErr As String = ""
        Dim iRet As Integer = -1
        Try
            Dim sSQL As String = "SELECT COUNT(id) FROM " & sTableName

            iRet = CInt(ExecuteScalarQuery(sSQL, sErr, m_readerDBConnection))
        Catch ex As Exception
        End Try
        Return iRet
    End Function


    ''' <summary>
    ''' The names of the tables in the reader's database.
    ''' </summary>
    Public Function GetTableNames() As List(Of String)
        Dim lstRet As New List(Of String)
        Dim dt As DataTable = GetTableData("sqlite_master")
        If dt Is Nothing Then Return lstRet
        For Each row As DataRow In dt.Rows
            Dim sName As String = row("name").ToString()
            ' Only objects of type table are kept, and SQLite's own sqlite_ tables are excluded.
            ' Sorting ignores case, so GetDatabaseChecksum visits tables in a fixed order.
            If row("type").ToString() = "table" AndAlso Not sName.StartsWith("sqlite_") Then lstRet.Add(sName)
        Next
        lstRet.Sort(StringComparer.OrdinalIgnoreCase)
        Return lstRet
    End Function

    ''' <summary>
    ''' The id values of a table; an empty set when the table or its id column is missing.
    ''' </summary>
    Public Function GetTableIDSet(ByVal sTableName As String) As HashSet(Of Long)
        Dim hsRet As New HashSet(Of Long)
        Dim dt As DataTable = GetTableData(sTableName)
        ' Rows with a NULL id are skipped; values are widened to Long so that 64-bit rowids fit.
        If dt Is Nothing OrElse Not dt.Columns.Contains("id") Then Return hsRet
        For Each row As DataRow In dt.Rows
            If row("id") IsNot DBNull.Value Then hsRet.Add(CLng(row("id")))
        Next
        Return hsRet
    End Function

    ''' <summary>
    ''' The rows of a table; Nothing when the table is missing.
    ''' </summary>
    Public Function GetTableData(ByVal sTableName As String) As DataTable
        Try
            Dim dt As New DataTable
            ' The name is bracket-quoted with "]" doubled, so a name containing spaces or "]" is
            ' still read as one identifier. A missing table throws, and the method returns
            ' Nothing.
            Using da As New SQLite.SQLiteDataAdapter("SELECT * FROM [" & sTableName.Replace("]", "]]") & "]", m_readerDBConnection)
                da.Fill(dt)
            End Using
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' MD5 hex of a table's rows in a stable order; "EMPTY" for a table with no rows, "" when it is missing.
    ''' </summary>
    Public Function GetTableChecksum(ByVal sTableName As String) As String
        Dim dt As DataTable = GetTableData(sTableName)
        If dt Is Nothing Then Return ""
        If dt.Rows.Count = 0 Then Return "EMPTY"
        Dim lstRows As New List(Of String)
        For Each row As DataRow In dt.Rows
            ' Each row becomes its values joined by "|", with NULL written as \N so it differs
            ' from empty text. Values use ToString, so numbers and dates follow the current
            ' culture's formatting.
            lstRows.Add(String.Join("|", row.ItemArray.Select(Function(v) If(v Is DBNull.Value, "\N", v.ToString()))))
        Next
        ' Sorting makes the checksum independent of row order, so two tables holding the same rows
        ' in different orders hash the same.
        lstRows.Sort(StringComparer.Ordinal)
        Return GetMD5Hex(String.Join(vbLf, lstRows))
    End Function

    ''' <summary>
    ''' One checksum over all of the reader's tables.
    ''' </summary>
    Public Function GetDatabaseChecksum() As String
        ' Each table contributes "name=checksum|" in the order of GetTableNames. An added or
        ' renamed table therefore changes the result even when it has no rows, since it still adds
        ' "name=EMPTY|".
        Dim sb As New StringBuilder()
        For Each sTable As String In GetTableNames()
            sb.Append(sTable & "=" & GetTableChecksum(sTable) & "|")
        Next
        Return GetMD5Hex(sb.ToString())
    End Function

    ''' <summary>
    ''' Hex of the hash bytes in lower case without dashes: the bytes AB 01 become "ab01".
    ''' </summary>
    Private Function GetMD5Hex(ByVal sText As String) As String
        Dim baHash As Byte() = cMD5Crypt.RunMd5HashAsByteArray(Encoding.UTF8.GetBytes(sText))
        Return BitConverter.ToString(baHash).Replace("-", "").ToLower()
    End Function

#End Region

#Region "           Zip Helpers"
    ''' <summary>
    ''' Does nothing unless the entry's name equals sFileName without regard to case. It can
    ''' therefore be called for every entry with the same ByRef string, and only the matching entry
    ''' fills it. The content is decoded as UTF-8.
    ''' </summary>
    Private Sub ExtractEntryToStringInMemory(ByVal sFileName As String, e As ZipEntry, ByRef sRet As String)
        If e.FileName.ToLower.Equals(sFileName.ToLower) Then
            Dim iFileSize As Integer = e.UncompressedSize
            Dim baData() As Byte
            Using mInnerStream As New MemoryStream
                e.Extract(mInnerStream)
                baData = mInnerStream.ToArray
            End Using
            sRet = System.Text.Encoding.UTF8.GetString(baData, 0, UBound(baData) + 1)
        End If
    End Sub

#End Region

#Region "           HTTP"

    Public Function BuildBaseURL() As String
        If m_bUseSSL Then
            Return "https://" & m_sServerIP & ":" & m_iSSLPort
        End If
        Return "http://" & m_sServerIP & ":" & m_iPort
    End Function
    Private Function allwaysgood() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Posts sArgs as form data to the base URL plus downloadUrl and returns the whole body in
    ''' baOutData, with a default timeout of 10 seconds. Every call sets process-wide
    ''' ServicePointManager options, which apply to all other web requests in the process. A
    ''' WebException with TrustFailure returns quietly and leaves baOutData as the caller passed it,
    ''' Nothing in the sync path; every other exception is rethrown.
    ''' </summary>
    Public Sub DownloadFileBinary(ByRef baOutData As Byte(), ByVal downloadUrl As String, ByVal sArgs As String, ByRef sFileName As String, Optional ByVal iTimeoutMS As Integer = -1)
        Dim Request As HttpWebRequest = Nothing
        Dim Response As System.Net.WebResponse = Nothing

        Net.ServicePointManager.MaxServicePointIdleTime = 15000
        Net.ServicePointManager.DefaultConnectionLimit = 100
        ' Expect100Continue False sends the body without first waiting for a 100 Continue reply.
        Net.ServicePointManager.Expect100Continue = False

        Dim responseStream As Stream = Nothing
        Dim totalDownloadedByte As Integer

        Try
            Request = DirectCast(WebRequest.Create(BuildBaseURL() & downloadUrl), HttpWebRequest)

            Dim iBufferSize As Integer

            iBufferSize = 262141 'four times the android default
            Dim buffer As Byte() = New Byte(0 To iBufferSize - 1) {}

            Dim postData As Byte() = New Byte(-1) {}
            If (Not String.IsNullOrEmpty(sArgs)) Then
                postData = System.Text.Encoding.ASCII.GetBytes(sArgs)
            End If
            If iTimeoutMS < 0 Then
                iTimeoutMS = 10000
            End If
            Request.Timeout = iTimeoutMS
            Request.KeepAlive = False
            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            ' An empty sArgs posts a zero-length body.
            Request.ContentLength = postData.Length

            Dim requestStream As Stream = Request.GetRequestStream()
            requestStream.Write(postData, 0, postData.Length)
            requestStream.Close()

            Response = Request.GetResponse()
            ' The Content-Disposition header is returned as it is, or Nothing when the reply has
            ' none.
            sFileName = CType(Response, HttpWebResponse).Headers("Content-Disposition")

            responseStream = Response.GetResponseStream()

            Using memStream As New MemoryStream


                Dim bytesRead As Integer = 0
                Dim bytesReadCount As Integer = responseStream.Read(buffer, bytesRead, buffer.Length)
                totalDownloadedByte = bytesReadCount
                Dim iCount As Integer = 0

                Do While (bytesReadCount > 0)
                    ' The credential check runs only while fewer than 100 bytes have arrived in
                    ' total, so it catches only a short reply that fits in the first read. Finding
                    ' "invalid credential" clears the credential, restarts setup and ends the read
                    ' before anything is written, which yields an empty result.
                    If totalDownloadedByte < 100 Then
                        If InStr(System.Text.Encoding.ASCII.GetString(buffer, 0, bytesReadCount), "invalid credential") > 0 Then
                            HandleInvalidCredential()
                            Exit Do
                        End If
                    End If


                    memStream.Write(buffer, 0, bytesReadCount)
                    iCount += 1
                    ' Reading stops once the server's Content-Length is reached, or at the end of
                    ' the stream when no length was sent (ContentLength -1).
                    If Response.ContentLength < 0 OrElse totalDownloadedByte < Response.ContentLength Then
                        bytesReadCount = responseStream.Read(buffer, 0, buffer.Length)
                        totalDownloadedByte += bytesReadCount
                    Else
                        bytesReadCount = 0
                    End If
                    bytesRead += bytesReadCount

                Loop
                ' Whatever was read, possibly nothing, becomes the output, even when the loop
                ' ended early.
                baOutData = memStream.ToArray()
            End Using
            responseStream.Close()
            Response.Close()
        Catch e As WebException
            'This catches failed authentication
            If e.Status = WebExceptionStatus.TrustFailure Then
                Return
            End If
            Throw e
        Catch ex As Exception

            Throw ex
        Finally
            If Response IsNot Nothing Then Response.Close()
            If responseStream IsNot Nothing Then responseStream.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the value of "&amp;section=" up to the next "&amp;" or the end of the text, and ""
    ''' when the section is absent. Matching ignores case. The key must be preceded by "&amp;", so a
    ''' key at the very start of the text without one is not found. For "&amp;a=1&amp;b=22" and
    ''' section "b", InStr gives 5, the value starts at 5 + 1 + 2 = 8, no "&amp;" follows, so it
    ''' ends at 10 and Mid returns "22".
    ''' </summary>
    Public Function ParseURL(ByVal sURL As String, ByVal sSection As String) As String
        Dim sRet As String = ""
        Dim iPos As Integer = 0
        Dim iNextPos As Integer = 0
        iPos = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If iPos > 0 Then
            iPos = iPos + Len(sSection) + 2
            iNextPos = InStr(iPos, sURL, "&", CompareMethod.Text)
            ' No later "&" means the value runs to the end of the text.
            If iNextPos <= 0 Then iNextPos = Len(sURL) + 1
            sRet = Mid(sURL, iPos, iNextPos - iPos)
        End If
        Return sRet
    End Function


    ''' <summary>
    ''' A GET with a default 10-second timeout that returns the body as ASCII. On any failure it
    ''' returns text starting "HttpGet Error", followed by the URL and the message, so callers check
    ''' that prefix instead of catching an exception.
    ''' </summary>
    Public Function OriginalHttpGet(ByVal sURL As String, Optional iTimeout As Integer = -1) As String

        Dim request As System.Net.WebRequest = Nothing
        Dim sResponse As System.Net.WebResponse = Nothing
        Dim urlStream As Stream
        Dim buffer As Byte() = New Byte(0 To 4096) {}
        Dim bytesRead As Integer
        Dim ms As New MemoryStream


        Try


            request = System.Net.WebRequest.Create(sURL)

            If iTimeout < 0 Then
                iTimeout = 10000
            End If
            request.Timeout = iTimeout
            request.Method = "GET"

            sResponse = request.GetResponse()


            urlStream = sResponse.GetResponseStream()
            Using urlStream
                Do
                    bytesRead = urlStream.Read(buffer, 0, 4096)
                    If bytesRead > 0 Then
                        ms.Write(buffer, 0, bytesRead)
                    End If
                Loop While bytesRead > 0
                Return System.Text.Encoding.ASCII.GetString(ms.ToArray, 0, ms.Length)
            End Using

        Catch ex As Exception

            Return "HttpGet Error" & vbCrLf & sURL & vbCrLf & ex.Message
        Finally
            If request IsNot Nothing Then
                request.Abort()
            End If
            request = Nothing
            If sResponse IsNot Nothing Then
                sResponse.Close()
            End If
            sResponse = Nothing
        End Try

    End Function

#End Region
#Region "           Tracking Counts"

    ''' <summary>
    ''' Applies CSV text to the table sList row by row. The first line is the header, mapping each
    ''' column name to its index. Each later line with exactly that many comma-separated fields is a
    ''' delete (non-empty deleted_at), an update (id already present) or an insert, and the changed
    ''' ids go into the three lists. Commands are prepared once per call and disposed at the end.
    ''' Rows already applied stay committed even when the result is False.
    ''' </summary>
    Private Function UpdateDatabaseFromCSVFile(ByVal sFileData As String, ByVal sList As String, ByVal bEmptyDB As Boolean, ByVal sAdditionalLabel As String, ByRef iCount As Integer,
                                      ByRef conn As Common.DbConnection, ByRef trans As Common.DbTransaction, ByVal sDownloadedCount As String,
                                          ByRef lstInserted As List(Of Integer), ByRef lstUpdated As List(Of Integer), ByRef lstRemoved As List(Of Integer)) As Boolean

        ' ByRef lists that arrive as Nothing are replaced, so the caller always gets usable lists
        ' back.
        If lstInserted Is Nothing Then lstInserted = New List(Of Integer)
        If lstUpdated Is Nothing Then lstUpdated = New List(Of Integer)
        If lstRemoved Is Nothing Then lstRemoved = New List(Of Integer)


        Dim bSuccess As Boolean = True

        Dim iRowNumber As Integer = 0

        Dim sLine As String
        Dim sItems() As String
        Dim iDeletedAtColumn As Integer = -1

        Dim iIDColumnNUmber As Integer = -1
        Dim bIsDeleteAction As Boolean

        Dim selectGeneralCommand As Common.DbCommand = Nothing

        If selectGeneralCommand Is Nothing Then
            ' sList is concatenated into the SQL; this command tells whether the row's id already
            ' exists.
            selectGeneralCommand = New SQLite.SQLiteCommand("SELECT id from " & sList & " WHERE id=@id", conn)
            selectGeneralCommand.Parameters.Add(New SQLite.SQLiteParameter("id", DbType.Int32))
            selectGeneralCommand.Prepare()
        End If

        ' Read right after each insert to learn the rowid it created.
        Dim selectInsertedIDLookup As Common.DbCommand = New SQLite.SQLiteCommand("SELECT last_insert_rowid()", conn)
        selectInsertedIDLookup.Prepare()

        Dim selectPictureGeneralCommand As Common.DbCommand = Nothing

        If selectPictureGeneralCommand Is Nothing Then
            ' Used only for deletes from users, to find the picture file before the row is
            ' removed.
            selectPictureGeneralCommand = New SQLite.SQLiteCommand("SELECT id, picture from " & sList & " WHERE id=@id", conn)
            selectPictureGeneralCommand.Parameters.Add(New SQLite.SQLiteParameter("id", DbType.Int32))
            selectPictureGeneralCommand.Prepare()
        End If

        Dim deleteCommand As Common.DbCommand = Nothing

        If deleteCommand Is Nothing Then
            deleteCommand = New SQLite.SQLiteCommand("DELETE from " & sList & " WHERE id=@id", conn)
            deleteCommand.Parameters.Add(New SQLite.SQLiteParameter("id", DbType.Int32))
            deleteCommand.Prepare()
        End If

        Try

            Using stream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sFileData))

                Using objSR As New StreamReader(stream)

                    Dim htHeaderValues As New System.Collections.Hashtable
                    Do
                        sLine = objSR.ReadLine
                        ' Fields are split on every comma with no handling of quotes, so a value
                        ' containing a comma gives its line an extra field, and the count check
                        ' below skips that line.
                        sItems = sLine.Trim.Split(",")


                        If iRowNumber = 0 Then 'Header
                            ' A header line reading "Error loading from database" ends the file
                            ' with False before any row is touched.
                            If sLine.Trim = "Error loading from database" Then
                                Return False
                            End If
                            For i As Integer = 0 To sItems.Length - 1
                                ' Hashtable.Add throws on a repeated column name, which ends the
                                ' whole file with False through the outer Catch.
                                htHeaderValues.Add(sItems(i), i)
                            Next
                            ' Without a deleted_at column no row is ever a delete. Without an id
                            ' column iIDColumnNUmber stays -1, so the first data row throws and
                            ' the result is False.
                            If htHeaderValues.Contains("deleted_at") Then
                                iDeletedAtColumn = htHeaderValues("deleted_at")
                            End If

                            If htHeaderValues.Contains("id") Then
                                iIDColumnNUmber = htHeaderValues("id")
                            End If


                        Else
                            ' Lines whose field count differs from the header's are skipped
                            ' without error; a blank line has one field, so it is skipped whenever
                            ' the header has more than one column.
                            If htHeaderValues.Count <> sItems.Length Then
                                Continue Do
                            End If
                            ' A transaction opens at data rows 1, 501, 1001 and so on, but only
                            ' when none is open; a transaction that came in open from the caller
                            ' is reused.
                            If iRowNumber Mod TRANSACTION_SIZE = 1 Then
                                'Start a new transaction
                                If trans Is Nothing Then
                                    trans = conn.BeginTransaction
                                End If
                            End If

                            bIsDeleteAction = False
                            If iDeletedAtColumn >= 0 Then
                                ' Any non-empty deleted_at value, whatever its content, marks the
                                ' row for deletion.
                                If sItems(iDeletedAtColumn) <> "" Then
                                    bIsDeleteAction = True
                                End If
                            End If

                            If bIsDeleteAction Then
                                'If badge should be deleted, do so
                                deleteCommand.Transaction = trans
                                deleteCommand.Parameters(0).Value = sItems(iIDColumnNUmber)
                                ' The id is recorded as removed before the delete runs, even when
                                ' no such row exists locally.
                                lstRemoved.Add(CInt(sItems(iIDColumnNUmber)))
                                iCount += 1
                                ' For users, the stored picture path is read and the file deleted
                                ' from disk first, because the path is gone once the row is.
                                If sList = "users" Then
                                    '1st, before the info is gone, get the photo path
                                    selectPictureGeneralCommand.Transaction = trans
                                    selectPictureGeneralCommand.Parameters(0).Value = sItems(iIDColumnNUmber)
                                    Dim sBadgeImagePath As String = ""
                                    ' Only the first row's picture is read; a NULL picture leaves
                                    ' the path empty, and no file is deleted.
                                    Dim selectReader As DbDataReader = selectPictureGeneralCommand.ExecuteReader
                                    While selectReader.Read
                                        If selectReader.Item("picture") Is DBNull.Value Then
                                            Exit While
                                        End If
                                        sBadgeImagePath = CStr(selectReader.Item("picture"))
                                        Exit While
                                    End While
                                    selectReader.Close()
                                    If Not String.IsNullOrEmpty(sBadgeImagePath) Then
                                        If File.Exists(sBadgeImagePath) Then
                                            File.Delete(sBadgeImagePath)
                                        End If
                                    End If

                                End If

                                'Do the delete
                                deleteCommand.ExecuteNonQuery()


                            Else
                                Dim iUpdateResult As Integer = -1
                                Dim lID As Integer = -1
                                Try
                                    'Pull the record 
                                    Dim sActionStatus As String = ""
                                    'Do an update (or insert one if it is not already there).
                                    If Not bEmptyDB Then

                                        selectGeneralCommand.Transaction = trans
                                        selectGeneralCommand.Parameters(0).Value = sItems(iIDColumnNUmber)
                                        ' ExecuteScalar returns Nothing when the id is absent,
                                        ' which converts to 0, so an id of 0 here leads to an
                                        ' insert.
                                        lID = selectGeneralCommand.ExecuteScalar

                                        If lID <> 0 Then
                                            'Update, do NOT change the sent values if not a "delete" action
                                            sActionStatus = sItems(iIDColumnNUmber)
                                        End If
                                    End If


                                    If sActionStatus = "" Then
                                        'An Insert
                                        DoTableInsert(sList, sItems, htHeaderValues, conn, trans)
                                        If lstInserted IsNot Nothing Then
                                            If trans IsNot Nothing Then selectInsertedIDLookup.Transaction = trans
                                            lID = selectInsertedIDLookup.ExecuteScalar
                                            ' last_insert_rowid gives the new row's id; values of
                                            ' 0 or less are not reported.
                                            If lID > 0 Then
                                                lstInserted.Add(lID)
                                            End If
                                        End If
                                        iCount += 1
                                    Else
                                        'A Real Update
                                        iUpdateResult = DoTableUpdate(sList, sItems, htHeaderValues, conn, trans)
                                        ' Any non-negative affected count, including 0, counts as
                                        ' an update, and the looked-up id is the one reported.
                                        If iUpdateResult >= 0 Then
                                            iCount += 1
                                            If lstUpdated IsNot Nothing Then
                                                lstUpdated.Add(lID)
                                            End If
                                        End If

                                    End If

                                    bSuccess = True
                                Catch ex As Exception
                                    bSuccess = False
                                    ' Exit Do stops at the first failing row; the commit after the
                                    ' loop still keeps the rows before it.
                                    Exit Do
                                End Try


                            End If

                        End If


                        ' After every 500th row (500, 1000, ...) the open transaction is committed
                        ' and cleared, which also ends a transaction that the caller passed in.
                        If iRowNumber Mod TRANSACTION_SIZE = 0 AndAlso iRowNumber > 0 Then
                            If trans IsNot Nothing Then
                                trans.Commit()
                                trans = Nothing
                            End If
                        End If


                        iRowNumber += 1

                    Loop While objSR.Peek <> -1

                End Using
            End Using
            ' Commits the final partial batch; on success, trans is therefore always Nothing when
            ' control returns to the caller.
            If trans IsNot Nothing Then
                trans.Commit()
                trans = Nothing
            End If

        Catch ex As Exception
            bSuccess = False
        Finally
            If selectPictureGeneralCommand IsNot Nothing Then
                selectPictureGeneralCommand.Dispose()
                selectPictureGeneralCommand = Nothing
            End If
            If selectGeneralCommand IsNot Nothing Then
                selectGeneralCommand.Dispose()
                selectGeneralCommand = Nothing
            End If
            If deleteCommand IsNot Nothing Then
                deleteCommand.Dispose()
                deleteCommand = Nothing
            End If
            If selectInsertedIDLookup IsNot Nothing Then
                selectInsertedIDLookup.Dispose()
                selectInsertedIDLookup = Nothing
            End If

        End Try

        Return bSuccess


    End Function

    ''' <summary>
    ''' Inserts one CSV row through the cached insert command; the affected-row count is discarded.
    ''' </summary>
    Private Sub DoTableInsert(ByVal sList As String, oItems() As String, htHeaderIndex As Hashtable, ByRef conn As Common.DbConnection, trans As Common.DbTransaction)
        Dim iRetVal As Integer = InsertGenericRecord(sList, oItems, htHeaderIndex, conn, trans)
    End Sub
    ''' <summary>
    ''' Returns UpdateGenericRecord's affected-row count, which the caller treats as success when it
    ''' is 0 or more.
    ''' </summary>
    Private Function DoTableUpdate(ByVal sList As String, oItems() As String, htHeaderIndex As Hashtable, ByRef conn As Common.DbConnection, trans As Common.DbTransaction) As Integer
        Dim iRetVal As Integer = UpdateGenericRecord(sList, oItems, htHeaderIndex, conn, trans)
        Return iRetVal
    End Function


#End Region

#Region "           General Database Access"

    ''' <summary>
    ''' Prepared UPDATE and INSERT commands, cached per table name for the life of the instance.
    ''' Each is bound to the connection it was built with and is rebuilt once that connection is no
    ''' longer open.
    ''' </summary>
    Private htUpdateCommands As New Hashtable
    Private htInsertCommands As New Hashtable

    ''' <summary>
    ''' Takes the cached insert command for the table, or builds and prepares one, then attaches the
    ''' transaction and fills every parameter from the CSV row before executing. Every parameter is
    ''' reassigned on each call, so no value carries over from the previous row. record_created,
    ''' record_dirty and record_sent default to 0 when the row leaves them empty.
    ''' </summary>
    Private Function InsertGenericRecord(ByVal sTable As String, oItems() As String, htHeaderIndex As Hashtable, conn As Common.DbConnection, trans As Common.DbTransaction) As Integer

        Dim command As Common.DbCommand

        If htInsertCommands.ContainsKey(sTable) Then
            command = CType(htInsertCommands(sTable), Common.DbCommand)
        Else
            command = BuildInsertCommand(sTable, conn)
            command.Prepare()
            htInsertCommands.Add(sTable, command)
        End If

        ' The command is rebuilt when the cached one has no connection or its connection is no
        ' longer Open, for example after the connection was closed.
        If command Is Nothing OrElse command.Connection Is Nothing OrElse command.Connection.State <> ConnectionState.Open Then
            command = BuildInsertCommand(sTable, conn)
            command.Prepare()
            htInsertCommands(sTable) = command
        End If

        ' With no transaction given, the command keeps whatever transaction it was last assigned.
        If trans IsNot Nothing Then
            command.Transaction = trans
        End If

        AddAllHandheldColumnValues(command.Parameters, oItems, htHeaderIndex)

        If command.Parameters.Contains("@record_created") Then
            If command.Parameters("@record_created").Value Is Nothing OrElse command.Parameters("@record_created").Value Is DBNull.Value Then
                command.Parameters("@record_created").Value = 0
            End If
        End If
        If command.Parameters.Contains("@record_dirty") Then
            If command.Parameters("@record_dirty").Value Is Nothing OrElse command.Parameters("@record_dirty").Value Is DBNull.Value Then
                command.Parameters("@record_dirty").Value = 0
            End If
        End If
        If command.Parameters.Contains("@record_sent") Then
            If command.Parameters("@record_sent").Value Is Nothing OrElse command.Parameters("@record_sent").Value Is DBNull.Value Then
                command.Parameters("@record_sent").Value = 0
            End If
        End If

        Return command.ExecuteNonQuery

    End Function

    ''' <summary>
    ''' Uses the same caching as InsertGenericRecord, with the UPDATE built from the table schema.
    ''' Here the three record_ flags go through NullToInteger, so an empty value becomes 0.
    ''' </summary>
    Private Function UpdateGenericRecord(ByVal sTable As String, oItems() As String, htHeaderIndex As Hashtable, conn As Common.DbConnection, trans As Common.DbTransaction) As Integer

        Dim command As Common.DbCommand = Nothing
        If htUpdateCommands.ContainsKey(sTable) Then
            command = CType(htUpdateCommands(sTable), Common.DbCommand)
        Else
            command = BuildUpdateCommandUsingDbSchema(sTable, conn)
            command.Prepare()
            htUpdateCommands.Add(sTable, command)
        End If

        If command Is Nothing OrElse command.Connection Is Nothing OrElse command.Connection.State <> ConnectionState.Open Then
            If htUpdateCommands.ContainsKey(sTable) Then
                htUpdateCommands.Remove(sTable)
            End If

            command = BuildUpdateCommandUsingDbSchema(sTable, conn)
            command.Prepare()
            htUpdateCommands(sTable) = command
        End If

        If trans IsNot Nothing Then
            command.Transaction = trans
        End If

        AddAllHandheldColumnValues(command.Parameters, oItems, htHeaderIndex)

        If command.Parameters.Contains("@record_created") Then
            command.Parameters("@record_created").Value = NullToInteger(command.Parameters("@record_created").Value)
        End If
        If command.Parameters.Contains("@record_dirty") Then
            command.Parameters("@record_dirty").Value = NullToInteger(command.Parameters("@record_dirty").Value)
        End If
        If command.Parameters.Contains("@record_sent") Then
            command.Parameters("@record_sent").Value = NullToInteger(command.Parameters("@record_sent").Value)
        End If

        Return command.ExecuteNonQuery

    End Function

    Private Function BuildInsertCommand(ByVal sTableName As String, ByRef conn As DbConnection) As DbCommand
        Dim sSql As String = ""
        Dim cmd As DbCommand

        cmd = New SQLite.SQLiteCommand("", conn)
        Dim rdr As DbDataReader = Nothing

        Const sWhereFalse As String = " LIMIT 0"

        ' LIMIT 0 returns no rows but still exposes the column names and types.
        Dim selectSchemaCmd As DbCommand = New SQLite.SQLiteCommand("SELECT * FROM " & sTableName & sWhereFalse, conn)
        Try

            rdr = selectSchemaCmd.ExecuteReader

            sSql = "INSERT INTO " & sTableName & " ("

            Dim s As String = ""
            For i As Integer = 0 To rdr.FieldCount - 1

                s = s & rdr.GetName(i) & ","
                ' Each parameter is named after its column with a leading "@", so
                ' AddAllHandheldColumnValues can strip the "@" and find the matching CSV column.
                cmd.Parameters.Add(New SQLite.SQLiteParameter("@" & rdr.GetName(i), TypeConvertor.ToDbType(rdr.GetFieldType(i))))

            Next
            s = s.TrimEnd(",")
            ' s.Replace(",", ",@") turns "id,name" into "id,@name", and the "@" written before it
            ' completes "@id,@name".
            sSql = sSql & s & ") VALUES (@" & s.Replace(",", ",@") & ")"

            cmd.CommandText = sSql
        Catch ex As Exception
        Finally
            rdr.Close()
            rdr = Nothing
        End Try

        Return cmd

    End Function
    ''' <summary>
    ''' DBNull gives 0. Other values go through Val, which reads the leading number: "12abc" gives
    ''' 12, "abc" gives 0, and "3.6" becomes 4 in CInt. Any conversion error also yields 0.
    ''' </summary>
    Function NullToInteger(ByVal Value As Object) As Integer

        Dim iRet As Integer = 0
        Try
            If Not IsDBNull(Value) Then
                iRet = CInt(Val(Value))
            End If
        Catch ex As Exception

        End Try
        Return iRet

    End Function


    Public Function BuildUpdateCommandUsingDbSchema(ByVal sTableName As String, ByVal conn As DbConnection) As DbCommand
        Dim sSql As String = ""
        Dim cmd As DbCommand

        cmd = New SQLite.SQLiteCommand("", conn)
        Dim rdr As DbDataReader = Nothing

        Const sWhereFalse As String = " LIMIT 0"

        Dim selectSchemaCmd As DbCommand = New SQLite.SQLiteCommand("SELECT * FROM " & sTableName & sWhereFalse, conn)
        Try

            rdr = selectSchemaCmd.ExecuteReader

            sSql = "UPDATE " & sTableName & " SET "

            For i As Integer = 0 To rdr.FieldCount - 1
                If rdr.GetName(i) <> "id" Then 'Toss the id field from the set-values
                    sSql = sSql & rdr.GetName(i) & "=@" & rdr.GetName(i) & ","
                End If

                cmd.Parameters.Add(New SQLite.SQLiteParameter("@" & rdr.GetName(i), TypeConvertor.ToDbType(rdr.GetFieldType(i))))

            Next
            sSql = sSql.TrimEnd(",")
            sSql = sSql & " WHERE id=@id"
            cmd.Parameters.Add(New SQLite.SQLiteParameter("@id", DbType.Int32))

            cmd.CommandText = sSql
        Catch ex As Exception
        Finally
            rdr.Close()
            rdr = Nothing
        End Try

        Return cmd

    End Function
#End Region
#Region "           Add Records"
    'Specifically dont care about Sent, Dirty or Created. 
    Private Sub AddAllHandheldColumnValues(ByRef parameters As SQLiteParameterCollection, ByVal items() As String, ByVal htHeaderIndex As Hashtable)

        ' Fills each command parameter from the CSV column of the same name without the "@"; a
        ' column missing from the header counts as an empty field. Double quotes are stripped from
        ' every value.
        For i As Integer = 0 To parameters.Count - 1
            Dim p As SQLiteParameter = parameters(i)
            Dim sItem As String = ""

            Dim sCleanName As String = p.ParameterName.Replace("@", "")
            If htHeaderIndex.ContainsKey(sCleanName) Then
                sItem = items(htHeaderIndex(sCleanName))
                sItem = sItem.Replace("""", "")
            End If

            ' Strings: the two-character sequence \r\n in the data becomes a real CRLF, and an
            ' empty field is stored as "" rather than NULL.
            If p.DbType = DbType.String Then
                Try
                    p.Value = sItem.Replace("\r\n", vbCrLf)
                Catch ex As Exception
                    p.Value = ""
                End Try
            ElseIf p.DbType = DbType.Boolean Then
                ' Booleans: empty is False. CBool accepts True/False text or a number, so "1" is
                ' True and "0" is False; anything else falls back to False.
                Try
                    If sItem = "" Then
                        p.Value = False
                    Else
                        p.Value = CBool(sItem)
                    End If
                Catch ex As Exception
                    p.Value = False
                End Try

            ElseIf p.DbType = DbType.Int32 Or p.DbType = DbType.Int64 Then
                ' Integers: empty or unconvertible text becomes NULL. CInt is used for Int64
                ' columns too, so a value beyond the Int32 range also becomes NULL.
                Try
                    If sItem = "" Then
                        p.Value = DBNull.Value
                    Else
                        p.Value = CInt(sItem)
                    End If
                Catch ex As Exception
                    p.Value = DBNull.Value
                End Try
            Else
                ' Other types take the text as it is, or NULL when it is empty.
                Try
                    If sItem = "" Then
                        p.Value = DBNull.Value
                    Else
                        p.Value = sItem
                    End If
                Catch ex As Exception
                    p.Value = DBNull.Value
                End Try
            End If

        Next


    End Sub
#End Region


#Region "           DB Startup"

    ''' <summary>
    ''' Runs at construction. It merges the built-in table definitions with those from
    ''' GetCreateUsersBadgesStatements, where later entries replace same-named ones. It then makes
    ''' each table match its definition through CreateTableIfNecessary and creates the indexes. It
    ''' stops at the first failure and returns False with sErr set. Hashtable enumeration order
    ''' decides which table is handled first.
    ''' </summary>
    Public Function CreateDatabaseTables(conn As DbConnection, ByRef sErr As String) As Boolean
        Try

            Dim htInsert As Hashtable = GenerateXPEHandheldDatabaseTablesSQL()

            Dim alIndexes As List(Of String) = GetHandheldIndexes()
            Dim htInsert2 As Hashtable = GetCreateUsersBadgesStatements() 'These tables I use in both sql and lite.
            Dim alIndexes2 As List(Of String) = GetCreateUsersBadgesIndexes()

            For Each sKey As String In htInsert2.Keys
                htInsert.Item(sKey) = htInsert2.Item(sKey)
            Next

            For Each sIndex In alIndexes2
                alIndexes.Add(sIndex)
            Next

            For Each sTable As String In htInsert.Keys
                If (Not CreateTableIfNecessary(sTable, sErr, htInsert, conn)) Then
                    Return False
                End If
            Next

            For Each index In alIndexes
                'The index create IF NOT EXISTS gets rid of most of the errors
                If (ExecuteNonQuery(index, sErr, conn, Nothing) < 0) Then
                    Return False
                End If
            Next
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the stored CREATE text for the table from sqlite_master or sqlite_temp_master, or ""
    ''' when the table does not exist. Ordering by the second letter of type puts "table" (a) before
    ''' "index" (n). Because GetFieldDataBySQL takes only the first row, the table's own statement
    ''' is the one returned.
    ''' </summary>
    Public Function GetTableSchema(ByVal sTable As String, conn As DbConnection, Optional ByRef sErr As String = "") As String
        Dim sSQL As String = "SELECT sql FROM (SELECT * FROM sqlite_master UNION ALL  SELECT * FROM sqlite_temp_master) " &
                            "WHERE tbl_name = '" & Replace(sTable, "'", "''") & "' AND type!='meta' " &
                            "AND sql NOT NULL AND name NOT LIKE 'sqlite_%' " &
                            "ORDER BY substr(type,2,1), name "

        Dim sRet As String = GetFieldDataBySQL(sSQL, "sql", conn, False, sErr)
        Return sRet
    End Function

    ''' <summary>
    ''' Returns the named column of the first row as a String. It returns "" when there is no row,
    ''' when the value is NULL, or when the query fails; with bThrowError True a failure also shows
    ''' a message box.
    ''' </summary>
    Public Function GetFieldDataBySQL(ByVal sSQL As String, ByVal sColumnName As String, conn As DbConnection, Optional ByVal bThrowError As Boolean = True, Optional ByRef sErr As String = "") As String
        Dim rdr As DbDataReader = Nothing
        Dim cmd As DbCommand = Nothing


        Try

            cmd = New SQLite.SQLiteCommand(sSQL, conn)
            rdr = cmd.ExecuteReader
            Dim sRet As String = ""
            While rdr.Read
                If rdr.Item(sColumnName) Is DBNull.Value Then
                    Exit While
                Else
                    sRet = rdr.Item(sColumnName)
                    Exit While
                End If
            End While
            Return sRet

        Catch ex As Exception
            sErr = "Error in GetFieldDataBySQL: " & ex.Message

            If bThrowError Then
                MsgBox("Error accessing database: " & ex.Message)
            End If
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If rdr IsNot Nothing Then
                rdr.Close()
            End If
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Keeps a table in line with its expected definition. A missing table is created; an existing
    ''' one whose normalised schema differs from the expected text is rebuilt by
    ''' UpdateOrCreateTable, which keeps same-named columns. A table that already matches is left
    ''' alone.
    ''' </summary>
    Public Function CreateTableIfNecessary(ByVal sTable As String, ByRef sErr As String, htCreate As Hashtable, conn As DbConnection) As Boolean

        Dim sCreateStatement As String = CStr(htCreate(sTable))

        Dim sCurrentSchema As String = GetTableSchema(sTable, conn, sErr)
        ' The expected text is built in the same "CREATE TABLE name (...)" form as the stored
        ' statement, so the two can be compared directly.
        Dim sFullCreate As String = "CREATE TABLE " & sTable & " " & sCreateStatement

        ' Both texts are normalised before comparing. Runs of whitespace collapse to one space,
        ' brackets are removed, and the spaces just inside parentheses and after commas go; quotes
        ' are removed only from the stored text. For example, "(id INTEGER PRIMARY KEY, name
        ' TEXT)" and "( id INTEGER PRIMARY KEY,name TEXT )" both become "(id INTEGER PRIMARY
        ' KEY,name TEXT)".
        sCurrentSchema = RemoveMoreThanOneSpace(sCurrentSchema).Replace("[", "").Replace("]", "").Replace("""", "").Replace("( ", "(").Replace(" )", ")").Replace(", ", ",")
        sFullCreate = RemoveMoreThanOneSpace(sFullCreate).Replace("[", "").Replace("]", "").Replace("( ", "(").Replace(" )", ")").Replace(", ", ",")

        ' Any remaining difference, even in letter case or a default value, rebuilds the table; an
        ' empty current schema means the table is absent.
        If sCurrentSchema <> "" AndAlso sCurrentSchema <> sFullCreate Then
            'Table exists but has the wrong columns
            If Not UpdateOrCreateTable(sTable, sCreateStatement, conn, Nothing, sErr) Then
                Return False
            End If
        Else

            'Create the table if it does not exist yet.
            'Do NOT DROP IT is exists. Messes up the initial replication

            sCreateStatement = "CREATE TABLE IF NOT EXISTS " & sTable & " " & sCreateStatement
            Debug.Print(sCreateStatement & Environment.NewLine)

            If ExecuteNonQuery(sCreateStatement, sErr, conn, Nothing) < 0 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds a table to a new definition while keeping its data. It copies the table to a
    ''' backup, creates the new layout under a second name, and copies over the columns present in
    ''' both plus any renamed via dicRenameList. It then drops the original, renames the new table
    ''' into place and drops the backup, with new columns getting filler values by type. It returns
    ''' False when creating the new layout or copying fails.
    ''' </summary>
    Public Function UpdateOrCreateTable(ByVal sTableName As String, ByVal sCreateSQL As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, Optional ByVal dicRenameList As Dictionary(Of String, String) = Nothing) As Boolean

        Dim sNewTable As String
        Dim sOldTable As String

        Try


            ' The names are the table name plus _backup_ or _new_ and the current time formatted
            ' as yyyy_MM_dd_HH_mm_ss.
            sOldTable = sTableName & "_backup_" & Format(Now, "yyyy_MM_dd_HH_mm_ss")
            sNewTable = sTableName & "_new_" & Format(Now, "yyyy_MM_dd_HH_mm_ss")

            ' The backup is a plain CREATE TABLE AS copy: data only, without the original
            ' constraints, defaults or indexes.
            ExecuteNonQuery("create table " & sOldTable & " as select * FROM " & sTableName, sErr, conn, trans)


            ' If the new layout cannot be created, the method returns False with the backup left
            ' in place and the original untouched.
            Dim iResult As Integer = ExecuteNonQuery("CREATE TABLE " & sNewTable & " " & sCreateSQL, sErr, conn, trans)
            If iResult < 0 Then
                Return False
            End If

            Dim dtOldSchema As DataTable = New DataTable
            ' LIMIT 1 loads only the column layout (and at most one row), so the two schemas can
            ' be compared by column name.
            Dim daOldAdapter As New SQLite.SQLiteDataAdapter("SELECT * FROM " & sOldTable & " LIMIT 1", conn)
            daOldAdapter.Fill(dtOldSchema)

            Dim dtNewSchema As DataTable = New DataTable
            Dim daNewAdapter As New SQLite.SQLiteDataAdapter("SELECT * FROM " & sNewTable & " LIMIT 1", conn)
            daNewAdapter.Fill(dtNewSchema)




            ' alSelectColumns starts with the columns kept from the old table, each with a
            ' trailing comma, in the new table's order.
            Dim alSelectColumns As New List(Of String)
            For Each ncol As System.Data.DataColumn In dtNewSchema.Columns
                Dim bFound As Boolean = False
                For Each ocol As System.Data.DataColumn In dtOldSchema.Columns
                    If ncol.ColumnName = ocol.ColumnName Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then
                    alSelectColumns.Add(ncol.ColumnName & ",")
                End If
            Next

            'Copy data from old to new.

            'In creating our insert command, we insert where name=xxx, where name is in the column name list in the same order, then in order of the new table field sequencing
            'When the column is not in A then we insert the insert value of the list. pretty simple

            Dim iCount As Integer = 0
            Dim sNewColumnList As String = ""
            For Each clm As System.Data.DataColumn In dtNewSchema.Columns
                ' An id column new to the table is left out of both lists, so SQLite assigns the
                ' ids during the copy.
                If clm.ColumnName = "id" And Not dtOldSchema.Columns.Contains("id") Then
                    'Allways skip column id if not in original table because ID must be deleted when copied
                Else
                    If Not alSelectColumns.Contains(clm.ColumnName & ",") Then
                        If dicRenameList IsNot Nothing AndAlso dicRenameList.ContainsKey(clm.ColumnName) Then
                            ' Missing columns are inserted at position iCount, the column's place
                            ' in the new table, so the SELECT list lines up with sNewColumnList.
                            ' For example, a new layout (id, name, active BOOLEAN) built from an
                            ' old (id, name) gives the list "id,name,active" and the select
                            ' "id,name,0 as active".
                            alSelectColumns.Insert(iCount, dicRenameList(clm.ColumnName) & " as " & clm.ColumnName & ",")
                        Else
                            ' Filler values by type: 0 for Boolean, -1 for integer types, '' for
                            ' String, and NULL otherwise.
                            If clm.DataType Is GetType(Boolean) Then
                                alSelectColumns.Insert(iCount, "0 as " & clm.ColumnName & ",")
                            ElseIf clm.DataType Is GetType(Short) OrElse clm.DataType Is GetType(Integer) OrElse clm.DataType Is GetType(Long) Then
                                alSelectColumns.Insert(iCount, "-1 as " & clm.ColumnName & ",")
                            ElseIf clm.DataType Is GetType(String) Then
                                alSelectColumns.Insert(iCount, "'' as " & clm.ColumnName & ",")
                            Else
                                alSelectColumns.Insert(iCount, "NULL as " & clm.ColumnName & ",")
                            End If
                        End If
                    End If
                    sNewColumnList = sNewColumnList & clm.ColumnName & ","
                    iCount += 1
                End If
            Next
            Dim sSelectColumns As String = ""
            For Each nHas In alSelectColumns
                sSelectColumns = sSelectColumns & nHas
            Next
            sSelectColumns = sSelectColumns.TrimEnd(","c)
            sNewColumnList = sNewColumnList.TrimEnd(","c)

            Dim iInsertedCount As Integer = -1
            ' One INSERT ... SELECT moves all rows; for the example above it reads "Insert into
            ' t_new (id,name,active) SELECT id,name,0 as active FROM t_backup", with the real
            ' generated names.
            iInsertedCount = ExecuteNonQuery("Insert into " & sNewTable & " (" & sNewColumnList & ") SELECT " & sSelectColumns & " FROM " & sOldTable, sErr, conn, trans)

            ' Only the rename's result is kept in iInsertedCount and decides the return value; the
            ' result of dropping the backup is not checked.
            If iInsertedCount >= 0 Then
                'Now, drop the table and rename the new.
                iInsertedCount = ExecuteNonQuery("DROP TABLE IF EXISTS " & sTableName, sErr, conn, trans)
                iInsertedCount = ExecuteNonQuery("ALTER TABLE " & sNewTable & " RENAME TO " & sTableName, sErr, conn, trans)

                ExecuteNonQuery("DROP TABLE " & sOldTable, sErr, conn, trans)


            End If
            Return iInsertedCount >= 0

        Catch ex As Exception

        End Try
        ' Any exception thrown during the rebuild lands here, and the method returns False.
        Return False

    End Function

    ''' <summary>
    ''' Fills a DataTable and returns its rows, running inside trans when one is given. On failure
    ''' it shows a message box and returns Nothing.
    ''' </summary>
    Public Function GetDataRowsBySQL(ByVal sSQL As String, conn As DbConnection, trans As DbTransaction) As DataRowCollection

        Try
            Dim tblTable As DataTable = New DataTable
            Using da As DbDataAdapter = New SQLite.SQLiteDataAdapter(sSQL, conn)
                If trans IsNot Nothing Then
                    da.SelectCommand.Transaction = trans
                End If
                da.Fill(tblTable)
            End Using
            Return tblTable.Rows
        Catch ex As Exception
            MsgBox("Error accessing database: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the affected-row count, or -1 when the statement throws, in which case serr receives
    ''' the exception text and the SQL. serr is not cleared on success, so callers test for &lt; 0
    ''' to detect failure.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sSql As String, ByRef serr As String, conn As DbConnection, trans As DbTransaction) As Integer
        Dim iRet As Integer = 0
        Dim cmd As DbCommand = Nothing
        Try

            cmd = New SQLite.SQLiteCommand(sSql, conn)
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            iRet = cmd.ExecuteNonQuery()
            ' Debug.Print writes only in debug builds, and only after the statement has succeeded.
            Debug.Print(sSql)

            Return iRet
        Catch ex As Exception
            serr = "SQL FAILURE: " & ex.ToString & " : " & sSql
            iRet = -1
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return iRet
    End Function
    ''' <summary>
    ''' Returns the first column of the first row, or Nothing both when there is no row and when the
    ''' query fails; serr is filled only on failure. CInt(Nothing) at the callers then reads as 0.
    ''' </summary>
    Public Function ExecuteScalarQuery(ByVal sSql As String, ByRef serr As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As Object
        Dim cmd As DbCommand = Nothing
        Try

            cmd = New SQLite.SQLiteCommand(sSql, conn)
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            serr = "SQL FAILURE: " & ex.ToString & " : " & sSql
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Collapses each run of two or more whitespace characters (spaces, tabs, newlines) into a
    ''' single space; a lone tab or newline is left as it is.
    ''' </summary>
    Public Function RemoveMoreThanOneSpace(ByVal myString As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(myString, "\s{2,}", " ")
    End Function

    ''' <summary>
    ''' These index statements run after every table exists. IF NOT EXISTS makes each one a no-op on
    ''' later starts, and the repeated users_zones_user_id entry is one of those no-ops. The unique
    ''' index on users_last_zone(user_id, zone_id) rejects a second row for the same user and zone.
    ''' </summary>
    Public Function GetHandheldIndexes() As List(Of String)
        Dim alIndexes As New List(Of String)

        alIndexes.Add("CREATE INDEX IF NOT EXISTS groups_users_lookup ON groups_users(group_id, user_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS groups_users_user_id ON groups_users(user_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS groups_zones_lookup ON groups_zones(group_id, zone_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS groups_zones_group_id ON groups_zones(group_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS groups_zones_zone_id ON groups_zones(zone_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS fingerprints_user_id ON fingerprints(user_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS users_zones_user_id ON users_zones(user_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS users_zones_lookup ON users_zones(user_id, zone_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS users_zones_user_id ON users_zones(user_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS muster_activities_badge_no_only ON muster_activities(badge_no)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS muster_activities_user_id_only ON muster_activities(user_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS muster_activities_user_id ON muster_activities(user_id,id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS muster_activities_badge_no ON muster_activities(badge_no,id)")
        alIndexes.Add("CREATE UNIQUE INDEX IF NOT EXISTS users_last_zone_index ON users_last_zone(user_id,zone_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS users_last_zone_current_zone_timestamp ON users_last_zone(current_zone_timestamp)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS timezone_intervals_timezone_id ON timezone_intervals(timezone_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS timezones_users_both ON timezones_users(user_id, timezone_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS groups_readers_both ON groups_readers(group_id,reader_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS event_activities_event_id_user_id ON event_activities(event_id,user_id)")
        alIndexes.Add("CREATE INDEX IF NOT EXISTS event_activities_user_id_timestamp ON event_activities(user_id,timestamp)")
        Return alIndexes
    End Function
    ''' <summary>
    ''' Maps each table name to the column list that follows "CREATE TABLE name".
    ''' CreateTableIfNecessary compares these texts with the stored schemas, so any edit here beyond
    ''' what it normalises makes that table rebuild on the next start. The rebuild goes through
    ''' UpdateOrCreateTable and keeps same-named columns.
    ''' </summary>
    Public Function GenerateXPEHandheldDatabaseTablesSQL() As Hashtable

        Dim htA As New Hashtable
        htA.Add("activity_log", "(id INTEGER PRIMARY KEY, request VARCHAR(255), user_id VARCHAR(255), door_id VARCHAR(255), reader_id VARCHAR(255), timestamp TICKS, enter_exit VARCHAR(255), badge_no VARCHAR(255), status VARCHAR(255), visible BOOLEAN DEFAULT 1, message_content TEXT)")
        htA.Add("activity_queue", "(id INTEGER PRIMARY KEY, request VARCHAR(255), user_id VARCHAR(255), door_id VARCHAR(255), reader_id VARCHAR(255), timestamp TICKS, badge_no VARCHAR(255), enter_exit VARCHAR(255), status VARCHAR(255), message_content TEXT)")
        htA.Add("catalog_items", "(id INTEGER PRIMARY KEY, description VARCHAR(255) COLLATE NOCASE, recommended_stock_no VARCHAR(255), unit_of_measure VARCHAR(255), track_counts BOOLEAN, consumable BOOLEAN, catalog_item_picture_id INTEGER(11))")
        htA.Add("items", "(id INTEGER PRIMARY KEY, catalog_item_id INTEGER(11), stock_no VARCHAR(255) COLLATE NOCASE, shortcut_no VARCHAR(255), location VARCHAR(255), track_counts BOOLEAN, total_count INTEGER(11), on_hand_count INTEGER(11), low_level INTEGER(11), high_level INTEGER(11), target_level INTEGER(11), consignment_count INTEGER(11), rented BOOLEAN, record_dirty BOOLEAN, billable BOOLEAN, record_weight BOOLEAN, notes VARCHAR(255))")
        htA.Add("certificates", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, enabled BOOLEAN, default_time_span INTEGER(11), time_span_type VARCHAR(15), status_options TEXT)")
        htA.Add("certificate_info_1", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, certificate_id INTEGER, description TEXT)")
        htA.Add("certificate_info_2", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, certificate_id INTEGER, description TEXT)")
        htA.Add("certificates_groups", "(id INTEGER PRIMARY KEY, certificate_id INTEGER(11), group_id INTEGER(11), required BOOLEAN DEFAULT 1)")
        htA.Add("certificates_users", "(id INTEGER PRIMARY KEY, certificate_id INTEGER(11), user_id INTEGER(11), info_field_1 INTEGER(11), info_field_2 INTEGER(11), starts_at TICKS, ends_at TICKS, status VARCHAR(255))")
        htA.Add("companies", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE)")
        htA.Add("doors", "(id INTEGER PRIMARY KEY, badge_id INTEGER, name VARCHAR(255) COLLATE NOCASE, zone_1_id INTEGER, zone_2_id INTEGER, external_entry_reader_id INTEGER, external_exit_reader_id INTEGER)")
        htA.Add("freedom_queue", "(id INTEGER PRIMARY KEY, wiegand_data VARCHAR(255), badge_no VARCHAR(255), enter_exit INTEGER, created_at TICKS, updated_at TICKS, full_name VARCHAR(255), visible BOOLEAN DEFAULT 1, status VARCHAR(255), response TEXT)")
        htA.Add("groups", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE)")
        htA.Add("groups_users", "(id INTEGER PRIMARY KEY, group_id INTEGER, user_id INTEGER, created_locally BOOLEAN)")
        htA.Add("groups_zones", "(id INTEGER PRIMARY KEY, group_id INTEGER, zone_id INTEGER)")
        htA.Add("users_zones", "(id INTEGER PRIMARY KEY, user_id INTEGER, zone_id INTEGER)")
        htA.Add("messages", "(id INTEGER PRIMARY KEY, message_type INTEGER, content TEXT, reader_id INTEGER, acknowledged BOOLEAN, created_locally BOOLEAN DEFAULT 0,updated_at VARCHAR(255))")
        htA.Add("muster_activities", "(id INTEGER PRIMARY KEY, badge_no VARCHAR(255), timestamp VARCHAR(255), zone_end_id INTEGER(11), visible BOOLEAN, reader_id INTEGER,user_id INTEGER,created_locally BOOLEAN DEFAULT 0)")
        htA.Add("projects", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE)")
        htA.Add("readers", "(id INTEGER PRIMARY KEY, name VARCHAR(255), door_id INTEGER(11),zone_id INTEGER(11),group_id INTEGER(11),profile_id INTEGER(11),guid VARCHAR(255), freedom_name VARCHAR(255) DEFAULT 'Freedom Board',freedom_ip VARCHAR(255) DEFAULT '',freedom_port VARCHAR(255) DEFAULT '80',freedom_success VARCHAR(255) DEFAULT '2',freedom_debug BOOLEAN DEFAULT 0,freedom_response_type VARCHAR(40),freedom_relay_sense BOOLEAN DEFAULT 0,freedom_enqueue_requests BOOLEAN DEFAULT 1,timezone_offset INTEGER DEFAULT 0,created_locally BOOLEAN)")
        htA.Add("reader_profiles", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE,allow_user_set_manway BOOLEAN DEFAULT 1,set_manway_from_tags BOOLEAN DEFAULT 0,inactivity_time INTEGER DEFAULT 0,data_update_freq INTEGER DEFAULT 0, data_update_freq_dbl DOUBLE DEFAULT 0.0, startup_mode VARCHAR(255) DEFAULT 'ENTRY/EXIT',check_wireless BOOLEAN DEFAULT 1,check_power_status BOOLEAN DEFAULT 1,disable_when_not_connected BOOLEAN DEFAULT 0,display_images BOOLEAN DEFAULT 0,report_non_employee_badges BOOLEAN DEFAULT 0,report_non_employee_badge_action INTEGER DEFAULT 0,default_facility_code VARCHAR(255) DEFAULT '1',logo_file BLOB,use_logo_file BOOLEAN DEFAULT 0,enable_quitting BOOLEAN DEFAULT 1,enable_musters BOOLEAN DEFAULT 0,disable_server_comms BOOLEAN DEFAULT 0,disable_login BOOLEAN DEFAULT 0,result_display_time VARCHAR(255) DEFAULT '2000',freedom_access BOOLEAN DEFAULT 0,activity_view BOOLEAN DEFAULT 1,occupancy_view BOOLEAN DEFAULT 1,activity_photos BOOLEAN DEFAULT 0,fingerprint_lookup BOOLEAN DEFAULT 0,iris_lookup BOOLEAN DEFAULT 0,visitor_name_entry BOOLEAN DEFAULT 0,destination_entry BOOLEAN DEFAULT 0,multiple_occupancy BOOLEAN DEFAULT 0,visitor_badge_types VARCHAR(255) DEFAULT '',enable_idscan_dotnet BOOLEAN DEFAULT 0,assign_temp_visitor_badges BOOLEAN DEFAULT 0,extended_visitor_fields BOOLEAN DEFAULT 0,enable_enrollment BOOLEAN DEFAULT 0,enrollment_only BOOLEAN DEFAULT 0,check_watch_lists_for_address BOOLEAN DEFAULT 0,check_watch_lists_for_name BOOLEAN DEFAULT 0,use_timekeeping BOOLEAN DEFAULT 0,hide_taskbar BOOLEAN DEFAULT 1,allow_user_toggle_taskbar BOOLEAN DEFAULT 0,use_fp_for_enroll BOOLEAN DEFAULT 0, use_fp_for_verify BOOLEAN DEFAULT 0,use_barcode BOOLEAN DEFAULT 0,add_certificate BOOLEAN DEFAULT 0,add_certificate_only BOOLEAN DEFAULT 0,verify_certificate BOOLEAN DEFAULT 0,use_gao_reader BOOLEAN DEFAULT 0,use_iclass_reader BOOLEAN DEFAULT 0,use_pcsc_fascn_reader BOOLEAN DEFAULT 0,use_pcsc_mifare_reader BOOLEAN DEFAULT 0,daily_handheld_update BOOLEAN DEFAULT 0,database_password BOOLEAN DEFAULT 0,enable_verification BOOLEAN DEFAULT 0,enable_entry_exit BOOLEAN DEFAULT 0,enable_auto_entry_exit BOOLEAN DEFAULT 0,enable_muster_only BOOLEAN DEFAULT 0,enable_biometric BOOLEAN DEFAULT 0,bio_match_to_index INTEGER DEFAULT -1,bio_engine_index INTEGER DEFAULT 0,bio_sensor_index INTEGER DEFAULT -1,bio_match_type_index INTEGER DEFAULT -1,bio_template_type_index INTEGER DEFAULT -1,bio_credential_index INTEGER DEFAULT -1,bio_read_key VARCHAR(255),bio_write_key VARCHAR(255),bio_starting_page INTEGER DEFAULT 0,bio_application_id INTEGER DEFAULT 0,bio_number_of_pages INTEGER DEFAULT 0,bio_number_of_bytes INTEGER DEFAULT 0,bio_match_quality VARCHAR(255),bio_require_pin BOOLEAN DEFAULT 0,bio_scramble_pin BOOLEAN DEFAULT 0,default_wiegand_format VARCHAR(255),display_verification_success TEXT,display_verification_user_not_found TEXT,display_verification_user_not_allowed TEXT,setup_password VARCHAR(16) DEFAULT '',fascn_format TEXT,require_credentials BOOLEAN DEFAULT 0,wiegand_file_b64 TEXT,naming_certificates VARCHAR(255),plural_naming_certificates VARCHAR(255),cert_info_1_enabled BOOLEAN DEFAULT 0,cert_info_2_enabled BOOLEAN DEFAULT 0,naming_certificate_info_1 VARCHAR(255),naming_certificate_info_2 VARCHAR(255),anti_passback_enabled BOOLEAN DEFAULT 0,use_big_keyboard BOOLEAN DEFAULT 1,manual_search_default VARCHAR(12) DEFAULT 'Last Name',use_smartcard BOOLEAN DEFAULT 0,smartcard_type INTEGE DEFAULT 0,verification_methods VARCHAR(255) DEFAULT '', allow_finishing_muster BOOLEAN DEFAULT 0, enable_reader_stream BOOLEAN DEFAULT 0,show_search_users BOOLEAN DEFAULT 1,update_lists_on_double_click BOOLEAN DEFAULT 1,encrypt_database BOOLEAN DEFAULT 0,encrypt_database_with_password BOOLEAN DEFAULT 0,custom_display_sql1_enabled BOOLEAN DEFAULT 0,custom_display_sql2_enabled BOOLEAN DEFAULT 0,custom_display_sql1 TEXT DEFAULT '',custom_display_sql2 TEXT DEFAULT '',custom_colors VARCHAR(255) DEFAULT '',muster_antipassback BOOLEAN DEFAULT 0,images_storage_location VARCHAR(255) DEFAULT '',search_employee_no_instead_of_badge_no BOOLEAN DEFAULT 0,lookup_user_by_badge_and_facility BOOLEAN DEFAULT 0,power_off_interval INTEGER DEFAULT 0,send_xpe_to_xpress_freedom BOOLEAN DEFAULT 0,allow_expiration_dates_in_format VARCHAR(255) DEFAULT '',need_pass_set_door BOOLEAN DEFAULT 0,need_pass_occupancy BOOLEAN DEFAULT 0,need_pass_activity BOOLEAN DEFAULT 0,need_pass_entry_exit BOOLEAN DEFAULT 0,need_pass_muster BOOLEAN DEFAULT 0,need_pass_verification BOOLEAN DEFAULT 0,need_pass_enroll BOOLEAN DEFAULT 0,need_pass_set_zone BOOLEAN DEFAULT 0,need_pass_freedom BOOLEAN DEFAULT 0,need_pass_search_users BOOLEAN DEFAULT 0,pass_set_door VARCHAR(55) DEFAULT '',pass_occupancy VARCHAR(55) DEFAULT '',pass_activity VARCHAR(55) DEFAULT '',pass_entry_exit VARCHAR(55) DEFAULT '',pass_muster VARCHAR(55) DEFAULT '',pass_verification VARCHAR(55) DEFAULT '',pass_enroll VARCHAR(55) DEFAULT '',pass_set_zone VARCHAR(55) DEFAULT '',pass_freedom VARCHAR(55) DEFAULT '',pass_search_users VARCHAR(55) DEFAULT '',rfid_download_interval INTEGER DEFAULT 4,rfid_trend_interval_timeout INTEGER DEFAULT 9,rfid_trend_percentage_threshold INTEGER DEFAULT 80,rfid_evaluation_interval INTEGER DEFAULT 1830,rfid_trend_threshold_min_scans INTEGER DEFAULT 550,rfid_smoothing_coefficient DOUBLE DEFAULT .8,rfid_number_of_null_values_to_average_scans INTEGER DEFAULT 2,rfid_number_of_trailing_null_values_to_cut INTEGER DEFAULT 1,rfid_require_activity_from_both_entry_and_exit BOOLEAN DEFAULT 1,rfid_debug_rfid BOOLEAN DEFAULT 0,image_row_height INTEGER DEFAULT 65,grid_row_height INTEGER DEFAULT 25,max_users_on_grid INTEGER DEFAULT 250,auto_exit_after_not_seen INTEGER DEFAULT 0,minimum_seconds_between_activities INTEGER DEFAULT 60,trend_evaluation_method INTEGER DEFAULT 0,difference_required_to_process DOUBLE DEFAULT .3,override_intervals TEXT DEFAULT '',rfid_same_side_entry_check_under DOUBLE DEFAULT .5, rfid_outside_scans_to_average_for_same_side INTEGER DEFAULT 2,event_duration_hours INTEGER DEFAULT 0,event_error_message TEXT DEFAULT '',require_scan_for_badges BOOLEAN DEFAULT 0,culture_code VARCHAR(12) DEFAULT '',enable_events BOOLEAN DEFAULT 0,mustering_site_zones TEXT DEFAULT '',mustering_site_zone_name TEXT DEFAULT '',status_access_granted_entry TEXT DEFAULT '',status_access_granted_exit TEXT DEFAULT '',barcode_only_numeric BOOLEAN DEFAULT 0,muster_remain_in_zone BOOLEAN DEFAULT 0,ssl_protocol INTEGER DEFAULT -1,allow_users_to_trust_certificates BOOLEAN DEFAULT 0,invalid_colors TEXT DEFAULT '',fp_max_retries INTEGER DEFAULT 0,parse_identiv_card_number BOOLEAN DEFAULT 0,identiv_formats VARCHAR(55) DEFAULT '',barcode_lookup_field VARCHAR(55) DEFAULT '',require_biometric_on_exit BOOLEAN DEFAULT 0)")
        htA.Add("fingerprints", "(id INTEGER PRIMARY KEY, user_id INTEGER(11), finger INTEGER(11), template BLOB, template_type VARCHAR(255), raw_data longvarbinary, created_locally BOOLEAN)")
        htA.Add("bio_engines", "(id INTEGER PRIMARY KEY, name VARCHAR(255))")
        htA.Add("users_last_zone", "(id INTEGER PRIMARY KEY, user_id INTEGER, zone_id INTEGER, current_zone_timestamp VARCHAR(30),created_locally BOOLEAN DEFAULT 0)")
        htA.Add("roles", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, is_admin BOOLEAN, can_login BOOLEAN)")
        ' versions holds one row per name (the name column is UNIQUE) and stores the table
        ' versions as well as the bookkeeping values users_offset and last_user_number.
        htA.Add("versions", "(id INTEGER PRIMARY KEY, name VARCHAR(255) UNIQUE, version VARCHAR(255))")
        htA.Add("zones", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, is_muster_point BOOLEAN, is_hazard_area BOOLEAN, zone_occupancy INTEGER,parent_zone_id INTEGER,updated_at VARCHAR(255), zone_outside BOOLEAN )")
        htA.Add("timezones", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, description TEXT, issues_warning BOOLEAN DEFAULT 0 NOT NULL, warning_message VARCHAR(255) )")
        htA.Add("timezone_intervals", "(id INTEGER PRIMARY KEY, timezone_id INTEGER(11), start_time TICKS, end_time TICKS, monday BOOLEAN DEFAULT 0,tuesday BOOLEAN DEFAULT 0,wednesday BOOLEAN DEFAULT 0,thursday BOOLEAN DEFAULT 0,friday BOOLEAN DEFAULT 0,saturday BOOLEAN DEFAULT 0,sunday BOOLEAN DEFAULT 0)")
        htA.Add("timezones_users", "(id INTEGER PRIMARY KEY, timezone_id INTEGER(11), user_id INTEGER(11) )")
        htA.Add("groups_readers", "(id INTEGER PRIMARY KEY, group_id INTEGER, reader_id INTEGER, timezone_id INTEGER)")
        htA.Add("watch_lists", "(id INTEGER PRIMARY KEY, always_deny BOOLEAN DEFAULT 0 NOT NULL, play_sound BOOLEAN DEFAULT 1 NOT NULL, vibrate BOOLEAN DEFAULT 0 NOT NULL, name VARCHAR(255), description TEXT)")
        htA.Add("events", "(id INTEGER PRIMARY KEY, name VARCHAR(255), display_expected_users DEFAULT 0 NOT NULL,single_scan_enabled  DEFAULT 0 NOT NULL,start_time TICKS, end_time TICKS, enable_ticketing BOOLEAN DEFAULT 0 NOT NULL)")
        htA.Add("events_zones", "(id INTEGER PRIMARY KEY, event_id INTEGER(11),zone_id INTEGER(11))")
        htA.Add("events_companies", "(id INTEGER PRIMARY KEY, event_id INTEGER(11),company_id INTEGER(11))")
        htA.Add("events_groups", "(id INTEGER PRIMARY KEY, event_id INTEGER(11),group_id INTEGER(11))")
        htA.Add("events_users", "(id INTEGER PRIMARY KEY, event_id INTEGER(11),user_id INTEGER(11))")
        htA.Add("event_activities", "(id INTEGER PRIMARY KEY, event_id INTEGER(11), reader_id INTEGER(11), zone_id INTEGER(11), badge_no VARCHAR(255),badge_id INTEGER(11), valid BOOLEAN DEFAULT 0 NOT NULL,invalid_reason VARCHAR(255),user_id INTEGER(11), user_name VARCHAR(255),timestamp TICKS, created_locally BOOLEAN DEFAULT 0)")

        Return htA
    End Function
#End Region

    ''' <summary>
    ''' Copies the whole open database into a file named after dbName using SQLite's online backup.
    ''' The page count -1 copies every page in one step, and opening the target connection creates
    ''' the file if it does not exist.
    ''' </summary>
    Public Function DownloadDatabase(dbName As String)

        Using disk As New SQLite.SQLiteConnection(String.Format("Data Source=c:\ralvaria\" & dbName & ".db3; Version=3;"))
            disk.Open()
            m_readerDBConnection.BackupDatabase(disk, "main", "main", -1, Nothing, 0)
        End Using
    End Function
End Class
