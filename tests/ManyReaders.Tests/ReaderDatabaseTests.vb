Imports ManyReadersTestApp

' The table and checksum members over a reader database that cLightReader itself builds.
Public Class ReaderDatabaseTests
    Private Shared Function NewReader(sName As String, sDBFile As String) As cLightReader
        Return New cLightReader("127.0.0.1", 1, 2, 3, False, sName, "guid-" & sName, "u", "p", -1, "", 0, 0, sDBFile,
                                New cLightReader.ActivitySendArguments(), False, Path.GetTempPath())
    End Function

    <Fact>
    Public Sub ChecksumsFollowTheTableData()
        Using r1 = NewReader("A", ":memory:"), r2 = NewReader("B", ":memory:")
            Assert.Contains("users", r1.GetTableNames())
            Assert.Equal("EMPTY", r1.GetTableChecksum("users"))
            Assert.Equal("", r1.GetTableChecksum("no_such_table"))
            Assert.Null(r1.GetTableData("no_such_table"))
            Assert.Equal(r1.GetDatabaseChecksum(), r2.GetDatabaseChecksum())

            Dim sErr As String = ""
            r1.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (7, 'Z7')", sErr, GetConnection(r1), Nothing)
            r1.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (3, 'Z3')", sErr, GetConnection(r1), Nothing)
            r2.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (3, 'Z3')", sErr, GetConnection(r2), Nothing)
            r2.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (7, 'Z7')", sErr, GetConnection(r2), Nothing)

            Assert.Equal(New HashSet(Of Long)({3, 7}), r1.GetTableIDSet("zones"))
            Assert.Equal(2, r1.GetTableData("zones").Rows.Count)
            ' Row order does not change the checksum; a changed value does.
            Assert.Equal(r1.GetTableChecksum("zones"), r2.GetTableChecksum("zones"))
            Assert.Equal(r1.GetDatabaseChecksum(), r2.GetDatabaseChecksum())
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
        System.Data.SQLite.SQLiteConnection.ClearAllPools()
        File.Delete(sFile)
    End Sub

    Private Shared Function GetConnection(r As cLightReader) As System.Data.Common.DbConnection
        Return CType(GetType(cLightReader).GetField("m_readerDBConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(r), System.Data.Common.DbConnection)
    End Function
End Class
