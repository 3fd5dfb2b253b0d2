''' <summary>
''' Maps between .NET system types, ADO.NET DbType values and SQL Server SqlDbType values using two
''' lookup lists that the shared constructor fills once. Each public conversion does a linear scan
''' of one list and returns the first matching row, so the order of the Add calls decides which
''' mapping wins when a type appears twice. ToSqlServerFromDbType chains two scans, going from
''' DbType to a .NET type and then to SqlDbType. Any type or DbType with no row raises an
''' ApplicationException rather than returning a default.
''' </summary>
Public NotInheritable Class TypeConvertor
    Private Structure DbTypeMapEntry
        Dim Type As Type
        Dim DbType As DbType

        Sub New(ByVal type As Type, ByVal dbType As DbType)
            Me.Type = type
            Me.DbType = dbType
        End Sub
    End Structure

    Private Structure SQLToDbTypeMapEntry
        Dim type As Type
        Dim SQLDbType As SqlDbType

        Sub New(ByVal type As Type, ByVal sqltype As SqlDbType)
            Me.type = type
            Me.SQLDbType = sqltype
        End Sub
    End Structure

    ''' <summary>
    ''' Rows are only read after the shared constructor runs; lookups depend on their insertion
    ''' order.
    ''' </summary>
    Private Shared _DbTypeList As List(Of DbTypeMapEntry) = New List(Of DbTypeMapEntry)
    Private Shared _SQLServerDbTypeList As List(Of SQLToDbTypeMapEntry) = New List(Of SQLToDbTypeMapEntry)

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so both lists are complete by the time
    ''' a conversion is called.
    ''' </summary>
    Shared Sub New()

        'Defines the DBType->NET System Type mappings.
        Dim e As New DbTypeMapEntry(GetType(Boolean), DbType.Boolean) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Byte), DbType.Byte) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Byte()), DbType.Binary) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Date), DbType.DateTime) : _DbTypeList.Add(e)
        ' For a Date lookup by type the scan stops at the DateTime row above, so this row is
        ' reached only by ToNetType(DbType.Date), which returns Date.
        e = New DbTypeMapEntry(GetType(Date), DbType.Date) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Decimal), DbType.Decimal) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Double), DbType.Double) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Guid), DbType.Guid) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Short), DbType.Int16) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Integer), DbType.Int32) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Long), DbType.Int64) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(Object), DbType.Object) : _DbTypeList.Add(e)
        e = New DbTypeMapEntry(GetType(String), DbType.String) : _DbTypeList.Add(e)
        ' Object and DBNull share DbType.Object; ToNetType(DbType.Object) returns Object because
        ' that row comes first, while ToDbType(GetType(DBNull)) returns DbType.Object.
        e = New DbTypeMapEntry(GetType(System.DBNull), DbType.Object) : _DbTypeList.Add(e)

        'Defines the SQLDbType -> NET System Type mappings.
        Dim m As New SQLToDbTypeMapEntry(GetType(Boolean), SqlDbType.Bit) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Byte), SqlDbType.TinyInt) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Byte()), SqlDbType.Binary) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Date), SqlDbType.DateTime) : _SQLServerDbTypeList.Add(m)
        ' FindSQLServer stops at the DateTime row for Date, so SqlDbType.Date is never returned by
        ' these conversions.
        m = New SQLToDbTypeMapEntry(GetType(Date), SqlDbType.Date) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Decimal), SqlDbType.Decimal) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Double), SqlDbType.Float) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Guid), SqlDbType.UniqueIdentifier) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Short), SqlDbType.SmallInt) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Integer), SqlDbType.Int) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Long), SqlDbType.BigInt) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(Object), SqlDbType.Variant) : _SQLServerDbTypeList.Add(m)
        m = New SQLToDbTypeMapEntry(GetType(String), SqlDbType.NVarChar) : _SQLServerDbTypeList.Add(m)
        ' DBNull goes to NVarChar here, unlike its Object mapping in the DbType list.
        m = New SQLToDbTypeMapEntry(GetType(System.DBNull), SqlDbType.NVarChar) : _SQLServerDbTypeList.Add(m)

    End Sub

    Public Shared Function ToNetType(ByVal dbType As DbType) As Type
        Dim entry As DbTypeMapEntry = TypeConvertor.Find(dbType)
        Return entry.Type
    End Function

    Public Shared Function ToDbType(ByVal type As Type) As DbType
        Dim entry As DbTypeMapEntry = TypeConvertor.Find(type)
        Return entry.DbType
    End Function

    Public Shared Function ToSqlServerDbType(ByVal type As Type) As SqlDbType
        Dim entry As SQLToDbTypeMapEntry = TypeConvertor.FindSQLServer(type)
        Return entry.SQLDbType
    End Function

    Public Shared Function ToSqlServerFromDbType(ByVal dbtype As DbType) As SqlDbType
        ' Worked example: DbType.Date gives Date from ToNetType, and Date then gives
        ' SqlDbType.DateTime, not SqlDbType.Date. An unsupported value throws from whichever
        ' lookup fails first.
        Dim entry As SQLToDbTypeMapEntry = TypeConvertor.FindSQLServer(ToNetType(dbtype))
        Return entry.SQLDbType
    End Function

    Private Shared Function FindSQLServer(ByVal type As Type) As SQLToDbTypeMapEntry
        ' The result is held as Object so Nothing can mark "not found", since a structure variable
        ' can't be Nothing; CType below unboxes it.
        Dim sqlentry As Object = Nothing
        For Each entry As SQLToDbTypeMapEntry In _SQLServerDbTypeList
            ' Is compares Type identity, so only the exact listed types match; a nullable type
            ' such as Integer? or any derived type throws.
            If entry.type Is type Then
                sqlentry = entry
                Exit For
            End If
        Next

        If sqlentry Is Nothing Then
            Throw New ApplicationException("Referenced an unsupported Type")
        End If

        Return CType(sqlentry, SQLToDbTypeMapEntry)
    End Function

    Private Shared Function Find(ByVal type As Type) As DbTypeMapEntry
        Dim entry As Object = Nothing

        For Each mapEntry As DbTypeMapEntry In _DbTypeList
            If mapEntry.Type Is type Then
                entry = mapEntry
                Exit For
            End If
        Next

        If entry Is Nothing Then
            Throw New ApplicationException("Referenced an unsupported Type")
        End If

        Return CType(entry, DbTypeMapEntry)
    End Function

    ''' <summary>
    ''' Returns the first row carrying this DbType, so a DbType listed for several .NET types yields
    ''' the earliest one.
    ''' </summary>
    Private Shared Function Find(ByVal dbType As DbType) As DbTypeMapEntry
        Dim entry As Object = Nothing
        For Each mapEntry As DbTypeMapEntry In _DbTypeList
            If mapEntry.DbType = dbType Then
                entry = mapEntry
                Exit For
            End If
        Next

        If entry Is Nothing Then
            Throw New ApplicationException("Referenced an unsupported DbType")
        End If

        Return CType(entry, DbTypeMapEntry)
    End Function

End Class
