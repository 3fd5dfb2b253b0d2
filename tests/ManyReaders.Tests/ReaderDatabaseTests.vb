Imports ManyReadersTestApp

' The table and checksum members over a reader database that cLightReader itself builds.
Public Class ReaderDatabaseTests
    Private Shared Function NewReader(sName As String, sDBFile As String) As cLightReader
        ' ID -1 and ports 1, 2 and 3 are used because these tests never start the stream. The
        ' constructor alone builds the reader's database, which is all that is tested here.
        Return New cLightReader("127.0.0.1", 1, 2, 3, False, sName, "guid-" & sName, "u", "p", -1, "", 0, 0, sDBFile,
                                New cLightReader.ActivitySendArguments(), False, Path.GetTempPath())
    End Function

    <Fact>
    Public Sub ChecksumsFollowTheTableData()
        ' Each reader gets its own in-memory database, so changes to one are invisible to the
        ' other.
        Using r1 = NewReader("A", ":memory:"), r2 = NewReader("B", ":memory:")
            Assert.Contains("users", r1.GetTableNames())
            ' A known but empty table gives "EMPTY", while an unknown table gives "" for its
            ' checksum and Nothing for its data.
            Assert.Equal("EMPTY", r1.GetTableChecksum("users"))
            Assert.Equal("", r1.GetTableChecksum("no_such_table"))
            Assert.Null(r1.GetTableData("no_such_table"))
            ' Two freshly built databases share one schema and have no rows, so their
            ' whole-database checksums match.
            Assert.Equal(r1.GetDatabaseChecksum(), r2.GetDatabaseChecksum())

            Dim sErr As String = ""
            ' ExecuteNonQuery takes the reader's own connection, which is read from its private
            ' field by GetConnection below. The same rows go in here in the opposite order from
            ' r2.
            r1.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (7, 'Z7')", sErr, GetConnection(r1), Nothing)
            r1.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (3, 'Z3')", sErr, GetConnection(r1), Nothing)
            r2.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (3, 'Z3')", sErr, GetConnection(r2), Nothing)
            r2.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (7, 'Z7')", sErr, GetConnection(r2), Nothing)

            ' The IDs come back as a set of Long, so both order and duplicates are ignored.
            Assert.Equal(New HashSet(Of Long)({3, 7}), r1.GetTableIDSet("zones"))
            Assert.Equal(2, r1.GetTableData("zones").Rows.Count)
            ' Row order does not change the checksum; a changed value does.
            Assert.Equal(r1.GetTableChecksum("zones"), r2.GetTableChecksum("zones"))
            Assert.Equal(r1.GetDatabaseChecksum(), r2.GetDatabaseChecksum())
            ' Changing the name of row 7 in r2 alone must change both the table checksum and the
            ' database checksum.
            r2.ExecuteNonQuery("UPDATE zones SET name = 'changed' WHERE id = 7", sErr, GetConnection(r2), Nothing)
            Assert.NotEqual(r1.GetTableChecksum("zones"), r2.GetTableChecksum("zones"))
            Assert.NotEqual(r1.GetDatabaseChecksum(), r2.GetDatabaseChecksum())
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseFilePathIsTheFileTheReaderWrites()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "mr_test_" & Guid.NewGuid().ToString("N") & ".db3")
        Using r = NewReader("F", sFile)
            Assert.Equal(sFile, r.DatabaseFilePath)
            Assert.True(File.Exists(sFile))
        End Using
        ' Pooled SQLite connections can keep the file open after Dispose, and clearing the pools
        ' lets File.Delete succeed.
        System.Data.SQLite.SQLiteConnection.ClearAllPools()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub CompareReportListsTheDifferencesBetweenReaders()
        Using r1 = NewReader("Alpha", ":memory:"), r2 = NewReader("Beta", ":memory:")
            Dim sErr As String = ""
            For Each r In {r1, r2}
                ' After these steps, Alpha holds 1 'Gate' and 2 'Yard' while Beta holds 1 'Door'.
                ' That gives one ID only in Alpha (2) and one shared ID with different data (1),
                ' which is what the status line counts.
                r.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (1, 'Gate')", sErr, GetConnection(r), Nothing)
            Next
            r1.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (2, 'Yard')", sErr, GetConnection(r1), Nothing)
            r2.ExecuteNonQuery("UPDATE zones SET name = 'Door' WHERE id = 1", sErr, GetConnection(r2), Nothing)

            Dim frm As New frmReaderDiffReport(New List(Of cLightReader) From {r1, r2})
            frm.Show()
            ' lblStatus is read as a private field, but rtbReport below is read as a private
            ' property. Each lookup must match how that control is declared, or GetValue fails.
            Dim lblStatus = CType(GetType(frmReaderDiffReport).GetField("lblStatus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), System.Windows.Forms.Label)
            ' The report is built in the background, so only its "Report complete" prefix is
            ' waited on before the full text is checked.
            Assert.True(StandInServer.WaitFor(Function() lblStatus.Text.StartsWith("Report complete"), 30))
            Assert.Equal("Report complete.  1 ID mismatch(es), 1 data checksum mismatch(es).", lblStatus.Text)
            Dim sReport As String = CType(GetType(frmReaderDiffReport).GetProperty("rtbReport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), System.Windows.Forms.RichTextBox).Text
            Assert.Contains("zones *", sReport)
            Assert.Contains("In [Alpha] but NOT [Beta]: 2", sReport)
            Assert.Contains("id=1  [CHANGED]", sReport)
            ' The table name is padded to a fixed column, followed by each reader's row count
            ' right-aligned in 10 characters; badges is empty in both readers.
            Assert.Contains("badges                      " & "0".PadLeft(10) & "0".PadLeft(10), sReport)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub DownloadDatabaseWritesACopyWhereTheCodeSays()
        Dim sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mr_dl_" & Guid.NewGuid().ToString("N"))).FullName
        Dim sWasDir As String = Environment.CurrentDirectory
        ' The current folder is switched to an empty one so the copy is the only file there, and
        ' it is restored in Finally so later tests keep their working folder.
        Environment.CurrentDirectory = sDir
        Try
            Using r = NewReader("D", ":memory:")
                Dim sErr As String = ""
                r.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (4, 'Z4')", sErr, GetConnection(r), Nothing)
                r.DownloadDatabase("Copy of D")
            End Using
            ' Under Mono the Windows path c:\ralvaria\<name>.db3 is one file name in the current folder.
            Dim sCopy As String = Directory.GetFiles(sDir).Single()
            Assert.EndsWith("ralvaria\Copy of D.db3", sCopy)
            ' The copy is opened by the same path DownloadDatabase used, and it must contain the
            ' one inserted zone.
            Using conn As New System.Data.SQLite.SQLiteConnection("Data Source=c:\ralvaria\Copy of D.db3; Version=3;")
                conn.Open()
                ' SQLite's COUNT(*) comes back as a boxed Int64, hence 1L.
                Assert.Equal(1L, New System.Data.SQLite.SQLiteCommand("SELECT COUNT(*) FROM zones", conn).ExecuteScalar())
            End Using
        Finally
            Environment.CurrentDirectory = sWasDir
        End Try
    End Sub

    Private Shared Function GetConnection(r As cLightReader) As System.Data.Common.DbConnection
        ' Reads the reader's private connection so tests can run SQL against exactly the database
        ' the reader uses.
        Return CType(GetType(cLightReader).GetField("m_readerDBConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(r), System.Data.Common.DbConnection)
    End Function
End Class
