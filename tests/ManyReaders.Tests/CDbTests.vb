Imports System.Data.Common
Imports System.Data.SQLite
Imports Ralvaria.Utilities

' cDb used as a caller uses it, on a temp SQLite file; the provider comes from app.config's DbProviderFactories.
Public Class CDbTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own fresh database file.
    ''' </summary>
    Private ReadOnly m_sFile As String = Path.Combine(Path.GetTempPath(), "cdb_" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly m_db As cDb

    ''' <summary>
    ''' The seed rows are Ann with id 1 and age 30, and Bob with id 2 and age 40. The created_at,
    ''' updated_at and deleted_at columns are there for the cDb insert and lookup methods that fill
    ''' or test them.
    ''' </summary>
    Public Sub New()
        SQLiteConnection.CreateFile(m_sFile)
        m_db = New cDb("Data Source=" & m_sFile, cDb.dbTypeSQLite)
        m_db.ExecuteNonQuery("CREATE TABLE people (id INTEGER PRIMARY KEY, name TEXT, age INTEGER, created_at TEXT, updated_at TEXT, deleted_at TEXT)")
        m_db.ExecuteNonQuery("INSERT INTO people (name, age) VALUES ('Ann', 30), ('Bob', 40)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled SQLite connections can keep the file open, so they are cleared before the delete.
        SQLiteConnection.ClearAllPools()
        File.Delete(m_sFile)
    End Sub

    Private Function Param(sName As String, oValue As Object) As List(Of DbParameter)
        ' Param picks DbType.String for text and DbType.Int32 for everything else.
        Return New List(Of DbParameter) From {m_db.NewDbParameter(sName, If(TypeOf oValue Is String, DbType.String, DbType.Int32), oValue)}
    End Function

    Private Function Dump(sSQL As String, Optional conn As DbConnection = Nothing) As String
        ' Dump writes each row as its fields joined by "|" and the rows joined by ";". A NULL
        ' field shows as nothing, because DBNull prints as an empty string.
        Return String.Join(";", m_db.GetDataTableBySQL(sSQL, conn).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    <Fact>
    Public Sub ReadingReturnsTheData()
        Dim sErr As String = ""
        Assert.True(m_db.TestConnection(sErr), sErr)
        Assert.IsType(Of SQLiteConnection)(m_db.CreateDbConnection())
        Assert.Equal("Ann|30;Bob|40", Dump("SELECT name, age FROM people ORDER BY id"))
        ' The parameter holds 35, so only Bob (40) passes the filter.
        Dim dt As DataTable = m_db.GetDataTableBySQL("SELECT name FROM people WHERE age > @age", Param("age", 35))
        Assert.Equal("Bob", dt.Rows.Cast(Of DataRow).Single()("name"))
        Assert.Equal(2, m_db.GetDataRowsBySQL("SELECT name FROM people").Count)
        Assert.Equal(70, m_db.ExecuteScalarQuery("SELECT SUM(age) FROM people"))
        Assert.Equal(40, m_db.ExecuteScalarQuery("SELECT age FROM people WHERE name = @n", Param("n", "Bob")))
        Assert.True(m_db.DoRecordsExist("SELECT 1 FROM people WHERE name = 'Ann'"))
        Assert.False(m_db.DoRecordsExist("SELECT 1 FROM people WHERE name = @n", Param("n", "Zed")))
        ' There are two GetFieldFromDB forms: a full SQL query with parameters, or a table name
        ' plus a WHERE text. Both give the raw value, which is why CInt is needed.
        Assert.Equal(30, CInt(m_db.GetFieldFromDB("SELECT age FROM people WHERE name = @n", Param("n", "Ann"), "", "age")))
        Assert.Equal(40, CInt(m_db.GetFieldFromDB("people", "name = 'Bob'", "", "age")))
        ' GetFieldFromField returns its value as text, "40", not as a number.
        Assert.Equal("40", m_db.GetFieldFromField("Bob", "people", "age", "", Nothing, Nothing, "name"))
        ' With only an id and a table, the name column is read, and GetIDFromField searches it.
        Assert.Equal("Bob", m_db.GetFieldFromID(2, "people"))
        Assert.Equal(2, m_db.GetIDFromField("Bob", "people"))
        ' With these arguments the value is matched as a LIKE pattern, so "A%" finds Ann, id 1.
        Assert.Equal(1, m_db.GetIDFromField("A%", "people", "name", 1, False, Nothing, Nothing, True))
    End Sub

    <Fact>
    Public Sub ReadingFailuresComeBackAsErrors()
        ' A provider name no configuration registers: an error, not a result.
        Dim sErr As String = ""
        ' An unregistered provider name makes TestConnection return False with the
        ' DbProviderFactories message in sErr. GetDataTableBySQL returns Nothing instead of a
        ' table.
        Assert.False(New cDb("Data Source=" & m_sFile, "No.Such.Provider").TestConnection(sErr))
        Assert.Contains("Unable to find the requested .Net Framework Data Provider", sErr)
        Assert.Null(New cDb("Data Source=" & m_sFile, "No.Such.Provider").GetDataTableBySQL("SELECT 1"))
        ' A missing file is reported, not created empty.
        Assert.False(New cDb("Data Source=" & m_sFile & "x", cDb.dbTypeSQLite).TestConnection(sErr))
        ' The test checks that the probe to a missing file left no empty file behind.
        Assert.False(File.Exists(m_sFile & "x"))
        sErr = ""
        ' ExecuteScalarQuery returns -1 on a bad query and puts the SQLite message in sErr, both
        ' with and without parameters.
        Assert.Equal(-1, m_db.ExecuteScalarQuery("SELECT nope FROM people", "", Nothing, Nothing, sErr))
        Assert.Contains("no such column: nope", sErr)
        sErr = ""
        Assert.Equal(-1, m_db.ExecuteScalarQuery("SELECT nope FROM people WHERE id = @n", Param("n", 1), "", Nothing, Nothing, sErr))
        Assert.Contains("no such column: nope", sErr)
        ' The parameterised GetDataTableBySQL lets the SQLiteException through instead.
        Assert.Throws(Of SQLiteException)(Function() m_db.GetDataTableBySQL("SELECT nope FROM people WHERE id = @n", Param("n", 1)))
        ' When no row matches, the caller's default comes back; GetIDFromField gives -1.
        Assert.Equal("none", m_db.GetFieldFromDB("people", "name = 'Zed'", "", "age", "none"))
        Assert.Equal("nil", m_db.GetFieldFromID(9, "people", "name", "nil"))
        Assert.Equal(-1, m_db.GetIDFromField("Zed", "people"))
    End Sub

    <Fact>
    Public Sub WritingChangesTheRows()
        Dim sErr As String = ""
        ' ExecuteNonQuery returns the number of rows changed. Ages below 45 are Ann (30) and Bob
        ' (40), so the UPDATE counts 2; Cy at 50 is left alone.
        Assert.Equal(1, m_db.ExecuteNonQuery("INSERT INTO people (name, age) VALUES (@n, 50)", Param("n", "Cy"), sErr))
        Assert.Equal(2, m_db.ExecuteNonQuery("UPDATE people SET age = age + 1 WHERE age < 45", sErr))
        Dim iNewID As Integer = -1
        ' The Nothing value is stored as NULL. Dee follows Ann, Bob and Cy, so the new id written
        ' to iNewID is 4.
        Assert.True(m_db.InsertRecord(New List(Of String) From {"name", "age"}, New List(Of Object) From {"Dee", Nothing}, "people", 0, Nothing, Nothing, sErr, True, iNewID), sErr)
        Assert.Equal(4, iNewID)
        ' The WHERE text is applied as given, so one row changes: Dee becomes Di, aged 60.
        Assert.Equal(1, m_db.UpdateRecord(New List(Of String) From {"age", "name"}, New List(Of Object) From {60, "Di"}, "people", "", "WHERE id = 4"))
        ' Known id; else by name, whole or part, undeleting a deleted row; else a new row.
        Assert.Equal(2, m_db.CreateOrLookupTableRercordFromIDAndName("2", "unused", "people", "name", False))
        ' Id 99 does not exist, so the search falls back to the name and finds Cy, id 3.
        Assert.Equal(3, m_db.CreateOrLookupTableRercordFromIDAndName("99", "Cy", "people", "name", False))
        ' With True, the name may be part of a longer value: "D" finds Di, id 4.
        Assert.Equal(4, m_db.CreateOrLookupTableRercordFromIDAndName("", "D", "people", "name", True))
        m_db.ExecuteNonQuery("UPDATE people SET deleted_at = '2020-01-01' WHERE id = 1")
        ' Marking Ann deleted does not stop the lookup. It returns id 1, and the final dump shows
        ' her deleted_at cleared again.
        Assert.Equal(1, m_db.CreateOrLookupTableRercordFromIDAndName("", "Ann", "people", "name", False))
        ' No row matches "Eve", so a new row is made, id 5. It is the only row that gets
        ' created_at, as the last column of the dump shows; its age stays NULL.
        Assert.Equal(5, m_db.CreateOrLookupTableRercordFromIDAndName("", "Eve", "people", "name", False))
        Assert.Equal("Ann|31|1|0;Bob|41|1|0;Cy|50|1|0;Di|60|1|0;Eve||1|1",
                     Dump("SELECT name, age, deleted_at IS NULL, created_at IS NOT NULL FROM people ORDER BY id"))
    End Sub

    <Fact>
    Public Sub WritingFailuresAreReported()
        Dim sErr As String = ""
        ' A failed statement gives -1, and sErr starts with "ExecuteNonQuery FAILURE".
        Assert.Equal(-1, m_db.ExecuteNonQuery("INSERT INTO nosuch VALUES (1)", sErr))
        Assert.Contains("ExecuteNonQuery FAILURE", sErr)
        ' InsertRecord refuses one field with two values before touching the database.
        Assert.False(m_db.InsertRecord(New List(Of String) From {"name"}, New List(Of Object) From {"a", "b"}, "people", 0, Nothing, Nothing, sErr))
        Assert.Equal("Data to insert is no good.", sErr)
        ' An unknown column gives "Database insert failed", and UpdateRecord gives -1 with
        ' "Database update failed". The closing dump shows the seed rows are unchanged.
        Assert.False(m_db.InsertRecord(New List(Of String) From {"nope"}, New List(Of Object) From {1}, "people", 0, Nothing, Nothing, sErr))
        Assert.Contains("Database insert failed", sErr)
        Assert.Equal(-1, m_db.UpdateRecord(New List(Of String) From {"nope"}, New List(Of Object) From {1}, "people", "", "WHERE id = 1", 0, Nothing, Nothing, sErr))
        Assert.Contains("Database update failed", sErr)
        Assert.Equal("Ann|30;Bob|40", Dump("SELECT name, age FROM people ORDER BY id"))
    End Sub

    <Fact>
    Public Sub SchemaCreatesAndRebuildsTables()
        Dim sErr As String = ""
        Dim sNew As String = "(id INTEGER PRIMARY KEY, label TEXT, n INTEGER, created_at TEXT)"
        ' All the schema calls share this open connection.
        Using conn As DbConnection = m_db.CreateDbConnection()
            conn.Open()
            ' The number after the CREATE text is the table's version, passed as 1 here and 2
            ' below.
            Assert.True(m_db.CreateTableIfNecessary("tags", "(id INTEGER PRIMARY KEY, name TEXT, created_at TEXT)", 1, sErr, conn, Nothing), sErr)
            Assert.True(m_db.RunCreateIndex(New cDb.DBIndexInfo("ix_tags_name", "tags", "name"), conn, Nothing, sErr), sErr)
            ' GetTableSchema returns the CREATE statement as SQLite stored it.
            Assert.Equal("CREATE TABLE tags (id INTEGER PRIMARY KEY, name TEXT, created_at TEXT)", m_db.GetTableSchema("tags", conn))
            m_db.ExecuteNonQuery("INSERT INTO tags (name) VALUES ('red')", sErr, conn)
            ' Changed columns: rebuilt with its row; the rename list maps the new "label" to the old "name".
            Using trans As DbTransaction = conn.BeginTransaction()
                ' The columns differ, so the table is rebuilt inside the caller's transaction. The
                ' red row is carried over from the old "name" column into "label".
                Assert.True(m_db.CreateTableIfNecessary("tags", sNew, 2, sErr, conn, trans, New Dictionary(Of String, String) From {{"label", "name"}}), sErr)
                trans.Commit()
            End Using
            Assert.True(m_db.RunCreateIndex(New cDb.DBIndexInfo("ix_tags_label", "tags", "label"), conn, Nothing, sErr), sErr)
            ' The same columns again: left as it is, index and all; empty created_at fields are filled.
            Assert.True(m_db.CreateTableIfNecessary("tags", sNew, 2, sErr, conn, Nothing), sErr)
            Assert.Equal("id,label,n,created_at", String.Join(",", m_db.GetTableFieldsList("tags", conn, Nothing)))
            ' The carried row has label red, a -1 in the new column n, and its created_at filled.
            Assert.Equal("1|red|-1|1", Dump("SELECT id, label, n, created_at IS NOT NULL FROM tags", conn))
            ' ix_tags_name went away with the old table during the rebuild; only the index made
            ' afterwards is left.
            Assert.Equal("index|ix_tags_label;table|tags", Dump("SELECT type, name FROM sqlite_master WHERE tbl_name = 'tags' ORDER BY name", conn))
        End Using
    End Sub

    <Fact>
    Public Sub SchemaBranchesAndFailures()
        Dim sErr As String = ""
        ' Without a connection cDb opens its own.
        Assert.True(m_db.CreateTableIfNecessary("other", "(id INTEGER PRIMARY KEY)", 1, sErr, Nothing, Nothing), sErr)
        Assert.Equal("id", String.Join(",", m_db.GetTableFieldsList("other", Nothing, Nothing)))
        ' Empty CREATE text and malformed SQL both return False. The table never exists, so its
        ' index fails, its field list is empty and its schema is "".
        Assert.False(m_db.CreateTableIfNecessary("bad", "", 1, sErr, Nothing, Nothing))
        Assert.Equal("Table CREATE statement does not exist for bad", sErr)
        Assert.False(m_db.CreateTableIfNecessary("bad", "(id INTEGER,,)", 1, sErr, Nothing, Nothing))
        Assert.False(m_db.RunCreateIndex(New cDb.DBIndexInfo("ix_bad", "bad", "id"), Nothing, Nothing, sErr))
        Assert.Empty(m_db.GetTableFieldsList("bad", Nothing, Nothing))
        Assert.Equal("", m_db.GetTableSchema("bad", Nothing))
    End Sub
End Class
