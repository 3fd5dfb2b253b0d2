''' <summary>
''' Supplies the SQL text for the users, badges and badge_types tables and for their indexes. The
''' create function gives only each table's parenthesised column list, so a caller must put the
''' CREATE statement and table name in front of it. The index statements name columns from those
''' lists, so the tables must exist before the indexes are run.
''' </summary>
Module modEntryFreedomSharedSQLStatements

#Region "Create Statements"
    ''' <summary>
    ''' Get Statements for the 3 critical shared tables
    ''' </summary>
    Public Function GetCreateUsersBadgesStatements() As Hashtable

        ' Keys are table names and values are column lists. Hashtable enumeration order is not
        ' insertion order, so callers cannot rely on the tables coming out in the order written
        ' here. COLLATE NOCASE makes comparisons on last_name, badge_no and badge_types.name
        ' ignore case.
        Dim result As New Hashtable From {
            {
                "users",
                "(id INTEGER PRIMARY KEY, first_name VARCHAR(30), mi VARCHAR(5), last_name VARCHAR(30) COLLATE NOCASE, " &
                "role_id INTEGER, employee_no VARCHAR(25), is_visitor BOOLEAN DEFAULT 0, is_host BOOLEAN DEFAULT 0, host_id INTEGER DEFAULT NULL, " &
                "picture VARCHAR(55), company_id INTEGER, telephone VARCHAR(25) DEFAULT '',telephone_cell VARCHAR(25) DEFAULT '',email VARCHAR(55) DEFAULT '',start_date TICKS,end_date TICKS,user_field_name_1 VARCHAR(25) DEFAULT '',user_field_data_1 VARCHAR(55) DEFAULT '',user_field_name_2 VARCHAR(25) DEFAULT '',user_field_data_2 VARCHAR(55) DEFAULT '',user_field_name_3 VARCHAR(25) DEFAULT '',user_field_data_3 VARCHAR(55) DEFAULT '',user_field_name_4 VARCHAR(25) DEFAULT '',user_field_data_4 VARCHAR(55) DEFAULT '',user_field_data_5 VARCHAR(55) DEFAULT '',user_field_data_6 VARCHAR(55) DEFAULT '',watch_list_id INTEGER,created_locally BOOLEAN )"
            },
            {
                "badges",
                "(id INTEGER PRIMARY KEY, user_id INTEGER, badge_no VARCHAR(50) COLLATE NOCASE, facility_code VARCHAR(40), badge_type_id INTEGER(11), " &
                "invalid VARCHAR(25) DEFAULT '', created_locally BOOLEAN )"
            },
            {
                "badge_types",
                "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, is_uhf BOOLEAN, temporary BOOLEAN, visitor BOOLEAN, guest BOOLEAN )"
            }
        }

        ' A new Hashtable is built on each call, so a caller that changes it does not affect later
        ' calls.
        Return result
    End Function

#End Region


#Region "Create Index Statements"

    ''' <summary>
    ''' Get Create Index Statements for the 3 critical shared tables
    ''' </summary>
    Public Function GetCreateUsersBadgesIndexes() As List(Of String)
        ' IF NOT EXISTS lets these statements run again against an existing database without
        ' failing.
        Dim result As New List(Of String) From {
            "CREATE INDEX IF NOT EXISTS users_name ON users(first_name,last_name)",
            "CREATE INDEX IF NOT EXISTS users_role_id ON users(role_id)",
            "CREATE INDEX IF NOT EXISTS users_employee_no ON users(employee_no)",
            "CREATE INDEX IF NOT EXISTS users_company_id ON users(company_id)",
            "CREATE INDEX IF NOT EXISTS users_created_locally ON users(created_locally)",
            "CREATE INDEX IF NOT EXISTS badges_user_id ON badges(user_id)",
            "CREATE INDEX IF NOT EXISTS badges_badge_no ON badges(badge_no,user_id)",
            "CREATE INDEX IF NOT EXISTS badges_badge_no_only ON badges(badge_no)"
        }

        ' A new list is built on each call, like the create statements.
        Return result
    End Function

#End Region

End Module
