Imports CsvHelper
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Utilities
Imports Ralvaria.Encryption
Imports System.Data.SQLite
Public Class frmManyReadersTest
    ''' <summary>
    ''' Master list of reader objects, created in Load and changed only on the UI thread. The two
    ''' GUID dictionaries index into it. Background work (CSV write, checksum refresh, comparison
    ''' report) gets a copied snapshot instead of the live list.
    ''' </summary>
    Public lstLightReaderObjects As List(Of cLightReader) = Nothing
    ''' <summary>
    ''' Several places build paths by plain string concatenation (DataLocation &amp; name), so this
    ''' value must end with a path separator. Load appends a backslash to a /data_location override
    ''' for that reason.
    ''' </summary>
    Private DataLocation As String = modGeneral.GetAndCreateAppDataPath(True)
    Private ReaderCSVFileName As String = "readers.csv"
    ''' <summary>
    ''' Stays True until the end of Load. Every settings handler checks it, so filling the controls
    ''' from My.Settings does not save those values straight back or push them to readers.
    ''' </summary>
    Private m_bFormLoading As Boolean = True
    ''' <summary>
    ''' Turned on by a /debug command-line argument and passed unchanged into each reader's
    ''' constructor.
    ''' </summary>
    Private m_bDebugDatabases As Boolean = False
    Private m_timerAutoAddReader As System.Windows.Forms.Timer
    ''' <summary>
    ''' Guards m_bAddReadersRunning. AddReaders can be started by both the button and the auto-add
    ''' timer, and only one batch may run at a time.
    ''' </summary>
    Private ReadOnly m_addReadersLock As New Object()
    Private m_bAddReadersRunning As Boolean = False
    ''' <summary>
    ''' Keys are GUIDs trimmed by NormalizeGuid and compared case-insensitively. Readers with an
    ''' empty GUID are never stored here and can only be found by name.
    ''' </summary>
    Private ReadOnly m_readerByGuid As New Dictionary(Of String, cLightReader)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Maps a normalized GUID to its list row. Rows also carry the same GUID in Tag, so the map can
    ''' be rebuilt by scanning the rows.
    ''' </summary>
    Private ReadOnly m_lviByGuid As New Dictionary(Of String, ListViewItem)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Serializes WriteAllReaderRecordsToDisk. Two concurrent writers would otherwise share the
    ''' same .tmp and .bak file names.
    ''' </summary>
    Private ReadOnly m_readerCsvWriteLock As New Object

    ''' <summary>
    ''' Grid updates from any thread go into m_pendingUiCommands under this lock. m_uiFlushTimer
    ''' then drains the queue on the UI thread in batches.
    ''' </summary>
    Private ReadOnly m_uiCommandLock As New Object
    Private ReadOnly m_pendingUiCommands As New Queue(Of Action)
    Private m_uiFlushTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Checksums are cut to this many leading characters for the grid.
    ''' </summary>
    Private Const CHECKSUM_DISPLAY_LEN As Integer = 8
    ''' <summary>
    ''' Upper bound on concurrent reader constructors, further capped by processor count. With 4
    ''' cores the cap is 4; with 16 cores it stays 6.
    ''' </summary>
    Private Const MAX_PARALLEL_READER_CREATION As Integer = 6
    ''' <summary>
    ''' With a flush every 100 ms and at most 500 commands per tick, the grid applies up to about
    ''' 5000 queued updates per second. Anything beyond that waits in the queue for later ticks.
    ''' </summary>
    Private Const UI_UPDATE_FLUSH_MS As Integer = 100
    Private Const UI_UPDATE_MAX_PER_TICK As Integer = 500
    ''' <summary>
    ''' Endpoint that TryGetLatestInstallerInfo posts the current build number to.
    ''' </summary>
    Private Const UPDATE_API_URL As String = "https://updates.example/api/v1/downloads/products/YOUR_PRODUCT_ID/latest"
    ''' <summary>
    ''' Measures from RestartSWTimer until every grid row shows "DL Success", which is when
    ''' StopStopWatchAndReport is reached.
    ''' </summary>
    Private swTimer As New Stopwatch()

    ''' <summary>
    ''' Constructor inputs for one reader, gathered before Parallel.For so worker threads read only
    ''' these values and never touch controls. Plans from the CSV carry the stored ID and
    ''' credential; new readers use -1 and an empty credential.
    ''' </summary>
    Private Class ReaderCreatePlan
        Public Property Name As String
        Public Property Guid As String
        Public Property ReaderID As Integer
        Public Property Credential As String
    End Class

    Private Function NormalizeGuid(sGuid As String) As String
        ' Null becomes "" and surrounding whitespace is trimmed. Case is left alone because the
        ' dictionaries and GUID comparisons here ignore case.
        Return If(sGuid, "").Trim()
    End Function

    ''' <summary>
    ''' A later reader with the same GUID overwrites the earlier entry, so only the last one is
    ''' found by GUID. Readers with an empty GUID are skipped.
    ''' </summary>
    Private Sub TrackReaderByGuid(cl As cLightReader)
        If cl Is Nothing Then Return

        Dim sGuid As String = NormalizeGuid(cl.GUID)
        If String.IsNullOrEmpty(sGuid) Then Return
        m_readerByGuid(sGuid) = cl
    End Sub

    Private Sub UntrackReaderByGuid(cl As cLightReader)
        If cl Is Nothing Then Return

        Dim sGuid As String = NormalizeGuid(cl.GUID)
        If String.IsNullOrEmpty(sGuid) Then Return
        m_readerByGuid.Remove(sGuid)
    End Sub

    ''' <summary>
    ''' Rebuilds the reader map entirely from lstLightReaderObjects, dropping any stale entries.
    ''' </summary>
    Private Sub ResetReaderLookup()
        m_readerByGuid.Clear()
        For Each cl As cLightReader In lstLightReaderObjects
            TrackReaderByGuid(cl)
        Next
    End Sub

    ''' <summary>
    ''' The normalized GUID is stored in Tag so FindCLByListViewItem and the delete handlers can
    ''' read it back from a row. A reader without a GUID gets no Tag, and its row is matched by name
    ''' instead.
    ''' </summary>
    Private Sub TrackListItemByGuid(cl As cLightReader, lvi As ListViewItem)
        If cl Is Nothing OrElse lvi Is Nothing Then Return

        Dim sGuid As String = NormalizeGuid(cl.GUID)
        If String.IsNullOrEmpty(sGuid) Then Return

        lvi.Tag = sGuid
        m_lviByGuid(sGuid) = lvi
    End Sub

    ''' <summary>
    ''' Removes only the row mapping; the ListView item itself is removed by the caller.
    ''' </summary>
    Private Sub UntrackListItemByGuid(sGuid As String)
        sGuid = NormalizeGuid(sGuid)
        If String.IsNullOrEmpty(sGuid) Then Return
        m_lviByGuid.Remove(sGuid)
    End Sub

    Private Sub UntrackListItemByGuid(cl As cLightReader)
        If cl Is Nothing Then Return
        UntrackListItemByGuid(cl.GUID)
    End Sub

    ''' <summary>
    ''' Creates the WinForms timer lazily and leaves it stopped. It is only ever created from the UI
    ''' thread, because EnqueueUICommand marshals there first, so its Tick runs on the UI message
    ''' loop.
    ''' </summary>
    Private Sub EnsureUIFlushTimer()
        If m_uiFlushTimer Is Nothing Then
            m_uiFlushTimer = New System.Windows.Forms.Timer()
            m_uiFlushTimer.Interval = UI_UPDATE_FLUSH_MS
            AddHandler m_uiFlushTimer.Tick, AddressOf FlushPendingUICommands
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread. The command is queued under the lock first, and then the
    ''' flush timer is started on the UI thread. If the form is already disposed, the command stays
    ''' queued but no timer is started.
    ''' </summary>
    Private Sub EnqueueUICommand(uiAction As Action)
        If uiAction Is Nothing Then Return

        SyncLock m_uiCommandLock
            m_pendingUiCommands.Enqueue(uiAction)
        End SyncLock

        If IsDisposed Then Return

        ' Called from a worker thread: starting the timer is posted to the UI thread, since the
        ' timer and its Tick belong to the UI message loop.
        If InvokeRequired Then
            BeginInvoke(CType(Sub()
                                 EnsureUIFlushTimer()
                                 If Not m_uiFlushTimer.Enabled Then
                                     m_uiFlushTimer.Start()
                                 End If
                             End Sub, MethodInvoker))
            Return
        End If

        EnsureUIFlushTimer()
        If Not m_uiFlushTimer.Enabled Then
            m_uiFlushTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Tick handler. It moves up to UI_UPDATE_MAX_PER_TICK commands out under the lock and runs
    ''' them after releasing it, so a command that queues more work cannot deadlock. With 1200
    ''' queued, ticks run 500, 500 and 200; the next tick finds nothing and stops the timer.
    ''' </summary>
    Private Sub FlushPendingUICommands(sender As Object, e As EventArgs)
        Dim commands As New List(Of Action)
        SyncLock m_uiCommandLock
            Dim iToDequeue As Integer = Math.Min(UI_UPDATE_MAX_PER_TICK, m_pendingUiCommands.Count)
            For i As Integer = 1 To iToDequeue
                commands.Add(m_pendingUiCommands.Dequeue())
            Next
        End SyncLock

        ' An empty queue stops the timer; the next EnqueueUICommand starts it again.
        If commands.Count = 0 Then
            If m_uiFlushTimer IsNot Nothing Then
                m_uiFlushTimer.Stop()
            End If
            Return
        End If

        ' BeginUpdate/EndUpdate wraps the whole batch so the list repaints once per tick rather
        ' than once per cell change.
        lsvReaders.BeginUpdate()
        Try
            For Each command As Action In commands
                ' Each command has its own Try, so one failing command does not drop the rest of
                ' the batch.
                Try
                    command()
                Catch ex As Exception
                    'Skip stale rows/controls during teardown.
                End Try
            Next
        Finally
            lsvReaders.EndUpdate()
        End Try

        ' Checks the queue again after running the batch: leftovers beyond the per-tick cap, or
        ' commands queued meanwhile, keep the timer running.
        Dim bHasPending As Boolean = False
        SyncLock m_uiCommandLock
            bHasPending = (m_pendingUiCommands.Count > 0)
        End SyncLock

        If Not bHasPending AndAlso m_uiFlushTimer IsNot Nothing Then
            m_uiFlushTimer.Stop()
        End If
    End Sub


    ''' <summary>
    ''' Copies user settings from a previous build once, guarded by the UpgradeRequired flag, and
    ''' saves them. Any failure leaves the current settings as they are and loading continues.
    ''' </summary>
    Private Sub UpgradeSettingsIfNeeded()
        Try
            If My.Settings.UpgradeRequired Then
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Startup runs in this order: read command-line overrides, copy saved settings into the
    ''' controls, read readers.csv, build readers in parallel, attach handlers, fill the grid.
    ''' Readers are not started here; the Shown handler starts them once the form is visible.
    ''' </summary>
    Private Sub frmManyReadersTest_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        'Set any defaults from the command line
        Dim sCustomLocation As String = ""
        Dim sServerIP As String = ""
        ' Prefixes are matched case-insensitively, but the value keeps its original case.
        ' "/DATA_LOCATION=D:\Readers" gives "D:\Readers", which becomes "D:\Readers\" below. Any
        ' argument that starts with /debug turns on database debugging.
        For Each sArg As String In System.Environment.GetCommandLineArgs()
            If sArg.ToLower().StartsWith("/data_location=") Then
                sCustomLocation = sArg.Substring("/data_location=".Length)
            ElseIf sArg.ToLower().StartsWith("/server_ip=") Then
                sServerIP = sArg.Substring("/server_ip=".Length)
            ElseIf sArg.ToLower().StartsWith("/debug") Then
                m_bDebugDatabases = True
            End If
        Next

        ' An empty or nonexistent custom path keeps the default DataLocation.
        If System.IO.Directory.Exists(sCustomLocation) Then
            If Not sCustomLocation.EndsWith("\") Then
                sCustomLocation &= "\"
            End If
            DataLocation = sCustomLocation
        End If

        ' Runs before the My.Settings reads below so they see any upgraded values.
        UpgradeSettingsIfNeeded()

        'These are the default arguments applied if nothing is changed
        txtServerIP.Text = My.Settings.ServerIP
        ' A command-line server IP overrides the saved one for this run. Because m_bFormLoading is
        ' still True, the override is not written back to settings.
        If Not String.IsNullOrWhiteSpace(sServerIP) Then
            txtServerIP.Text = sServerIP
        End If
        txtPort.Text = My.Settings.ServerPort
        txtHTTPSPort.Text = My.Settings.ServerSSLPort
        txtWebsocketPort.Text = My.Settings.WebsocketPort
        chkUseSSL.Checked = My.Settings.UseSSL
        txtUsername.Text = My.Settings.Username
        txtPassword.Text = My.Settings.Password
        nudUpdateinS.Value = My.Settings.UpdateInS
        nudStartingReaderNumber.Value = My.Settings.StartingReaderNumber
        nudSendActivityInS.Value = 0 'Don't send commands and configuration when starting the reader, give it some time to download everything and load empty.  My.Settings.SendActivityInSeconds Don't read from persistent setting so it's never auto-on when you start the app.
        nudNumReadersToAdd.Value = My.Settings.NumReadersToAdd
        chkDataMatch.Checked = My.Settings.CheckDataMatches
        chkShowChecksums.Checked = My.Settings.ShowChecksums
        chkInMemoryDatabase.Checked = My.Settings.InMemoryDB
        ' Produces "Add 1 Reader" or "Add 5 Readers"; nudNumReadersToAdd_ValueChanged uses the
        ' same expression.
        btnAddReaders.Text = "Add " & nudNumReadersToAdd.Value & " Reader" & IIf(nudNumReadersToAdd.Value > 1, "s", "")

        lstLightReaderObjects = New List(Of cLightReader)

        'Do we need to reload the previous set of readers? Set them run them, etc...
        Dim sServer As String = txtServerIP.Text
        Dim sPort As String = txtPort.Text
        Dim sHttpsPort As String = txtHTTPSPort.Text
        Dim sWebsocketPort As String = txtWebsocketPort.Text
        Dim bUseSSL As Boolean = chkUseSSL.Checked
        Dim sUsername As String = txtUsername.Text
        Dim sPassword As String = txtPassword.Text
        Dim iSecondsUpdate As Integer = nudUpdateinS.Value
        Dim iSecondsSendActivity As Integer = nudSendActivityInS.Value
        Dim bInMemory As Boolean = chkInMemoryDatabase.Checked
        Dim bDebugDatabases As Boolean = m_bDebugDatabases
        Dim sDataLocation As String = DataLocation
        ' A single ActivitySendArguments instance is passed to every reader built here.
        Dim actArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()

        ' If readers.csv is missing or unreadable, the exception lands in the empty Catch. The
        ' grid fill and stopwatch restart are then skipped, and the form finishes loading with no
        ' readers.
        Try
            Dim lstCreatePlans As New List(Of ReaderCreatePlan)()
            Using zFile As New System.IO.StreamReader(DataLocation & ReaderCSVFileName)
                Using csv = New CsvReader(zFile, CultureInfo.CurrentCulture, False)
                    'Do work with zFile and csv here
                    csv.Read()
                    csv.ReadHeader()
                    Dim sName As String = ""
                    Dim sGuid As String = ""
                    Dim sCred As String = ""
                    Dim iID As Integer = -1
                    While csv.Read()
                        sName = ""
                        sGuid = ""
                        sCred = ""
                        iID = -1

                        Dim sID As String = csv.GetField("ID")
                        sGuid = csv.GetField("GUID")
                        sName = csv.GetField("Name")
                        sCred = csv.GetField("Credential")

                        ' If the ID text is not a number, TryParse sets iID to 0, not the -1
                        ' assigned above. A blank ID therefore loads as 0.
                        Int32.TryParse(sID, iID)

                        lstCreatePlans.Add(New ReaderCreatePlan With {
                            .Name = sName,
                            .Guid = sGuid,
                            .ReaderID = iID,
                            .Credential = sCred
                        })

                    End While

                End Using
            End Using

            If lstCreatePlans.Count > 0 Then
                ' Each plan has its own array slot, so results keep the CSV order whichever thread
                ' finishes first. No lock is needed because each slot is written by one iteration
                ' only.
                Dim lstCLs(lstCreatePlans.Count - 1) As cLightReader
                ' Degree of parallelism is min(6, cores), never below 1.
                Dim iMaxParallelCreates As Integer = Math.Max(1, Math.Min(MAX_PARALLEL_READER_CREATION, Environment.ProcessorCount))
                Parallel.For(0, lstCreatePlans.Count, New ParallelOptions With {
                    .MaxDegreeOfParallelism = iMaxParallelCreates
                }, Sub(i As Integer)
                       Dim plan As ReaderCreatePlan = lstCreatePlans(i)
                       Try
                           ' If a constructor throws, its slot stays Nothing and that row is
                           ' skipped below without being reported.
                           Dim cl As New cLightReader(sServer, sPort, sHttpsPort, sWebsocketPort, bUseSSL, plan.Name, plan.Guid, sUsername, sPassword, plan.ReaderID, plan.Credential, iSecondsUpdate, iSecondsSendActivity, BuildDBLocation(bInMemory, plan.Name), actArgs, bDebugDatabases, sDataLocation)
                           lstCLs(i) = cl
                       Catch eBuildReader As Exception
                       End Try
                   End Sub)

                ' Parallel.For has returned by now, so handlers are attached and the shared list
                ' and map are changed sequentially on the UI thread. Handlers are attached before
                ' the Shown handler starts the streams, so early events are not missed.
                For Each cl As cLightReader In lstCLs
                    If cl Is Nothing Then Continue For
                    AddHandlers(cl)
                    lstLightReaderObjects.Add(cl)
                    TrackReaderByGuid(cl)
                Next
            End If

            ' LoadListToGrid also rebuilds the GUID maps and queues the count and checksum
            ' refreshes for these rows.
            LoadListToGrid()
            UpdateChecksumColumnVisibility()
            RestartSWTimer()
        Catch ex As Exception
        End Try

        ' The flag is cleared only after every control has been set, so from here on user edits
        ' are saved.
        m_bFormLoading = False
        UpdateChecksumColumnVisibility()
        EnsureUIFlushTimer()
        UpdateReaderSummaryLabel()

    End Sub

    ''' <summary>
    ''' By now m_bFormLoading is False, so unchecking auto-add runs StopAutoAddTimer, which does
    ''' nothing while no timer exists. Streams start only after the window is shown.
    ''' </summary>
    Private Sub frmManyReadersTest_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        chkAutoAddReader.Checked = False
        StartAllReaders()
    End Sub

    Private Sub StartAllReaders()
        StartReadersWithStagger(lstLightReaderObjects)
    End Sub

    ''' <summary>
    ''' Non-null readers are copied into a new list on the caller's thread, so the background loop
    ''' never enumerates the shared list. One task starts the streams with a delay between them: 50
    ''' readers at 20 ms span about 980 ms (49 gaps). A failed start does not stop the remaining
    ''' readers.
    ''' </summary>
    Private Sub StartReadersWithStagger(lstReaders As IEnumerable(Of cLightReader), Optional iDelayBetweenStartsMs As Integer = 20)
        If lstReaders Is Nothing Then Return
        Dim lstSafe As New List(Of cLightReader)
        For Each cl As cLightReader In lstReaders
            If cl IsNot Nothing Then
                lstSafe.Add(cl)
            End If
        Next

        If lstSafe.Count = 0 Then Return

        Task.Run(Sub()
                     For i As Integer = 0 To lstSafe.Count - 1
                         If i > 0 AndAlso iDelayBetweenStartsMs > 0 Then
                             Thread.Sleep(iDelayBetweenStartsMs)
                         End If
                         Try
                             lstSafe(i).StartReaderStream()
                         Catch ex As Exception
                         End Try
                     Next
                 End Sub)
    End Sub

    ''' <summary>
    ''' Parses the digits after the last space. "Reader 007" gives 7 and "Reader -3" gives -3.
    ''' "Reader", "Reader " (space last) and "Reader x" return False with iReaderNumber 0.
    ''' </summary>
    Private Function TryParseReaderNumber(sName As String, ByRef iReaderNumber As Integer) As Boolean
        iReaderNumber = 0
        If String.IsNullOrEmpty(sName) Then Return False

        Dim iSpaceIdx As Integer = sName.LastIndexOf(" "c)
        If iSpaceIdx < 0 OrElse iSpaceIdx >= sName.Length - 1 Then Return False

        Return Int32.TryParse(sName.Substring(iSpaceIdx + 1), iReaderNumber)
    End Function


    ''' <summary>
    ''' Names that do not end in a number are simply ignored.
    ''' </summary>
    Private Function BuildUsedReaderNumberSet() As HashSet(Of Integer)
        Dim hsUsed As New HashSet(Of Integer)
        For Each cl As cLightReader In lstLightReaderObjects
            Dim iNum As Integer = 0
            If TryParseReaderNumber(cl.Name, iNum) Then
                hsUsed.Add(iNum)
            End If
        Next
        Return hsUsed
    End Function


    ''' <summary>
    ''' Scans upward from iStartAt past taken numbers: starting at 1 with {1, 2, 4} taken, it
    ''' returns 3.
    ''' </summary>
    Private Function FindNextAvailableReaderNumber(iStartAt As Integer, hsUsedNumbers As HashSet(Of Integer)) As Integer
        Dim iNumber As Integer = iStartAt
        While hsUsedNumbers.Contains(iNumber)
            iNumber += 1
        End While
        Return iNumber
    End Function

    ''' <summary>
    ''' Sleeps a random 10 to iMaxDelay-1 ms, since Random.Next excludes its upper bound; iMaxDelay
    ''' must be at least 10 or Next throws. The caller's thread is blocked for that time.
    ''' </summary>
    Private Sub FuzzDelay(Optional iMaxDelay As Integer = 200)
        Dim iNumMS As Integer = New Random().Next(10, iMaxDelay)
        Thread.Sleep(iNumMS)
    End Sub

    ''' <summary>
    ''' ":memory:" selects an SQLite in-memory database, and RemoveFromLRList checks for the same
    ''' string to skip deleting a file. Otherwise spaces in the name become underscores: "Reader
    ''' 007" maps to DataLocation &amp; "Reader_007.db3".
    ''' </summary>
    Private Function BuildDBLocation(bInMem As Boolean, sReaderName As String) As String
        If bInMem Then
            Return ":memory:"
        Else
            Return DataLocation & sReaderName.Replace(" ", "_") & ".db3"
        End If
    End Function

    ''' <summary>
    ''' Writes every reader to a .tmp file first and then swaps it in, so readers.csv is never left
    ''' half-written. The list is copied under the lock so the CsvWriter enumerates a stable
    ''' snapshot. Exceptions reach the caller; the Finally only removes a leftover .tmp.
    ''' </summary>
    Private Sub WriteAllReaderRecordsToDisk()
        Dim sReaderFilePath As String = Path.Combine(DataLocation, ReaderCSVFileName)
        Dim sTempFilePath As String = sReaderFilePath & ".tmp"
        Dim sBackupFilePath As String = sReaderFilePath & ".bak"

        SyncLock m_readerCsvWriteLock
            Try
                Dim lstSnapshot As New List(Of cLightReader)(lstLightReaderObjects)
                Using zFile = New StreamWriter(sTempFilePath, False)
                    Using csv = New CsvWriter(zFile, CultureInfo.CurrentCulture, False)
                        'Do work with csv here
                        csv.WriteRecords(lstSnapshot)
                    End Using
                End Using

                If File.Exists(sReaderFilePath) Then
                    ' A .bak left over from an earlier interrupted write is removed before
                    ' File.Replace, which then uses that name for the old file during the swap.
                    If File.Exists(sBackupFilePath) Then
                        File.Delete(sBackupFilePath)
                    End If
                    ' The swap keeps the previous contents as .bak, and that backup is deleted
                    ' once the swap succeeds.
                    File.Replace(sTempFilePath, sReaderFilePath, sBackupFilePath, True)
                    If File.Exists(sBackupFilePath) Then
                        File.Delete(sBackupFilePath)
                    End If
                Else
                    ' On the first save there is nothing to replace, so the temp file is simply
                    ' renamed.
                    File.Move(sTempFilePath, sReaderFilePath)
                End If
            Finally
                If File.Exists(sTempFilePath) Then
                    Try
                        File.Delete(sTempFilePath)
                    Catch
                    End Try
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every reader event is routed to one of the handlers below. None of them changes controls
    ''' directly; they queue work through EnqueueUICommand, so the events may be raised from any
    ''' thread.
    ''' </summary>
    Private Sub AddHandlers(o As cLightReader)
        ' Handler for progress updates
        AddHandler o.DownloadProgress, AddressOf DownloadProgressHandler
        AddHandler o.InvalidCredential, AddressOf InvalidCredentialHandler
        AddHandler o.SynchronizationStart, AddressOf SynchronizationStartHandler
        AddHandler o.SynchronizationDone, AddressOf SynchronizationDoneHandler
        AddHandler o.ReaderStreamConnected, AddressOf ReaderStreamConnectedHandler
        AddHandler o.ReaderStreamDisconnected, AddressOf ReaderStreamDisconnectedHandler
        AddHandler o.ServerVersionReceived, AddressOf ServerVersionReceivedHandler
        AddHandler o.ReaderSetupRun, AddressOf ReaderSetupRunHandler
        AddHandler o.ReaderIDSet, AddressOf ReaderIDSetHandler
        AddHandler o.TableUpdated, AddressOf TableUpdatedHandler
        AddHandler o.ActivitiesSent, AddressOf ActivitiesSentHandler
        AddHandler o.ActivitiesSendStarting, AddressOf ActivitiesSendStartingHandler
    End Sub

    Private Sub ServerVersionReceivedHandler(sender As Object, sMsg As String)
    End Sub

    ''' <summary>
    ''' Stream up or down only changes the STREAM cell and the online/offline summary.
    ''' </summary>
    Private Sub ReaderStreamDisconnectedHandler(sender As Object)
        SetListViewReaderStream(CType(sender, cLightReader), False)
    End Sub

    Private Sub ReaderStreamConnectedHandler(sender As Object)
        SetListViewReaderStream(CType(sender, cLightReader), True)
    End Sub

    ''' <summary>
    ''' Progress is shown as "read/total" in the DOWNLOAD column.
    ''' </summary>
    Private Sub DownloadProgressHandler(sender As Object, iRead As Integer, iTotal As Integer)
        SetListViewDownloadProgress(CType(sender, cLightReader), iRead, iTotal)
    End Sub

    Private Sub ReaderIDSetHandler(sender As Object, iReaderID As Integer)
        SetListViewReaderID(CType(sender, cLightReader), iReaderID)
    End Sub

    ''' <summary>
    ''' A failed setup (bRet False) is shown as a bad credential, with the setup message as the cell
    ''' text.
    ''' </summary>
    Private Sub ReaderSetupRunHandler(sender As Object, bRet As Boolean, sMsg As String)
        SetListViewInvalidCredential(CType(sender, cLightReader), Not bRet, sMsg)
    End Sub

    Private Sub InvalidCredentialHandler(sender As Object)
        SetListViewInvalidCredential(CType(sender, cLightReader), True)
    End Sub

    ''' <summary>
    ''' Passing 0/0 makes SetListViewDownloadProgress show "DL Starting", marking the start of a new
    ''' sync in the grid.
    ''' </summary>
    Private Sub SynchronizationStartHandler(sender As Object, sErr As String)
        SetListViewDownloadProgress(CType(sender, cLightReader), 0, 0)
    End Sub

    ''' <summary>
    ''' The checksum is recomputed only after a successful sync, and only while the checksum column
    ''' is visible.
    ''' </summary>
    Private Sub SynchronizationDoneHandler(sender As Object, bSuccess As Boolean, sErr As String)
        SetListViewDownloadDone(CType(sender, cLightReader), bSuccess, sErr)
        If bSuccess AndAlso chkShowChecksums.Checked Then
            QueueRefreshChecksumForReader(CType(sender, cLightReader))
        End If
    End Sub

    ''' <summary>
    ''' Activity sending shares the DOWNLOAD cell with sync status, overwriting it until the next
    ''' sync event.
    ''' </summary>
    Private Sub ActivitiesSendStartingHandler(sender As Object)
        SetListViewNumActivitiesSendStarting(CType(sender, cLightReader))
    End Sub

    Private Sub ActivitiesSentHandler(sender As Object, iNumActivities As Integer)
        SetListViewNumActivitiesSent(CType(sender, cLightReader), iNumActivities)
    End Sub

    ''' <summary>
    ''' Only the row count for the changed table is refreshed. The count query runs on the thread
    ''' pool so it blocks neither the raising thread nor the UI thread, and only the text assignment
    ''' is queued. "pictures" passes the outer filter but has no column, so iGridCol stays -1 and
    ''' nothing is queued.
    ''' </summary>
    Private Sub TableUpdatedHandler(sender As Object, sTableName As String, lstInserted As List(Of Integer), lstUpdated As List(Of Integer), lstDeleted As List(Of Integer))
        Select Case sTableName
            Case "users", "users_last_zone", "muster_activities", "zones", "readers", "doors", "pictures"
                Dim cl As cLightReader = TryCast(sender, cLightReader)
                If cl IsNot Nothing Then
                    ThreadPool.QueueUserWorkItem(Sub(state)
                                                     Dim iGridCol As Integer = -1
                                                     Dim sText As String = ""
                                                     Select Case sTableName
                                                         Case "users"
                                                             iGridCol = CL_SUBITEMS.USERS
                                                             sText = cl.GetTableCount("users")
                                                         Case "users_last_zone"
                                                             iGridCol = CL_SUBITEMS.OCCUPANCY
                                                             sText = cl.GetZoneOccupancyCount()
                                                         Case "muster_activities"
                                                             iGridCol = CL_SUBITEMS.MUSTER_ACTIVITIES
                                                             sText = cl.GetTableCount("muster_activities")
                                                         Case "zones"
                                                             iGridCol = CL_SUBITEMS.ZONES
                                                             sText = cl.GetTableCount("zones")
                                                         Case "readers"
                                                             iGridCol = CL_SUBITEMS.READERS
                                                             sText = cl.GetTableCount("readers")
                                                         Case "doors"
                                                             iGridCol = CL_SUBITEMS.DOORS
                                                             sText = cl.GetTableCount("doors")
                                                     End Select

                                                     ' Only the finished count text crosses to the UI
                                                     ' thread; the row is looked up when the command
                                                     ' runs, so a row deleted in between is simply not
                                                     ' found.
                                                     If iGridCol >= 0 Then
                                                         EnqueueUICommand(Sub()
                                                                              Dim lviRead As ListViewItem = FindLVIForReader(cl)
                                                                              If lviRead IsNot Nothing Then
                                                                                  lviRead.SubItems(iGridCol).Text = sText
                                                                              End If
                                                                          End Sub)
                                                     End If
                                                 End Sub)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sub-item indexes into each grid row. NAME (0) is the item's own text. The order must match
    ''' the SubItems.Add sequence in AddSingleCLToListView and the designer's column order, so a new
    ''' column needs all three changed together.
    ''' </summary>
    Private Enum CL_SUBITEMS
        NAME = 0
        ID
        STREAM
        CRED
        USERS
        OCCUPANCY
        MUSTER_ACTIVITIES
        ZONES
        READERS
        DOORS
        ACTIVITIES
        CHECKSUM
        DOWNLOAD
    End Enum

    Public Delegate Sub SetListViewChecksumDelegate(cl As cLightReader, sChecksum As String)
    Public Delegate Sub SetListViewDownloadDoneDelegate(cl As cLightReader, bSuccess As Boolean, sErr As String)
    Public Delegate Sub SetListViewDownloadProgressDelegate(cl As cLightReader, iRead As Integer, iTotal As Integer)
    Public Delegate Sub SetListViewInvalidCredentialDelegate(cl As cLightReader, bInvalid As Boolean, sMsg As String)
    Public Delegate Sub SetListViewNumActivitiesSendStartingDelegate(cl As cLightReader)
    Public Delegate Sub SetListViewNumActivitiesSentDelegate(cl As cLightReader, iNumSent As Integer)
    Public Delegate Sub SetListViewReaderIDDelegate(cl As cLightReader, iReaderID As Integer)
    Public Delegate Sub SetListViewReaderStreamDelegate(cl As cLightReader, bStreamOK As Boolean)
    Public Delegate Sub SetListViewTableUpdatedDelegate(cl As cLightReader, sTableName As String, lstInserted As List(Of Integer), lstUpdated As List(Of Integer), lstDeleted As List(Of Integer))

    Private Sub SetListViewTableUpdated(cl As cLightReader, sTableName As String, lstInserted As List(Of Integer), lstUpdated As List(Of Integer), lstDeleted As List(Of Integer))
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 Select Case sTableName
                                     Case "users"
                                         lviRead.SubItems(CL_SUBITEMS.USERS).Text = cl.GetTableCount("users")
                                     Case "users_last_zone"
                                         lviRead.SubItems(CL_SUBITEMS.OCCUPANCY).Text = cl.GetZoneOccupancyCount()
                                     Case "muster_activities"
                                         lviRead.SubItems(CL_SUBITEMS.MUSTER_ACTIVITIES).Text = cl.GetTableCount("muster_activities")
                                     Case "zones"
                                         lviRead.SubItems(CL_SUBITEMS.ZONES).Text = cl.GetTableCount("zones")
                                     Case "readers"
                                         lviRead.SubItems(CL_SUBITEMS.READERS).Text = cl.GetTableCount("readers")
                                     Case "doors"
                                         lviRead.SubItems(CL_SUBITEMS.DOORS).Text = cl.GetTableCount("doors")
                                 End Select
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' Purple "Sending Activity" replaces the download status, so that row no longer counts as "DL
    ''' Success" in the all-success check until its next sync completes.
    ''' </summary>
    Private Sub SetListViewNumActivitiesSendStarting(cl As cLightReader)
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "Sending Activity"
                                 lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.Purple
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' Keeps a running total in the cell: Val reads the leading number ("" gives 0), so "12" plus 5
    ''' sent shows 17. The count restarts at 0 whenever the grid is rebuilt.
    ''' </summary>
    Private Sub SetListViewNumActivitiesSent(cl As cLightReader, iNumSent As Integer)
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 Dim iCurrentNumActivity As Integer = CInt(Val(lviRead.SubItems(CL_SUBITEMS.ACTIVITIES).Text))
                                 lviRead.SubItems(CL_SUBITEMS.ACTIVITIES).Text = iCurrentNumActivity + iNumSent
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' Only when both values are positive is progress shown; 30 of 120 shows "30/120" in green,
    ''' while 0/0 from SynchronizationStartHandler shows "DL Starting" in yellow.
    ''' </summary>
    Private Sub SetListViewDownloadProgress(cl As cLightReader, iRead As Integer, iTotal As Integer)
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 If iRead > 0 And iTotal > 0 Then
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).Text = iRead & "/" & iTotal
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.LimeGreen
                                 Else
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "DL Starting"
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.Yellow
                                 End If
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' On failure the cell shows the error text in red. After updating this row, every row is
    ''' scanned, and the stopwatch is reported only if all of them show green "DL Success", so the
    ''' report fires when the last reader in a round finishes. With no rows the loop never runs and
    ''' bAllSuccess stays False.
    ''' </summary>
    Private Sub SetListViewDownloadDone(cl As cLightReader, bSuccess As Boolean, sErr As String)
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 If bSuccess Then
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "DL Success"
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.LimeGreen
                                 Else
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).Text = sErr
                                     lviRead.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.Red
                                 End If

                                 Dim bAllSuccess As Boolean = False
                                 For Each lvi As ListViewItem In lsvReaders.Items
                                     If lvi.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.LimeGreen AndAlso lvi.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "DL Success" Then
                                         bAllSuccess = True
                                     Else
                                         bAllSuccess = False
                                         Exit For
                                     End If
                                 Next

                                 If bAllSuccess Then
                                     Me.StopStopWatchAndReport()
                                 End If
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' Without a message the cell says "Bad". Otherwise text after "failure :" is kept, with line
    ''' breaks turned into spaces. InStr is 1-based, so "Setup failure : bad key" gives 7, and
    ''' Substring(7 + 8) skips the 9-character marker, leaving "bad key".
    ''' </summary>
    Private Sub SetListViewInvalidCredential(cl As cLightReader, bInvalid As Boolean, Optional sMsg As String = "")
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 If bInvalid Then
                                     Dim sCredText As String = "Bad"
                                     If Not String.IsNullOrEmpty(sMsg) Then
                                         Dim sFailureMsg As String = sMsg.Trim()
                                         Dim iFailureIdx As Integer = InStr(sFailureMsg.ToLower(), "failure :")
                                         If iFailureIdx > 0 Then
                                             sFailureMsg = sFailureMsg.Substring(iFailureIdx + 8).Trim()
                                         End If
                                         sFailureMsg = sFailureMsg.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
                                         If Not String.IsNullOrEmpty(sFailureMsg) Then
                                             sCredText = sFailureMsg
                                         End If
                                     End If
                                     lviRead.SubItems(CL_SUBITEMS.CRED).Text = sCredText
                                     lviRead.SubItems(CL_SUBITEMS.CRED).BackColor = Color.Orange
                                 Else
                                     lviRead.SubItems(CL_SUBITEMS.CRED).Text = "OK"
                                     lviRead.SubItems(CL_SUBITEMS.CRED).BackColor = Color.LimeGreen
                                 End If

                                 ' The CSV is rewritten after each credential result so the file
                                 ' holds the reader's current values. The write runs on the UI
                                 ' thread inside the flush batch, and an exception from it is
                                 ' absorbed by that batch's per-command Try.
                                 WriteAllReaderRecordsToDisk()
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' IDs above 0 are green; 0 or the -1 given to new readers shows orange.
    ''' </summary>
    Private Sub SetListViewReaderID(cl As cLightReader, iReaderID As Integer)
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 lviRead.SubItems(CL_SUBITEMS.ID).Text = iReaderID
                                 If iReaderID > 0 Then
                                     lviRead.SubItems(CL_SUBITEMS.ID).BackColor = Color.LimeGreen
                                 Else
                                     lviRead.SubItems(CL_SUBITEMS.ID).BackColor = Color.Orange
                                 End If

                                 WriteAllReaderRecordsToDisk()
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' Sets the STREAM cell and then recounts the summary label, which is already running on the UI
    ''' thread here.
    ''' </summary>
    Private Sub SetListViewReaderStream(cl As cLightReader, bStreamOK As Boolean)
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 If bStreamOK Then
                                     lviRead.SubItems(CL_SUBITEMS.STREAM).Text = "OK"
                                     lviRead.SubItems(CL_SUBITEMS.STREAM).BackColor = Color.LimeGreen
                                 Else
                                     lviRead.SubItems(CL_SUBITEMS.STREAM).Text = "Bad"
                                     lviRead.SubItems(CL_SUBITEMS.STREAM).BackColor = Color.Orange
                                 End If

                                 UpdateReaderSummaryLabel()
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' Marshals itself to the UI thread when needed. It counts readers whose stream status is down:
    ''' 10 readers with 3 down gives "10 Readers / 3 Offline", and none down gives "10 Readers
    ''' Online", including "0 Readers Online" for an empty list.
    ''' </summary>
    Private Sub UpdateReaderSummaryLabel()
        If InvokeRequired Then
            BeginInvoke(CType(Sub()
                                 UpdateReaderSummaryLabel()
                             End Sub, MethodInvoker))
            Return
        End If

        Dim iNumReaders As Integer = 0
        Dim iNumOffline As Integer = 0
        If lstLightReaderObjects IsNot Nothing Then
            iNumReaders = lstLightReaderObjects.Count
            For Each cl As cLightReader In lstLightReaderObjects
                If cl Is Nothing OrElse Not cl.GetReaderStreamStatus() Then
                    iNumOffline += 1
                End If
            Next
        End If

        Dim sSummary As String = iNumReaders & " Readers"
        If iNumOffline > 0 Then
            sSummary &= " / " & iNumOffline & " Offline"
        Else
            sSummary &= " Online"
        End If
        lblNumReaders.Text = sSummary
    End Sub

    ''' <summary>
    ''' Each of the settings handlers below follows the same pattern: ignore changes during Load,
    ''' otherwise store the value and save immediately, so settings persist across runs without an
    ''' explicit save.
    ''' </summary>
    Private Sub txtServerIP_TextChanged(sender As Object, e As EventArgs) Handles txtServerIP.TextChanged
        If Not m_bFormLoading Then
            My.Settings.ServerIP = txtServerIP.Text
            My.Settings.Save()
        End If
    End Sub
    Private Sub txtPort_TextChanged(sender As Object, e As EventArgs) Handles txtPort.TextChanged
        If Not m_bFormLoading Then
            My.Settings.ServerPort = txtPort.Text
            My.Settings.Save()
        End If
    End Sub
    Private Sub txtHTTPSPort_TextChanged(sender As Object, e As EventArgs) Handles txtHTTPSPort.TextChanged
        If Not m_bFormLoading Then
            My.Settings.ServerSSLPort = txtHTTPSPort.Text
            My.Settings.Save()
        End If
    End Sub
    Private Sub txtWebsocketPort_TextChanged(sender As Object, e As EventArgs) Handles txtWebsocketPort.TextChanged
        If Not m_bFormLoading Then
            My.Settings.WebsocketPort = txtWebsocketPort.Text
            My.Settings.Save()
        End If
    End Sub
    Private Sub chkUseSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSSL.CheckedChanged
        If Not m_bFormLoading Then
            My.Settings.UseSSL = chkUseSSL.Checked
            My.Settings.Save()
        End If
    End Sub
    Private Sub txtUsername_TextChanged(sender As Object, e As EventArgs) Handles txtUsername.TextChanged
        If Not m_bFormLoading Then
            My.Settings.Username = txtUsername.Text
            My.Settings.Save()
        End If
    End Sub
    Private Sub txtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
        If Not m_bFormLoading Then
            My.Settings.Password = txtPassword.Text
            My.Settings.Save()
        End If
    End Sub
    ''' <summary>
    ''' A new update interval is also pushed to every existing reader at once.
    ''' </summary>
    Private Sub nudUpdateinS_ValueChanged(sender As Object, e As EventArgs) Handles nudUpdateinS.ValueChanged
        If Not m_bFormLoading Then
            My.Settings.UpdateInS = nudUpdateinS.Value
            My.Settings.Save()
            SetAllReadersUpdate()
        End If
    End Sub
    Private Sub nudStartingReaderNumber_ValueChanged(sender As Object, e As EventArgs) Handles nudStartingReaderNumber.ValueChanged
        If Not m_bFormLoading Then
            My.Settings.StartingReaderNumber = nudStartingReaderNumber.Value
            My.Settings.Save()
        End If
    End Sub
    Private Sub nudNumReadersToAdd_ValueChanged(sender As Object, e As EventArgs) Handles nudNumReadersToAdd.ValueChanged
        If Not m_bFormLoading Then
            My.Settings.NumReadersToAdd = nudNumReadersToAdd.Value
            btnAddReaders.Text = "Add " & nudNumReadersToAdd.Value & " Reader" & IIf(nudNumReadersToAdd.Value > 1, "s", "")
            My.Settings.Save()
        End If
    End Sub
    ''' <summary>
    ''' Besides saving, every reader's send interval is changed and the rate label recalculated.
    ''' </summary>
    Private Sub nudSendActivityInS_ValueChanged(sender As Object, e As EventArgs) Handles nudSendActivityInS.ValueChanged
        If Not m_bFormLoading Then
            My.Settings.SendActivityInSeconds = nudSendActivityInS.Value
            My.Settings.Save()
            'Update all readers with this app settings
            SetAllReadersSendActivity()
        End If
    End Sub
    Private Sub chkInMemoryDatabase_CheckedChanged(sender As Object, e As EventArgs) Handles chkInMemoryDatabase.CheckedChanged
        If Not m_bFormLoading Then
            My.Settings.InMemoryDB = chkInMemoryDatabase.Checked
            My.Settings.Save()
        End If
    End Sub
    Private Sub chkDataMatch_CheckedChanged(sender As Object, e As EventArgs) Handles chkDataMatch.CheckedChanged
        If Not m_bFormLoading Then
            My.Settings.CheckDataMatches = chkDataMatch.Checked
            My.Settings.Save()
        End If
    End Sub

    ''' <summary>
    ''' Showing the column triggers a background checksum pass; hiding it sets its width to 0 and
    ''' blanks the cells.
    ''' </summary>
    Private Sub chkShowChecksums_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowChecksums.CheckedChanged
        If Not m_bFormLoading Then
            My.Settings.ShowChecksums = chkShowChecksums.Checked
            My.Settings.Save()
            UpdateChecksumColumnVisibility()
            QueueRefreshAllChecksums()
        End If
    End Sub


    ''' <summary>
    ''' Auto-add starts or stops a timer that calls AddReaders at each interval.
    ''' </summary>
    Private Sub chkAutoAddReader_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoAddReader.CheckedChanged
        If m_bFormLoading Then Return
        If chkAutoAddReader.Checked Then
            StartAutoAddTimer()
        Else
            StopAutoAddTimer()
        End If
    End Sub

    ''' <summary>
    ''' The timer is restarted so a new interval takes effect at once; with auto-add off, nothing
    ''' happens.
    ''' </summary>
    Private Sub nudAutoAddReaderSeconds_ValueChanged(sender As Object, e As EventArgs) Handles nudAutoAddReaderSeconds.ValueChanged
        If m_bFormLoading Then Return
        If chkAutoAddReader.Checked Then
            StopAutoAddTimer()
            StartAutoAddTimer()
        End If
    End Sub

    ''' <summary>
    ''' The interval is in seconds with a floor of 1 s: 0 becomes 1000 ms and 15 becomes 15000 ms. A
    ''' tick that arrives while a batch is still running does nothing, because
    ''' TryBeginAddReadersBatch refuses it.
    ''' </summary>
    Private Sub StartAutoAddTimer()
        If m_timerAutoAddReader Is Nothing Then
            m_timerAutoAddReader = New System.Windows.Forms.Timer
            AddHandler m_timerAutoAddReader.Tick, AddressOf AutoAddReaderTick
        End If
        m_timerAutoAddReader.Interval = CInt(Math.Max(1, nudAutoAddReaderSeconds.Value) * 1000)
        m_timerAutoAddReader.Start()
    End Sub

    Private Sub StopAutoAddTimer()
        If m_timerAutoAddReader IsNot Nothing Then
            m_timerAutoAddReader.Stop()
        End If
    End Sub

    Private Sub AutoAddReaderTick(sender As Object, e As EventArgs)
        AddReaders()
    End Sub

    ''' <summary>
    ''' One handler serves four controls. It rebuilds the arguments from all of them and gives the
    ''' same object to every reader. chkSendEnroll also raises chkSendLazyEnroll_CheckedChanged.
    ''' </summary>
    Private Sub ActivityArgumentsChanged(sender As Object, e As EventArgs) Handles nudActivitiesAtATime.ValueChanged, chkSendAccessDenied.CheckedChanged, chkSendEnroll.CheckedChanged, chkEnrollImages.CheckedChanged
        If Not m_bFormLoading Then
            SetAllReadersArgs()
        End If
    End Sub

    Private Sub btnClearAllReaders_Click(sender As Object, e As EventArgs) Handles btnClearAllReaders.Click
        ClearList()
    End Sub

    Private Sub btnAddReaders_Click(sender As Object, e As EventArgs) Handles btnAddReaders.Click
        AddReaders()
    End Sub

    ''' <summary>
    ''' The stopwatch is restarted so the all-success report times this sync round.
    ''' </summary>
    Private Sub btnSyncAllNow_Click(sender As Object, e As EventArgs) Handles btnSyncAllNow.Click
        RestartSWTimer()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.RunSyncOnThread()
        Next
    End Sub

    ''' <summary>
    ''' A random delay of up to 19 ms between readers spreads the sends out. It runs on the UI
    ''' thread, so with 100 readers the form can stall for up to about 2 s.
    ''' </summary>
    Private Sub btnSendActivityFromAllNow_Click(sender As Object, e As EventArgs) Handles btnSendActivityFromAllNow.Click
        RestartSWTimer()
        Dim TheseArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()
        For Each cl As cLightReader In lstLightReaderObjects
            FuzzDelay(20)
            cl.RunActivityOnThread(TheseArgs)
        Next
    End Sub

    ''' <summary>
    ''' Reads the four activity controls into one new ActivitySendArguments. Callers build it on the
    ''' UI thread and pass it to worker code.
    ''' </summary>
    Private Function BuildActivityArguments() As cLightReader.ActivitySendArguments
        Dim actArgs As New cLightReader.ActivitySendArguments
        actArgs.bSendDeniedToo = chkSendAccessDenied.Checked
        actArgs.NumActivities = nudActivitiesAtATime.Value
        actArgs.bSendEnroll = chkSendEnroll.Checked
        actArgs.bEnrollImages = chkEnrollImages.Checked
        Return actArgs
    End Function

    ''' <summary>
    ''' Check-and-set under the lock makes sure only one add batch runs. It also disables the
    ''' button, so it must be called on the UI thread; both callers, the click and the Forms timer,
    ''' run there.
    ''' </summary>
    Private Function TryBeginAddReadersBatch() As Boolean
        SyncLock m_addReadersLock
            If m_bAddReadersRunning Then Return False
            m_bAddReadersRunning = True
        End SyncLock

        btnAddReaders.Enabled = False
        Return True
    End Function

    ''' <summary>
    ''' Marshals itself to the UI thread, clears the running flag and re-enables the button unless
    ''' the form is gone. Every exit path of AddReaders ends here.
    ''' </summary>
    Private Sub EndAddReadersBatch()
        If InvokeRequired Then
            BeginInvoke(CType(Sub()
                                 EndAddReadersBatch()
                             End Sub, MethodInvoker))
            Return
        End If

        SyncLock m_addReadersLock
            m_bAddReadersRunning = False
        End SyncLock

        If Not IsDisposed Then
            btnAddReaders.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Names and GUIDs are planned on the UI thread. Readers are then built in parallel in a
    ''' background task, and the results are registered, shown, started and saved back on the UI
    ''' thread. The batch flag is released on every path, including a count of 0.
    ''' </summary>
    Private Sub AddReaders()
        If Not TryBeginAddReadersBatch() Then Return

        RestartSWTimer()
        Try
            Dim iNumToMake As Integer = CInt(nudNumReadersToAdd.Value)
            If iNumToMake <= 0 Then
                EndAddReadersBatch()
                Return
            End If

            Dim actArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()
            Dim sServer As String = txtServerIP.Text
            Dim sPort As String = txtPort.Text
            Dim sHttpsPort As String = txtHTTPSPort.Text
            Dim sWebsocketPort As String = txtWebsocketPort.Text
            Dim bUseSSL As Boolean = chkUseSSL.Checked
            Dim sUsername As String = txtUsername.Text
            Dim sPassword As String = txtPassword.Text
            Dim iSecondsUpdate As Integer = nudUpdateinS.Value
            Dim iSecondsSendActivity As Integer = nudSendActivityInS.Value
            Dim bInMemory As Boolean = chkInMemoryDatabase.Checked
            Dim bDebugDatabases As Boolean = m_bDebugDatabases
            Dim sDataLocation As String = DataLocation

            ' Numbers fill gaps first. Starting at 1 with Reader 001, 002 and 004 present, adding
            ' 3 gives 003, 005 and 006, because each chosen number is added to the set before
            ' searching from the next one.
            Dim hsUsedReaderNumbers As HashSet(Of Integer) = BuildUsedReaderNumberSet()
            Dim iReaderNum As Integer = FindNextAvailableReaderNumber(CInt(nudStartingReaderNumber.Value), hsUsedReaderNumbers)
            Dim lstCreatePlans As New List(Of ReaderCreatePlan)()
            For i As Integer = 0 To iNumToMake - 1
                ' "D3" pads to three digits; from 1000 on, the name simply has four digits and
                ' TryParseReaderNumber still reads it.
                Dim sName As String = "Reader " & iReaderNum.ToString("D3")
                hsUsedReaderNumbers.Add(iReaderNum)
                iReaderNum = FindNextAvailableReaderNumber(iReaderNum + 1, hsUsedReaderNumbers)
                ' The GUID comes from DeviceManagement.GenerateHash applied to the reader name.
                Dim sGuid As String = DeviceManagement.GenerateHash(sName)
                lstCreatePlans.Add(New ReaderCreatePlan With {
                    .Name = sName,
                    .Guid = sGuid
                })
            Next

            ' Construction runs in a background task so the UI stays responsive; Parallel.For
            ' blocks only that task.
            Task.Run(Sub()
                         Try
                             Dim lstCLs(lstCreatePlans.Count - 1) As cLightReader
                             Dim iMaxParallelCreates As Integer = Math.Max(1, Math.Min(MAX_PARALLEL_READER_CREATION, Environment.ProcessorCount))
                             Parallel.For(0, lstCreatePlans.Count, New ParallelOptions With {
                                 .MaxDegreeOfParallelism = iMaxParallelCreates
                             }, Sub(i As Integer)
                                    Dim plan As ReaderCreatePlan = lstCreatePlans(i)
                                    Try
                                        ' New readers start with ID -1 and no credential, so their
                                        ' rows show orange ID and "Bad" credential until
                                        ' ReaderIDSet and ReaderSetupRun events update them.
                                        Dim newReader As New cLightReader(sServer, sPort, sHttpsPort, sWebsocketPort, bUseSSL, plan.Name, plan.Guid, sUsername, sPassword, -1, "", iSecondsUpdate, iSecondsSendActivity, BuildDBLocation(bInMemory, plan.Name), actArgs, bDebugDatabases, sDataLocation)
                                        lstCLs(i) = newReader
                                    Catch ex As Exception
                                    End Try
                                End Sub)

                             ' If the form closed while readers were being built, nothing is added
                             ' to the UI and only the batch flag is released.
                             If IsDisposed OrElse Not IsHandleCreated Then
                                 EndAddReadersBatch()
                                 Return
                             End If

                             ' Everything below touches controls and the shared list, so it is
                             ' posted to the UI thread.
                             BeginInvoke(CType(Sub()
                                                  Try
                                                      Dim lstStartedReaders As New List(Of cLightReader)
                                                      lsvReaders.BeginUpdate()
                                                      For i As Integer = 0 To lstCLs.Length - 1
                                                          Dim cl As cLightReader = lstCLs(i)
                                                          If cl Is Nothing Then Continue For
                                                          AddHandlers(cl)
                                                          lstLightReaderObjects.Add(cl)
                                                          TrackReaderByGuid(cl)
                                                          lstStartedReaders.Add(cl)
                                                          ' True shows zeros instead of running count queries
                                                          ' against databases that were just created.
                                                          AddSingleCLToListView(cl, True)
                                                      Next
                                                      lsvReaders.EndUpdate()
                                                      lsvReaders.Refresh()
                                                      QueueRefreshAllChecksums()
                                                      ' Rows and handlers exist before the streams start,
                                                      ' so the first events find their rows. The CSV is
                                                      ' written after the list already includes the new
                                                      ' readers.
                                                      StartReadersWithStagger(lstStartedReaders)
                                                      CalcNumActPerSecond()
                                                      WriteAllReaderRecordsToDisk()
                                                      UpdateReaderSummaryLabel()
                                                  Finally
                                                      EndAddReadersBatch()
                                                  End Try
                                              End Sub, MethodInvoker))
                         Catch
                             EndAddReadersBatch()
                         End Try
                     End Sub)

        Catch ex As Exception
            EndAddReadersBatch()
            Throw
        End Try
    End Sub

    Private Function FindNextReaderNumber() As String
        Dim iReaderNum = CInt(nudStartingReaderNumber.Value)
        Dim bFoundName As Boolean = True
        While bFoundName
            bFoundName = False
            For Each cl As cLightReader In lstLightReaderObjects
                If cl.Name.EndsWith(" " & iReaderNum.ToString("D3")) Then
                    bFoundName = True
                    Exit For
                End If
            Next
            If bFoundName Then
                bFoundName = True
                iReaderNum += 1
            Else
                bFoundName = False
            End If
        End While
        Return iReaderNum.ToString("D3")
    End Function


    ''' <summary>
    ''' GUIDs are collected first and the readers are disposed through RemoveFromLRList. Then all
    ''' rows and row mappings are cleared and readers.csv is deleted, so the next launch starts
    ''' empty. Only readers with a non-empty GUID go through RemoveFromLRList.
    ''' </summary>
    Private Sub ClearList()

        Dim lstReaderGuids As New List(Of String)
        For Each cl As cLightReader In lstLightReaderObjects
            lstReaderGuids.Add(NormalizeGuid(cl.GUID))
        Next

        RemoveFromLRList(lstReaderGuids)

        lsvReaders.Items.Clear() 'Clear all from UI listview
        m_lviByGuid.Clear()
        UpdateReaderSummaryLabel()

        Try
            IO.File.Delete(DataLocation & ReaderCSVFileName)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Every GUID is resolved to a reader first, through the map or a case-insensitive scan of the
    ''' list, and only then are readers removed. The list is therefore not changed while it is being
    ''' enumerated. Empty GUIDs are ignored.
    ''' </summary>
    Private Sub RemoveFromLRList(lstGuids As List(Of String))
        Dim lstReadersToDispose As New List(Of cLightReader)

        For Each sGuidRaw As String In lstGuids
            Dim sGuid As String = NormalizeGuid(sGuidRaw)
            If String.IsNullOrEmpty(sGuid) Then Continue For

            Dim clMatched As cLightReader = Nothing
            If m_readerByGuid.TryGetValue(sGuid, clMatched) AndAlso clMatched IsNot Nothing Then
                lstReadersToDispose.Add(clMatched)
            Else
                For Each clFallback As cLightReader In lstLightReaderObjects
                    If String.Equals(NormalizeGuid(clFallback.GUID), sGuid, StringComparison.OrdinalIgnoreCase) Then
                        lstReadersToDispose.Add(clFallback)
                        Exit For
                    End If
                Next
            End If
        Next

        If lstReadersToDispose.Count = 0 Then
            UpdateReaderSummaryLabel()
            Return
        End If

        ' For each reader: drop it from the list and both maps, remember its database file if it
        ' has one, then dispose it.
        Dim lstDbPathsToCleanup As New List(Of String)
        For Each cl As cLightReader In lstReadersToDispose
            lstLightReaderObjects.Remove(cl)
            UntrackReaderByGuid(cl)
            UntrackListItemByGuid(cl)
            If cl.DatabaseFilePath <> ":memory:" AndAlso Not String.IsNullOrEmpty(cl.DatabaseFilePath) Then
                lstDbPathsToCleanup.Add(cl.DatabaseFilePath)
            End If
            cl.Dispose()
            cl = Nothing
        Next

        'This format means the actual delete method will get called so that any errors will not affect the UI thread.
        SQLiteConnection.ClearAllPools()

        ' Deletion, with its waits and retries, runs in a background task so the UI thread never
        ' sleeps.
        Task.Run(Sub() DeleteDatabaseFiles(lstDbPathsToCleanup))

        UpdateReaderSummaryLabel()

    End Sub


    ''' <summary>
    ''' Waits 1 s and forces two garbage-collection and finalizer passes to release handles held by
    ''' disposed SQLite objects, then deletes each file. Paths that fail with IOException are
    ''' retried up to 10 more rounds, 500 ms apart, each round clearing pools and collecting again.
    ''' Any other exception type ends the method.
    ''' </summary>
    Private Sub DeleteDatabaseFiles(lstPaths As List(Of String))
        If lstPaths.Count = 0 Then Return

        Thread.Sleep(1000)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim lstFailures As New List(Of String)
        For Each sPath As String In lstPaths
            Try
                If File.Exists(sPath) Then File.Delete(sPath)
            Catch ex As IOException
                lstFailures.Add(sPath)
            End Try
        Next

        If lstFailures.Count > 0 Then
            For iAttempt As Integer = 1 To 10
                SQLiteConnection.ClearAllPools()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Thread.Sleep(500)

                Dim lstStillFailed As New List(Of String)
                For Each sPath As String In lstFailures
                    Try
                        If File.Exists(sPath) Then File.Delete(sPath)
                    Catch ex As IOException
                        lstStillFailed.Add(sPath)
                    End Try
                Next

                lstFailures = lstStillFailed
                If lstFailures.Count = 0 Then
                    Exit For
                End If
            Next
        End If

        Console.WriteLine("Specified Database files deleted")

    End Sub

    Private Sub DeleteFileWithRetry(sPath As String, iTimeoutMs As Integer)
        Dim sw As New Stopwatch
        sw.Start()
        Dim iAttempt As Integer = 0
        While sw.ElapsedMilliseconds < iTimeoutMs
            iAttempt += 1
            Try
                If Not File.Exists(sPath) Then
                    Exit While
                End If
                File.Delete(sPath)
                Exit While
            Catch ex As IOException
                If sw.ElapsedMilliseconds + 500 >= iTimeoutMs Then
                    Exit While
                End If
                SQLiteConnection.ClearAllPools()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Thread.Sleep(200)
            Catch ex As Exception
                If sw.ElapsedMilliseconds + 500 >= iTimeoutMs Then
                    Exit While
                End If
                Thread.Sleep(500)
            End Try
        End While
    End Sub


    ''' <summary>
    ''' The GUID in Tag is tried first. If it is empty or not in the map, the reader is looked up by
    ''' the row's text.
    ''' </summary>
    Private Function FindCLByListViewItem(itm As ListViewItem) As cLightReader
        If itm Is Nothing Then Return Nothing

        Dim sGuid As String = NormalizeGuid(TryCast(itm.Tag, String))
        If Not String.IsNullOrEmpty(sGuid) Then
            Dim clByGuid As cLightReader = Nothing
            If m_readerByGuid.TryGetValue(sGuid, clByGuid) Then
                Return clByGuid
            End If
        End If

        'Fallback for older runtime rows or Tag mismatch.
        Return FindCLByName(itm.Text)
    End Function

    ''' <summary>
    ''' Returns the first reader whose name matches exactly and re-registers its GUID, repairing the
    ''' map for later lookups.
    ''' </summary>
    Private Function FindCLByName(sName As String) As cLightReader
        For Each cl As cLightReader In lstLightReaderObjects
            If cl.Name = sName Then
                TrackReaderByGuid(cl)
                Return cl
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the row in three steps: the GUID map, then a scan of row Tags that re-caches a hit,
    ''' then a match on the reader's name. Queued commands run it on the UI thread each time, so a
    ''' row removed meanwhile returns Nothing.
    ''' </summary>
    Private Function FindLVIForReader(cl As cLightReader) As ListViewItem
        If cl Is Nothing Then Return Nothing

        Dim sGuid As String = NormalizeGuid(cl.GUID)
        If Not String.IsNullOrEmpty(sGuid) Then
            Dim lviByGuid As ListViewItem = Nothing
            If m_lviByGuid.TryGetValue(sGuid, lviByGuid) Then
                Return lviByGuid
            End If

            For Each lvi As ListViewItem In lsvReaders.Items
                If String.Equals(NormalizeGuid(TryCast(lvi.Tag, String)), sGuid, StringComparison.OrdinalIgnoreCase) Then
                    m_lviByGuid(sGuid) = lvi
                    Return lvi
                End If
            Next
        End If

        Return FindLVIForName(cl.Name)
    End Function

    ''' <summary>
    ''' A name match also re-caches the row under its Tag GUID, if it has one.
    ''' </summary>
    Private Function FindLVIForName(sName As String) As ListViewItem
        For Each lvi As ListViewItem In lsvReaders.Items
            If lvi.Text = sName Then
                Dim sGuid As String = NormalizeGuid(TryCast(lvi.Tag, String))
                If Not String.IsNullOrEmpty(sGuid) Then
                    m_lviByGuid(sGuid) = lvi
                End If
                Return lvi
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Rebuilds every row from the list, rebuilds the reader map and clears the row map, which
    ''' refills as rows are added. Count queries for each reader run here on the UI thread; only the
    ''' checksums are computed in the background.
    ''' </summary>
    Private Sub LoadListToGrid()
        lsvReaders.Items.Clear()
        m_lviByGuid.Clear()
        ResetReaderLookup()
        For Each cl As cLightReader In lstLightReaderObjects
            AddSingleCLToListView(cl)
        Next
        QueueRefreshAllChecksums()
        CalcNumActPerSecond()
        UpdateReaderSummaryLabel()
    End Sub

    ''' <summary>
    ''' The current control value is applied to every reader.
    ''' </summary>
    Private Sub SetAllReadersUpdate()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.SetUpdateInterval(nudUpdateinS.Value)
        Next
    End Sub

    Private Sub SetAllReadersSendActivity()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.SetSendActivityInterval(nudSendActivityInS.Value)
        Next
        CalcNumActPerSecond()
    End Sub

    ''' <summary>
    ''' Expected load is readers times activities per send, divided by the seconds between sends: 20
    ''' readers sending 5 every 10 s shows "10 activities per second". The "#.##" format has no
    ''' leading zero, so 0.5 shows as ".5". If any input is 0 the label is blank.
    ''' </summary>
    Private Sub CalcNumActPerSecond()
        Dim iNumReaders As Integer = 0
        iNumReaders = lstLightReaderObjects.Count
        Dim iNumActivities As Integer = nudActivitiesAtATime.Value
        Dim iActivitySeconds As Integer = nudSendActivityInS.Value
        If iNumActivities > 0 AndAlso iNumReaders > 0 AndAlso iActivitySeconds > 0 Then
            Dim dActivitiesPerSecond As Double = (iNumReaders * iNumActivities) / iActivitySeconds
            Dim sActivityText As String = dActivitiesPerSecond.ToString("#.##") & " activities per second"
            lblActivitiesPerSecond.Text = sActivityText
        Else
            lblActivitiesPerSecond.Text = ""
        End If
    End Sub

    Private Sub SetAllReadersArgs()
        Dim actArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.SetSendActivityArgs(actArgs)
        Next
        CalcNumActPerSecond()

    End Sub


    ''' <summary>
    ''' Builds one row whose SubItems.Add order must follow CL_SUBITEMS. UseItemStyleForSubItems is
    ''' False so each cell's BackColor shows. The row is mapped to its GUID before it is added.
    ''' </summary>
    Private Sub AddSingleCLToListView(cl As cLightReader, Optional bAssumeEmptyData As Boolean = False)
        Dim lviNew As New ListViewItem
        TrackListItemByGuid(cl, lviNew)
        lviNew.Text = cl.Name
        lviNew.UseItemStyleForSubItems = False
        Dim lvsiID As New ListViewItem.ListViewSubItem(lviNew, cl.ID)
        If cl.ID > 0 Then
            lvsiID.BackColor = Color.LimeGreen
        Else
            lvsiID.BackColor = Color.Orange
        End If
        lviNew.SubItems.Add(lvsiID)
        Dim lvsiStream As ListViewItem.ListViewSubItem = Nothing
        If cl.GetReaderStreamStatus Then
            lvsiStream = New ListViewItem.ListViewSubItem(lviNew, "OK")
            lvsiStream.BackColor = Color.LimeGreen
        Else
            lvsiStream = New ListViewItem.ListViewSubItem(lviNew, "Bad")
            lvsiStream.BackColor = Color.Orange
        End If
        lviNew.SubItems.Add(lvsiStream)
        Dim lvsiCred As ListViewItem.ListViewSubItem = Nothing
        ' The credential shows "OK" whenever the reader has stored credential text; the server's
        ' verdict arrives later through ReaderSetupRun or InvalidCredential.
        If Not String.IsNullOrEmpty(cl.Credential) Then
            lvsiCred = New ListViewItem.ListViewSubItem(lviNew, "OK")
            lvsiCred.BackColor = Color.LimeGreen
        Else
            lvsiCred = New ListViewItem.ListViewSubItem(lviNew, "Bad")
            lvsiCred.BackColor = Color.Orange
        End If
        lviNew.SubItems.Add(lvsiCred)
        Dim sNumUsers As String = If(bAssumeEmptyData, "0", cl.GetTableCount("users"))
        lviNew.SubItems.Add(sNumUsers)
        Dim sNumZoneOccupancy As String = If(bAssumeEmptyData, "0", cl.GetZoneOccupancyCount())
        lviNew.SubItems.Add(sNumZoneOccupancy)
        Dim sNumMusterActivities As String = If(bAssumeEmptyData, "0", cl.GetTableCount("muster_activities"))
        lviNew.SubItems.Add(sNumMusterActivities)
        Dim sNumZones As String = If(bAssumeEmptyData, "0", cl.GetTableCount("zones"))
        lviNew.SubItems.Add(sNumZones)
        Dim sNumReaders As String = If(bAssumeEmptyData, "0", cl.GetTableCount("readers"))
        lviNew.SubItems.Add(sNumReaders)
        Dim sNumDoors As String = If(bAssumeEmptyData, "0", cl.GetTableCount("doors"))
        lviNew.SubItems.Add(sNumDoors)
        lviNew.SubItems.Add(0) ' Activities
        ' "..." marks a checksum that is still being computed by QueueRefreshAllChecksums.
        lviNew.SubItems.Add(If(chkShowChecksums.Checked, "...", ""))
        lviNew.SubItems.Add("") ' DL Status
        lsvReaders.Items.Add(lviNew)
    End Sub

    Private Sub UpdateChecksumColumnVisibility()
        ' A width of 0 hides the checksum column without removing it, so CL_SUBITEMS indexes stay
        ' valid.
        chChecksum.Width = If(chkShowChecksums.Checked, 85, 0)
    End Sub

    ''' <summary>
    ''' Blank input gives "". Longer checksums keep only their first 8 characters, so "abcdefghij"
    ''' shows as "abcdefgh".
    ''' </summary>
    Private Function ToChecksumDisplayText(sChecksum As String) As String
        If String.IsNullOrWhiteSpace(sChecksum) Then Return ""
        If sChecksum.Length <= CHECKSUM_DISPLAY_LEN Then Return sChecksum
        Return sChecksum.Substring(0, CHECKSUM_DISPLAY_LEN)
    End Function

    Private Sub SetListViewChecksum(cl As cLightReader, sChecksum As String)
        EnqueueUICommand(Sub()
                             Dim lviRead As ListViewItem = FindLVIForReader(cl)
                             If lviRead IsNot Nothing Then
                                 lviRead.SubItems(CL_SUBITEMS.CHECKSUM).Text = ToChecksumDisplayText(sChecksum)
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' The checksum is computed on the thread pool and only the text update is queued; with the
    ''' column hidden, the cell is blanked instead.
    ''' </summary>
    Private Sub QueueRefreshChecksumForReader(cl As cLightReader)
        If cl Is Nothing Then Return
        If Not chkShowChecksums.Checked Then
            SetListViewChecksum(cl, "")
            Return
        End If

        ThreadPool.QueueUserWorkItem(Sub(state)
                                         Dim sChecksum As String = cl.GetDatabaseChecksum()
                                         SetListViewChecksum(cl, sChecksum)
                                     End Sub)
    End Sub

    ''' <summary>
    ''' A single pool work item computes the checksums one reader after another over a copy of the
    ''' list, so later changes to the list do not affect that pass.
    ''' </summary>
    Private Sub QueueRefreshAllChecksums()
        If lstLightReaderObjects Is Nothing Then Return

        If Not chkShowChecksums.Checked Then
            For Each cl As cLightReader In lstLightReaderObjects
                SetListViewChecksum(cl, "")
            Next
            Return
        End If

        Dim lstSnapshot As New List(Of cLightReader)(lstLightReaderObjects)
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         For Each cl As cLightReader In lstSnapshot
                                             Dim sChecksum As String = cl.GetDatabaseChecksum()
                                             SetListViewChecksum(cl, sChecksum)
                                         Next
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Delete or Backspace removes the selected rows and their mappings first, then disposes the
    ''' matching readers and rewrites the CSV without them.
    ''' </summary>
    Private Sub lsvReaders_KeyUp(sender As Object, e As KeyEventArgs) Handles lsvReaders.KeyUp
        If e.KeyValue = Keys.Delete OrElse e.KeyValue = Keys.Back Then

            'Process selected items with the LSV CLs
            Dim lstDeletingGuids As New List(Of String)
            For Each lvi As ListViewItem In lsvReaders.SelectedItems
                Dim sGuid As String = NormalizeGuid(TryCast(lvi.Tag, String))
                lstDeletingGuids.Add(sGuid)
                UntrackListItemByGuid(sGuid)
                lsvReaders.Items.Remove(lvi)
            Next

            'Remove from lstLightReaderObjects and write the new file
            RemoveFromLRList(lstDeletingGuids)
            WriteAllReaderRecordsToDisk()
        End If
    End Sub


    ''' <summary>
    ''' Starts a sync for each selected row whose reader can be found; readers that no longer exist
    ''' are skipped.
    ''' </summary>
    Private Sub SyncNowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SyncNowToolStripMenuItem.Click
        'Process selected items with the LSV CLs
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            Dim cl As cLightReader = FindCLByListViewItem(lvi)
            If cl IsNot Nothing Then
                cl.RunSyncOnThread()
            End If
        Next
    End Sub

    Private Sub SendActivityNowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendActivityNowToolStripMenuItem.Click
        RestartSWTimer()
        Dim TheseArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()

        'Process selected items with the LSV CLs
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            Dim cl As cLightReader = FindCLByListViewItem(lvi)
            If cl IsNot Nothing Then
                cl.RunActivityOnThread(TheseArgs)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same removal sequence as the Delete key: rows, then readers, then the CSV rewrite.
    ''' </summary>
    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        'Process selected items with the LSV CLs
        Dim lstDeletingGuids As New List(Of String)
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            Dim sGuid As String = NormalizeGuid(TryCast(lvi.Tag, String))
            lstDeletingGuids.Add(sGuid)
            UntrackListItemByGuid(sGuid)
            lsvReaders.Items.Remove(lvi)
        Next

        'Remove from lstLightReaderObjects and write the new file
        RemoveFromLRList(lstDeletingGuids)
        WriteAllReaderRecordsToDisk()

    End Sub

    Private Sub cmsListView_Opening(sender As Object, e As CancelEventArgs) Handles cmsListView.Opening
        'Cancel menu if no items selected
        If lsvReaders.SelectedItems.Count = 0 Then
            e.Cancel = True
        End If
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        CurrentBuildToolStripMenuItem.Text = "Current Build: " & GetCurrentVersionToDisplay()

    End Sub

    ''' <summary>
    ''' The first row is the reference: its six count columns are summed, for example doors 4 +
    ''' occupancy 0 + muster 2 + users 100 + zones 3 + readers 10 = 119. Every row is compared with
    ''' that sum and coloured red or green. Cell text that is not a number makes Integer.Parse
    ''' throw, which ends the check.
    ''' </summary>
    Private Sub StopStopWatchAndReport()
        swTimer.Stop()
        lblSuccessTime.Text = "All Items Success: " & swTimer.ElapsedMilliseconds & "ms"
        Dim bDataMatch As Boolean = True
        If chkDataMatch.Checked = False Then
            lblDataMatch.Hide()
        Else
            'We have started the AllItems backgrounds task, and it's been ages
            Dim lviSample As ListViewItem = lsvReaders.Items(0)
            'Loop around for each item in App's List
            Dim iExpectedSum As Integer = 0
            iExpectedSum += Integer.Parse(lviSample.SubItems(CL_SUBITEMS.DOORS).Text)
            iExpectedSum += Integer.Parse(lviSample.SubItems(CL_SUBITEMS.OCCUPANCY).Text)
            iExpectedSum += Integer.Parse(lviSample.SubItems(CL_SUBITEMS.MUSTER_ACTIVITIES).Text)
            iExpectedSum += Integer.Parse(lviSample.SubItems(CL_SUBITEMS.USERS).Text)
            iExpectedSum += Integer.Parse(lviSample.SubItems(CL_SUBITEMS.ZONES).Text)
            iExpectedSum += Integer.Parse(lviSample.SubItems(CL_SUBITEMS.READERS).Text)
            For Each lvi As ListViewItem In lsvReaders.Items
                Dim iActualSum As Integer = 0
                iActualSum += Integer.Parse(lvi.SubItems(CL_SUBITEMS.DOORS).Text)
                iActualSum += Integer.Parse(lvi.SubItems(CL_SUBITEMS.OCCUPANCY).Text)
                iActualSum += Integer.Parse(lvi.SubItems(CL_SUBITEMS.MUSTER_ACTIVITIES).Text)
                iActualSum += Integer.Parse(lvi.SubItems(CL_SUBITEMS.USERS).Text)
                iActualSum += Integer.Parse(lvi.SubItems(CL_SUBITEMS.ZONES).Text)
                iActualSum += Integer.Parse(lvi.SubItems(CL_SUBITEMS.READERS).Text)
                If Not iExpectedSum = iActualSum Then
                    bDataMatch = False
                    lvi.BackColor = Color.Red
                Else
                    lvi.BackColor = Color.LimeGreen
                End If
            Next
            If chkDataMatch.Checked Then
                lblDataMatch.Show()
                lblDataMatch.Text = "DATA MATCH: " & bDataMatch & "| COUNT EXPECTED: " & iExpectedSum
                If bDataMatch Then
                    lblDataMatch.BackColor = Color.LimeGreen
                Else
                    lblDataMatch.BackColor = Color.Red
                End If
            Else
                lblDataMatch.Hide()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Resets the stopwatch and the label; the elapsed time is reported by StopStopWatchAndReport
    ''' when all rows succeed.
    ''' </summary>
    Private Sub RestartSWTimer()
        lblSuccessTime.Text = "Downloading Now..."
        swTimer.Restart()
    End Sub

    ''' <summary>
    ''' The row's display name is passed to each selected reader's DownloadDatabase.
    ''' </summary>
    Private Sub DownloadDatabaseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DownloadDatabaseToolStripMenuItem.Click
        'Process selected items with the LSV CLs
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            Dim cl As cLightReader = FindCLByListViewItem(lvi)
            If cl IsNot Nothing Then
                cl.DownloadDatabase(lvi.Text)
            End If
        Next
    End Sub

    ''' <summary>
    ''' While enrolment is on, the access-denied option is disabled and the enrol-images option is
    ''' enabled; turning enrolment off reverses both.
    ''' </summary>
    Private Sub chkSendLazyEnroll_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendEnroll.CheckedChanged
        chkSendAccessDenied.Enabled = Not chkSendEnroll.Checked
        chkEnrollImages.Enabled = chkSendEnroll.Checked
    End Sub

    Private Sub btnRecomputeChecksums_Click(sender As Object, e As EventArgs) Handles btnRecomputeChecksums.Click
        QueueRefreshAllChecksums()
    End Sub

    ''' <summary>
    ''' The report form gets a copy of the list, so adding or removing readers later does not change
    ''' the report's data.
    ''' </summary>
    Private Sub btnCompareReaders_Click(sender As Object, e As EventArgs) Handles btnCompareReaders.Click
        If lstLightReaderObjects Is Nothing OrElse lstLightReaderObjects.Count < 2 Then
            MessageBox.Show("At least 2 readers are required to generate a comparison report.", "Compare Readers", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim lstSnapshot As New List(Of cLightReader)(lstLightReaderObjects)
        Dim frmReport As New frmReaderDiffReport(lstSnapshot)
        frmReport.Show(Me) ' Open as a modeless form
    End Sub

    Private Sub QuitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QuitToolStripMenuItem.Click
        Application.Exit() ' Close the application
    End Sub

    ''' <summary>
    ''' The update runs in this order: query the server, ask the user, download the installer,
    ''' launch it and exit. Everything runs synchronously on the UI thread, with the menu item
    ''' disabled meanwhile. "No update available" is also shown when an update exists but no
    ''' download URL was found.
    ''' </summary>
    Private Sub UpdateApplicationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateApplicationToolStripMenuItem.Click
        Try
            UpdateApplicationToolStripMenuItem.Enabled = False
            Dim sCurrentDisplayVersion As String = GetCurrentVersionToDisplay()
            Dim sCurrentBuild As String = GetCurrentBuildForUpdateCheck()

            Dim sLatestBuild As String = ""
            Dim sDownloadUrl As String = ""
            Dim sDownloadFilename As String = ""
            If Not TryGetLatestInstallerInfo(sCurrentBuild, sLatestBuild, sDownloadUrl, sDownloadFilename) Then
                MessageBox.Show("No update available. Current Version: " & sCurrentDisplayVersion, "Update Application", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim sPrompt As String = "New build available: " & sLatestBuild & Environment.NewLine &
                                    "Current build: " & sCurrentBuild & Environment.NewLine & Environment.NewLine &
                                    "Download and install now?"
            If MessageBox.Show(sPrompt, "Update Application", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If

            Dim sDownloadedInstallerPath As String = DownloadInstallerToTemp(sDownloadUrl, sDownloadFilename)
            StartInstallerThenRestartApp(sDownloadedInstallerPath)
        Catch ex As Exception
            MessageBox.Show("Update failed: " & ex.Message, "Update Application", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            UpdateApplicationToolStripMenuItem.Enabled = True
        End Try
    End Sub

    Private Function GetCurrentBuildForUpdateCheck() As String
        Dim ver As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        If ver Is Nothing Then Return "0"
        Return Math.Max(0, ver.Build).ToString()
    End Function

    Private Function GetCurrentVersionToDisplay() As String
        Dim ver As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        If ver Is Nothing Then Return "0.0.0"
        Return Math.Max(0, ver.Major).ToString() & "." &
               Math.Max(0, ver.Minor).ToString() & "." &
               Math.Max(0, ver.Build).ToString()
    End Function

    ''' <summary>
    ''' Posts {"current_build": ...} as JSON and reads has_update, latest_build.name and
    ''' latest_build.uploads. The first upload ending in .msi wins; otherwise the first upload with
    ''' any URL is used, so uploads [zip, msi] pick the msi and [zip] picks the zip. Returns False
    ''' when there is no update or no usable URL.
    ''' </summary>
    Private Function TryGetLatestInstallerInfo(sCurrentBuild As String, ByRef sLatestBuild As String, ByRef sDownloadUrl As String, ByRef sDownloadFilename As String) As Boolean
        sLatestBuild = ""
        sDownloadUrl = ""
        sDownloadFilename = ""

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls

        Dim sRequest As String = JsonConvert.SerializeObject(New With {.current_build = sCurrentBuild})
        Dim reqBinding As HttpWebRequest = WebRequest.Create(UPDATE_API_URL)
        reqBinding.Method = "POST"
        reqBinding.Accept = "application/json"
        reqBinding.ContentType = "application/json"
        reqBinding.Timeout = 60000
        Dim byData() As Byte = System.Text.Encoding.UTF8.GetBytes(sRequest)
        reqBinding.ContentLength = byData.Length
        Using requestStream As Stream = reqBinding.GetRequestStream()
            requestStream.Write(byData, 0, byData.Length)
        End Using

        Dim sJson As String = ""
        Using response As HttpWebResponse = reqBinding.GetResponse()
            Using responseReader As New StreamReader(response.GetResponseStream)
                sJson = responseReader.ReadToEnd()
            End Using
        End Using

        Dim root As JObject = JObject.Parse(sJson)
        ' A missing or null has_update counts as no update.
        Dim bHasUpdate As Boolean = root.Value(Of Boolean?)("has_update").GetValueOrDefault(False)
        If Not bHasUpdate Then Return False

        Dim latestBuildObject As JObject = TryCast(root("latest_build"), JObject)
        If latestBuildObject Is Nothing Then Return False

        sLatestBuild = latestBuildObject.Value(Of String)("name")
        Dim uploads As JArray = TryCast(latestBuildObject("uploads"), JArray)
        If uploads Is Nothing OrElse uploads.Count = 0 Then Return False

        Dim sFallbackUrl As String = ""
        Dim sFallbackFilename As String = ""
        For Each uploadToken As JToken In uploads
            Dim upload As JObject = TryCast(uploadToken, JObject)
            If upload Is Nothing Then Continue For
            Dim sUploadUrl As String = upload.Value(Of String)("download_url")
            Dim sUploadFilename As String = upload.Value(Of String)("filename")
            If String.IsNullOrWhiteSpace(sUploadUrl) Then Continue For
            If String.IsNullOrWhiteSpace(sFallbackUrl) Then
                sFallbackUrl = sUploadUrl
                sFallbackFilename = sUploadFilename
            End If
            If Not String.IsNullOrWhiteSpace(sUploadFilename) AndAlso sUploadFilename.EndsWith(".msi", StringComparison.OrdinalIgnoreCase) Then
                sDownloadUrl = sUploadUrl
                sDownloadFilename = sUploadFilename
                Exit For
            End If
        Next

        If String.IsNullOrWhiteSpace(sDownloadUrl) Then
            sDownloadUrl = sFallbackUrl
            sDownloadFilename = sFallbackFilename
        End If

        Return Not String.IsNullOrWhiteSpace(sDownloadUrl)
    End Function

    ''' <summary>
    ''' The file name is sanitized, defaulted when blank and forced to end in .msi, so "setup.exe"
    ''' becomes "setup.exe.msi". The file is saved in a fixed folder under the temp path and
    ''' replaces any earlier file with the same name.
    ''' </summary>
    Private Function DownloadInstallerToTemp(sDownloadUrl As String, sDownloadFilename As String) As String
        Dim sFilename As String = SanitizeFileName(sDownloadFilename)
        If String.IsNullOrWhiteSpace(sFilename) Then
            sFilename = "ManyReadersTesterInstaller.msi"
        End If
        If Not sFilename.EndsWith(".msi", StringComparison.OrdinalIgnoreCase) Then
            sFilename &= ".msi"
        End If

        Dim sTempFolder As String = Path.Combine(Path.GetTempPath(), "ManyReadersTesterUpdate")
        Directory.CreateDirectory(sTempFolder)
        Dim sInstallerPath As String = Path.Combine(sTempFolder, sFilename)

        Using client As New WebClient
            client.DownloadFile(sDownloadUrl, sInstallerPath)
        End Using

        Return sInstallerPath
    End Function

    ''' <summary>
    ''' Characters Windows forbids in file names become underscores, so "a/b:c.msi" becomes
    ''' "a_b_c.msi"; blank input returns "".
    ''' </summary>
    Private Function SanitizeFileName(sFileName As String) As String
        If String.IsNullOrWhiteSpace(sFileName) Then Return ""
        Dim chars() As Char = Path.GetInvalidFileNameChars()
        For Each c As Char In chars
            sFileName = sFileName.Replace(c, "_"c)
        Next
        Return sFileName.Trim()
    End Function

    ''' <summary>
    ''' Writes a uniquely named .cmd script and runs it hidden. The script waits 2 s so this process
    ''' can exit first, installs silently without reboot, stops without relaunching if msiexec
    ''' returns non-zero, otherwise restarts the app, and finally deletes itself.
    ''' </summary>
    Private Sub StartInstallerThenRestartApp(sInstallerPath As String)
        Dim sAppPath As String = Application.ExecutablePath
        Dim sTempFolder As String = Path.Combine(Path.GetTempPath(), "ManyReadersTesterUpdate")
        Directory.CreateDirectory(sTempFolder)
        Dim sRunnerBat As String = Path.Combine(sTempFolder, "run_update_" & Guid.NewGuid().ToString("N") & ".cmd")

        Dim sb As New StringBuilder
        sb.AppendLine("@echo off")
        sb.AppendLine("setlocal")
        sb.AppendLine("timeout /t 2 /nobreak >nul")
        sb.AppendLine("msiexec /i """ & sInstallerPath & """ /passive /norestart")
        sb.AppendLine("if %errorlevel% neq 0 exit /b %errorlevel%")
        ' The empty quoted title is needed so start treats the quoted path as the program to run
        ' rather than as a window title.
        sb.AppendLine("start """" """ & sAppPath & """")
        sb.AppendLine("del ""%~f0""")
        File.WriteAllText(sRunnerBat, sb.ToString(), System.Text.Encoding.ASCII)

        Dim psi As New ProcessStartInfo("cmd.exe", "/c """ & sRunnerBat & """")
        psi.CreateNoWindow = True
        psi.WindowStyle = ProcessWindowStyle.Hidden
        psi.UseShellExecute = False
        Process.Start(psi)
        ' The application exits right away; the script's 2 s pause gives it time to release its
        ' files before the installer runs.
        Application.Exit()
    End Sub
End Class
