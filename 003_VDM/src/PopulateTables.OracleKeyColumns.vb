' Reads column metadata for one Oracle table from the data dictionary views: the columns used in
' any index, and the columns of its primary key. Both query functions pass the table and owner
' through NormalizeOracleMetadataValue, return an empty set when no table name remains, and add an
' owner filter only when an owner is given. Names are gathered into case-insensitive sets.
' AddRowToTable appends a name and type pair to a DataTable.
Option Compare Text

Imports DevExpress.Skins
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars

Partial Friend Module PopulateTables

    ''' <summary>
    ''' Name goes to column 0 and Type to column 1, so the table needs at least two columns in that
    ''' order.
    ''' </summary>
    Private Sub AddRowToTable(ByVal Table As DataTable, ByVal Name As String, ByVal Type As String)
        Dim Row As DataRow = Table.NewRow
        Row(0) = Name
        Row(1) = Type
        Table.Rows.Add(Row)
    End Sub

    Friend Function GetOracleIndexedColumns(ByVal Connection As Oracle.ManagedDataAccess.Client.OracleConnection,
                                            ByVal Owner As String,
                                            ByVal TableName As String) As HashSet(Of String)

        ' With OrdinalIgnoreCase, "EMP_ID" and "emp_id" are one entry, so callers can look names
        ' up in any case.
        Dim Names As HashSet(Of String) =
            New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim NormalizedTable As String =
            NormalizeOracleMetadataValue(TableName)

        ' An empty or Nothing table name returns the empty set without using the connection.
        If NormalizedTable = "" Then Return Names

        ' DISTINCT is needed because one column can belong to several indexes. UPPER on the view
        ' column lets it match the upper-cased parameter.
        Dim SQL As String =
            "SELECT DISTINCT column_name " &
            "FROM all_ind_columns " &
            "WHERE UPPER(table_name) = :table_name"

        Dim NormalizedOwner As String =
            NormalizeOracleMetadataValue(Owner)

        ' Without an owner, tables of that name in every schema the session can see are matched,
        ' and their columns are merged into one set.
        If NormalizedOwner <> "" Then
            SQL &= " AND UPPER(table_owner) = :owner"
        End If

        ' An exception anywhere in the query leaves the set holding only the names read before it,
        ' so a failure looks the same as a table with fewer or no indexed columns.
        Try
            Using Command As New Oracle.ManagedDataAccess.Client.OracleCommand(SQL,
                                                                               Connection)
                ' Parameters are added in the order their placeholders appear in the SQL, which
                ' matters because OracleCommand binds by position unless BindByName is set.
                Command.Parameters.Add(":table_name",
                                       Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2).Value =
                    NormalizedTable

                If NormalizedOwner <> "" Then
                    Command.Parameters.Add(":owner",
                                           Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2).Value =
                        NormalizedOwner
                End If

                Using Reader As Oracle.ManagedDataAccess.Client.OracleDataReader =
                    Command.ExecuteReader

                    While Reader.Read
                        Names.Add(Reader.GetString(0))
                    End While

                End Using

            End Using

        Catch ex As Exception
        End Try

        Return Names
    End Function

    Friend Function GetOraclePrimaryKeyColumns(ByVal Connection As Oracle.ManagedDataAccess.Client.OracleConnection,
                                               ByVal Owner As String,
                                               ByVal TableName As String) As HashSet(Of String)

        Dim Names As HashSet(Of String) =
            New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim NormalizedTable As String =
            NormalizeOracleMetadataValue(TableName)

        If NormalizedTable = "" Then Return Names

        ' The join on owner, constraint and table ties each primary-key constraint to its own
        ' columns. A composite key gives one row per column.
        Dim SQL As String =
            "SELECT DISTINCT acc.column_name " &
            "FROM all_constraints ac " &
            "INNER JOIN all_cons_columns acc " &
            "ON ac.owner = acc.owner " &
            "AND ac.constraint_name = acc.constraint_name " &
            "AND ac.table_name = acc.table_name " &
            "WHERE ac.constraint_type = 'P' " &
            "AND UPPER(ac.table_name) = :table_name"

        Dim NormalizedOwner As String =
            NormalizeOracleMetadataValue(Owner)

        If NormalizedOwner <> "" Then
            SQL &= " AND UPPER(ac.owner) = :owner"
        End If

        Try

            Using Command As New Oracle.ManagedDataAccess.Client.OracleCommand(SQL,
                                                                               Connection)

                Command.Parameters.Add(":table_name",
                                       Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2).Value =
                    NormalizedTable

                If NormalizedOwner <> "" Then
                    Command.Parameters.Add(":owner",
                                           Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2).Value =
                        NormalizedOwner
                End If

                Using Reader As Oracle.ManagedDataAccess.Client.OracleDataReader =
                Command.ExecuteReader

                    While Reader.Read

                        Names.Add(Reader.GetString(0))

                    End While

                End Using

            End Using

        Catch ex As Exception

        End Try

        Return Names

    End Function
    ''' <summary>
    ''' For example, ` "hr" ` loses its quotes to become ` hr `, is trimmed to "hr", and is returned
    ''' as "HR".
    ''' </summary>
    Private Function NormalizeOracleMetadataValue(ByVal Value As String) As String

        If Value Is Nothing Then Return ""

        Return Value.Replace("""", "").Trim.ToUpperInvariant

    End Function


End Module
