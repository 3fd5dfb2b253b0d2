Imports System.Data.Common
Imports System.Reflection
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Ralvaria.Utilities.Logging


Public Class cDb
    Implements IcDb

#Region "Constants"

    Public Const DATE_FORMAT_SQLITE As String = "yyyy-MM-dd HH:mm:ss.FFFFFFF"
    Public Const DATE_FORMAT_REPORTS_SQLITE As String = "yyyy-MM-dd"

    Public Const TIME_FORMAT_SQLITE As String = "HH:mm:ss.FFFFFFF"
    Public Const DAY_FORMAT_SQLITE As String = "yyyy-MM-dd"
    Public Const DATETIME_FORMAT_SQLITE_NO_FRACTIONS As String = "yyyy-MM-dd HH:mm:ss"

    Public Const DATE_FORMAT_SQLITE_MS As String = "yyyy-MM-dd HH:mm:ss.FFF"

    Public Const dbTypeSQLite As String = "System.Data.SQLite"
    Public Const dbTypeODBC As String = "System.Data.ODBC"
    Public Const dbTypeOleDb As String = "System.Data.OleDb"
    Public Const dbTypeSqlServer As String = "System.Data.SqlClient"
    Public Const dbTypeSQLServerCompactFour As String = "System.Data.SqlServerCE.4.0"
    Public Const dbTypeSQLServerCompact As String = "System.Data.SqlServerCE.3.5"
    Public Const dbTypeMySQL As String = "MySql.Data.MySqlClient"
    Public Const dbTypeOracle As String = "System.Data.OracleClient"

#End Region

#Region "Vars"

    Private m_bConnectionValid As Boolean = False  'variable to indicate whether the current connection is valid or not

    Public m_sDbType As String = "" ' current DB provider type:  ODBC, SqlServer, OleDb
    Public m_sConnString As String = "" ' current DB connection string is currently

#End Region

#Region "DBTypes"

    Public Function GetDBType() As DB_TYPES
        Return GetDbConnTypeFromName(m_sDbType)
    End Function

    Public Shared Function GetDbConnTypeFromName(sType As String) As DB_TYPES
        Select Case sType
            Case dbTypeSqlServer
                Return DB_TYPES.SQLSERVER
            Case dbTypeSQLite
                Return DB_TYPES.SQLITE
            Case dbTypeMySQL
                Return DB_TYPES.MYSQL
            Case dbTypeOleDb
                Return DB_TYPES.OLEDB
            Case Else
                Return DB_TYPES.UNSPECIFIED
        End Select
    End Function

    Public Shared Function GetDbConnNameType(iType As DB_TYPES) As String
        Select Case iType
            Case DB_TYPES.SQLSERVER
                Return (dbTypeSqlServer)
            Case DB_TYPES.SQLITE
                Return (dbTypeSQLite)
            Case DB_TYPES.MYSQL
                Return (dbTypeMySQL)
            Case DB_TYPES.OLEDB
                Return (dbTypeOleDb)
        End Select
        Return ""
    End Function

#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

    Public Sub New(sConn As String, sConnType As String)
        SetConnString(sConn, sConnType)
    End Sub

    Public Overridable Sub SetConnString(ByVal sConn As String, ByVal sConnType As String) Implements IcDb.SetConnString
        m_sConnString = sConn
        m_sDbType = sConnType
    End Sub
#End Region

#Region "Connection Object Interaction"

    Public Function ConnectionType() As String Implements IcDb.ConnectionType
        Return m_sDbType
    End Function

    Public Function ConnectionString() As String Implements IcDb.ConnectionString
        Return m_sConnString
    End Function

    Public Function TestConnection(Optional ByRef sErr As String = "") As Boolean Implements IcDb.TestConnection
        Dim bSucess As Boolean = True

        'Make sure we can open a connection
        Dim conn As System.Data.Common.DbConnection = CreateDbConnection(m_sConnString, m_sDbType, sErr)

        If Not conn Is Nothing Then

            Try
                conn.Open()
            Catch ex As Exception
                sErr = "Error openning db connection: " & vbCrLf & ex.Message
                bSucess = False
            Finally
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End Try
        Else
            sErr = "Error creating connection. " & sErr
            bSucess = False
        End If


        Return bSucess

    End Function

    Public Function CreateDbConnection(Optional ByRef sErr As String = "") As System.Data.Common.DbConnection
        Return CreateDbConnection(m_sConnString, m_sDbType, sErr)
    End Function

    Public Shared Function CreateDbConnection(connectionString As String, providerName As String, Optional ByRef sErr As String = "") As System.Data.Common.DbConnection
        If GetDbConnTypeFromName(providerName) = DB_TYPES.SQLITE Then
            If Not connectionString.ToLower.Contains("failifmissing") Then
                If Not connectionString.EndsWith(";") Then
                    connectionString = connectionString & ";"
                End If
                connectionString = connectionString & "FailIfMissing=True;"
            End If
        End If
        Dim connection As System.Data.Common.DbConnection = Nothing
        If (Not connectionString Is Nothing) Then
            Try
                Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(providerName)
                connection = factory.CreateConnection
                connection.ConnectionString = connectionString
            Catch ex As Exception
                sErr = ex.Message
                If Not connection Is Nothing Then
                    connection = Nothing
                End If
                Console.WriteLine(ex.Message)
            End Try
        End If
        Return connection
    End Function
#End Region

#Region "Ole / SQL Specific"
    Public Sub AddNewDBParameter(ByRef cmd As System.Data.Common.DbCommand, sFieldName As String, oData As Object) Implements IcDb.AddNewDBParameter

        Dim bUseInsert As Boolean = False

        If sFieldName = "" Then bUseInsert = True

        If TypeOf cmd Is SQLiteCommand Then

            'SqlLite parameters are order based, where the rest of these are not
            If Not bUseInsert Then
                cmd.Parameters.Add(NewDbParameter(sFieldName, TypeConvertor.ToDbType(oData.GetType), Nothing))
                cmd.Parameters(sFieldName).Value = oData
            Else
                cmd.Parameters.Add(New SQLiteParameter(TypeConvertor.ToDbType(oData.GetType), oData))
            End If


            Return

        End If

        If TypeOf cmd Is System.Data.OleDb.OleDbCommand Then

            cmd.Parameters.Add(NewDbParameter(sFieldName, TypeConvertor.ToDbType(oData.GetType), Nothing))
            cmd.Parameters(sFieldName).Value = oData
            Return

        End If

        If TypeOf cmd Is System.Data.Odbc.OdbcCommand Then
            cmd.Parameters.Add(New System.Data.Odbc.OdbcParameter(sFieldName, oData))
            Return
        End If

        If TypeOf cmd Is System.Data.SqlClient.SqlCommand Then
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter(sFieldName, oData))
        End If


    End Sub

    Public Function NewDbParameter(sName As String, oType As DbType, Optional oValue As Object = Nothing) As System.Data.Common.DbParameter

        Dim NewParam As System.Data.Common.DbParameter

        If m_sDbType = dbTypeSQLite Then
            NewParam = New SQLiteParameter(sName, oType)
        ElseIf m_sDbType = dbTypeODBC Then
            NewParam = New System.Data.Odbc.OdbcParameter(sName, oType)
        ElseIf m_sDbType = dbTypeOleDb Then
            NewParam = New System.Data.OleDb.OleDbParameter(sName, oType)
        ElseIf m_sDbType = dbTypeSqlServer Then
            NewParam = New System.Data.SqlClient.SqlParameter(sName, TypeConvertor.ToSqlServerFromDbType(oType))
        Else
            NewParam = New SQLiteParameter(sName, oType)   ' default to sqllite if we don't default
        End If
        If Not oValue Is Nothing Then
            NewParam.Value = oValue
        End If
        Return NewParam

    End Function

    Public Function NewDbCommand(sSQL As String, conn As System.Data.Common.DbConnection) As System.Data.Common.DbCommand
        If TypeOf conn Is SQLiteConnection Then
            Return New SQLiteCommand(sSQL, conn)
        ElseIf TypeOf conn Is System.Data.Odbc.OdbcConnection Then
            Return New System.Data.Odbc.OdbcCommand(sSQL, conn)
        ElseIf TypeOf conn Is System.Data.OleDb.OleDbConnection Then
            Return New System.Data.OleDb.OleDbCommand(sSQL, conn)
        ElseIf TypeOf conn Is System.Data.SqlClient.SqlConnection Then
            Return New System.Data.SqlClient.SqlCommand(modSQLServerHelpers.ReplaceSQLServerSpecificConstructs(sSQL, conn), conn)
        Else
            Return Nothing
        End If

    End Function

    Public Function NewDbCommand(sSQL As String, conn As System.Data.Common.DbConnection, trans As System.Data.Common.DbTransaction) As System.Data.Common.DbCommand
        If TypeOf conn Is SQLiteConnection Then
            Return New SQLiteCommand(sSQL, conn, trans)
        ElseIf TypeOf conn Is System.Data.Odbc.OdbcConnection Then
            Return New System.Data.Odbc.OdbcCommand(sSQL, conn, trans)
        ElseIf TypeOf conn Is System.Data.OleDb.OleDbConnection Then
            Return New System.Data.OleDb.OleDbCommand(sSQL, conn, trans)
        ElseIf TypeOf conn Is System.Data.SqlClient.SqlConnection Then
            Return New System.Data.SqlClient.SqlCommand(modSQLServerHelpers.ReplaceSQLServerSpecificConstructs(sSQL, conn), conn, trans)
        Else
            Return Nothing
        End If
    End Function

    Public Function NewDbDataAdapter(sSQL As String, conn As System.Data.Common.DbConnection) As System.Data.Common.DbDataAdapter
        If TypeOf conn Is SQLiteConnection Then
            Return New SQLiteDataAdapter(sSQL, conn)
        ElseIf TypeOf conn Is System.Data.Odbc.OdbcConnection Then
            Return New System.Data.Odbc.OdbcDataAdapter(sSQL, conn)
        ElseIf TypeOf conn Is System.Data.OleDb.OleDbConnection Then
            Return New System.Data.OleDb.OleDbDataAdapter(sSQL, conn)
        ElseIf TypeOf conn Is System.Data.SqlClient.SqlConnection Then
            Return New System.Data.SqlClient.SqlDataAdapter(modSQLServerHelpers.ReplaceSQLServerSpecificConstructs(sSQL, conn), conn)
        Else
            Return New SQLiteDataAdapter(sSQL, conn)
        End If
    End Function

    Public Function NewDbDataAdapter(cmd As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        If TypeOf cmd Is SQLiteCommand Then
            Return New SQLiteDataAdapter(cmd)
        ElseIf TypeOf cmd Is System.Data.Odbc.OdbcCommand Then
            Return New System.Data.Odbc.OdbcDataAdapter(cmd)
        ElseIf TypeOf cmd Is System.Data.OleDb.OleDbCommand Then
            Return New System.Data.OleDb.OleDbDataAdapter(cmd)
        ElseIf TypeOf cmd Is System.Data.SqlClient.SqlCommand Then
            cmd.CommandText = modSQLServerHelpers.ReplaceSQLServerSpecificConstructs(cmd.CommandText, cmd.Connection)
            Return New System.Data.SqlClient.SqlDataAdapter(cmd)
        Else
            Return New SQLiteDataAdapter(cmd)
        End If
    End Function

#End Region

#Region "Data Retrieval"

    Public Function GetDataTableBySQL(sSQL As String, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IcDb.GetDataTableBySQL
        Dim bProvidedConnection As Boolean = False

        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim adapt As System.Data.Common.DbDataAdapter = Nothing

        Try
            Dim dt As DataTable


            If conn Is Nothing Then
                conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
                conn.Open()
            Else
                bProvidedConnection = True
            End If

            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If

            adapt = NewDbDataAdapter(cmd)
            dt = New DataTable
            adapt.Fill(dt)
            dt.TableName = "table"

            Return dt

        Catch ex As Exception
            sErr = ex.Message
            DatabaseLogger.AddToDatabaseLog("GetDataTableBySQL: " & GetExceptionText(ex), logging.LOG_TYPE.ERROR, logging.LOG_SOURCE.DATABASE)
        Finally
            If Not conn Is Nothing AndAlso Not bProvidedConnection Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
            End If

            If Not adapt Is Nothing Then adapt.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return Nothing
    End Function

    Public Function GetDataTableBySQL(sSQL As String, lstParams As List(Of DbParameter), Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IcDb.GetDataTableBySQL
        Dim bProvidedConnection As Boolean = False

        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim adapt As System.Data.Common.DbDataAdapter = Nothing

        Try
            Dim dt As DataTable


            If conn Is Nothing Then
                conn = Me.CreateDbConnection(sErr)
            Else
                bProvidedConnection = True
            End If

            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            If Not lstParams Is Nothing Then
                For Each param In lstParams
                    cmd.Parameters.Add(param)
                Next
            End If

            adapt = NewDbDataAdapter(cmd)
            dt = New DataTable
            adapt.Fill(dt)
            dt.TableName = "table"

            Return dt

        Catch ex As Exception
            sErr = ex.Message
            DatabaseLogger.AddToDatabaseLog("GetDataTableBySQL: " & GetExceptionText(ex), logging.LOG_TYPE.ERROR, logging.LOG_SOURCE.DATABASE)
            Throw ex
        Finally
            If Not conn Is Nothing AndAlso Not bProvidedConnection Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
            End If

            If Not adapt Is Nothing Then adapt.Dispose()
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

    End Function

    Public Function GetDataRowsBySQL(sSQL As String, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection Implements IcDb.GetDataRowsBySQL
        Dim bProvidedConnection As Boolean = True

        Dim adapt As System.Data.Common.DbDataAdapter = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing

        Try
            Dim dt As DataTable


            If conn Is Nothing Then
                bProvidedConnection = False
                conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
            End If
            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If

            adapt = NewDbDataAdapter(cmd)
            dt = New DataTable
            adapt.Fill(dt)
            dt.TableName = "table"

            Return dt.Rows

        Catch ex As Exception
            sErr = ex.Message
            'Doubtful we want to  log this - i.e. getting table schema is easy error type to trigger
        Finally
            If bProvidedConnection = False AndAlso conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
            End If

            If adapt IsNot Nothing Then adapt.Dispose()
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return Nothing
    End Function

    Public Function GetFieldFromDB(sSQL As String, ByRef lstParams As List(Of DbParameter), sConn As String, sFieldToSelect As String, Optional oNull As Object = -1, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Object

        Dim reader As System.Data.Common.DbDataReader = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing

        Dim oReturnData As Object = Nothing
        Dim bFoundData As Boolean = False

        Dim bProvidedConnection As Boolean = conn IsNot Nothing

        Try

            If Not bProvidedConnection Then
                conn = Me.CreateDbConnection()
                conn.Open()
            End If

            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            For Each param In lstParams
                cmd.Parameters.Add(param)
            Next

            reader = cmd.ExecuteReader

            If reader.HasRows Then
                While reader.Read

                    'This should be the first record returned (only looking for 1 field)
                    oReturnData = reader.Item(sFieldToSelect)
                    bFoundData = True

                    'If got the first row, then exit the loop
                    Exit While
                End While
            End If


            reader.Close()

        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("GetFieldFromDB: " & GetExceptionText(ex), logging.LOG_TYPE.ERROR, logging.LOG_SOURCE.DATABASE)
        Finally
            'close the reader, command and connection
            If reader IsNot Nothing Then reader.Close()
            If Not bProvidedConnection Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try

        'if did not find data, or did find it and it is null, then set value to oNULL
        If Not bFoundData OrElse oReturnData Is DBNull.Value Then
            oReturnData = oNull
        End If

        Return oReturnData
    End Function

    Public Function GetFieldFromDB(sTable As String, sWHERE As String _
                , sConn As String, sField As String _
                , Optional oNull As Object = -1 _
                , Optional conn As System.Data.Common.DbConnection = Nothing _
                , Optional trans As System.Data.Common.DbTransaction = Nothing) As Object

        ''looks in the db for a row that matches sWhere, when found
        'returns the value for sField

        Dim readcommand As System.Data.Common.DbDataReader = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing

        Dim sSQL As String = ""
        Dim oReturnData As Object = Nothing
        Dim bFoundData As Boolean = False

        Dim bProvidedConnection As Boolean = conn IsNot Nothing

        Try

            sSQL = "Select " & sField & " As FieldValue FROM " & sTable & IIf(sWHERE <> "", " WHERE " & sWHERE, "")

            If Not bProvidedConnection Then
                ' open the database
                conn = Me.CreateDbConnection()
                conn.Open()
            End If

            'create a reader from the where string and run it
            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            readcommand = cmd.ExecuteReader

            If readcommand.HasRows Then
                While readcommand.Read()

                    'This should only run once, given we return only one field and should only return one record in the db.

                    'we are looking for the column fieldvalue
                    oReturnData = readcommand.Item("FieldValue")
                    bFoundData = True

                    'If got the first row, then exit the loop
                    Exit While
                End While
            End If

            'close the reader if need to run another query
            readcommand.Close()


        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("GetFieldFromDB: " & GetExceptionText(ex), logging.LOG_TYPE.ERROR, logging.LOG_SOURCE.DATABASE)
        Finally
            'close the reader and connection
            If Not bProvidedConnection Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try

        'if did not find data, or did find it and it is null, then set value to oNULL
        If Not bFoundData OrElse oReturnData Is DBNull.Value Then
            oReturnData = oNull
        End If
        Return oReturnData
    End Function

    Public Function GetFieldFromField(sSearchValue As Object, sTable As String _
                                      , sField As String, Optional sNullString As String = "" _
                                      , Optional conn As System.Data.Common.DbConnection = Nothing _
                                      , Optional trans As System.Data.Common.DbTransaction = Nothing _
                                      , Optional search_field As String = "id", Optional sOrder As String = "") As String

        '' looks in the db for a row that matches sWhere, when found
        'returns the value for sField

        Dim readcommand As System.Data.Common.DbDataReader = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing

        Dim sSQL As String = ""
        Dim sReturnData As String = ""
        Dim bFoundData As Boolean = False
        Dim sSearchTerm As String = ""
        Dim oSearchParam As DbParameter = Nothing

        Dim bProvidedConnection As Boolean = conn IsNot Nothing

        If TypeOf sSearchValue Is String OrElse sSearchValue Is Nothing Then
            sSearchTerm = search_field & " =@searchvalue"
            oSearchParam = NewDbParameter("searchvalue", DbType.String, If(sSearchValue, ""))
        Else
            sSearchTerm = search_field & " =" & sSearchValue
        End If


        Try
            ''create sql statement for the where string UNLESS the query is on full name
            ' table 'users' field "name" - this is a composite field we need to do a more complex sql query to return the proper name
            If sTable = "users" And sField = "name" Then

                sSQL = "Select " & GetSQLForFullName() & " AS FieldValue FROM " & sTable & " WHERE " & sSearchTerm

            Else

                sSQL = "Select " & sField & " As FieldValue FROM " & sTable & " WHERE " & sSearchTerm

            End If

            If sOrder <> "" Then sSQL = sSQL & sOrder

            If Not bProvidedConnection Then
                conn = Me.CreateDbConnection()
                conn.Open()
            End If

            'create a reader from the where string and run it
            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            If oSearchParam IsNot Nothing Then
                cmd.Parameters.Add(oSearchParam)
            End If
            readcommand = cmd.ExecuteReader

            If readcommand.HasRows Then
                While readcommand.Read()

                    'This should only run once, given we return only one field and should only return one record in the db.

                    'we are looking for the column fieldvalue
                    sReturnData = modGeneral.NullToString(readcommand.Item("FieldValue"), "")
                    bFoundData = True

                End While
            End If

            'close the reader if need to run another query
            readcommand.Close()

            'if did not find data, then set value to oNULL
            If Not bFoundData Then
                sReturnData = sNullString
            End If

        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("GetFieldFromField: " & GetExceptionText(ex), logging.LOG_TYPE.ERROR, logging.LOG_SOURCE.DATABASE)
        Finally
            'close the reader and connection
            If Not bProvidedConnection Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try

        Return sReturnData
    End Function

    Public Function GetFieldFromID(lID As Int32, sTable As String, _
                                   Optional sField As String = "name", _
                                   Optional sNullString As String = "", _
                                   Optional conn As System.Data.Common.DbConnection = Nothing, _
                                   Optional trans As System.Data.Common.DbTransaction = Nothing, _
                                   Optional search_field As String = "id", Optional sOrder As String = "", _
                                   Optional bSearchDeleted As Boolean = True) As String

        '' looks in the db for a row that matches sWhere, when found
        'returns the value for sField

        Dim readcommand As System.Data.Common.DbDataReader = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing

        Dim sSQL As String = ""
        Dim sReturnData As String = ""
        Dim bFoundData As Boolean = False
        GetFieldFromID = ""

        Dim bProvidedConnection As Boolean = conn IsNot Nothing

        Try

            'create sql statement for the where string UNLESS the query is on full name
            ' table 'users' field "name" - this is a composite field we need to do a more complex sql query to return the proper name
            If sTable = "users" And sField = "name" Then

                sSQL = "Select " & GetSQLForFullName() & " AS FieldValue FROM " & sTable & " WHERE " & search_field & " =" & lID

            Else

                sSQL = "Select " & sField & " As FieldValue FROM " & sTable & " WHERE " & search_field & " =" & lID

            End If

            If Not bSearchDeleted Then
                sSQL &= " AND " & sTable & ".deleted_at IS NULL "
            End If

            If sOrder <> "" Then sSQL = sSQL & sOrder

            If Not bProvidedConnection Then
                conn = Me.CreateDbConnection()
                conn.Open()
            End If

            'create a reader from the where string and run it
            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            readcommand = cmd.ExecuteReader

            If readcommand.HasRows Then
                While readcommand.Read()

                    'This should only run once, given we return only one field and should only return one record in the db.

                    'we are looking for the column fieldvalue
                    sReturnData = modGeneral.NullToString(readcommand.Item("FieldValue"), "")
                    bFoundData = True

                End While
            End If

            'close the reader if need to run another query
            readcommand.Close()

            'if did not find data, then set value to oNULL
            If Not bFoundData Then
                sReturnData = sNullString
            End If

        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("GetFieldFromID: " & GetExceptionText(ex), logging.LOG_TYPE.ERROR, logging.LOG_SOURCE.DATABASE)
        Finally
            'close the reader and connection
            If Not bProvidedConnection Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try

        Return sReturnData
    End Function

    Public Function GetIDFromField(sFieldValue As String, sTable As String, Optional sField As String = "name" _
                                   , Optional vNull As Object = -1 _
                                   , Optional bSearchDeleted As Boolean = False _
                                   , Optional conn As System.Data.Common.DbConnection = Nothing _
                                   , Optional trans As System.Data.Common.DbTransaction = Nothing, Optional bUseLikeInsteadofEquals As Boolean = False) As Int32

        '' looks in the db for a row that matches sWhere, when found
        'returns the value for sField

        Dim readcommand As System.Data.Common.DbDataReader = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing

        Dim sSQL As String = ""
        Dim bFoundData As Boolean = False

        Dim bProvidedConnection As Boolean = conn IsNot Nothing

        Dim iReturnData As Int32 = -1

        Try


            Dim param1 As DbParameter = NewDbParameter("param1", DbType.String, sFieldValue)

            'create sql statement for the where string UNLESS the query is on full name
            ' table 'users' field "name" - this is a composite field we need to do a more complex sql query to return the proper name
            If sTable = "users" And sField = "name" Then

                sSQL = "Select id FROM " & sTable & " WHERE " & GetSQLForFullName()

            Else

                sSQL = "Select id FROM " & sTable & " WHERE " & sField

            End If

            If bUseLikeInsteadofEquals Then
                sSQL &= " LIKE (@param1)"
            Else
                sSQL &= " = @param1"
            End If

            If Not bSearchDeleted Then
                Select Case sTable
                    Case "badges", "companies", "doors", "fingerprints", "groups", "groups_users", "groups_zones", "users_zones", _
                        "items", "manufacturers", "readers", "roles", "users", "zones", "pre_registration"

                        sSQL &= " AND deleted_at IS NULL"


                End Select
            End If


            If Not bProvidedConnection Then
                conn = Me.CreateDbConnection()
                conn.Open()
            End If

            'create a reader from the where string and run it
            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            cmd.Parameters.Add(param1)
            readcommand = cmd.ExecuteReader

            If readcommand.HasRows Then
                While readcommand.Read()

                    'This should only run once, given we return only one field and should only return one record in the db.

                    'we are looking for the column fieldvalue
                    iReturnData = readcommand.Item("id")
                    bFoundData = True

                    'If got the first row, then exit the loop
                    Exit While
                End While
            End If

            'if did not find data, then set value to oNULL
            If Not bFoundData Then
                iReturnData = vNull
            End If

            'close the reader if need to run another query
            readcommand.Close()


        Catch ex As Exception
            iReturnData = -1
            DatabaseLogger.AddToDatabaseLog("GetIDFromField: " & GetExceptionText(ex), logging.LOG_TYPE.ERROR, logging.LOG_SOURCE.DATABASE)
        Finally
            'close the reader and connection
            If Not bProvidedConnection Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try

        Return iReturnData
    End Function

    Public Function GetSQLForFullName() As String Implements IcDb.GetSQLForFullName

        Select Case GetDbConnTypeFromName(m_sDbType)

            Case DB_TYPES.MYSQL
                'concat first name, last name, and middle initial

                Return "CONCAT(last_name,', ',first_name, if(mi='' or mi IS NULL,'', CONCAT(' ', mi)))"

            Case DB_TYPES.SQLITE

                Dim sSourceFmt As String = "CASE WHEN (%%='' or %% IS NULL) THEN '' WHEN %% != '' THEN %% END"

                Return "RTRIM(" & sSourceFmt.Replace("%%", "last_name") & " || ', ' || " & sSourceFmt.Replace("%%", "first_name") & " || ' ' || " & sSourceFmt.Replace("%%", "mi") & ")"

            Case DB_TYPES.SQLSERVER

                Return "ISNULL(last_name, '') + ', ' + ISNULL(first_name, '') + ' ' + ISNULL(mi, '')"

            Case Else
                Return ""

        End Select

    End Function

#End Region

#Region "Data Interaction"

    Public Function ExecuteNonQuery(ByRef sSQL As String, lstParams As List(Of DbParameter), _
                                    Optional ByRef sErr As String = "", _
                                    Optional connection As DbConnection = Nothing, _
                                    Optional transaction As DbTransaction = Nothing) As Integer Implements IcDb.ExecuteNonQuery

        Dim sw As New Stopwatch()
        sw.Start()

        ''select our funtion to use for current date based on the db version

        sSQL = modSQLServerHelpers.SQL_NOW_HELPER(sSQL, connection)
        ''execute the non-query that is passed in - no return value expected.

        Dim conn As DbConnection = Nothing
        Dim cmd As DbCommand = Nothing

        Dim bKeepConnectionOpen As Boolean = False
        Using conn


            If connection IsNot Nothing Then

                bKeepConnectionOpen = True
                conn = connection

            Else
                conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
                conn.Open()

            End If

            cmd = NewDbCommand(sSQL, conn)
            If Not transaction Is Nothing Then
                cmd.Transaction = transaction
            End If

            For Each param In lstParams
                cmd.Parameters.Add(param)
            Next
            Dim iRetVal As Int32


            sErr = ""

            Try
                iRetVal = cmd.ExecuteNonQuery()
                If iRetVal = -1 Then
                    iRetVal = 0
                End If

                sErr = "SQL SUCCESS:  " & iRetVal & " items Changed"

                ExecuteNonQuery = iRetVal
            Catch ex As Exception

                sErr = "ExecuteNonQuery FAILURE: " & sSQL.Replace(vbCrLf, " ") & vbCrLf & ex.Message
                ExecuteNonQuery = -1

            Finally
                cmd.Dispose()
                cmd = Nothing

                sw.Stop()
                sErr = "Time for ExecuteNonQuery: " & sw.ElapsedMilliseconds & vbCrLf & sErr
            End Try


            If Not bKeepConnectionOpen Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If

        End Using

    End Function

    Public Function ExecuteNonQuery(ByRef sSQL As String _
                                    , Optional ByRef sErr As String = "" _
                                    , Optional connection As DbConnection = Nothing _
                                    , Optional transaction As DbTransaction = Nothing) As Integer Implements IcDb.ExecuteNonQuery

        Dim sw As New Stopwatch()
        sw.Start()

        ''select our funtion to use for current date based on the db version

        sSQL = modSQLServerHelpers.SQL_NOW_HELPER(sSQL, connection)
        ''execute the non-query that is passed in - no return value expected.

        Dim conn As DbConnection = Nothing
        Dim cmd As DbCommand = Nothing

        Dim bKeepConnectionOpen As Boolean = False
        Using conn


            If connection IsNot Nothing Then

                bKeepConnectionOpen = True
                conn = connection

            Else
                conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
                conn.Open()

            End If

            cmd = NewDbCommand(sSQL, conn)
            If Not transaction Is Nothing Then
                cmd.Transaction = transaction
            End If

            Dim iRetVal As Int32


            sErr = ""

            Try
                iRetVal = cmd.ExecuteNonQuery()
                If iRetVal = -1 Then
                    iRetVal = 0
                End If

                sErr = "SQL SUCCESS:  " & iRetVal & " items Changed"

                ExecuteNonQuery = iRetVal
            Catch ex As Exception

                sErr = "ExecuteNonQuery FAILURE: " & sSQL.Replace(vbCrLf, " ") & vbCrLf & ex.Message
                ExecuteNonQuery = -1

            Finally
                cmd.Dispose()
                cmd = Nothing

                sw.Stop()
                sErr = "Time for ExecuteNonQuery: " & sw.ElapsedMilliseconds & vbCrLf & sErr
            End Try


            If Not bKeepConnectionOpen Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If

        End Using

    End Function

    Public Function ExecuteStoredProcedure(ByRef sProcedureName As String _
                                    , ByRef lstParams As List(Of DbParameter) _
                                    , Optional ByRef sErr As String = "" _
                                    , Optional connection As DbConnection = Nothing _
                                    , Optional transaction As DbTransaction = Nothing) As Integer Implements IcDb.ExecuteStoredProcedure

        Dim sw As New Stopwatch()
        sw.Start()


        Dim conn As DbConnection = Nothing
        Dim cmd As DbCommand = Nothing

        Dim bKeepConnectionOpen As Boolean = False
        Using conn

            If connection IsNot Nothing Then
                bKeepConnectionOpen = True
                conn = connection
            Else
                conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
                conn.Open()

            End If

            cmd = NewDbCommand(sProcedureName, conn)
            cmd.CommandType = CommandType.StoredProcedure
            If Not transaction Is Nothing Then
                cmd.Transaction = transaction
            End If

            For Each param In lstParams
                cmd.Parameters.Add(param)
            Next
            Dim iRetVal As Int32


            sErr = ""

            Try
                iRetVal = cmd.ExecuteNonQuery()
                If iRetVal = -1 Then
                    iRetVal = 0
                End If

                sErr = "SQL SUCCESS:  " & iRetVal & " items Changed"

                ExecuteStoredProcedure = iRetVal
            Catch ex As Exception

                sErr = "ExecuteNonQuery FAILURE: " & sProcedureName.Replace(vbCrLf, " ") & vbCrLf & ex.Message
                ExecuteStoredProcedure = -1

            Finally
                cmd.Dispose()
                cmd = Nothing

                sw.Stop()
                sErr = "Time for ExecuteNonQuery: " & sw.ElapsedMilliseconds & vbCrLf & sErr

            End Try


            If Not bKeepConnectionOpen Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If

        End Using

    End Function

    Public Function UpdateRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String, Optional ByRef sWhere As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer Implements IcDb.UpdateRecord

        '' updates a record in the database. passed a list of fields and list of data for those fields, and the sql to select the record to update
        'NOTE: this will update whatever records match the given WHERE statement.
        'a transaction object can be passed which should be commited by the caller when their work is complete

        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim bUseProvidedConnection As Boolean = False

        'if the data is mismatched, quit.
        If lsFields.Count <> loData.Count AndAlso lsFields.Count > 0 Then
            sErr = "Data to update is no good."
            Return 0
        End If

        Try

            Dim sRecord As String
            If conn Is Nothing Then
                conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
                conn.Open()
            End If
            cmd = conn.CreateCommand()
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If

            sRecord = ""

            'loop through fields and create sql to put into db
            For i As Integer = 0 To lsFields.Count - 1

                'store field and data
                Dim sField As String = lsFields(i)
                Dim oData As Object = IIf(loData(i) Is Nothing, DBNull.Value, loData(i))

                'add to sql string
                If loData(i) Is Nothing Then
                    sRecord &= sField & "=NULL,"
                Else
                    sRecord &= sField & "=@" & sField & ","
                    AddNewDBParameter(cmd, "@" & sField, oData)
                End If
            Next

            'get rid of trailing comma
            sRecord = sRecord.Substring(0, sRecord.Length - 1)

            'build and run update query
            cmd.CommandText = "UPDATE " & sTable & " SET " & sRecord & " " & sWhere
            iRowsAffected = cmd.ExecuteNonQuery()

        Catch ex As Exception
            iRowsAffected = -1
            sErr = "Database update failed: " & ex.Message
        Finally
            If bCloseConn Then
                CloseCmdAndConn(cmd, conn)
            Else
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End If
        End Try

        Return iRowsAffected
    End Function

    Public Function InsertRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As System.Data.Common.DbConnection = Nothing, Optional ByRef trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Integer = -1) As Boolean Implements IcDb.InsertRecord
        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim bUseProvidedConnection As Boolean = False

        Dim iNewIDFromField As Integer = -1 'keep track of the ID field if one is specified.
        If lsFields.Count <> loData.Count AndAlso lsFields.Count > 0 Then
            sErr = "Data to insert is no good."
            Return False
        End If

        Try

            Dim sField As String
            Dim sFieldNames As String
            Dim sFieldParams As String

            If conn Is Nothing Then
                conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
                conn.Open()
            End If
            cmd = conn.CreateCommand()
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If


            sFieldNames = ""
            sFieldParams = ""
            For i As Integer = 0 To lsFields.Count - 1
                sField = lsFields(i)
                Dim oData As Object = IIf(loData(i) Is Nothing, DBNull.Value, loData(i))
                If lsFields(i) = "id" Then
                    iNewIDFromField = loData(i)
                End If
                sFieldNames &= sField & ","
                sFieldParams &= "@" & sField & ","
                AddNewDBParameter(cmd, "@" & sField, oData)
            Next

            sFieldNames = sFieldNames.Substring(0, sFieldNames.Length - 1)
            sFieldParams = sFieldParams.Substring(0, sFieldParams.Length - 1)
            cmd.CommandText = "INSERT INTO " & sTable & " (" & sFieldNames & ") VALUES (" & sFieldParams & ")"
            iRowsAffected = cmd.ExecuteNonQuery()
            If iNewIDFromField = -1 Then
                iLastInsertedID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(), m_sConnString, conn, trans)
            Else
                iLastInsertedID = iNewIDFromField
            End If


        Catch ex As Exception
            sErr = "Database insert failed: " & ex.Message
        Finally
            If bCloseConn Then
                CloseCmdAndConn(cmd, conn)
            Else
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End If
        End Try
        Return iRowsAffected > 0

    End Function

    Public Function ExecuteScalarQuery(sSQL As String, Optional sConnectionString As String = "", Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer

        If sConnectionString = "" Then
            sConnectionString = m_sConnString
        End If

        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim bKeepConnectionOpen As Boolean = True
        If conn Is Nothing Then
            bKeepConnectionOpen = False
            conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
        End If
        Try
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If

            ExecuteScalarQuery = cmd.ExecuteScalar
        Catch ex As Exception
            ExecuteScalarQuery = -1
            sErr = "ExecuteScalarQuery FAILURE: " & ex.Message
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try

        If Not bKeepConnectionOpen Then
            conn.Close()
            conn.Dispose()
            conn = Nothing
        End If

    End Function

    Public Function ExecuteScalarQuery(sSQL As String, lstParams As List(Of DbParameter), Optional sConnectionString As String = "", Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer

        If sConnectionString = "" Then
            sConnectionString = m_sConnString
        End If

        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim bKeepConnectionOpen As Boolean = True
        If conn Is Nothing Then
            bKeepConnectionOpen = False
            conn = Me.CreateDbConnection(m_sConnString, m_sDbType)
        End If
        Try
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            cmd = NewDbCommand(sSQL, conn)
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            For Each param In lstParams
                cmd.Parameters.Add(param)
            Next
            ExecuteScalarQuery = cmd.ExecuteScalar
        Catch ex As Exception
            ExecuteScalarQuery = -1
            sErr = "ExecuteScalarQuery FAILURE: " & ex.Message
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try

        If Not bKeepConnectionOpen Then
            conn.Close()
            conn.Dispose()
            conn = Nothing
        End If

    End Function

    Public Function DoRecordsExist(sSQL As String, Optional oParamaters As List(Of DbParameter) = Nothing, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean Implements IcDb.DoRecordsExist

        Dim result As Object
        Dim bFoundData As Boolean
        Dim cmd As System.Data.Common.DbCommand = Nothing

        Dim bProvidedConnection As Boolean = conn IsNot Nothing

        Try
            If Not bProvidedConnection Then
                conn = Me.CreateDbConnection()
                conn.Open()
            End If

            sSQL = "SELECT CASE WHEN EXISTS(" & sSQL & ") THEN 1 ELSE 0 END AS AnyData"

            cmd = NewDbCommand(sSQL, conn)
            If Not oParamaters Is Nothing Then
                For Each param In oParamaters
                    cmd.Parameters.Add(param)
                Next
            End If
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            result = cmd.ExecuteScalar()
            bFoundData = result IsNot Nothing AndAlso result = 1
        Catch ex As Exception
            sErr = "Error looking for DB record: " & GetExceptionText(ex, 5) & "   " & vbCrLf & sSQL
            DatabaseLogger.AddToDatabaseLog("DoRecordsExist: " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.DATABASE)
        Finally
            If Not bProvidedConnection Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try

        Return bFoundData

    End Function

    Public Shared Function ExecuteQuery(provider As String, connString As String, query As String) As DataTable
        Try
            Using conn As System.Data.Common.DbConnection = CreateDbConnection(connString, provider)
                conn.Open()
                'Get The factory for the selected provider
                Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(provider)

                'Create a new command
                Using command As DbCommand = factory.CreateCommand
                    command.CommandText = query.Trim
                    command.Connection = conn
                    Dim dataTable As DataTable = ExecuteCommand(factory, command)
                    conn.Close()
                    Return dataTable
                End Using

            End Using
        Catch ex As Exception
            MsgBox("The following error occurred while trying to execute the query: " & _
                            ex.Message, MsgBoxStyle.Critical, "Badge Designer")
            Return Nothing
        End Try
    End Function

    Public Function CreateOrLookupTableRercordFromIDAndName(sIDValue As String, sNameValue As String, sTablename As String _
                                                            , sfieldname As String _
                                                            , bPartialNameSearch As Boolean _
                                                            , Optional conn As System.Data.Common.DbConnection = Nothing _
                                                            , Optional trans As System.Data.Common.DbTransaction = Nothing _
                                                            , Optional ByRef sErr As String = "") As Integer Implements IcDb.CreateOrLookupTableRercordFromIDAndName

        ''assumes the id field is an int and the field field is a string - if sIDValue parses properly, the record with that id is looked up and used.

        'otherwise the code searches the table for a record with the name, creating it if needed.

        'returns the id of the record (which user can assume the field will also match the name)

        Dim iReturnValue As Integer = -1
        Dim iFoundID As Integer = -1

        'attempt to parse out the ID field as an integer
        If Not String.IsNullOrEmpty(sIDValue) Then
            If Not Int32.TryParse(sIDValue, iFoundID) Then
                iFoundID = -1
            End If
        End If

        'if we were able to find an int, use that as first lookup
        Dim sSQL As String = "SELECT ID FROM [" & sTablename & "] WHERE id=@id"
        Dim sWHERE As String = ""
        Dim lstParams As New List(Of DbParameter)
        If iFoundID <> -1 Then
            'lookup record
            lstParams.Add(NewDbParameter("id", DbType.Int32, iFoundID))
            If DoRecordsExist(sSQL, lstParams, conn, trans, sErr) Then
                Return iFoundID
            Else
                iFoundID = -1   'did not find proper recroud - do field/name lookup
            End If

        End If

        'find record based on field (most likely name) - if we get a record, that is the ID
        sWHERE = ""
        lstParams.Clear()
        If bPartialNameSearch Then
            lstParams.Add(NewDbParameter("fieldvalue", DbType.String, "%" & sNameValue & "%"))
            sWHERE = " LIKE @fieldvalue"
        Else
            lstParams.Add(NewDbParameter("fieldvalue", DbType.String, sNameValue))
            sWHERE = " = @fieldvalue"
        End If

        sSQL = "SELECT * FROM [" & sTablename & "] WHERE " & sfieldname & sWHERE
        Dim dt As DataTable = GetDataTableBySQL(sSQL, lstParams, conn, trans, sErr)

        ' Return Nothing if error occured
        If dt Is Nothing Then
            Return -1
        End If

        If dt.Rows.Count > 0 Then
            'PreReg: special case - sometimes more than one record is returned, in which case keep looking for good record)

            Dim iRowToUse As Integer = -1
            If dt.Columns.Contains("deleted_at") Then
                Dim bNeedToRestore As Boolean = False
                'look for a non-deleted
                For i = 0 To dt.Rows.Count - 1
                    If modGeneral.NullToString(dt.Rows(i)("deleted_at"), "") = "" Then
                        iRowToUse = i
                    End If
                Next

                If iRowToUse < 0 Then
                    iRowToUse = 0
                    bNeedToRestore = True
                End If
                iReturnValue = modGeneral.NullToInteger(dt.Rows(iRowToUse)("id"), -1)
                If bNeedToRestore Then
                    Dim sSQLRestore As String = "UPDATE [" & sTablename & "] SET deleted_at=NULL, updated_at=NOW() where id=" & iReturnValue

                    ExecuteNonQuery(sSQLRestore, sErr, conn, trans)

                End If
            Else
                iReturnValue = modGeneral.NullToInteger(dt.Rows(0)("id"), -1)
            End If
        Else
            'If we got here, we did not find a record based on the name, or fingerprint - we will create a record based on the fieldname / fieldvalue
            Dim lsFields As New List(Of String)
            Dim lData As New List(Of Object)
            lsFields.Add(sfieldname)
            lData.Add(sNameValue)
            lsFields.Add("updated_at")
            lData.Add(UtcNowForDBInsert)
            lsFields.Add("created_at")
            lData.Add(UtcNowForDBInsert)

            InsertRecord(lsFields, lData, sTablename, 0, conn, trans, sErr, conn Is Nothing, iReturnValue)
        End If

        Return iReturnValue

    End Function

    Public Shared Function ExecuteCommand(factory As DbProviderFactory, command As DbCommand) As DataTable
        Try
            Dim adapter As DbDataAdapter = factory.CreateDataAdapter()
            adapter.SelectCommand = command
            Dim table As New DataTable()
            adapter.Fill(table)
            Return table
        Catch ex As System.Exception
            Throw
        End Try
    End Function

#End Region

#Region "Table Schema"


    Public Shared Function GetQueryColumnNames(provider As String, connString As String, query As String) As String()
        Try
            Using conn As System.Data.Common.DbConnection = CreateDbConnection(connString, provider)
                conn.Open()
                'Get The factory for the selected provider
                Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(provider)


                'Create a new command
                Using command As DbCommand = factory.CreateCommand
                    command.CommandText = query.Trim
                    command.Connection = conn

                    ' Execute the command, only get table schema for the result set
                    Dim meta As New DataTable
                    Dim da = factory.CreateDataAdapter()
                    da.SelectCommand = command
                    da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    da.FillSchema(meta, SchemaType.Source)

                    conn.Close()

                    Dim lstFields As New List(Of String)
                    For Each dc As DataColumn In meta.Columns

                        lstFields.Add(dc.ColumnName)

                    Next

                    Return lstFields.ToArray

                End Using

            End Using
        Catch ex As Exception
            MsgBox("The following error occurred while trying to get query schema: " & _
                            ex.Message, MsgBoxStyle.Critical, "Badge Designer")
            Return Nothing
        End Try
    End Function

    Public Sub CloseCmdAndConn(ByRef cmd As System.Data.Common.DbCommand, ByRef conn As System.Data.Common.DbConnection) Implements IcDb.CloseCmdAndConn
        If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then conn.Close()
        If Not conn Is Nothing Then
            conn.Dispose()
            conn = Nothing
        End If

        If Not cmd Is Nothing Then
            cmd.Dispose()
            cmd = Nothing
        End If
    End Sub

    Public Function DBTypeName(sDbType As String) As String Implements IcDb.DBTypeName
        Select Case sDbType
            Case dbTypeMySQL
                Return "MySQL"
            Case dbTypeSQLite
                Return "SQLite"
            Case dbTypeOleDb
                Return "MS Access"
            Case dbTypeODBC
                Return "ODBC"
            Case dbTypeSqlServer
                Return "SQL SERVER"
            Case Else
                Return "Unknown"
        End Select

    End Function

    Public Function SQL_LAST_INSERTED_IDENTITY() As String Implements IcDb.SQL_LAST_INSERTED_IDENTITY

        Select Case m_sDbType
            Case dbTypeSqlServer
                Return "SELECT @@IDENTITY"
            Case dbTypeSQLite
                Return "SELECT last_insert_rowid()"
            Case Else
                Throw New Exception("Unsupported Database Type: " & m_sDbType)
        End Select

    End Function

    Public Shared Function UtcNowForDBInsert() As Date
        Return New Date(DateTime.UtcNow.Ticks, DateTimeKind.Unspecified)
    End Function

    Public Function GetCallingFunction(iDepth As Integer, stackTrace As StackTrace) As String
        Dim stackFrame As StackFrame = stackTrace.GetFrame(iDepth)
        Dim methodBase As MethodBase = stackFrame.GetMethod()
        Return String.Format("  {0} ", methodBase.Name)
    End Function

    'Build up exception text with current funciton and inner exception text to a max depth
    Public Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String Implements IcDb.GetExceptionText

        Dim s As New StringBuilder()

        Try
            s.AppendLine("--------------------------------------------")
            s.AppendLine(DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss"))
            s.AppendLine("Please email this file to support@vendor.example")
            s.AppendLine("along with a description of what you were doing")
            s.AppendLine("--------------------------------------------")
            s.AppendLine("------" & My.Application.Info.Title & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & "------")

            s.AppendLine("---Calling Functions---------------------------")
            s.AppendLine(GetStackTraceString(iDepth))

            s.AppendLine("---Exception Message--------------------------")
            s.AppendLine(e.Message)
            s.AppendLine("---Exception Stack Trace----------------------")
            s.AppendLine(e.StackTrace)


        Catch ex As Exception
        End Try

        Return s.ToString

    End Function

    Private Function GetStackTraceString(Optional iDepth As Integer = 5) As String
        ''returns a string containing the calling function and the stack trace
        Dim s As New StringBuilder()

        Try
            Dim frame As New StackTrace()

            s.AppendLine("-Calling Functions---------------------------")
            'skipping the first index as it is this function.
            For i As Integer = 1 To frame.FrameCount - 1
                s.AppendLine(GetCallingFunction(i, frame))
                If i > iDepth Then
                    Exit For
                End If
            Next


            Return s.ToString
        Catch ex As Exception
            Return "Error Getting Stack Trace"
        End Try

    End Function


    Public Function SQL_LOCALTIME(sField As String) As String
        Dim result = ""

        Select Case GetDbConnTypeFromName(m_sDbType)

            Case DB_TYPES.SQLITE

                Return "datetime(" & sField & ",'localtime')"

            Case DB_TYPES.SQLSERVER
                result = " CONVERT(datetime, " &
       "       SWITCHOFFSET(CONVERT(datetimeoffset," & sField & ")," &
       "        DATENAME(TzOffset, SYSDATETIMEOFFSET())))"

            Case Else
                Throw New Exception("Need to Specify Localtime for db type: " & GetDbConnTypeFromName(m_sDbType))
        End Select

        Return result

    End Function

    Public Function CreateLogFile(sConnString As String, sTableName As String) As String

        Dim sErr As String = ""
        Dim conn As SQLiteConnection = Nothing
        Try
            conn = New SQLiteConnection(sConnString)
            conn.Open()
            Dim cmd As SQLiteCommand = conn.CreateCommand
            cmd.CommandText = "CREATE TABLE " & sTableName & " (" & vbCrLf _
                & "id integer primary key,application_id int, source int, type int,created_at text, updated_at text, deleted_at text,acknowledged boolean, data text" _
                & ");"

            cmd.ExecuteNonQuery()
            conn.Close()
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return sErr
    End Function

    Public Function CreateTableIfNecessary(sTable As String, sTableCreateStaztementSQLite As String, iTableVersionForSQL As Integer, ByRef sErr As String _
                                           , conn As DbConnection, trans As DbTransaction _
                                           , Optional dicRenameList As Dictionary(Of String, String) = Nothing _
                                           , Optional connSQLiteLookup As DbConnection = Nothing) As Boolean

        'NOTE: not everything is done in a transaction - just the update of an existing table while maintaining data

        Dim sDbVersion As String = ""
        Dim dbType As DB_TYPES = DB_TYPES.UNSPECIFIED
        If Not conn Is Nothing Then
            If TypeOf conn Is SQLiteConnection Then
                dbType = DB_TYPES.SQLITE
            ElseIf TypeOf conn Is SqlConnection Then
                dbType = DB_TYPES.SQLSERVER
            End If
        Else
            dbType = GetDbConnTypeFromName(m_sDbType)
        End If

        Dim sSQL As String = ""
        Dim bResult As Boolean = False
        Dim closeConnectionOnExit As Boolean = False

        Try

            If conn Is Nothing Then
                closeConnectionOnExit = True
                conn = Me.CreateDbConnection
                conn.Open()
            End If

            If dbType = DB_TYPES.SQLITE Then
                sSQL = sTableCreateStaztementSQLite

                If String.IsNullOrEmpty(sSQL) Then
                    sErr = "Table CREATE statement does not exist for " & sTable
                    Return False
                End If


                'Hmm, can't just compare sql to existing SQL as SQLite does a findReplace all for "CREATE [sTable]" with CREATE "[sTable]_backup   CREATE TABLE tempTable ..."
                ' instead make and schema strings, strip out "[ ]" - replce multiple white spaces with 1 - and stick the table name in
                ' then compare
                Dim sDBSchema As String = ""
                sDBSchema = GetTableSchema(sTable, conn)

                'remove [ ] and multiple white spaces to compare the code schema to existing dba schema
                Dim sSQLSchema As String = "CREATE TABLE " & sTable & " " & sSQL
                sDBSchema = modGeneral.RemoveMoreThanOneSpace(sDBSchema).Replace("[", "").Replace("]", "").Replace("""", "").Replace("( ", "(").Replace(" )", ")").Replace(", ", ",")
                sSQLSchema = modGeneral.RemoveMoreThanOneSpace(sSQLSchema).Replace("[", "").Replace("]", "").Replace("( ", "(").Replace(" )", ")").Replace(", ", ",")

                'if the SQL does not match the db - check if we need to upgrade it
                If sDBSchema <> "" AndAlso sDBSchema <> sSQLSchema Then
                    'Treat this as the table definition is different - test for update, then fix

                    bResult = UpdateOrCreateTable(sTable, sSQL, conn, trans, sErr, dicRenameList)

                Else
                    sSQL = "CREATE TABLE IF NOT EXISTS " & sTable & " " & sSQL

                    If ExecuteNonQuery(sSQL, sErr, conn, trans) < 0 Then
                        bResult = False
                    Else
                        'IF Table created successfully - set date fields to NOW
                        If ExecuteScalarQuery("SELECT count(type) FROM sqlite_master WHERE type='table' AND name='" & sTable & "'", "", conn, trans) > 0 And sTable <> "settings" Then

                            Dim tblFields As List(Of String) = GetTableFieldsList(sTable, conn, trans)
                            If tblFields.Contains("updated_at") Then
                                sSQL = "UPDATE " & sTable & " SET updated_at=NOW() where updated_at IS NULL"
                                ExecuteNonQuery(sSQL, "", conn, trans)
                            End If
                            If tblFields.Contains("created_at") Then
                                sSQL = "UPDATE " & sTable & " SET created_at=NOW() where created_at IS NULL"
                                ExecuteNonQuery(sSQL, "", conn, trans)
                            End If
                        End If
                        bResult = True
                    End If
                End If
            ElseIf dbType = DB_TYPES.SQLSERVER Then
                'SQL SERVER BUILD NEW TABLE FROM SQLITE CREATE STATEMENT


                Dim bCreatedSQLLiteLookup As Boolean = False

                'For SQL Server, the create statement is passed in as a SQLite create statement or it can be pulled off the sqlite side
                sSQL = ""
                bResult = True  'set result to true.   may set to false while working on the process

                'NOTE: sTableCreateStaztementSQLite is likely always "" for SQL Server runs. may be set to "" in the future , in favor of using sqlite.

                'if we were not passed the lookup table, then create it.
                If connSQLiteLookup Is Nothing Then
                    connSQLiteLookup = Me.CreateDbConnection("Data Source=:memory:;", dbTypeSQLite)
                    connSQLiteLookup.Open()
                    bCreatedSQLLiteLookup = True
                End If


                CreateTableIfNecessary(sTable, sTableCreateStaztementSQLite, iTableVersionForSQL, sErr, connSQLiteLookup, Nothing, Nothing, Nothing)

                Dim iDbVer As Integer = GetExtendedPropertyDBVersion(sTable, conn, trans)

                If iDbVer <> iTableVersionForSQL Then

                    'does the table exist already?
                    Dim dRows As DataRowCollection = GetDataRowsBySQL(String.Format("SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = N'{0}'", sTable), conn, trans, sErr)

                    'form SQLSERVER Create statement based on SQLITE create
                    Dim sSQLCreateStatement As String = ""
                    If Not BuildCreateTableStatementForSQLServerFromSQLite(sTable, connSQLiteLookup, sErr, sSQLCreateStatement) Then
                        bResult = False
                        sErr = "Error Creating Table: " & sTable & vbCrLf & sErr

                    ElseIf Not dRows Is Nothing AndAlso dRows.Count > 0 Then
                        bResult = UpdateOrCreateTable(sTable, sSQLCreateStatement, conn, trans, sErr, dicRenameList)
                    Else
                        'setup create statement for sql server db using SQLITE to create it and read it.
                        If ExecuteNonQuery(sSQLCreateStatement, sErr, conn, trans) < 0 AndAlso Not sErr.Contains("SQL SUCCESS") Then  'creating the table
                            bResult = False
                        Else
                            bResult = True

                        End If
                    End If

                    'set the DB Version properties as appropriate.
                    If bResult Then
                        AddOrUpdateExtendedPropertyDBVersion(sTable, iTableVersionForSQL, conn, trans)
                    End If
                End If

                'close up the SQLITE lookup table
                If bCreatedSQLLiteLookup Then
                    connSQLiteLookup.Close()
                    connSQLiteLookup.Dispose()
                    connSQLiteLookup = Nothing
                End If

            End If


        Catch ex As Exception
            sErr = ex.Message
            DatabaseLogger.AddToDatabaseLog("CreateTableIfNecessary: " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.DATABASE)
            Return False
        Finally
            If closeConnectionOnExit AndAlso Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

        End Try

        Return bResult

    End Function

    Private Function convertListToArray(ls As List(Of String)) As String()
        Dim result As String() = Nothing
        Dim i As Integer = 0
        If ls.Count > 0 Then
            ReDim result(ls.Count - 1)
            For Each ls_item In ls
                result(i) = ls_item
                i += 1
            Next
        End If
        If result Is Nothing Then
            ReDim result(-1)
        End If

        Return result
    End Function

    Public Function GetTableFieldsArray(sTable As String, conn As DbConnection, trans As DbTransaction) As String()

        Dim lstFields As List(Of String) = GetTableFieldsList(sTable, conn, trans)

        Return convertListToArray(lstFields)

    End Function

    Public Function GetTableFieldsList(sTable As String, conn As DbConnection, trans As DbTransaction) As List(Of String)

        Dim dt As New DataTable
        Dim tblFields As New List(Of String)

        'get field list for the table we are creating / updating
        Try
            'get list of fields for the table we are making / updating (might be a new table)
            dt = GetDataTableBySQL("SELECT * FROM " & sTable & " LIMIT 0;", conn, trans)
            If dt Is Nothing Then
                Return tblFields
            End If

            ' get list of fields from returned table
            For Each dc As DataColumn In dt.Columns
                tblFields.Add(dc.ColumnName)
            Next
        Catch ex As Exception
            'leave with tblFields as an empty list

        End Try

        Return tblFields

    End Function

    'queries the sqlite master list for the table schema
    Public Function GetTableSchema(sTable As String, conn As DbConnection) As String

        Dim strSQL As String = ""
        Dim sRes As String = ""
        Dim dbType As DB_TYPES = GetDbConnTypeFromName(m_sDbType)

        If Not conn Is Nothing Then
            If TypeOf conn Is SqlConnection Then
                dbType = DB_TYPES.SQLSERVER
            ElseIf TypeOf conn Is SQLiteConnection Then
                dbType = DB_TYPES.SQLITE
            Else
                dbType = DB_TYPES.MYSQL
            End If

        End If

        If dbType = DB_TYPES.SQLITE Then
            strSQL = "SELECT sql FROM (SELECT * FROM sqlite_master UNION ALL " _
                   & " SELECT * FROM sqlite_temp_master)" _
                   & " WHERE tbl_name = '" & sTable & "'" _
                   & " AND type!='meta'" & _
                   " AND sql NOT NULL" _
                   & " AND name NOT LIKE 'sqlite_%'" _
                   & " ORDER BY substr(type,2,1), name "
        Else
            strSQL = "show create table " & sTable
        End If
        Dim rows As DataRowCollection = GetDataRowsBySQL(strSQL, conn, Nothing, sRes)

        If Not rows Is Nothing AndAlso rows.Count > 0 Then
            If dbType = DB_TYPES.SQLITE Then
                Return rows(0)("sql")
            ElseIf dbType = DB_TYPES.MYSQL OrElse dbType = DB_TYPES.ODBC Then

                If rows(0).Table.Columns.IndexOf("create table") >= 0 Then
                    Return rows(0)("create table").ToString.Replace(vbCr, "").Replace(vbLf, "")
                ElseIf rows(0).Table.Columns.IndexOf("create view") >= 0 Then
                    Return rows(0)("create view").ToString.Replace(vbCr, "").Replace(vbLf, "")
                End If

            End If
        End If
        Return ""

    End Function

#End Region

#Region "MS Specific Functions"

    ''' <summary>
    ''' Searches for the DBVersion added extended property for a MS SQL Server Table
    ''' </summary>
    ''' <param name="sTable">Table to look up the property for</param>
    ''' <returns>returns -1 if not found or has error, else returns number from extended property</returns>
    ''' <remarks></remarks>
    Private Function GetExtendedPropertyDBVersion(sTable As String, conn As DbConnection, trans As DbTransaction) As Integer

        Dim bCloseConnOnExit As Boolean = False

        Dim iDBVer As Integer = -1

        'make sure we have a connection
        Try

            If conn Is Nothing Then
                bCloseConnOnExit = True
                conn = Me.CreateDbConnection
                conn.Open()
            End If

            Dim cmd As DbCommand = conn.CreateCommand
            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If
            cmd.CommandText = String.Format("SELECT value FROM fn_listextendedproperty('DBVersion', N'Schema','dbo',N'Table', '{0}', default, default)", sTable)
            Dim sResult As String = ""
            sResult = cmd.ExecuteScalar()
            If Not String.IsNullOrEmpty(sResult) Then
                iDBVer = Integer.Parse(sResult)
            End If

        Catch ex As Exception
            iDBVer = -1
        Finally
            If bCloseConnOnExit AndAlso Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try


        Return iDBVer
    End Function

    Public Class DBIndexInfo
        Public Name As String
        Public Table As String
        Public Fields As String

        Public Sub New(sName As String, sTable As String, sFields As String)
            Name = sName
            Table = sTable
            Fields = sFields
        End Sub
    End Class

    Public Function RunCreateIndex(dbi As DBIndexInfo, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        Dim sSQL As String = ""

        If GetDbConnTypeFromName(m_sDbType) = DB_TYPES.SQLSERVER Then
            sSQL = "IF NOT EXISTS(SELECT * FROM sys.indexes WHERE name = '" & dbi.Name & "' )" & vbCrLf _
                & "BEGIN " & vbCrLf _
                & "  CREATE INDEX " & dbi.Name & " ON [dbo].[" & dbi.Table & "](" & dbi.Fields & ");" & vbCrLf _
                & "END"
        Else
            sSQL = "CREATE INDEX IF NOT EXISTS " & dbi.Name & " ON " & dbi.Table & "(" & dbi.Fields & ")"
        End If

        Dim bRes As Boolean = False

        Try
            If ExecuteNonQuery(sSQL, sErr, conn, trans) < 0 Then
                bRes = False
            Else
                bRes = True
            End If

        Catch ex As Exception
            sErr = GetExceptionText(ex)
            bRes = False
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Adds an extended property to a table, or updates an existing extended property.   This is called for SQL Server DBs
    ''' </summary>
    ''' <param name="sTable">name of the table to add</param>
    ''' <param name="propValue">value of the prop to be added or updated</param>
    ''' <remarks></remarks>
    Private Sub AddOrUpdateExtendedPropertyDBVersion(sTable As String, propValue As String, conn As DbConnection, trans As DbTransaction)

        Dim bCloseConnOnExit As Boolean = False

        Dim cmd As DbCommand = conn.CreateCommand
        If conn Is Nothing Then  'make sure we have a connection
            bCloseConnOnExit = True
            conn = Me.CreateDbConnection
            conn.Open()
        End If

        Try

            If Not trans Is Nothing Then
                cmd.Transaction = trans
            End If

            If GetExtendedPropertyDBVersion(sTable, conn, trans) < 0 Then
                'add property
                cmd.CommandText = String.Format("EXEC sp_addextendedproperty @name = N'DBVersion', @value = '{0}', @level0type=N'Schema',@level0name=N'dbo',@level1type=N'Table',@level1name='{1}'", propValue, sTable)
            Else
                'update property
                cmd.CommandText = String.Format("EXEC sp_updateextendedproperty @name = N'DBVersion', @value = '{0}', @level0type=N'Schema',@level0name=N'dbo',@level1type=N'Table',@level1name='{1}'", propValue, sTable)
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            'the caller reports the failure
            Throw
        Finally
            If bCloseConnOnExit AndAlso Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    '''Build a SQL Server statement based on a SQL Lite statement.   Used to create a compatible SQL server table
    ''' </summary>
    ''' <param name="sTableName"></param>
    ''' <param name="sErr"></param>
    ''' <param name="sOutputCreateStatement"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function BuildCreateTableStatementForSQLServerFromSQLite(sTableName As String, conn As DbConnection, ByRef sErr As String, ByRef sOutputCreateStatement As String) As Boolean
        Dim bConversionOK As Boolean = True

        Try
            Dim dr As DataRowCollection = GetDataRowsBySQL("PRAGMA table_info(" & sTableName & ");", conn, Nothing, sErr)
            If dr Is Nothing Then
                Return False
            End If

            Dim sSQLLiteList As String = ""
            Dim lstPks As New List(Of String)

            For Each r As DataRow In dr

                'PRAGMA DOCUMENTATION:   https://www.sqlite.org/pragma.html#syntax
                '"PRAGMA database.table_info(table-name);.
                ' This pragma returns one row for each column in the named table. Columns in the result set include the column name, data type, 
                'whether or not the column can be NULL, and the default value for the column. The "pk" column in the result set 
                'is zero for columns that are not part of the primary key, and is the index of the column in the primary key for columns that are"
                Dim sHeader As String = ""

                Dim cid As Integer = modGeneral.NullToInteger(r("cid"), -1)
                Dim pk As Integer = modGeneral.NullToInteger(r("pk"), -1)
                Dim sFieldName As String = modGeneral.NullToString(r("name"), "")
                Dim sDataType As String = modGeneral.NullToString(r("type"), "")
                Dim notNull As Integer = modGeneral.NullToInteger(r("notnull"), -1)

                Dim sDefault As String = modGeneral.NullToString(r("dflt_value"), "")


                'INTEGER(1) | Bool | VARCHAR | NTEXT | LONGVARBINARY | NVARCHAR | TICKS | DOUBLE
                'bit bigint binary char 
                'datetime datetime2 datetimeoffset decimal float image int money nchar ntext 
                'numeric nvarchar real smalldatetime smallint smallmoney text tinyint varbinary varchar


                If pk <> 0 Then
                    lstPks.Add(sFieldName)
                End If

                sHeader = "[" & sFieldName & "] "

                'Text fields

                Dim bWasVarchar As Boolean = False
                sDataType = sDataType.ToUpper
                If sDataType.StartsWith("INTEGER(1)") Or sDataType.StartsWith("BOOLEAN") Then
                    sHeader = sHeader & "[bit]"
                ElseIf sDataType.StartsWith("INTEGER") Then
                    sHeader = sHeader & "[int]"
                    If pk <> 0 Then
                        sHeader = sHeader & " IDENTITY(1,1) "
                    End If
                ElseIf sDataType.StartsWith("TEXT") Then
                    sHeader = sHeader & "[NVARCHAR](max)"
                ElseIf sDataType.StartsWith("VARCHAR") Then
                    bWasVarchar = True
                    sHeader = sHeader & "[NVARCHAR]"
                ElseIf sDataType.StartsWith("TICKS") Then
                    sHeader = sHeader & "[datetime2]"
                ElseIf sDataType.StartsWith("DOUBLE") Then
                    sHeader = sHeader & "[float]"
                ElseIf sDataType.StartsWith("BLOB") Or sDataType.StartsWith("LONGVARBINARY") Then
                    sHeader = sHeader & "[image]"
                ElseIf sDataType.StartsWith("VARBINARY") Then
                    sHeader = sHeader & "[varbinary](max)"
                Else
                    bConversionOK = False
                End If


                If bWasVarchar And sDataType.Contains("(") Then sHeader = sHeader & sDataType.Substring(sDataType.IndexOf("("))

                If notNull = 0 And pk = 0 Then
                    sHeader = sHeader & " NULL "
                Else
                    sHeader = sHeader & " NOT NULL "
                End If

                If Not String.IsNullOrEmpty(sDefault) Then
                    sHeader = sHeader & " DEFAULT(" & sDefault & ") "
                End If
                sHeader = sHeader & ","

                If Not bConversionOK Then sErr = ("Error on Column: " & sFieldName & " " & sDataType)

                sSQLLiteList = sSQLLiteList & sHeader

            Next

            sOutputCreateStatement = "CREATE TABLE "
            sOutputCreateStatement = sOutputCreateStatement & "[" & sTableName & "]  (" & sSQLLiteList _
                & "CONSTRAINT [PK_" & sTableName & "] PRIMARY KEY CLUSTERED ("

            For Each pk As String In lstPks
                sOutputCreateStatement = sOutputCreateStatement & "[" & pk & "] ASC,"
            Next

            sOutputCreateStatement = sOutputCreateStatement.TrimEnd(",") _
                & ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]) ON [PRIMARY];"
        Catch ex As Exception
            sErr = ex.Message
            bConversionOK = False
        End Try
        Return bConversionOK
    End Function

#End Region

#Region "Table Updating"

    '''' <summary>
    '''' Performs update of existing table with new column data.    The existing table is renamed, a new table created and the select into insert from used to insert data
    '''' </summary>
    '''' <param name="sTableName"></param>
    '''' <param name="sCreateSQL"></param>
    '''' <param name="conn"></param>
    '''' <param name="trans"></param>
    '''' <param name="sErr"></param>
    '''' <param name="dicRenameList">a dictionary of new field name as key, old field name as Value.  For rename fields.   for adding fields, not needed</param>
    '''' <returns></returns>
    '''' <remarks></remarks>
    Protected Function UpdateOrCreateTable(sTableName As String, sCreateSQL As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String _
                                           , Optional dicRenameList As Dictionary(Of String, String) = Nothing _
                                           ) As Boolean
        '' updates a tables structure to include data from any fields
        'make it match the passed in create statement for the table, preserving the data in columns.
        'assumes all fields have "default" values set
        'returns True on sucees.

        'NOTE: sErr contains the return for the update if an error occurs.


        Dim bResult As Boolean = True

        Try

            If conn Is Nothing Then
                bResult = False
                conn = Me.CreateDbConnection()
                conn.Open()
            End If

            'setup sql we will use to backup and modify table       create table temp as select * FROM category_data
            Dim sTableBackup As String = sTableName & "_backup_" & Format(Now, "yyyy_MM_dd_HH_mm_ss")
            Dim sTableNew As String = sTableName & "_new_" & Format(Now, "yyyy_MM_dd_HH_mm_ss")

            Dim sSQLMakeBackup As String = "create table " & sTableBackup & " as select * FROM " & sTableName
            Dim sSQLMakeNewTable As String = "CREATE TABLE " & sTableNew & " " & sCreateSQL

            If TypeOf conn Is SqlConnection Then    'SQL SERVER USES DIFFERENT CREATEa
                sSQLMakeBackup = "SELECT * INTO " & sTableBackup & " FROM " & sTableName
                sSQLMakeNewTable = sCreateSQL.Replace("[" & sTableName & "]", "[" & sTableNew & "]")
                'rename primary key name
                sSQLMakeNewTable = sSQLMakeNewTable.Replace("PK_" & sTableName & "", "PK_" & sTableNew & "")
            End If
            'try to backup the table


            ExecuteNonQuery(sSQLMakeBackup, sErr, conn, trans)
            If ExecuteNonQuery(sSQLMakeNewTable, sErr, conn, trans) < 0 Then
                Return False
            End If

            'get list of field names for backup and new tables by doing SELECT * SQL query to get everything.
            Dim dtBackup As New DataTable
            Dim dtNew As New DataTable
            Dim adpBackup As DbDataAdapter = NewDbDataAdapter("SELECT * FROM " & sTableBackup & " LIMIT 1", conn)
            If Not trans Is Nothing Then
                adpBackup.SelectCommand.Transaction = trans
            End If
            adpBackup.Fill(dtBackup)

            Dim adpNew As DbDataAdapter = NewDbDataAdapter("SELECT * FROM " & sTableNew & " LIMIT 1", conn)
            If Not trans Is Nothing Then
                adpNew.SelectCommand.Transaction = trans
            End If
            adpNew.Fill(dtNew)


            'build up part of the SQL statement for the fields that exist in both tables
            Dim lstFieldList As New List(Of String)     'this is just the list of field names (will be used to calidate a field name exists in both tables)
            For Each dcn As DataColumn In dtNew.Columns
                Dim bColFound As Boolean = False
                'need to find if the current field from the new table exists in the old backup table
                For Each dcb As DataColumn In dtBackup.Columns
                    If dcn.ColumnName = dcb.ColumnName Then
                        bColFound = True
                        Exit For
                    End If
                Next
                'if the fieldname also exists in the old table, then save it in the both list to use in generating the insert into SQL code
                If bColFound Then
                    lstFieldList.Add(dcn.ColumnName & ",")
                End If

            Next


            Dim iColToChange As Integer = 0 'start at zero right now - if col "id" exists in both, then
            'put any values not in the bakup table into the backup table
            Dim sFieldNameSQL As String = ""

            'go through all cols in new table
            For Each colNew As DataColumn In dtNew.Columns

                'skip col 0, assume it is ID (unless was new to this table)
                If colNew.ColumnName = "id" And Not dtBackup.Columns.Contains("id") Then
                    Continue For 'keep id at 0, orig table did not have id field (new field being added)
                End If



                'this fld is NOT in both tables - let's add it to the both table's with a null value
                If Not lstFieldList.Contains(colNew.ColumnName & ",") Then

                    'data_type names don't match 
                    If Not dicRenameList Is Nothing AndAlso dicRenameList.ContainsKey(colNew.ColumnName) Then
                        'Rename Field
                        lstFieldList.Insert(iColToChange, dicRenameList(colNew.ColumnName) & " as " & colNew.ColumnName & ",")

                    ElseIf colNew.DataType Is GetType(Boolean) Then

                        lstFieldList.Insert(iColToChange, "0 as " & colNew.ColumnName & ",")

                    ElseIf colNew.DataType Is GetType(Int16) OrElse colNew.DataType Is GetType(Int32) OrElse colNew.DataType Is GetType(Int64) Then

                        lstFieldList.Insert(iColToChange, "-1 as " & colNew.ColumnName & ",")

                    ElseIf colNew.DataType Is GetType(String) Then

                        lstFieldList.Insert(iColToChange, "'' as " & colNew.ColumnName & ",")

                    Else

                        lstFieldList.Insert(iColToChange, "NULL as " & colNew.ColumnName & ",")

                    End If

                End If

                'always add to insert into string
                sFieldNameSQL &= colNew.ColumnName & ","

                iColToChange += 1
            Next

            'build up part of the SQL statement for the fields that exist in both tables
            Dim sFieldList As String = ""
            For Each s As String In lstFieldList
                sFieldList &= s
            Next

            sFieldList = sFieldList.TrimEnd(",")
            sFieldNameSQL = sFieldNameSQL.TrimEnd(",")


            Dim iRes As Integer = -1


            'add the insert into SQL
            Dim sInsertSQL As String = "Insert into " & sTableNew & " (" & sFieldNameSQL & ") SELECT " & sFieldList & " FROM " & sTableBackup

            'do the insert into code - transaction will be handled externally
            Dim sRenameSQL As String = "ALTER TABLE " & sTableNew & " RENAME TO " & sTableName

            If TypeOf conn Is SqlConnection Then    'SQL SERVER USES DIFFERENT CREATEa
                sRenameSQL = "EXEC sp_rename '" & sTableNew & "', '" & sTableName & "'"

                'turn on identity insert on the new table
                sCreateSQL = "SET IDENTITY_INSERT " & sTableNew & " ON"

                ExecuteNonQuery(sCreateSQL, sErr, conn, trans)

            End If


            iRes = ExecuteNonQuery(sInsertSQL, sErr, conn, trans)

            If TypeOf conn Is SqlConnection Then    'SQL SERVER USES DIFFERENT CREATEa
                'turn off identity insert on the new table
                sCreateSQL = "SET IDENTITY_INSERT " & sTableNew & " OFF" 'turn off insert identiy

                ExecuteNonQuery(sCreateSQL, sErr, conn, trans)
            End If


            If iRes >= 0 Then
                'Remove the original table
                sCreateSQL = "DROP TABLE " & sTableName
                iRes = ExecuteNonQuery(sCreateSQL, sErr, conn, trans)

                iRes = ExecuteNonQuery(sRenameSQL, sErr, conn, trans)

                'remove the backup table.
                sCreateSQL = "DROP TABLE " & sTableBackup
                ExecuteNonQuery(sCreateSQL, sErr, conn, trans)

            End If


            Return iRes >= 0

        Catch ex As Exception
            sErr = ex.Message
            Return False

        Finally
            If bResult = False AndAlso Not conn Is Nothing Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

    End Function

#End Region

#Region "SQL Generation Helpers"

    Public Shared Function CreateSqlWhereLike(sFields As List(Of String), sSearchTerm As String, Optional bIncludeWHERE As Boolean = True, Optional bIgnoreID As Boolean = True) As String
        'builds a piece of a SQL statement like:
        '  WHERE (
        '(field11 Like '%search1%' OR fields22 LIKE '%search1%') AND
        '(field11 Like '%search2%' OR fields22 LIKE '%search2%'))
        '
        'to be used in a select SQL statement to find any records that match the search terms in the fields listed in sFields.
        'Each word in sSearchTerm is split seperated by spaces used as a new search term.
        'i.e. sSearchTerm="Jane Doe"
        '------------------------ 
        '(field11 Like '%Jane%' OR fields22 LIKE '%Jane%') AND
        '(field11 Like '%doe%' OR fields22 LIKE '%doe%')
        '------------------------

        Dim sWhere As String = ""

        If sSearchTerm = "" Then Return sWhere

        Dim searchtext As String() = Split(sSearchTerm, " ")

        For Each search As String In searchtext
            sWhere = sWhere & "("
            For Each fld As String In sFields
                If fld <> "id" OrElse Not bIgnoreID Then
                    If InStr(fld, ".") > 0 Then
                        sWhere = sWhere & fld.Trim() & " LIKE '%" & search.Replace("'", "''") & "%' OR "
                    Else
                        sWhere = sWhere & "[" & fld.Trim() & "] LIKE '%" & search.Replace("'", "''") & "%' OR "
                    End If
                End If
            Next
            'if wrote anything to the search term yet (making sure the "OR" last check box did not change it
            If sWhere.Length = 1 Then
                sWhere = ""
            Else
                'strip last OR and add in the close paren with a AND separating the search arguments.
                sWhere = sWhere.Substring(0, sWhere.Length - " OR ".Length) & ") AND "
            End If
        Next

        'get rid of the last " AND " that would be inserted
        sWhere = IIf(bIncludeWHERE, " WHERE ", "") & " (" & sWhere.Substring(0, sWhere.Length - " AND ".Length) & ")"

        Return sWhere

    End Function

    Public Shared Function SQL_DATE(dtNow As Date, iConnType As DB_TYPES) As String

        SQL_DATE = ""

        Select Case iConnType
            Case DB_TYPES.SQLITE
                SQL_DATE = String.Format("{0:yyyy-MM-dd HH:mm:ss.ffffff}", dtNow)
            Case DB_TYPES.SQLSERVER
                SQL_DATE = String.Format("{0:yyyy-MM-ddTHH:mm:ss.fff}", dtNow)
            Case Else
                Throw New Exception("Unsupported Database Type: " & GetDbConnNameType(iConnType))
        End Select

    End Function

#End Region

#Region "SQLServer Connection string support"

    Public Shared Function BuildSQLServerConnectionString(sSQLServerName As String, sSQLServerInstance As String, sSQLServerPort As String, sSQLServerDatabaseName As String, bWindowsAuthentication As String, sSQLServerUserName As String, sSQLServerPassword As String) As String
        Dim connectString As String = ""


        If sSQLServerName = "" Then
            connectString = "Data Source=(local)"
        Else

            connectString = "Data Source=" & sSQLServerName & ""
        End If

        If Not String.IsNullOrEmpty(sSQLServerInstance) Then connectString = connectString & "\" & sSQLServerInstance

        If Not String.IsNullOrEmpty(sSQLServerPort) Then connectString = connectString & "," & sSQLServerPort

        connectString = connectString & ";"

        If Not String.IsNullOrEmpty(sSQLServerDatabaseName) Then connectString = connectString & "Database=" & sSQLServerDatabaseName & ";"

        If bWindowsAuthentication Then
            connectString = connectString & "Integrated Security=True;"
        Else

            connectString = connectString & String.Format("User ID={0};Password={1};", sSQLServerUserName, sSQLServerPassword)
        End If

        Return connectString
    End Function

#End Region

End Class
