Option Explicit On
Option Infer Off

Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
''' <summary>
''' Translates SQL Server connection strings into their parts and rewrites SQLite-dialect SQL into
''' T-SQL. Rewriting is regex-driven, and NOW() is resolved per connection type.
''' </summary>
Public Module modSQLServerHelpers

    ''' <summary>
    ''' Only ByRef outputs whose keys appear are assigned, so a missing port or instance leaves the
    ''' caller's value untouched. The one exception is the database name, which always gets a
    ''' fallback.
    ''' </summary>
    Public Sub ParseSQLServerConnectionString(ByVal sConnString As String, ByRef sServerName As String, ByRef sServerInstance As String, ByRef sServerPort As String, ByRef sDatabaseName As String, ByRef bWindowsAuth As Boolean, ByRef sUserName As String, ByRef sPass As String)

        'Example SQL Server Connection String
        'Driver={SQL Server Native Client 11.0};Server=[ServerName]\[SQLServerName];Database=[DBName];Trusted_Connection=yes;

        Dim psConnString() As String
        ' Each "key=value" segment is examined on its own. Key matching below is case-insensitive,
        ' while values keep their original case.
        psConnString = sConnString.Split(";"c)
        Dim bWinAuth As Boolean = False

        ' This is set by any authentication key, including integrated security, so it records that
        ' authentication was specified at all.
        Dim bUsernameAndPass As Boolean = False
        Dim bDatabaseNameSpecified As Boolean = False

        For Each s As String In psConnString
            ' Empty segments, such as the one after a trailing ";", are skipped.
            If String.IsNullOrEmpty(s) = False Then
                '//First check for database name
                If s.ToLower.StartsWith("database=") Then
                    ' The value is cut after the first "=" only, so values that themselves contain
                    ' "=" stay intact.
                    sDatabaseName = s.Substring(s.IndexOf("=") + 1)
                    bDatabaseNameSpecified = True
                ElseIf s.ToLower.StartsWith("data source=") OrElse s.ToLower.StartsWith("server=") Then
                    Dim sServer As String = s.Substring(s.IndexOf("=") + 1)

                    '//server may be specified with a port
                    If sServer.Contains(",") Then
                        ' The port is split off before the instance. For "srv\inst,1433" the port
                        ' becomes "1433" and the server "srv\inst"; the next step then yields
                        ' instance "inst" and server "srv".
                        sServerPort = sServer.Substring(sServer.IndexOf(",") + 1)
                        sServer = sServer.Substring(0, sServer.IndexOf(","))
                    End If

                    '//Now look for a specific instance
                    If sServer.Contains("\") Then
                        sServerInstance = sServer.Substring(sServer.IndexOf("\") + 1)
                        sServer = sServer.Substring(0, sServer.IndexOf("\"))
                    End If

                    sServerName = sServer

                ElseIf s.ToLower.StartsWith("integrated security=true") Or s.ToLower.StartsWith("integrated security=yes") Then
                    bWinAuth = True
                    bUsernameAndPass = True
                ElseIf s.ToLower.StartsWith("user id=") Then
                    sUserName = s.Substring(s.IndexOf("=") + 1)
                    bUsernameAndPass = True
                ElseIf s.ToLower.StartsWith("password=") Then
                    sPass = s.Substring(s.IndexOf("=") + 1)
                    bUsernameAndPass = True
                End If
            End If '//isNullOrEmpty(s)
        Next s

        ' With no authentication keys, Windows authentication is assumed. With "User ID=" alone,
        ' it is False. With integrated security=yes, it is True even if a password also appears.
        If bUsernameAndPass Then
            If bWinAuth Then
                bWindowsAuth = True
            Else
                bWindowsAuth = False
            End If
        Else
            '//default to window authentication
            bWindowsAuth = True
        End If

        If bDatabaseNameSpecified = False Then
            ' If no Database key is given, the name comes from the running application's product
            ' name, with one hard-coded name for products that start with a particular prefix.
            If My.Application.Info.ProductName.ToLower.StartsWith("xpressentry") Then
                sDatabaseName = "XPressEntry"
            Else
                sDatabaseName = My.Application.Info.ProductName
            End If

        End If
    End Sub


    Public Function ReplaceSQLServerSpecificConstructs(ByVal sSqliteQuery As String,
                                                       ByVal conn As DbConnection) As String
        ' This is a lowercase shadow of the query used for cheap keyword tests. It is refreshed
        ' after every rewrite so that later tests see the current text.
        Dim sSQL As String = sSqliteQuery.ToLower

        '//LIMIT xx OFFSET yy 
        If Regex.IsMatch(sSQL, "limit\s+\d{1,7}\s*offset\s+\d{1,7}") Then
            sSqliteQuery = Regex.Replace(sSqliteQuery, "limit\s+(?<LIMIT>\d{1,7})\s*offset\s+(?<OFFSET>\d{1,7})", " OFFSET ${OFFSET} ROWS FETCH NEXT ${LIMIT} ROWS ONLY ", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        If sSQL.Contains("limit") Then
            ' "SELECT a, b FROM t LIMIT 5" becomes "SELECT TOP 5 a, b FROM t". The [^()] classes
            ' keep this away from statements that contain parentheses.
            sSqliteQuery = Regex.Replace(sSqliteQuery, "SELECT (?<AFTERSELECT>[^()]+ FROM [^()]+) LIMIT\s+(?<LIMIT>\d{1,7})", "SELECT TOP ${LIMIT} ${AFTERSELECT}", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower

            '//Convert other variations of a limit statement
            If Regex.IsMatch(sSQL, "limit\s+\d{1,7}\s*$") Then
                ' The check prevents a second TOP when the statement already begins with SELECT
                ' TOP.
                If Not Regex.IsMatch(sSQL, "^select\s+top\s+\d{1,7}") Then '// Only allow 1 top operator in the statement
                    sSqliteQuery = Regex.Replace(sSqliteQuery, "SELECT\s+(?<AFTERSELECT>.+)\s+LIMIT\s+(?<LIMIT>\d{1,7})\s*$", "SELECT TOP ${LIMIT} ${AFTERSELECT}", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
                    sSQL = sSqliteQuery.ToLower
                End If
            End If
        End If

        If Not sSQL.Contains("dbo.trim(") AndAlso sSQL.Contains("trim") Then
            ' The lazy match stops at the first ")", so "TRIM(name)" becomes "LTRIM(RTRIM(name))".
            ' The whole step is skipped if a dbo.trim( call is present anywhere.
            sSqliteQuery = Regex.Replace(sSqliteQuery, "\bTRIM\s*\((?<TEXT>.+?)\)", "LTRIM(RTRIM(${TEXT}))", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        If sSQL.Contains("blob") Then
            sSqliteQuery = Regex.Replace(sSqliteQuery, "\bAS\s+BLOB", "AS IMAGE", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        If sSQL.Contains("user") Then
            ' USER is a T-SQL keyword, so the alias is bracketed. This only applies when a comma
            ' follows the alias.
            sSqliteQuery = Regex.Replace(sSqliteQuery, "\bAS\s+User,", " AS [User],", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        If sSQL.Contains("localtime") Then
            ' datetime('now') is replaced by the application's current local time as a literal,
            ' but only when "localtime" appears somewhere in the query.
            sSqliteQuery = Regex.Replace(sSqliteQuery, "\bdatetime\s*\(\s*'now'\)", "'" & Format(System.DateTime.Now, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        ' This test is case-sensitive, so only the exact text "NOW()" is delegated.
        If sSqliteQuery.Contains("NOW()") Then
            sSqliteQuery = SQL_NOW_HELPER(sSqliteQuery, conn)
        End If

        '//String concatenation.   This won't work with multiple vars but we can expand if above method in the future
        If sSqliteQuery.Contains("||") Then
            sSqliteQuery = sSqliteQuery.Replace("||", "+")
        End If

        '//bug#67   IFNULL() replace with ISNULL()
        If sSqliteQuery.Contains("IFNULL(") Then
            ' This is also case-sensitive, so a lowercase ifnull( is left as is.
            sSqliteQuery = sSqliteQuery.Replace("IFNULL(", "ISNULL(")
        End If

        '//strftime
        If sSQL.Contains("strftime") Then
            ' EXP allows one dotted qualifier. "strftime('%m/%d/%Y', t.Created)" becomes
            ' "CONVERT(varchar, t.Created, 101)" through the second pattern.
            sSqliteQuery = Regex.Replace(sSqliteQuery, "strftime\(\s*'%m/%d/%Y - %H:%M'\s*,\s*(?<EXP>\w+(\.\w+)?)\)", "CONVERT(varchar, ${EXP}, 101) + ' - ' + CONVERT(varchar, DATEPART(HH, ${EXP})) + ':' + CONVERT(varchar, DATEPART(N, ${EXP}))", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSqliteQuery = Regex.Replace(sSqliteQuery, "strftime\(\s*'%m/%d/%Y'\s*,\s*(?<EXP>\w+(\.\w+)?)\)", "CONVERT(varchar, ${EXP}, 101)", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        '//datetime
        If sSQL.Contains("datetime") Then
            ' This must precede the generic datetime rewrite below, which would otherwise also
            ' match the 'localtime' form and drop the offset shift.
            sSqliteQuery = Regex.Replace(sSqliteQuery, "\bdatetime\s*\(\s*(?<EXP>\w+(\s*\.\s*\w+)?)\s*,\s*'?localtime+'?\)", "CONVERT(datetime, SWITCHOFFSET(CONVERT(datetimeoffset, ${EXP}), DATENAME(TzOffset, SYSDATETIMEOFFSET())))", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        '//datetime
        If sSQL.Contains("datetime") Then
            ' Any remaining datetime(expr, ...) becomes style 120 text, and the modifier arguments
            ' are discarded.
            sSqliteQuery = Regex.Replace(sSqliteQuery, "\bdatetime\s*\(\s*(?<EXP>\w+(\s*\.\s*\w+)*)\s*(\,*\s*\'?\w+\'?)*\)", "CONVERT(varchar, ${EXP}, 120)", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        Return sSqliteQuery

    End Function

    ''' <summary>
    ''' Replaces every NOW() with the current-time expression for the connection's dialect. A null
    ''' or empty sSQL returns the bare expression instead.
    ''' </summary>
    Public Function SQL_NOW_HELPER(ByVal sSQL As String, ByVal conn As DbConnection) As String
        '//See feature #110
        'system.DateTime for SQL Server
        Dim sNowReplacement As String = ""

        ' A non-empty statement without NOW() is returned unchanged before any type detection.
        If String.IsNullOrEmpty(sSQL) = False AndAlso Not sSQL.Contains("NOW()") Then
            Return sSQL
        End If

        ' With no connection, SQL Server is assumed.
        Dim sConnTypeName As String = "System.Data.SqlClient"

        If conn IsNot Nothing Then
            ' Any connection that is not a SqlConnection is treated as SQLite.
            If TypeOf conn Is System.Data.SqlClient.SqlConnection Then
                sConnTypeName = "System.Data.SqlClient"
            Else
                '   Sqlite
                sConnTypeName = "System.Data.SQLite"
            End If
        End If

        Select Case sConnTypeName
            Case "System.Data.MySql"
                sNowReplacement = "UTC_TIMESTAMP()"
            Case "System.Data.SqlClient"
                ' SQL Server gets a UTC literal computed on the client, unlike the local-time
                ' literal used for datetime('now').
                Dim t As DateTime = DateTime.UtcNow
                sNowReplacement = "'" & Format(t, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
            Case "System.Data.SQLite"
                ' %f adds fractional seconds, and the RTRIM strips trailing zeros, so
                ' "12:00:05.120" becomes "12:00:05.12".
                sNowReplacement = "RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', 'now'),'0')"
            Case Else
                Throw New Exception("Unsupported Database Type: " & sConnTypeName)
        End Select

        If String.IsNullOrEmpty(sSQL) Then Return sNowReplacement
        ' Replace is case-sensitive and covers every occurrence.
        Return sSQL.Replace("NOW()", sNowReplacement)

    End Function
End Module
