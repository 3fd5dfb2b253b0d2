Imports System.Data.SQLite
Imports Ralvaria.Utilities

' SQL Server text built and read without a server.
Public Class SQLServerHelpersTests
    Private Shared Function Parse(sConn As String) As String
        ' The seven values the parser returns by reference are joined with '|', so one string
        ' compares all of them. An empty field shows as two adjacent bars, and the Boolean prints
        ' as True or False.
        Dim sServer = "", sInstance = "", sPort = "", sDb = "", sUser = "", sPass = ""
        Dim bWindowsAuth As Boolean
        ParseSQLServerConnectionString(sConn, sServer, sInstance, sPort, sDb, bWindowsAuth, sUser, sPass)
        Return String.Join("|", sServer, sInstance, sPort, sDb, bWindowsAuth, sUser, sPass)
    End Function

    <Fact>
    Public Sub ParseSplitsAConnectionString()
        ' "srv\SQLEXPRESS,1433" splits into server srv, instance SQLEXPRESS and port 1433.
        Assert.Equal("srv|SQLEXPRESS|1433|Acme|False|sa|pw", Parse("Data Source=srv\SQLEXPRESS,1433;Database=Acme;User ID=sa;Password=pw;"))
    End Sub

    <Fact>
    Public Sub ParseReadsServerKeyAndWindowsAuthentication()
        ' The form in the parser's own example; no user or password means Windows authentication.
        Assert.Equal("box|INST||Db1|True||", Parse("Driver={SQL Server Native Client 11.0};Server=box\INST;Database=Db1;Trusted_Connection=yes;"))
        ' Building and then parsing must round-trip. With Windows authentication the user and
        ' password come back empty, and an empty instance and port stay empty.
        Assert.Equal("h|I|1500|D|True||", Parse(cDb.BuildSQLServerConnectionString("h", "I", "1500", "D", True, "", "")))
        Assert.Equal("h|||D|False|u|p", Parse(cDb.BuildSQLServerConnectionString("h", "", "", "D", False, "u", "p")))
    End Sub

    <Fact>
    Public Sub ReplaceRewritesSQLiteAsTSQL()
        ' The fourth has a LIMIT no rewrite can place: it comes back as it was.
        Dim cases As String(,) = {
            {"SELECT a FROM t LIMIT 10 OFFSET 20", "SELECT a FROM t  OFFSET 20 ROWS FETCH NEXT 10 ROWS ONLY "},
            {"SELECT a FROM t LIMIT 5", "SELECT TOP 5 a FROM t"},
            {"SELECT a FROM t WHERE b IN (SELECT c FROM u) LIMIT 5", "SELECT TOP 5 a FROM t WHERE b IN (SELECT c FROM u)"},
            {"SELECT a," & vbLf & " b FROM (t) LIMIT 5", "SELECT a," & vbLf & " b FROM (t) LIMIT 5"},
            {"SELECT TRIM(name) FROM t", "SELECT LTRIM(RTRIM(name)) FROM t"},
            {"SELECT datetime(at, 'localtime') FROM t", "SELECT CONVERT(datetime, SWITCHOFFSET(CONVERT(datetimeoffset, at), DATENAME(TzOffset, SYSDATETIMEOFFSET()))) FROM t"},
            {"SELECT datetime(t.at) FROM t", "SELECT CONVERT(varchar, t.at, 120) FROM t"},
            {"SELECT a || b FROM t", "SELECT a + b FROM t"},
            {"SELECT IFNULL(a, 0) FROM t", "SELECT ISNULL(a, 0) FROM t"}}
        ' Each row pairs a SQLite input with the T-SQL expected back: LIMIT becomes TOP or
        ' OFFSET…FETCH, TRIM becomes LTRIM(RTRIM()), || becomes +, and IFNULL becomes ISNULL.
        For i As Integer = 0 To cases.GetLength(0) - 1
            Assert.Equal(cases(i, 1), ReplaceSQLServerSpecificConstructs(cases(i, 0), Nothing))
        Next
        ' NOW() is replaced by a quoted timestamp of the current moment, so only its shape is
        ' matched.
        Assert.Matches("^UPDATE t SET at='\d{4}-\d\d-\d\d \d\d:\d\d:\d\d[.\d]*'$", ReplaceSQLServerSpecificConstructs("UPDATE t SET at=NOW()", Nothing))
    End Sub

    <Fact>
    Public Sub SqlServerBranchesBuildTheirText()
        Dim db As New cDb("", cDb.dbTypeSqlServer)
        ' NewDbCommand applies the same SQLite-to-T-SQL rewrite as
        ' ReplaceSQLServerSpecificConstructs to the command text.
        Assert.Equal("SELECT TOP 5 a FROM t", db.NewDbCommand("SELECT a FROM t LIMIT 5", New SqlClient.SqlConnection()).CommandText)
        ' DbType.Byte maps to SqlDbType.TinyInt on the SqlParameter.
        Assert.Equal(SqlDbType.TinyInt, DirectCast(db.NewDbParameter("b", DbType.Byte, 1), SqlClient.SqlParameter).SqlDbType)
        ' SQL Server dates are written in ISO 8601 form with milliseconds and no time zone.
        Assert.Equal("2024-05-06T07:08:09.123", cDb.SQL_DATE(New Date(2024, 5, 6, 7, 8, 9, 123), DB_TYPES.SQLSERVER))
        ' T-SQL CREATE TABLE read off a SQLite table.
        Dim sErr As String = "", sSQL As String = ""
        Using conn As New SQLiteConnection("Data Source=:memory:")
            conn.Open()
            db.ExecuteNonQuery("CREATE TABLE t (id INTEGER PRIMARY KEY, name VARCHAR(20) NOT NULL DEFAULT 'x', ok BOOLEAN, note TEXT)", "", conn)
            db.ExecuteNonQuery("CREATE TABLE u (r REAL)", "", conn)
            ' A REAL column has no translation, so the build fails and sErr names the column and
            ' its type.
            Assert.False(db.BuildCreateTableStatementForSQLServerFromSQLite("u", conn, sErr, sSQL))
            Assert.Equal("Error on Column: r REAL", sErr)
            Assert.True(db.BuildCreateTableStatementForSQLServerFromSQLite("t", conn, sErr, sSQL), sErr)
        End Using
        ' Only the text up to "WITH (" is checked. INTEGER PRIMARY KEY becomes an int IDENTITY
        ' with a clustered key, VARCHAR(20) becomes NVARCHAR(20), BOOLEAN becomes bit and TEXT
        ' becomes NVARCHAR(max).
        Assert.StartsWith("CREATE TABLE [t]  ([id] [int] IDENTITY(1,1)  NOT NULL ,[name] [NVARCHAR](20) NOT NULL  DEFAULT('x') ,[ok] [bit] NULL ,[note] [NVARCHAR](max) NULL ,CONSTRAINT [PK_t] PRIMARY KEY CLUSTERED ([id] ASC)WITH (", sSQL)
    End Sub
End Class
