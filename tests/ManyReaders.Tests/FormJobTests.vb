Imports System.Reflection
Imports System.Windows.Forms
Imports ManyReadersTestApp
Imports Ralvaria.Encryption

' The main window's jobs against the stand-in server, driven through the window's own controls.
<Collection("stand-in server")>
Public Class FormJobTests
    ''' <summary>
    ''' The tests reach the window's controls, its private DataLocation field and the settings
    ''' singleton, none of which are public, so lookups search private, public, instance and shared
    ''' members alike.
    ''' </summary>
    Private Const ALL As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' These are indexes into each row's SubItems. If the window's column order changes, these
    ''' numbers must change with it, or every wait below keeps reading the wrong cell until it times
    ''' out.
    ''' </summary>
    Private Const COL_ID As Integer = 1, COL_ACT As Integer = 10, COL_CHECKSUM As Integer = 11, COL_DOWNLOAD As Integer = 12

    ''' <summary>
    ''' Reads a member by name. Passing a Type reads a shared member (the target object is Nothing),
    ''' and passing an instance reads an instance member. A property is tried before a field, and a
    ''' name that is neither throws, because GetField then returns Nothing.
    ''' </summary>
    Private Shared Function Member(Of T)(o As Object, sName As String) As T
        Dim tp As Type = If(TypeOf o Is Type, CType(o, Type), o.GetType())
        Dim obj As Object = If(TypeOf o Is Type, Nothing, o)
        Dim p As PropertyInfo = tp.GetProperty(sName, ALL)
        Return CType(If(p IsNot Nothing, p.GetValue(obj), tp.GetField(sName, ALL).GetValue(obj)), T)
    End Function

    Private Shared Function Settings() As Configuration.ApplicationSettingsBase
        ' The settings singleton is read through the shared Default property of the window
        ' assembly's MySettings type, found by its full name. Both reads and writes in these tests
        ' go through this one object.
        Return Member(Of Configuration.ApplicationSettingsBase)(GetType(frmManyReadersTest).Assembly.GetType("ManyReadersTestApp.My.MySettings"), "Default")
    End Function

    ' Saves the settings the window starts with, then opens it on the data folder as /data_location= does.
    Private Shared Function OpenWindow(srv As StandInServer, sDataFolder As String, Optional bInMemory As Boolean = False, Optional bSaveSettings As Boolean = True) As frmManyReadersTest
        Dim s = Settings()
        ' Writes the loopback address, this server's ports, the admin login, an update interval of
        ' 0, and two readers from number 1, then saves them so the new window starts from them.
        ' With bSaveSettings False, the window sees whatever was last persisted.
        If bSaveSettings Then
            s("ServerIP") = "127.0.0.1" : s("ServerPort") = CStr(srv.HttpPort) : s("WebsocketPort") = CStr(srv.WebsocketPort)
            s("UseSSL") = False : s("Username") = "admin" : s("Password") = "admin" : s("UpdateInS") = 0
            s("StartingReaderNumber") = 1 : s("NumReadersToAdd") = 2 : s("InMemoryDB") = bInMemory : s("ShowChecksums") = False
            s.Save()
        End If
        Dim frm As New frmManyReadersTest()
        ' DataLocation is set before Show, which raises Load, so anything read at startup already
        ' points at the test folder. The separator is appended here, so the folder passed in must
        ' not end with one.
        GetType(frmManyReadersTest).GetField("DataLocation", ALL).SetValue(frm, sDataFolder & Path.DirectorySeparatorChar)
        frm.Show()
        Return frm
    End Function

    Private Shared Function Rows(frm As frmManyReadersTest) As List(Of ListViewItem)
        ' Every call builds a fresh list from lsvReaders, so polling lambdas see the rows as they
        ' are now, not a stale snapshot.
        Return Member(Of ListView)(frm, "lsvReaders").Items.Cast(Of ListViewItem)().ToList()
    End Function

    Private Shared Function AllSynced(frm As frmManyReadersTest, iCount As Integer) As Boolean
        Dim lst = Rows(frm)
        ' True only when there are exactly iCount rows and each one shows "DL Success" with a
        ' positive ID. An ID cell reading "-1" or empty gives Val ≤ 0, so a reader that is not yet
        ' registered keeps this False.
        Return lst.Count = iCount AndAlso lst.All(Function(i) i.SubItems(COL_DOWNLOAD).Text = "DL Success" AndAlso Val(i.SubItems(COL_ID).Text) > 0)
    End Function

    Private Shared Function NewFolder() As String
        ' The "N" GUID format gives 32 hex digits with no dashes, so each test gets its own
        ' readers.csv and database files.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mr_form_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Sub StartAddSendDeleteAndClearReaders()
        Dim sData As String = NewFolder()
        ' One saved reader with ID -1 and an empty credential and database path, so the window has
        ' to register it with the server again before AllSynced can hold.
        File.WriteAllText(Path.Combine(sData, "readers.csv"), "ID,Name,GUID,Credential,DatabaseFilePath,NumActivitiesSent" & vbLf &
                          "-1,Reader 002," & DeviceManagement.GenerateHash("Reader 002") & ",,," & 0 & vbLf)
        Using srv As New StandInServer()
            Dim frm = OpenWindow(srv, sData)
            Assert.StartsWith("Current Build: " & GetType(frmManyReadersTest).Assembly.GetName().Version.ToString(3), Member(Of ToolStripMenuItem)(frm, "CurrentBuildToolStripMenuItem").Text)
            ' The reader saved in readers.csv is made again and started.
            Assert.True(StandInServer.WaitFor(Function() AllSynced(frm, 1), 30))
            Assert.Equal("Reader 002", Rows(frm)(0).Text)

            ' "Add 2 Readers" takes the next free numbers from "Starting Reader #".
            Member(Of Button)(frm, "btnAddReaders").PerformClick()
            ' With Reader 002 already present, a start of 1 and a count of 2 yield Reader 001 and
            ' Reader 003, so three rows are expected.
            Assert.True(StandInServer.WaitFor(Function() AllSynced(frm, 3), 40))
            ' Rows are sorted before comparing because the test checks which readers exist, not
            ' the order the list shows them in.
            Assert.Equal({"Reader 001", "Reader 002", "Reader 003"}, Rows(frm).Select(Function(i) i.Text).OrderBy(Function(x) x).ToArray())
            ' Four lines means the header plus one line per reader. This is polled because the
            ' file can be written after the rows appear.
            Assert.True(StandInServer.WaitFor(Function() File.ReadAllLines(Path.Combine(sData, "readers.csv")).Length = 4, 10))
            Assert.Equal("8", Rows(frm)(0).SubItems(4).Text)

            Member(Of Button)(frm, "btnSendActivityFromAllNow").PerformClick()
            ' Each reader's activity column must read 1, and the server must log one ACCESS line
            ' per reader, three in all.
            Assert.True(StandInServer.WaitFor(Function() Rows(frm).All(Function(i) i.SubItems(COL_ACT).Text = "1"), 20))
            Assert.True(StandInServer.WaitFor(Function() srv.CountLines(" ACCESS ") = 3, 10))

            ' Delete from the row menu: the reader, its database file and its line in readers.csv go.
            Dim row001 = Rows(frm).First(Function(i) i.Text = "Reader 001")
            ' The ID is taken before the delete removes the row. The trailing space in the log
            ' pattern below keeps, for example, reader 1 from matching reader 12.
            Dim sId As String = row001.SubItems(COL_ID).Text
            ' The row menu acts on the selected row, so selecting it is what picks Reader 001.
            row001.Selected = True
            Member(Of ToolStripMenuItem)(frm, "DeleteToolStripMenuItem").PerformClick()
            ' Removing the row and rewriting readers.csv are checked at once, so both must be done
            ' by the time PerformClick returns; only the database file's removal is waited on.
            Assert.Equal(2, Rows(frm).Count)
            Assert.DoesNotContain(File.ReadAllLines(Path.Combine(sData, "readers.csv")), Function(l) l.Contains("Reader 001"))
            Assert.True(StandInServer.WaitFor(Function() Not File.Exists(Path.Combine(sData, "Reader_001.db3")), 15))
            Assert.Equal(1, srv.CountLines("Disconnected: websocket stream of reader " & sId & " "))

            Member(Of Button)(frm, "btnClearAllReaders").PerformClick()
            Assert.Empty(Rows(frm))
            ' Clearing all readers deletes readers.csv itself, not just its reader lines.
            Assert.False(File.Exists(Path.Combine(sData, "readers.csv")))
            Assert.True(StandInServer.WaitFor(Function() Directory.GetFiles(sData, "*.db3").Length = 0, 15))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub InMemoryReadersShowMatchingChecksums()
        Dim sData As String = NewFolder()
        Using srv As New StandInServer()
            ' With the in-memory option saved, added readers must leave no .db3 files and must
            ' report ":memory:" as their database path.
            Dim frm = OpenWindow(srv, sData, bInMemory:=True)
            Member(Of Button)(frm, "btnAddReaders").PerformClick()
            Assert.True(StandInServer.WaitFor(Function() AllSynced(frm, 2), 40))
            Assert.Empty(Directory.GetFiles(sData, "*.db3"))
            Assert.All(frm.lstLightReaderObjects, Sub(r) Assert.Equal(":memory:", r.DatabaseFilePath))

            Member(Of CheckBox)(frm, "chkShowChecksums").Checked = True
            ' Turning on the checkbox fills the checksum column, and each cell must hold exactly 8
            ' characters.
            Assert.True(StandInServer.WaitFor(Function() Rows(frm).All(Function(i) i.SubItems(COL_CHECKSUM).Text.Length = 8), 20))
            ' The column shows the first 8 characters of the reader's full database checksum.
            Assert.Equal(frm.lstLightReaderObjects(0).GetDatabaseChecksum().Substring(0, 8), Rows(frm)(0).SubItems(COL_CHECKSUM).Text)
            ' Both readers synced the same server data, so their shown checksums must match.
            Assert.Equal(Rows(frm)(0).SubItems(COL_CHECKSUM).Text, Rows(frm)(1).SubItems(COL_CHECKSUM).Text)
            Member(Of Button)(frm, "btnClearAllReaders").PerformClick()
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SettingsComeBackAfterARestart()
        ' From no saved settings: the defaults, then what the window saves, come back.
        For Each sDir In Directory.GetDirectories(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), GetType(FormJobTests).Assembly.GetName().Name & "_*", SearchOption.AllDirectories)
            File.Delete(Path.Combine(sDir, "user.config"))
        Next
        Settings().Reload()
        Using srv As New StandInServer()
            ' Only the ports are set, because they change on each run. Save followed by Reload
            ' makes the window read the persisted values rather than cached ones.
            Settings()("ServerPort") = CStr(srv.HttpPort)
            Settings()("WebsocketPort") = CStr(srv.WebsocketPort)
            Settings().Save()
            Settings().Reload()
            Dim frm = OpenWindow(srv, NewFolder(), bSaveSettings:=False)
            ' Apart from the HTTP port, these are the values the settings carry when nothing else
            ' was saved.
            Assert.Equal({"127.0.0.1", CStr(srv.HttpPort), "30001", "admin"}, {Member(Of TextBox)(frm, "txtServerIP").Text,
                         Member(Of TextBox)(frm, "txtPort").Text, Member(Of TextBox)(frm, "txtHTTPSPort").Text, Member(Of TextBox)(frm, "txtUsername").Text})
            ' Edits are made in the window's controls, then the window is closed. Their return on
            ' the next open shows that closing the window is what saves them.
            Member(Of TextBox)(frm, "txtHTTPSPort").Text = "31443"
            Member(Of CheckBox)(frm, "chkDataMatch").Checked = True
            Member(Of NumericUpDown)(frm, "nudUpdateinS").Value = 7
            frm.Close()
            ' Reload drops the values cached in this process, so the next window reads what was
            ' written when the first one closed.
            Settings().Reload()
            frm = OpenWindow(srv, NewFolder(), bSaveSettings:=False)
            Assert.Equal("31443", Member(Of TextBox)(frm, "txtHTTPSPort").Text)
            Assert.True(Member(Of CheckBox)(frm, "chkDataMatch").Checked)
            ' NumericUpDown.Value is a Decimal, so the expected value is written as 7D to compare
            ' like with like.
            Assert.Equal(7D, Member(Of NumericUpDown)(frm, "nudUpdateinS").Value)
            ' The password was not touched, so it must survive the round trip unchanged.
            Assert.Equal("admin", Member(Of TextBox)(frm, "txtPassword").Text)
            frm.Close()
        End Using
    End Sub
End Class
