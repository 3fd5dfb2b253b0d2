' Runs many reader-client objects of type cLightReader from one window and shows their state side
' by side. At load it takes connection settings, applies command-line overrides, rebuilds the
' readers listed in a CSV file under the data folder and adds one list-view row per reader; their
' streams start once the form is shown. Reader events reach handlers that hop to the UI thread and
' write cells indexed by CL_SUBITEMS, finding each row by reader name. A stopwatch restarted by
' bulk actions stops when every row reports download success, optionally followed by a cross-row
' count comparison. Adding, deleting, or an ID or credential change rewrites the CSV.
Imports System.IO
Imports System.Threading
Imports CsvHelper
Imports CsvHelper.Configuration
Imports System.Globalization
Imports Ralvaria.Encryption
Imports Ralvaria.Utilities

Public Class frmManyReadersTest
    ''' <summary>
    ''' Master list of live readers. Each reader pairs with one list-view row through its Name, so
    ''' names must stay unique for the lookups below to hit the right row.
    ''' </summary>
    Public lstLightReaderObjects As List(Of cLightReader) = Nothing
    ''' <summary>
    ''' Folder that file names are appended to directly, so the value is expected to end with a
    ''' separator; the command-line override in Load adds a backslash to meet this.
    ''' </summary>
    Private DataLocation As String = modGeneral.GetAndCreateAppDataPath(True)
    Private ReaderCSVFileName As String = "readers.csv"
    ''' <summary>
    ''' True until Load finishes. Setting control values during Load fires their change events, and
    ''' this flag stops those events from saving settings or pushing values to readers.
    ''' </summary>
    Private m_bFormLoading As Boolean = True
    Private m_bDebugDatabases As Boolean = False

    ''' <summary>
    ''' Measures time from the last RestartSWTimer call until every row shows "DL Success".
    ''' </summary>
    Private swTimer As New Stopwatch

    ''' <summary>
    ''' Load order matters: arguments first, then control values from settings, then readers are
    ''' built from those control values, then the grid is filled. Streams are not started here; they
    ''' start in Shown.
    ''' </summary>
    Private Sub frmManyReadersTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sDataLoc As String = ""
        Dim sServerIP As String = ""
        ' Prefixes are matched case-insensitively, but the value keeps its original case because
        ' Substring runs on the unlowered argument. For example "/DATA_LOCATION=D:\Runs" gives
        ' "D:\Runs". "/debug" matches any argument beginning with it.
        For Each sArg As String In Environment.GetCommandLineArgs
            If sArg.ToLower.StartsWith("/data_location=") Then
                sDataLoc = sArg.Substring("/data_location=".Length)
            ElseIf sArg.ToLower.StartsWith("/server_ip=") Then
                sServerIP = sArg.Substring("/server_ip=".Length)
            ElseIf sArg.ToLower.StartsWith("/debug") Then
                m_bDebugDatabases = True
            End If
        Next
        ' An empty or nonexistent folder fails this test, so the default DataLocation stays.
        ' "D:\Runs" becomes "D:\Runs\".
        If Directory.Exists(sDataLoc) Then
            If Not sDataLoc.EndsWith("\") Then sDataLoc += "\"
            DataLocation = sDataLoc
        End If
        txtServerIP.Text = My.Settings.ServerIP
        ' A server address given on the command line overrides the saved one for this run. Because
        ' m_bFormLoading is still True, the override is not written back to settings.
        If Not String.IsNullOrWhiteSpace(sServerIP) Then txtServerIP.Text = sServerIP
        txtPort.Text = My.Settings.ServerPort
        txtHTTPSPort.Text = My.Settings.ServerSSLPort
        txtWebsocketPort.Text = My.Settings.WebsocketPort
        chkUseSSL.Checked = My.Settings.UseSSL
        txtUsername.Text = My.Settings.Username
        txtPassword.Text = My.Settings.Password
        nudUpdateinS.Value = My.Settings.UpdateInS
        nudStartingReaderNumber.Value = My.Settings.StartingReaderNumber
        ' The activity interval starts at 0 on every launch rather than coming from settings, so
        ' CalcNumActPerSecond shows an empty rate until it is changed.
        nudSendActivityInS.Value = 0
        nudNumReadersToAdd.Value = My.Settings.NumReadersToAdd
        chkDataMatch.Checked = My.Settings.CheckDataMatches
        chkInMemoryDatabase.Checked = My.Settings.InMemoryDB
        ' Same caption rule as nudNumReadersToAdd_ValueChanged: 1 gives "Add 1 Reader", 4 gives
        ' "Add 4 Readers".
        btnAddReaders.Text = "Add " & nudNumReadersToAdd.Value & " Reader" & IIf(nudNumReadersToAdd.Value > 1, "s", "")

        lstLightReaderObjects = New List(Of cLightReader)
        Dim iMinT As Integer
        Dim iMaxT As Integer = 0
        Dim iComplete As Integer
        ' GetMinThreads overwrites iComplete with the current minimum of completion-port threads,
        ' so SetMinThreads below raises only the worker minimum, to at least 50, and leaves the
        ' completion-port minimum as it was. A higher minimum lets many readers' background work
        ' get threads at once instead of waiting for the pool to grow.
        Call ThreadPool.GetMaxThreads(iMaxT, iComplete)
        Call ThreadPool.GetMinThreads(iMinT, iComplete)
        If iMinT < 50 Then iMinT = 50
        Call ThreadPool.SetMinThreads(iMinT, iComplete)

        ' One argument snapshot is shared by every reader loaded from the file.
        Dim clArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()

        ' If the CSV is missing or unreadable, the exception is caught and the grid is not filled.
        ' Any readers built before the failure stay in lstLightReaderObjects without rows, and the
        ' stopwatch is not restarted.
        Try
            Using sr As New StreamReader(DataLocation & ReaderCSVFileName)
                Using csv As New CsvReader(sr, System.Globalization.CultureInfo.CurrentCulture, False)
                    ' The first Read and ReadHeader consume the header row, so GetField can look
                    ' up columns by the names ID, GUID, Name and Credential.
                    ' WriteAllReaderRecordsToDisk must produce those headers for a later load to
                    ' work.
                    csv.Read()
                    csv.ReadHeader()
                    While csv.Read
                        Dim sName As String = ""
                        Dim sGUID As String = ""
                        Dim sCred As String = ""
                        Dim iID As Integer = -1
                        Dim sIDFromFile As String = csv.GetField("ID")
                        sGUID = csv.GetField("GUID")
                        sName = csv.GetField("Name")
                        sCred = csv.GetField("Credential")
                        ' TryParse sets iID to 0 when the field is empty or not numeric, replacing
                        ' the -1 above. Such a reader then shows an orange ID cell because its ID
                        ' is not greater than 0.
                        Call Integer.TryParse(sIDFromFile, iID)
                        Dim cl As New cLightReader(txtServerIP.Text, txtPort.Text, txtHTTPSPort.Text, txtWebsocketPort.Text, chkUseSSL.Checked, sName, sGUID, txtUsername.Text, txtPassword.Text, iID, sCred,
                                                   nudUpdateinS.Value, nudSendActivityInS.Value, BuildDBLocation(chkInMemoryDatabase.Checked, sName), clArgs, m_bDebugDatabases, DataLocation)
                        Call AddHandlers(cl)
                        lstLightReaderObjects.Add(cl)
                    End While
                End Using
            End Using
            Call LoadListToGrid()
            Call RestartSWTimer()
        Catch ex As Exception

        End Try



        ' Cleared even when the CSV load failed, so later control changes are saved from then on.
        m_bFormLoading = False
    End Sub

    ''' <summary>
    ''' Streams start only after the form and its rows are visible. Events a reader raises for a row
    ''' that does not exist yet are dropped by the FindLVIForName checks.
    ''' </summary>
    Private Sub frmManyReadersTest_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Call StartAllReaders()
    End Sub


    ''' <summary>
    ''' Runs on the UI thread, so the window does not respond while this runs. Each pause is 10 to
    ''' 199 ms, so 50 readers wait about 5 seconds in total on average.
    ''' </summary>
    Private Sub StartAllReaders()
        For Each cl As cLightReader In lstLightReaderObjects
            Call FuzzDelay()
            cl.StartReaderStream()
        Next
    End Sub

    ''' <summary>
    ''' Random.Next excludes its upper bound, so the default gives 10 to 199 ms and FuzzDelay(20)
    ''' gives 10 to 19 ms. Staggering starts spreads out the readers' first requests to the server.
    ''' </summary>
    Private Sub FuzzDelay(Optional iMaxDelay As Integer = 200)
        Dim oRand As Random = New Random()
        Dim iRandDelay As Integer = oRand.Next(10, iMaxDelay)
        Call System.Threading.Thread.Sleep(iRandDelay)
    End Sub

    ''' <summary>
    ''' In-memory mode passes ":memory:" instead of a path. Otherwise "Reader 007" maps to
    ''' DataLocation &amp; "Reader_007.db3", with spaces turned into underscores.
    ''' </summary>
    Private Function BuildDBLocation(bInMem As Boolean, sReaderName As String) As String
        If bInMem Then
            Return ":memory:"
        Else
            'Data Location
            Return DataLocation & sReaderName.Replace(" ", "_") & ".db3"
        End If
    End Function

    ''' <summary>
    ''' Replaces the whole CSV with one record per reader currently in the list. Load reads these
    ''' records back, so removing a reader from the list and then calling this drops it from the
    ''' next launch.
    ''' </summary>
    Private Sub WriteAllReaderRecordsToDisk()
        Using sw As New StreamWriter(DataLocation & ReaderCSVFileName)
            Using csv As New CsvWriter(sw, System.Globalization.CultureInfo.CurrentCulture, False)
                csv.WriteRecords(lstLightReaderObjects)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Every reader must be wired here before it starts, or its status changes never reach its row.
    ''' Readers built in Load and in AddReaders both pass through this method.
    ''' </summary>
    Private Sub AddHandlers(o As cLightReader)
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
    ''' Both stream events share one setter, which shows "Bad" on disconnect and "OK" on connect.
    ''' </summary>
    Private Sub ReaderStreamDisconnectedHandler(sender As Object)
        Call SetListViewReaderStream(sender, False)

    End Sub

    Private Sub ReaderStreamConnectedHandler(sender As Object)
        Call SetListViewReaderStream(sender, True)
    End Sub

    Private Sub DownloadProgressHandler(sender As Object, iRead As Integer, iTotal As Integer)
        Call SetListViewDownloadProgress(sender, iRead, iTotal)
    End Sub

    Private Sub ReaderIDSetHandler(sender As Object, iReaderID As Integer)
        Call SetListViewReaderID(sender, iReaderID)
    End Sub

    ''' <summary>
    ''' A failed setup (bRet False) is shown as a bad credential, and a successful one as OK. sMsg
    ''' is not shown.
    ''' </summary>
    Private Sub ReaderSetupRunHandler(sender As Object, bRet As Boolean, sMsg As String)
        Call SetListViewInvalidCredential(sender, Not bRet)
    End Sub

    Private Sub InvalidCredentialHandler(sender As Object)
        Call SetListViewInvalidCredential(sender, True)
    End Sub

    ''' <summary>
    ''' Passing 0 and 0 makes the progress setter show "DL Starting" in yellow.
    ''' </summary>
    Private Sub SynchronizationStartHandler(sender As Object, sErr As String)
        Call SetListViewDownloadProgress(sender, 0, 0)
    End Sub

    Private Sub SynchronizationDoneHandler(sender As Object, bSuccess As Boolean, sErr As String)
        Call SetListViewDownloadDone(sender, bSuccess, sErr)
    End Sub

    Private Sub ActivitiesSendStartingHandler(sender As Object)
        Call SetListViewNumActivitiesSendStarting(sender)
    End Sub

    Private Sub ActivitiesSentHandler(sender As Object, iNumActivities As Integer)
        Call SetListViewNumActivitiesSent(sender, iNumActivities)
    End Sub

    ''' <summary>
    ''' Only listed tables reach the UI. "pictures" passes this filter, but SetListViewTableUpdated
    ''' has no branch for it, so its updates change no cell.
    ''' </summary>
    Private Sub TableUpdatedHandler(sender As Object, sTableName As String, lstInserted As List(Of Integer), lstUpdated As List(Of Integer), lstDeleted As List(Of Integer))
        If sTableName = "users" Or sTableName = "users_last_zone" Or sTableName = "muster_activities" Or sTableName = "zones" Or sTableName = "readers" Or sTableName = "doors" Or sTableName = "pictures" Then
            Call SetListViewTableUpdated(sender, sTableName, lstInserted, lstUpdated, lstDeleted)
        End If
    End Sub

    ''' <summary>
    ''' Indexes into SubItems, where index 0 is the item text holding the reader name. The order
    ''' must match the order in which AddSingleCLToListView adds sub-items, or cell writes land in
    ''' the wrong column.
    ''' </summary>
    Private Enum CL_SUBITEMS As Integer
        NAME = 0
        ID = 1
        STREAM = 2
        CRED = 3
        USERS = 4
        OCCUPANCY = 5
        MUSTER_ACTIVITIES = 6
        ZONES = 7
        READERS = 8
        DOORS = 9
        ACTIVITIES = 10
        DOWNLOAD = 11
    End Enum


    Public Delegate Sub SetListViewTableUpdatedDelegate(cl As cLightReader, sTableName As String, lstInserted As List(Of Integer), lstUpdated As List(Of Integer), lstDeleted As List(Of Integer))
    ''' <summary>
    ''' Reader events can arrive off the UI thread. Each setter in this group re-posts itself
    ''' through BeginInvoke when InvokeRequired is true, then does the work on the UI thread. Here,
    ''' after a table change, the count is fetched again from the reader rather than worked out from
    ''' the changed-ID lists.
    ''' </summary>
    Private Sub SetListViewTableUpdated(cl As cLightReader, sTableName As String, lstInserted As List(Of Integer), lstUpdated As List(Of Integer), lstDeleted As List(Of Integer))
        If InvokeRequired Then
            BeginInvoke(New SetListViewTableUpdatedDelegate(AddressOf SetListViewTableUpdated), cl, sTableName, lstInserted, lstUpdated, lstDeleted)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                If sTableName = "users" Then
                    lvi.SubItems(CL_SUBITEMS.USERS).Text = cl.GetTableCount("users")
                ElseIf sTableName = "users_last_zone" Then
                    lvi.SubItems(CL_SUBITEMS.OCCUPANCY).Text = cl.GetZoneOccupancyCount()
                ElseIf sTableName = "muster_activities" Then
                    lvi.SubItems(CL_SUBITEMS.MUSTER_ACTIVITIES).Text = cl.GetTableCount("muster_activities")
                ElseIf sTableName = "zones" Then
                    lvi.SubItems(CL_SUBITEMS.ZONES).Text = cl.GetTableCount("zones")
                ElseIf sTableName = "readers" Then
                    lvi.SubItems(CL_SUBITEMS.READERS).Text = cl.GetTableCount("readers")
                ElseIf sTableName = "doors" Then
                    lvi.SubItems(CL_SUBITEMS.DOORS).Text = cl.GetTableCount("doors")
                End If
            End If
        End If
    End Sub
    Public Delegate Sub SetListViewNumActivitiesSendStartingDelegate(cl As cLightReader)
    ''' <summary>
    ''' Takes over the DOWNLOAD cell. Once "Sending Activity" replaces "DL Success", this row blocks
    ''' the all-success check in SetListViewDownloadDone until its next successful sync.
    ''' </summary>
    Private Sub SetListViewNumActivitiesSendStarting(cl As cLightReader)
        If InvokeRequired Then
            BeginInvoke(New SetListViewNumActivitiesSendStartingDelegate(AddressOf SetListViewNumActivitiesSendStarting), cl)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                Dim iVal As Integer = Val(lvi.SubItems(CL_SUBITEMS.ACTIVITIES).Text)
                lvi.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "Sending Activity"
                lvi.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.Purple
            End If
        End If
    End Sub
    Public Delegate Sub SetListViewNumActivitiesSentDelegate(cl As cLightReader, iNumSent As Integer)
    ''' <summary>
    ''' Adds to the running total shown in the cell. Val treats empty text as 0, so "12" plus 3 sent
    ''' gives "15".
    ''' </summary>
    Private Sub SetListViewNumActivitiesSent(cl As cLightReader, iNumSent As Integer)
        If InvokeRequired Then
            BeginInvoke(New SetListViewNumActivitiesSentDelegate(AddressOf SetListViewNumActivitiesSent), cl, iNumSent)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                Dim iVal As Integer = Val(lvi.SubItems(CL_SUBITEMS.ACTIVITIES).Text)
                lvi.SubItems(CL_SUBITEMS.ACTIVITIES).Text = iVal + iNumSent
            End If
        End If
    End Sub
    Public Delegate Sub SetListViewDownloadProgressDelegate(cl As cLightReader, iRead As Integer, iTotal As Integer)
    ''' <summary>
    ''' Real progress needs both counts above zero: 40 of 120 shows "40/120" in green. Any zero
    ''' count, as in the call from SynchronizationStartHandler, shows "DL Starting" in yellow. A
    ''' green progress cell still does not count as success, because the text is not "DL Success".
    ''' </summary>
    Private Sub SetListViewDownloadProgress(cl As cLightReader, iRead As Integer, iTotal As Integer)
        If InvokeRequired Then
            BeginInvoke(New SetListViewDownloadProgressDelegate(AddressOf SetListViewDownloadProgress), cl, iRead, iTotal)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                If iRead > 0 And iTotal > 0 Then
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).Text = iRead & "/" & iTotal
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.LimeGreen
                Else
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "DL Starting"
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.Yellow
                End If
            End If
        End If
    End Sub
    Public Delegate Sub SetListViewDownloadDoneDelegate(cl As cLightReader, bSuccess As Boolean, sErr As String)
    ''' <summary>
    ''' On failure the error text itself becomes the cell text, on a red background.
    ''' </summary>
    Private Sub SetListViewDownloadDone(cl As cLightReader, bSuccess As Boolean, sErr As String)
        If InvokeRequired Then
            BeginInvoke(New SetListViewDownloadDoneDelegate(AddressOf SetListViewDownloadDone), cl, bSuccess, sErr)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                If bSuccess Then
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "DL Success"
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.LimeGreen
                Else
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).Text = sErr
                    lvi.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.Red
                End If
                ' Scans every row. The flag ends True only if all DOWNLOAD cells are green and
                ' read "DL Success", and the first row that fails the test ends the scan. The list
                ' holds at least this row, so an all-success result never comes from an empty
                ' list.
                Dim bItemAllGood As Boolean = False
                For Each lviAll As ListViewItem In lsvReaders.Items
                    If lviAll.SubItems(CL_SUBITEMS.DOWNLOAD).BackColor = Color.LimeGreen AndAlso lviAll.SubItems(CL_SUBITEMS.DOWNLOAD).Text = "DL Success" Then
                        bItemAllGood = True
                    Else
                        bItemAllGood = False
                        Exit For
                    End If
                Next
                ' Each later success while every row still shows success reports again. The
                ' stopwatch is already stopped, so the time shown does not change unless
                ' RestartSWTimer ran in between.
                If bItemAllGood Then
                    Call StopStopWatchAndReport()
                End If


            End If
        End If
    End Sub
    Public Delegate Sub SetListViewInvalidCredentialDelegate(cl As cLightReader, bInvalid As Boolean)
    ''' <summary>
    ''' Besides colouring the cell, this rewrites the CSV from the current reader objects so the
    ''' state at that moment is kept for the next launch.
    ''' </summary>
    Private Sub SetListViewInvalidCredential(cl As cLightReader, bInvalid As Boolean)
        If InvokeRequired Then
            BeginInvoke(New SetListViewInvalidCredentialDelegate(AddressOf SetListViewInvalidCredential), cl, bInvalid)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                If bInvalid Then
                    lvi.SubItems(CL_SUBITEMS.CRED).Text = "Bad"
                    lvi.SubItems(CL_SUBITEMS.CRED).BackColor = Color.Orange
                Else
                    lvi.SubItems(CL_SUBITEMS.CRED).Text = "OK"
                    lvi.SubItems(CL_SUBITEMS.CRED).BackColor = Color.LimeGreen
                End If
                Call WriteAllReaderRecordsToDisk()
            End If
        End If
    End Sub

    Public Delegate Sub SetListViewReaderIDDelegate(cl As cLightReader, iReaderID As Integer)
    ''' <summary>
    ''' The same rule as AddSingleCLToListView applies: IDs above 0 are green, and 0 or -1 are
    ''' orange. The CSV is rewritten here too.
    ''' </summary>
    Private Sub SetListViewReaderID(cl As cLightReader, iReaderID As Integer)
        If InvokeRequired Then
            BeginInvoke(New SetListViewReaderIDDelegate(AddressOf SetListViewReaderID), cl, iReaderID)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                lvi.SubItems(CL_SUBITEMS.ID).Text = iReaderID
                If iReaderID > 0 Then
                    lvi.SubItems(CL_SUBITEMS.ID).BackColor = Color.LimeGreen
                Else
                    lvi.SubItems(CL_SUBITEMS.ID).BackColor = Color.Orange
                End If
                Call WriteAllReaderRecordsToDisk()
            End If
        End If
    End Sub

    Public Delegate Sub SetListViewReaderStreamDelegate(cl As cLightReader, bStreamOK As Boolean)
    Private Sub SetListViewReaderStream(cl As cLightReader, bStreamOK As Boolean)
        If InvokeRequired Then
            BeginInvoke(New SetListViewReaderStreamDelegate(AddressOf SetListViewReaderStream), cl, bStreamOK)
        Else
            Dim lvi As ListViewItem = FindLVIForName(cl.Name)
            If lvi IsNot Nothing Then
                If bStreamOK Then
                    lvi.SubItems(CL_SUBITEMS.STREAM).Text = "OK"
                    lvi.SubItems(CL_SUBITEMS.STREAM).BackColor = Color.LimeGreen
                Else
                    lvi.SubItems(CL_SUBITEMS.STREAM).Text = "Bad"
                    lvi.SubItems(CL_SUBITEMS.STREAM).BackColor = Color.Orange
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each settings handler in this group saves at once, but only after Load has finished.
    ''' Connection values go only to readers created later; existing readers keep the values they
    ''' were built with.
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
    ''' Unlike most settings here, this one is also pushed at once to every existing reader.
    ''' </summary>
    Private Sub nudUpdateinS_ValueChanged(sender As Object, e As EventArgs) Handles nudUpdateinS.ValueChanged
        If Not m_bFormLoading Then
            My.Settings.UpdateInS = nudUpdateinS.Value
            My.Settings.Save()
            Call SetAllReadersUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Affects only names chosen by FindNextReaderNumber later; existing readers keep their names.
    ''' </summary>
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
    ''' The new interval goes to all readers, and the rate label is recalculated.
    ''' </summary>
    Private Sub nudSendActivityInS_ValueChanged(sender As Object, e As EventArgs) Handles nudSendActivityInS.ValueChanged
        If Not m_bFormLoading Then
            My.Settings.SendActivityInSeconds = nudSendActivityInS.Value
            My.Settings.Save()
            Call SetAllReadersSendActivity()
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
    ''' One handler for four controls. It rebuilds the argument snapshot and gives it to every
    ''' reader. chkSendEnroll also fires chkSendLazyEnroll_CheckedChanged, so both run on one click.
    ''' </summary>
    Private Sub ActivityArgumentsChanged(sender As Object, e As EventArgs) Handles chkSendAccessDenied.CheckedChanged, nudActivitiesAtATime.ValueChanged, chkSendEnroll.CheckedChanged, chkEnrollImages.CheckedChanged
        If Not m_bFormLoading Then
            Call SetAllReadersArgs()
        End If
    End Sub

    ''' <summary>
    ''' Stops and removes every reader and deletes the CSV, so the next launch starts empty.
    ''' </summary>
    Private Sub btnClearAllReaders_Click(sender As Object, e As EventArgs) Handles btnClearAllReaders.Click
        Call ClearList()
    End Sub

    Private Sub btnAddReaders_Click(sender As Object, e As EventArgs) Handles btnAddReaders.Click
        Call AddReaders()
    End Sub

    ''' <summary>
    ''' Restarts the stopwatch first so the time shown measures this sync round, which ends when all
    ''' rows reach "DL Success".
    ''' </summary>
    Private Sub btnSyncAllNow_Click(sender As Object, e As EventArgs) Handles btnSyncAllNow.Click
        Call RestartSWTimer()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.RunSyncOnThread()
        Next
    End Sub

    ''' <summary>
    ''' Each reader gets the same snapshot taken here, with 10 to 19 ms between starts.
    ''' </summary>
    Private Sub btnSendActivityFromAllNow_Click(sender As Object, e As EventArgs) Handles btnSendActivityFromAllNow.Click
        Call RestartSWTimer()
        Dim oConfig As cLightReader.ActivitySendArguments = BuildActivityArguments()
        For Each cl As cLightReader In lstLightReaderObjects
            Call FuzzDelay(20)
            cl.RunActivityOnThread(oConfig)
        Next
    End Sub

    ''' <summary>
    ''' Enrollment and access-denied sending are shown as exclusive choices. This handler is not
    ''' gated by m_bFormLoading, so it also runs during load.
    ''' </summary>
    Private Sub chkSendLazyEnroll_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendEnroll.CheckedChanged
        chkSendAccessDenied.Enabled = Not chkSendEnroll.Checked
        chkEnrollImages.Enabled = chkSendEnroll.Checked
    End Sub

    ''' <summary>
    ''' Copies the four activity controls into a new argument object. Readers keep the object they
    ''' are given, and later control changes reach them only through SetAllReadersArgs.
    ''' </summary>
    Private Function BuildActivityArguments() As cLightReader.ActivitySendArguments
        Dim oRet As New cLightReader.ActivitySendArguments
        oRet.bSendDeniedToo = chkSendAccessDenied.Checked
        oRet.NumActivities = nudActivitiesAtATime.Value
        oRet.bSendEnroll = chkSendEnroll.Checked
        oRet.bEnrollImages = chkEnrollImages.Checked
        Return oRet
    End Function

    ''' <summary>
    ''' Creates nudNumReadersToAdd readers with ID -1 and an empty credential, so their rows start
    ''' with orange ID and Bad credential cells. Rows are added before any stream starts so early
    ''' events find their row. BeginUpdate and EndUpdate hold back repainting while the batch of
    ''' rows is added.
    ''' </summary>
    Private Sub AddReaders()
        Call RestartSWTimer()
        Dim lstNewCLs As New List(Of cLightReader)
        Dim clArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()
        lsvReaders.BeginUpdate()
        For i As Integer = 0 To nudNumReadersToAdd.Value - 1
            Dim iCount As Integer = lstLightReaderObjects.Count
            ' Each new reader is added to lstLightReaderObjects before the next pass, so
            ' FindNextReaderNumber skips it. With the start value at 1 and readers 001 to 003
            ' already present, adding two gives "Reader 004" and "Reader 005".
            Dim sReaderName As String = "Reader " & FindNextReaderNumber()
            Dim sGUID As String = DeviceManagement.GenerateHash(sReaderName)
            Dim cl As New cLightReader(txtServerIP.Text, txtPort.Text, txtHTTPSPort.Text, txtWebsocketPort.Text, chkUseSSL.Checked, sReaderName, sGUID, txtUsername.Text, txtPassword.Text, -1, "", nudUpdateinS.Value,
                                           nudSendActivityInS.Value, BuildDBLocation(chkInMemoryDatabase.Checked, sReaderName), clArgs, m_bDebugDatabases, DataLocation)
            Call AddHandlers(cl)
            lstLightReaderObjects.Add(cl)
            lstNewCLs.Add(cl)
            Call AddSingleCLToListView(cl)

        Next
        lsvReaders.EndUpdate()
        lsvReaders.Refresh()
        ' Streams of the new readers only are started, 10 to 199 ms apart, after all their rows
        ' exist.
        For Each cl As cLightReader In lstNewCLs
            Call FuzzDelay(200)
            cl.StartReaderStream()
        Next
        Call CalcNumActPerSecond()
        Call WriteAllReaderRecordsToDisk()
    End Sub

    ''' <summary>
    ''' Counts upward from the starting number until no reader name ends with a space plus that
    ''' number in three digits. D3 pads to at least three digits: 7 gives "007", and 1234 stays
    ''' "1234".
    ''' </summary>
    Private Function FindNextReaderNumber() As String
        Dim iCurReader As Integer = nudStartingReaderNumber.Value
        Dim bBusy As Boolean = True

        While bBusy
            Dim bFound As Boolean = False
            For Each cl As cLightReader In lstLightReaderObjects
                If cl.Name.EndsWith(" " & iCurReader.ToString("D3")) Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then
                bBusy = False
            Else
                bBusy = True
                iCurReader += 1
            End If
        End While

        Return iCurReader.ToString("D3")
    End Function

    ''' <summary>
    ''' Each reader is stopped before it is disposed. Only the CSV is deleted; per-reader database
    ''' files under DataLocation are left. File.Delete does not throw when the file is absent.
    ''' </summary>
    Private Sub ClearList()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.StopReaderStream()
            cl.Dispose()
        Next
        lstLightReaderObjects.Clear()
        lsvReaders.Items.Clear()
        File.Delete(DataLocation & ReaderCSVFileName)
    End Sub

    ''' <summary>
    ''' Matches are collected first and removed afterwards, because removing from
    ''' lstLightReaderObjects inside a For Each over it would throw. Each name removes only the
    ''' first reader with that name.
    ''' </summary>
    Private Sub RemoveFromLRList(lstNames As List(Of String))
        Dim lstCLs As New List(Of cLightReader)
        For Each sName As String In lstNames
            For Each cl As cLightReader In lstLightReaderObjects
                If cl.Name = sName Then
                    lstCLs.Add(cl)
                    Exit For
                End If
            Next
        Next

        If lstCLs.Count > 0 Then
            For Each cl As cLightReader In lstCLs
                lstLightReaderObjects.Remove(cl)
                cl.StopReaderStream()
                cl.Dispose()
                cl = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Linear search. It returns the first reader with the name, or Nothing.
    ''' </summary>
    Private Function FindCLByName(sName As String) As cLightReader
        For Each cl As cLightReader In lstLightReaderObjects
            If cl.Name = sName Then Return cl
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares against the item text, which is the NAME column. Setters skip their update when
    ''' this returns Nothing.
    ''' </summary>
    Private Function FindLVIForName(sName As String) As ListViewItem
        For Each lvi As ListViewItem In lsvReaders.Items
            If lvi.Text = sName Then Return lvi
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds every row from the reader objects, so status shown earlier is replaced by each
    ''' reader's current values.
    ''' </summary>
    Private Sub LoadListToGrid()
        lsvReaders.Items.Clear()
        For Each cl As cLightReader In lstLightReaderObjects
            AddSingleCLToListView(cl)
        Next
        Call CalcNumActPerSecond()
    End Sub

    Private Sub SetAllReadersUpdate()
        For Each cl As cLightReader In lstLightReaderObjects
            Call cl.SetUpdateInterval(nudUpdateinS.Value)
        Next
    End Sub
    Private Sub SetAllReadersSendActivity()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.SetSendActivityInterval(nudSendActivityInS.Value)
        Next
        Call CalcNumActPerSecond()
    End Sub

    ''' <summary>
    ''' Rate equals readers times activities per send, divided by the interval in seconds. For
    ''' example, 10 readers sending 5 each every 2 s gives "25 activities per second". Any zero
    ''' input clears the label. The "#.##" format drops a leading zero, so 0.5 shows as ".5".
    ''' </summary>
    Private Sub CalcNumActPerSecond()
        Dim iNumReaders As Integer = 0
        iNumReaders = lstLightReaderObjects.Count
        Dim iNumActPer As Integer = nudActivitiesAtATime.Value
        Dim iNumRefresh As Integer = nudSendActivityInS.Value
        If iNumActPer > 0 AndAlso iNumReaders > 0 AndAlso iNumRefresh > 0 Then
            Dim dCalc = ((iNumReaders * iNumActPer) / iNumRefresh)
            Dim sMsg As String = dCalc.ToString("#.##") & " activities per second"
            lblActivitiesPerSecond.Text = sMsg
        Else
            lblActivitiesPerSecond.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Also refreshes the rate label, because nudActivitiesAtATime is one of the controls that
    ''' reach this method.
    ''' </summary>
    Private Sub SetAllReadersArgs()
        Dim clArgs As cLightReader.ActivitySendArguments = BuildActivityArguments()
        For Each cl As cLightReader In lstLightReaderObjects
            cl.SetSendActivityArgs(clArgs)
        Next
        Call CalcNumActPerSecond()
    End Sub
    ''' <summary>
    ''' Sub-items are added in CL_SUBITEMS order after the name. UseItemStyleForSubItems must be
    ''' False, or the per-cell BackColor values set here and in the setters would not show.
    ''' </summary>
    Private Sub AddSingleCLToListView(cl As cLightReader)
        Dim lvi As New ListViewItem(cl.Name)
        lvi.UseItemStyleForSubItems = False
        Dim lvsID As New ListViewItem.ListViewSubItem(lvi, cl.ID)
        If cl.ID > 0 Then
            lvsID.BackColor = Color.LimeGreen
        Else
            lvsID.BackColor = Color.Orange
        End If
        lvi.SubItems.Add(lvsID)

        Dim lvsSteam As ListViewItem.ListViewSubItem = Nothing
        If cl.GetReaderStreamStatus Then
            lvsSteam = New ListViewItem.ListViewSubItem(lvi, "OK")
            lvsSteam.BackColor = Color.LimeGreen
        Else
            lvsSteam = New ListViewItem.ListViewSubItem(lvi, "Bad")
            lvsSteam.BackColor = Color.Orange
        End If
        lvi.SubItems.Add(lvsSteam)

        Dim lvsCred As ListViewItem.ListViewSubItem = Nothing
        ' The credential cell is decided from whether a credential is stored locally, not from a
        ' server check. Later, SetListViewInvalidCredential replaces it with the server's answer.
        If Not String.IsNullOrEmpty(cl.Credential) Then
            lvsCred = New ListViewItem.ListViewSubItem(lvi, "OK")
            lvsCred.BackColor = Color.LimeGreen
        Else
            lvsCred = New ListViewItem.ListViewSubItem(lvi, "Bad")
            lvsCred.BackColor = Color.Orange
        End If
        lvi.SubItems.Add(lvsCred)

        Dim sUserCount As String = cl.GetTableCount("users")
        lvi.SubItems.Add(sUserCount)

        Dim sZoneOccupancy As String = cl.GetZoneOccupancyCount()
        lvi.SubItems.Add(sZoneOccupancy)

        Dim sMusterActsCount As String = cl.GetTableCount("muster_activities")
        lvi.SubItems.Add(sMusterActsCount)

        Dim sZonesCount As String = cl.GetTableCount("zones")
        lvi.SubItems.Add(sZonesCount)

        Dim sReadersCount As String = cl.GetTableCount("readers")
        lvi.SubItems.Add(sReadersCount)

        Dim sDoorsCount As String = cl.GetTableCount("doors")
        lvi.SubItems.Add(sDoorsCount)

        ' ACTIVITIES starts at "0" so SetListViewNumActivitiesSent can add to it, and DOWNLOAD
        ' starts empty.
        lvi.SubItems.Add(0)
        lvi.SubItems.Add("")

        lsvReaders.Items.Add(lvi)
    End Sub

    ''' <summary>
    ''' Delete and Backspace both remove the selected rows and their readers, then rewrite the CSV
    ''' so they are gone on the next launch.
    ''' </summary>
    Private Sub lsvReaders_KeyUp(sender As Object, e As KeyEventArgs) Handles lsvReaders.KeyUp
        If e.KeyValue = Keys.Delete OrElse e.KeyValue = Keys.Back Then
            Dim lstDelete As New List(Of String)
            For Each lvi As ListViewItem In lsvReaders.SelectedItems
                lstDelete.Add(lvi.Text)
                lsvReaders.Items.Remove(lvi)
            Next
            Call RemoveFromLRList(lstDelete)
            Call WriteAllReaderRecordsToDisk()
        End If
    End Sub

    ''' <summary>
    ''' Syncs only the selected readers and does not restart the stopwatch.
    ''' </summary>
    Private Sub SyncNowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SyncNowToolStripMenuItem.Click
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            Dim cl As cLightReader = FindCLByName(lvi.Text)
            If cl IsNot Nothing Then
                cl.RunSyncOnThread()
            End If
        Next
    End Sub

    Private Sub SendActivityNowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendActivityNowToolStripMenuItem.Click
        Call RestartSWTimer()
        Dim oConfig As cLightReader.ActivitySendArguments = BuildActivityArguments()
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            Dim cl As cLightReader = FindCLByName(lvi.Text)
            If cl IsNot Nothing Then
                cl.RunActivityOnThread(oConfig)
            End If
        Next
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        Dim lstDelete As New List(Of String)
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            lstDelete.Add(lvi.Text)
            lsvReaders.Items.Remove(lvi)
        Next
        Call RemoveFromLRList(lstDelete)
        Call WriteAllReaderRecordsToDisk()
    End Sub

    ''' <summary>
    ''' Cancelling the opening means the menu never appears without a selection, so its handlers
    ''' always have at least one row to act on.
    ''' </summary>
    Private Sub cmsListView_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles cmsListView.Opening
        If lsvReaders.SelectedItems.Count = 0 Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Reports the time since the last RestartSWTimer. When data matching is on, each row's six
    ''' count cells are summed and compared with the first row's sum, and each row is marked green
    ''' or red. Every count cell must hold integer text for Int32.Parse. For example, 5 doors, 2
    ''' occupancy, 0 musters, 100 users, 3 zones and 10 readers give 120, and any row not totalling
    ''' 120 turns red.
    ''' </summary>
    Private Sub StopStopWatchAndReport()
        swTimer.Stop()
        lblSuccessTime.Text = "All Items Success: " & swTimer.ElapsedMilliseconds & "ms"
        Dim bDataMatch As Boolean = True
        If Not chkDataMatch.Checked Then
            lblDataMatch.Hide()
            Exit Sub
        End If
        Dim lviFIRST As ListViewItem = lsvReaders.Items.Item(0)
        Dim iTotalFirst As Integer = 0
        iTotalFirst += Int32.Parse(lviFIRST.SubItems.Item(CL_SUBITEMS.DOORS).Text)
        iTotalFirst += Int32.Parse(lviFIRST.SubItems.Item(CL_SUBITEMS.OCCUPANCY).Text)
        iTotalFirst += Int32.Parse(lviFIRST.SubItems.Item(CL_SUBITEMS.MUSTER_ACTIVITIES).Text)
        iTotalFirst += Int32.Parse(lviFIRST.SubItems.Item(CL_SUBITEMS.USERS).Text)
        iTotalFirst += Int32.Parse(lviFIRST.SubItems.Item(CL_SUBITEMS.ZONES).Text)
        iTotalFirst += Int32.Parse(lviFIRST.SubItems.Item(CL_SUBITEMS.READERS).Text)
        For Each lvi As ListViewItem In lsvReaders.Items
            Dim iTotal As Integer = 0
            iTotal += Int32.Parse(lvi.SubItems.Item(CL_SUBITEMS.DOORS).Text)
            iTotal += Int32.Parse(lvi.SubItems.Item(CL_SUBITEMS.OCCUPANCY).Text)
            iTotal += Int32.Parse(lvi.SubItems.Item(CL_SUBITEMS.MUSTER_ACTIVITIES).Text)
            iTotal += Int32.Parse(lvi.SubItems.Item(CL_SUBITEMS.USERS).Text)
            iTotal += Int32.Parse(lvi.SubItems.Item(CL_SUBITEMS.ZONES).Text)
            iTotal += Int32.Parse(lvi.SubItems.Item(CL_SUBITEMS.READERS).Text)
            If iTotalFirst <> iTotal Then
                bDataMatch = False
                lvi.BackColor = Color.Red
            Else
                lvi.BackColor = Color.LimeGreen
            End If
        Next
        If chkDataMatch.Checked Then
            lblDataMatch.Show()
            ' The label reads, for example, "DATA MATCH: True| COUNT EXPECTED: 120".
            lblDataMatch.Text = "DATA MATCH: " & bDataMatch & "| COUNT EXPECTED: " & iTotalFirst
            If bDataMatch Then
                lblDataMatch.BackColor = Color.LimeGreen
            Else
                lblDataMatch.BackColor = Color.Red
            End If
        Else
            lblDataMatch.Hide()
        End If

    End Sub

    ''' <summary>
    ''' Restart resets the elapsed time to zero and starts timing again, and the label shows that a
    ''' run is in progress.
    ''' </summary>
    Private Sub RestartSWTimer()
        lblSuccessTime.Text = "Downloading Now..."
        swTimer.Restart()
    End Sub

    ''' <summary>
    ''' Each selected reader is asked for its database, with its row name passed along.
    ''' </summary>
    Private Sub DownloadDatabaseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DownloadDatabaseToolStripMenuItem.Click
        For Each lvi As ListViewItem In lsvReaders.SelectedItems
            Dim cl As cLightReader = FindCLByName(lvi.Text)
            If cl IsNot Nothing Then
                cl.DownloadDatabase(lvi.Text)
            End If
        Next
    End Sub

End Class
