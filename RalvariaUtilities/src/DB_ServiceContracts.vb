Option Explicit On

Imports System.ServiceModel
Imports System.Data.Common

''' <summary>
''' The cDb class abstracts the Data access for different back-ends by wrapping different database providers/drivers accessed via ODBC/OLEDB/NATIVE drivers (by DB_TYPES)
''' </summary>
Public Enum DB_TYPES
    ''' <summary>
    ''' UNSPECIFIED is pinned to -1, so the members after it number on from 0: SQLITE = 0, MYSQL =
    ''' 1, OLEDB = 2, ODBC = 3, SQLSERVER = 4.
    ''' </summary>
    UNSPECIFIED = -1
    ''' <summary>
    ''' Being 0, SQLITE is the value an unassigned DB_TYPES variable holds.
    ''' </summary>
    SQLITE      ' the default
    MYSQL       ' MySQL and MariaDB
    OLEDB       ' Access, SQL Server, Oracle
    ODBC        ' SQL Server, Oracle, Sybase ASE, DB2  
    SQLSERVER
End Enum

''' <summary>
''' The IcDB interface is designed to abstract the Data access and DB low level code,
''' both to speed up development and decide on an application's database after the software
''' is deployed.
''' </summary>
<ServiceContract>
Public Interface IcDb

    ''' <summary>
    ''' Together with ConnectionType, this reads back the pair of values that SetConnString stores.
    ''' </summary>
    <OperationContract()>
    Function ConnectionString() As String

    <OperationContract()>
    Function ConnectionType() As String

    ''' <summary>
    ''' The connection type travels as a string rather than as DB_TYPES, so callers pass its text
    ''' form.
    ''' </summary>
    <OperationContract()>
    Sub SetConnString(sConnString As String, sConnType As String)

    ''' <summary>
    ''' The command is passed ByRef, so the implementation can hand back a different command object
    ''' as well as add the parameter to it.
    ''' </summary>
    <OperationContract()>
    Sub AddNewDBParameter(ByRef cmd As DbCommand, sFieldName As String, oData As Object)

    <OperationContract()>
    Sub CloseCmdAndConn(ByRef cmd As DbCommand, ByRef conn As DbConnection)

    ''' <summary>
    ''' The optional conn and trans let this lookup run on a caller's open connection and
    ''' transaction, and the ByRef sErr carries error text back.
    ''' </summary>
    <OperationContract()>
    Function CreateOrLookupTableRercordFromIDAndName(sIDValue As String, sNameValue As String, sTablename As String, sfieldname As String, bPartialNameSearch As Boolean, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer

    ''' <summary>
    ''' Takes the type as a string and returns a display name as a string.
    ''' </summary>
    <OperationContract()>
    Function DBTypeName(sDbType As String) As String

    ''' <summary>
    ''' Optional parameter list, connection and transaction follow the same pattern as the query
    ''' methods below.
    ''' </summary>
    <OperationContract()>
    Function DoRecordsExist(sSQL As String,
                            Optional oParamaters As List(Of DbParameter) = Nothing,
                            Optional conn As DbConnection = Nothing,
                            Optional trans As DbTransaction = Nothing,
                            Optional ByRef sErr As String = "") As Boolean

    ''' <summary>
    ''' sSQL is ByRef, so the caller's variable can come back changed.
    ''' </summary>
    <OperationContract()>
    Function ExecuteNonQuery(ByRef sSQL As String,
                                Optional ByRef sErr As String = "",
                                Optional connection As DbConnection = Nothing,
                                Optional transaction As DbTransaction = Nothing) As Integer   'Result indicates number of rows affected or negative for failure

    ''' <summary>
    ''' WCF needs a unique operation name per contract, so this overload is exposed as
    ''' ExecuteNonQueryWithParameters.
    ''' </summary>
    <OperationContract(Name:="ExecuteNonQueryWithParameters")>
    Function ExecuteNonQuery(ByRef sSQL As String,
                             lstParams As List(Of DbParameter),
                             Optional ByRef sErr As String = "",
                             Optional connection As DbConnection = Nothing,
                             Optional transaction As DbTransaction = Nothing) As Integer   'Result indicates number of rows affected or negative for failure

    ''' <summary>
    ''' lstParams is ByRef, so the caller's list reference can be replaced, for example to return
    ''' output parameter values.
    ''' </summary>
    <OperationContract(Name:="ExecuteStoredProcedure")>
    Function ExecuteStoredProcedure(ByRef sProcedureName As String,
                             ByRef lstParams As List(Of DbParameter),
                             Optional ByRef sErr As String = "",
                             Optional connection As DbConnection = Nothing,
                             Optional transaction As DbTransaction = Nothing) As Integer   'Result indicates number of rows affected or negative for failure

    ''' <summary>
    ''' Returns only the rows, while GetDataTableBySQL below returns the whole table with its
    ''' schema.
    ''' </summary>
    <OperationContract()>
    Function GetDataRowsBySQL(sSQL As String,
                               Optional conn As DbConnection = Nothing,
                               Optional trans As DbTransaction = Nothing,
                               Optional ByRef sErr As String = "") As DataRowCollection

    <OperationContract()>
    Function GetDataTableBySQL(sSQL As String,
                               Optional conn As DbConnection = Nothing,
                               Optional trans As DbTransaction = Nothing,
                               Optional ByRef sErr As String = "") As DataTable

    ''' <summary>
    ''' This is renamed for the same reason as the parameterized ExecuteNonQuery overload.
    ''' </summary>
    <OperationContract(Name:="GetDataTableBySQLWithParameters")>
    Function GetDataTableBySQL(sSQL As String,
                               lstParams As List(Of DbParameter),
                               Optional conn As DbConnection = Nothing,
                               Optional trans As DbTransaction = Nothing,
                               Optional ByRef sErr As String = "") As DataTable

    ''' <summary>
    ''' iDepth defaults to 5 when the caller omits it.
    ''' </summary>
    <OperationContract()>
    Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String

    ''' <summary>
    ''' Returns SQL text for the caller to embed, not a result.
    ''' </summary>
    <OperationContract()>
    Function GetSQLForFullName() As String

    ''' <summary>
    ''' lsFields and loData are parallel lists, one value per field name. conn and trans are ByRef,
    ''' so an opened connection can flow back when bCloseConn is False. iLastInsertedID starts at
    ''' -1.
    ''' </summary>
    <OperationContract()>
    Function InsertRecord(lsFields As List(Of String),
                          loData As List(Of Object),
                          sTable As String,
                          Optional ByRef iRowsAffected As Integer = 0,
                          Optional ByRef conn As DbConnection = Nothing,
                          Optional ByRef trans As DbTransaction = Nothing,
                          Optional ByRef sErr As String = "",
                          Optional ByVal bCloseConn As Boolean = True,
                          Optional ByRef iLastInsertedID As Integer = -1) As Boolean

    ''' <summary>
    ''' Returns the SQL that fetches the last generated identity, as text.
    ''' </summary>
    <OperationContract()>
    Function SQL_LAST_INSERTED_IDENTITY() As String

    ''' <summary>
    ''' Any failure text comes back through the ByRef sErr.
    ''' </summary>
    <OperationContract()>
    Function TestConnection(Optional ByRef sErr As String = "") As Boolean

    ''' <summary>
    ''' Unlike InsertRecord, this takes an explicit sConnString and returns an Integer, not a
    ''' Boolean. sWhere is ByRef.
    ''' </summary>
    <OperationContract()>
    Function UpdateRecord(lsFields As List(Of String),
                          loData As List(Of Object),
                          sTable As String,
                          sConnString As String,
                          Optional ByRef sWhere As String = "",
                          Optional ByRef iRowsAffected As Integer = 0,
                          Optional ByRef conn As DbConnection = Nothing,
                          Optional trans As DbTransaction = Nothing,
                          Optional ByRef sErr As String = "",
                          Optional ByVal bCloseConn As Boolean = True) As Integer

End Interface
