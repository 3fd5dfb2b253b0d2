<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmManyReadersTest
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmManyReadersTest))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkUseSSL = New System.Windows.Forms.CheckBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudUpdateinS = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnClearAllReaders = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.nudStartingReaderNumber = New System.Windows.Forms.NumericUpDown()
        Me.nudNumReadersToAdd = New System.Windows.Forms.NumericUpDown()
        Me.btnAddReaders = New System.Windows.Forms.Button()
        Me.lsvReaders = New Ralvaria.Controls.ListViewX.ListViewFF()
        Me.chName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chStream = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chCred = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chUserCount = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chOccupancyCount = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chMusterActivitiesCount = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chZonesCount = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chReadersCount = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chDoorsCount = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chActivitiesSent = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chDownloadStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cmsListView = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SyncNowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendActivityNowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DownloadDatabaseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudSendActivityInS = New System.Windows.Forms.NumericUpDown()
        Me.btnSyncAllNow = New System.Windows.Forms.Button()
        Me.btnSendActivityFromAllNow = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkSendEnroll = New System.Windows.Forms.CheckBox()
        Me.lblActivitiesPerSecond = New System.Windows.Forms.Label()
        Me.chkSendAccessDenied = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.nudActivitiesAtATime = New System.Windows.Forms.NumericUpDown()
        Me.txtHTTPSPort = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tmrCheckDLStarting = New System.Windows.Forms.Timer(Me.components)
        Me.lblSuccessTime = New System.Windows.Forms.Label()
        Me.lblDataMatch = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtWebsocketPort = New System.Windows.Forms.TextBox()
        Me.chkDataMatch = New System.Windows.Forms.CheckBox()
        Me.chkInMemoryDatabase = New System.Windows.Forms.CheckBox()
        Me.chkEnrollImages = New System.Windows.Forms.CheckBox()
        CType(Me.nudUpdateinS, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudStartingReaderNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudNumReadersToAdd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsListView.SuspendLayout()
        CType(Me.nudSendActivityInS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudActivitiesAtATime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Server IP"
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(79, 12)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(160, 20)
        Me.txtServerIP.TabIndex = 2
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(104, 38)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(82, 20)
        Me.txtPort.TabIndex = 4
        Me.txtPort.Text = "30000"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(40, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "HTTP Port"
        '
        'chkUseSSL
        '
        Me.chkUseSSL.AutoSize = True
        Me.chkUseSSL.Checked = True
        Me.chkUseSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseSSL.Location = New System.Drawing.Point(196, 64)
        Me.chkUseSSL.Name = "chkUseSSL"
        Me.chkUseSSL.Size = New System.Drawing.Size(46, 17)
        Me.chkUseSSL.TabIndex = 5
        Me.chkUseSSL.Text = "SSL"
        Me.chkUseSSL.UseVisualStyleBackColor = True
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(309, 12)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(175, 20)
        Me.txtUsername.TabIndex = 7
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(252, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Username"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(309, 39)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(175, 20)
        Me.txtPassword.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(252, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Password"
        '
        'nudUpdateinS
        '
        Me.nudUpdateinS.Location = New System.Drawing.Point(119, 151)
        Me.nudUpdateinS.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudUpdateinS.Name = "nudUpdateinS"
        Me.nudUpdateinS.Size = New System.Drawing.Size(120, 20)
        Me.nudUpdateinS.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 153)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(98, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Update in Seconds"
        '
        'btnClearAllReaders
        '
        Me.btnClearAllReaders.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClearAllReaders.Location = New System.Drawing.Point(799, 423)
        Me.btnClearAllReaders.Name = "btnClearAllReaders"
        Me.btnClearAllReaders.Size = New System.Drawing.Size(145, 25)
        Me.btnClearAllReaders.TabIndex = 12
        Me.btnClearAllReaders.Text = "Clear all Readers"
        Me.btnClearAllReaders.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(760, 15)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(91, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Starting Reader #"
        '
        'nudStartingReaderNumber
        '
        Me.nudStartingReaderNumber.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudStartingReaderNumber.Location = New System.Drawing.Point(857, 13)
        Me.nudStartingReaderNumber.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudStartingReaderNumber.Name = "nudStartingReaderNumber"
        Me.nudStartingReaderNumber.Size = New System.Drawing.Size(87, 20)
        Me.nudStartingReaderNumber.TabIndex = 13
        '
        'nudNumReadersToAdd
        '
        Me.nudNumReadersToAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudNumReadersToAdd.Location = New System.Drawing.Point(857, 34)
        Me.nudNumReadersToAdd.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudNumReadersToAdd.Name = "nudNumReadersToAdd"
        Me.nudNumReadersToAdd.Size = New System.Drawing.Size(87, 20)
        Me.nudNumReadersToAdd.TabIndex = 15
        '
        'btnAddReaders
        '
        Me.btnAddReaders.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddReaders.Location = New System.Drawing.Point(744, 31)
        Me.btnAddReaders.Name = "btnAddReaders"
        Me.btnAddReaders.Size = New System.Drawing.Size(107, 23)
        Me.btnAddReaders.TabIndex = 16
        Me.btnAddReaders.Text = "Add Readers"
        Me.btnAddReaders.UseVisualStyleBackColor = True
        '
        'lsvReaders
        '
        Me.lsvReaders.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.lsvReaders.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lsvReaders.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chName, Me.chID, Me.chStream, Me.chCred, Me.chUserCount, Me.chOccupancyCount, Me.chMusterActivitiesCount, Me.chZonesCount, Me.chReadersCount, Me.chDoorsCount, Me.chActivitiesSent, Me.chDownloadStatus})
        Me.lsvReaders.ContextMenuStrip = Me.cmsListView
        Me.lsvReaders.FullRowSelect = True
        Me.lsvReaders.HideSelection = False
        Me.lsvReaders.Location = New System.Drawing.Point(18, 196)
        Me.lsvReaders.Name = "lsvReaders"
        Me.lsvReaders.Size = New System.Drawing.Size(926, 210)
        Me.lsvReaders.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvReaders.TabIndex = 17
        Me.lsvReaders.UseCompatibleStateImageBehavior = False
        Me.lsvReaders.View = System.Windows.Forms.View.Details
        '
        'chName
        '
        Me.chName.Text = "Name"
        Me.chName.Width = 120
        '
        'chID
        '
        Me.chID.Text = "ID"
        '
        'chStream
        '
        Me.chStream.Text = "Stream"
        '
        'chCred
        '
        Me.chCred.Text = "Cred"
        '
        'chUserCount
        '
        Me.chUserCount.Text = "# Users"
        '
        'chOccupancyCount
        '
        Me.chOccupancyCount.Text = "Occupancy"
        Me.chOccupancyCount.Width = 80
        '
        'chMusterActivitiesCount
        '
        Me.chMusterActivitiesCount.Text = "# Muster Act"
        '
        'chZonesCount
        '
        Me.chZonesCount.Text = "Zones"
        '
        'chReadersCount
        '
        Me.chReadersCount.Text = "Readers"
        '
        'chDoorsCount
        '
        Me.chDoorsCount.Text = "Doors"
        '
        'chActivitiesSent
        '
        Me.chActivitiesSent.Text = "# Act Sent"
        Me.chActivitiesSent.Width = 40
        '
        'chDownloadStatus
        '
        Me.chDownloadStatus.Text = "Download"
        Me.chDownloadStatus.Width = 76
        '
        'cmsListView
        '
        Me.cmsListView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SyncNowToolStripMenuItem, Me.SendActivityNowToolStripMenuItem, Me.DeleteToolStripMenuItem, Me.DownloadDatabaseToolStripMenuItem})
        Me.cmsListView.Name = "cmsListView"
        Me.cmsListView.Size = New System.Drawing.Size(180, 92)
        '
        'SyncNowToolStripMenuItem
        '
        Me.SyncNowToolStripMenuItem.Name = "SyncNowToolStripMenuItem"
        Me.SyncNowToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.SyncNowToolStripMenuItem.Text = "Sync Now"
        '
        'SendActivityNowToolStripMenuItem
        '
        Me.SendActivityNowToolStripMenuItem.Name = "SendActivityNowToolStripMenuItem"
        Me.SendActivityNowToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.SendActivityNowToolStripMenuItem.Text = "Send Activity Now"
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        Me.DeleteToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.DeleteToolStripMenuItem.Text = "Delete"
        '
        'DownloadDatabaseToolStripMenuItem
        '
        Me.DownloadDatabaseToolStripMenuItem.Name = "DownloadDatabaseToolStripMenuItem"
        Me.DownloadDatabaseToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.DownloadDatabaseToolStripMenuItem.Text = "Download Database"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(15, 21)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(125, 13)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "Send Activity in Seconds"
        '
        'nudSendActivityInS
        '
        Me.nudSendActivityInS.Location = New System.Drawing.Point(146, 19)
        Me.nudSendActivityInS.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nudSendActivityInS.Name = "nudSendActivityInS"
        Me.nudSendActivityInS.Size = New System.Drawing.Size(120, 20)
        Me.nudSendActivityInS.TabIndex = 18
        '
        'btnSyncAllNow
        '
        Me.btnSyncAllNow.Location = New System.Drawing.Point(25, 120)
        Me.btnSyncAllNow.Name = "btnSyncAllNow"
        Me.btnSyncAllNow.Size = New System.Drawing.Size(213, 25)
        Me.btnSyncAllNow.TabIndex = 20
        Me.btnSyncAllNow.Text = "Sync All Now"
        Me.btnSyncAllNow.UseVisualStyleBackColor = True
        '
        'btnSendActivityFromAllNow
        '
        Me.btnSendActivityFromAllNow.Location = New System.Drawing.Point(289, 14)
        Me.btnSendActivityFromAllNow.Name = "btnSendActivityFromAllNow"
        Me.btnSendActivityFromAllNow.Size = New System.Drawing.Size(191, 25)
        Me.btnSendActivityFromAllNow.TabIndex = 21
        Me.btnSendActivityFromAllNow.Text = "Send Activity from All Now"
        Me.btnSendActivityFromAllNow.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.chkEnrollImages)
        Me.GroupBox1.Controls.Add(Me.chkSendEnroll)
        Me.GroupBox1.Controls.Add(Me.lblActivitiesPerSecond)
        Me.GroupBox1.Controls.Add(Me.chkSendAccessDenied)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.nudActivitiesAtATime)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.btnSendActivityFromAllNow)
        Me.GroupBox1.Controls.Add(Me.nudSendActivityInS)
        Me.GroupBox1.Location = New System.Drawing.Point(255, 65)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(689, 77)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Options"
        '
        'chkSendEnroll
        '
        Me.chkSendEnroll.AutoSize = True
        Me.chkSendEnroll.Location = New System.Drawing.Point(445, 48)
        Me.chkSendEnroll.Name = "chkSendEnroll"
        Me.chkSendEnroll.Size = New System.Drawing.Size(80, 17)
        Me.chkSendEnroll.TabIndex = 25
        Me.chkSendEnroll.Text = "Send Enroll"
        Me.chkSendEnroll.UseVisualStyleBackColor = True
        '
        'lblActivitiesPerSecond
        '
        Me.lblActivitiesPerSecond.AutoSize = True
        Me.lblActivitiesPerSecond.Location = New System.Drawing.Point(505, 19)
        Me.lblActivitiesPerSecond.Name = "lblActivitiesPerSecond"
        Me.lblActivitiesPerSecond.Size = New System.Drawing.Size(0, 13)
        Me.lblActivitiesPerSecond.TabIndex = 24
        '
        'chkSendAccessDenied
        '
        Me.chkSendAccessDenied.AutoSize = True
        Me.chkSendAccessDenied.Location = New System.Drawing.Point(291, 48)
        Me.chkSendAccessDenied.Name = "chkSendAccessDenied"
        Me.chkSendAccessDenied.Size = New System.Drawing.Size(148, 17)
        Me.chkSendAccessDenied.TabIndex = 22
        Me.chkSendAccessDenied.Text = "Send Access Denied Too"
        Me.chkSendAccessDenied.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(15, 47)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(89, 13)
        Me.Label10.TabIndex = 23
        Me.Label10.Text = "Number Activities"
        '
        'nudActivitiesAtATime
        '
        Me.nudActivitiesAtATime.Location = New System.Drawing.Point(146, 45)
        Me.nudActivitiesAtATime.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nudActivitiesAtATime.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudActivitiesAtATime.Name = "nudActivitiesAtATime"
        Me.nudActivitiesAtATime.Size = New System.Drawing.Size(120, 20)
        Me.nudActivitiesAtATime.TabIndex = 22
        Me.nudActivitiesAtATime.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'txtHTTPSPort
        '
        Me.txtHTTPSPort.Location = New System.Drawing.Point(104, 62)
        Me.txtHTTPSPort.Name = "txtHTTPSPort"
        Me.txtHTTPSPort.Size = New System.Drawing.Size(82, 20)
        Me.txtHTTPSPort.TabIndex = 24
        Me.txtHTTPSPort.Text = "30001"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(33, 66)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(65, 13)
        Me.Label8.TabIndex = 23
        Me.Label8.Text = "HTTPS Port"
        '
        'tmrCheckDLStarting
        '
        Me.tmrCheckDLStarting.Interval = 10
        '
        'lblSuccessTime
        '
        Me.lblSuccessTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSuccessTime.Location = New System.Drawing.Point(722, 168)
        Me.lblSuccessTime.Name = "lblSuccessTime"
        Me.lblSuccessTime.Size = New System.Drawing.Size(227, 25)
        Me.lblSuccessTime.TabIndex = 27
        Me.lblSuccessTime.Text = "All Items Success:"
        Me.lblSuccessTime.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblDataMatch
        '
        Me.lblDataMatch.AutoSize = True
        Me.lblDataMatch.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataMatch.Location = New System.Drawing.Point(342, 153)
        Me.lblDataMatch.Name = "lblDataMatch"
        Me.lblDataMatch.Size = New System.Drawing.Size(127, 20)
        Me.lblDataMatch.TabIndex = 28
        Me.lblDataMatch.Text = "DATA MATCH:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 92)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(86, 13)
        Me.Label9.TabIndex = 25
        Me.Label9.Text = "WebSocket Port"
        '
        'txtWebsocketPort
        '
        Me.txtWebsocketPort.Location = New System.Drawing.Point(104, 88)
        Me.txtWebsocketPort.Name = "txtWebsocketPort"
        Me.txtWebsocketPort.Size = New System.Drawing.Size(82, 20)
        Me.txtWebsocketPort.TabIndex = 26
        Me.txtWebsocketPort.Text = "30000"
        '
        'chkDataMatch
        '
        Me.chkDataMatch.AutoSize = True
        Me.chkDataMatch.Location = New System.Drawing.Point(253, 157)
        Me.chkDataMatch.Name = "chkDataMatch"
        Me.chkDataMatch.Size = New System.Drawing.Size(83, 17)
        Me.chkDataMatch.TabIndex = 30
        Me.chkDataMatch.Text = "Check Data"
        Me.chkDataMatch.UseVisualStyleBackColor = True
        '
        'chkInMemoryDatabase
        '
        Me.chkInMemoryDatabase.AutoSize = True
        Me.chkInMemoryDatabase.Location = New System.Drawing.Point(630, 13)
        Me.chkInMemoryDatabase.Name = "chkInMemoryDatabase"
        Me.chkInMemoryDatabase.Size = New System.Drawing.Size(124, 17)
        Me.chkInMemoryDatabase.TabIndex = 25
        Me.chkInMemoryDatabase.Text = "In Memory Database"
        Me.chkInMemoryDatabase.UseVisualStyleBackColor = True
        '
        'chkEnrollImages
        '
        Me.chkEnrollImages.AutoSize = True
        Me.chkEnrollImages.Checked = True
        Me.chkEnrollImages.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnrollImages.Location = New System.Drawing.Point(531, 48)
        Me.chkEnrollImages.Name = "chkEnrollImages"
        Me.chkEnrollImages.Size = New System.Drawing.Size(89, 17)
        Me.chkEnrollImages.TabIndex = 26
        Me.chkEnrollImages.Text = "Enroll Images"
        Me.chkEnrollImages.UseVisualStyleBackColor = True
        '
        'frmManyReadersTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(972, 450)
        Me.Controls.Add(Me.chkInMemoryDatabase)
        Me.Controls.Add(Me.chkDataMatch)
        Me.Controls.Add(Me.lblDataMatch)
        Me.Controls.Add(Me.lblSuccessTime)
        Me.Controls.Add(Me.txtWebsocketPort)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtHTTPSPort)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.btnSyncAllNow)
        Me.Controls.Add(Me.lsvReaders)
        Me.Controls.Add(Me.btnAddReaders)
        Me.Controls.Add(Me.nudNumReadersToAdd)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.nudStartingReaderNumber)
        Me.Controls.Add(Me.btnClearAllReaders)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.nudUpdateinS)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkUseSSL)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtServerIP)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmManyReadersTest"
        Me.Text = "XPressEntry Multiple Readers Tester"
        CType(Me.nudUpdateinS, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudStartingReaderNumber, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudNumReadersToAdd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsListView.ResumeLayout(False)
        CType(Me.nudSendActivityInS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudActivitiesAtATime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
