Option Compare Text

Imports DevExpress.XtraEditors
Imports Microsoft.Data.SqlClient
Imports System.Data.OleDb
Imports Oracle.ManagedDataAccess.Client
Imports System.Data.Odbc

Partial Module PopulateTables

    ''' <summary>
    ''' Adds a new row to the specified data table.
    ''' </summary>
    ''' <param name="Table">The DataTable to which the row will be added.</param>
    ''' <param name="Name">The new column name.</param>
    ''' <param name="Type">The new column data type.</param>
    Private Sub AddRowToTable(ByVal Table As DataTable, ByVal Name As String, ByVal Type As String)
        Dim row As DataRow = Table.NewRow()

        ' The table must have at least two columns, with the name first and the type second.
        row(0) = Name
        row(1) = Type

        Table.Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Returns the set of distinct column names that have at least one index 
    ''' entry in Oracle's all_ind_columns view for <paramref name="TableName"/>.
    ''' Names are compared in upper case. Owner can optionally narrow the search.
    ''' Returns an empty set if the metadata query fails (no privilege, etc.).
    ''' </summary>
    Friend Function GetOracleIndexedColumns(ByVal Connection As OracleConnection,
                                            ByVal Owner As String,
                                            ByVal TableName As String) As System.Collections.Generic.HashSet(Of String)
        ' The set ignores case, so callers can look up column names in any case.
        Dim result As New System.Collections.Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim table = NormalizeOracleMetadataValue(TableName)
        ' A missing or blank table name returns an empty set without querying.
        If table = "" Then Return result

        Dim sql As String = "SELECT DISTINCT column_name " &
                            "FROM all_ind_columns " &
                            "WHERE UPPER(table_name) = :table_name"
        ' The owner clause and the :owner parameter below are both added only when the normalized
        ' owner is non-empty, so the two conditions must stay identical. Without an owner, columns
        ' from every visible schema with this table name are merged.
        If NormalizeOracleMetadataValue(Owner) <> "" Then
            sql += " AND UPPER(table_owner) = :owner"
        End If

        Try
            Using command As New OracleCommand(sql, Connection)
                command.Parameters.Add(":table_name", OracleDbType.Varchar2).Value = table
                If NormalizeOracleMetadataValue(Owner) <> "" Then
                    command.Parameters.Add(":owner", OracleDbType.Varchar2).Value = NormalizeOracleMetadataValue(Owner)
                End If

                Using reader As OracleDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        Catch ex As System.Exception
        End Try

        ' An empty set means either nothing matched or the query threw.
        Return result
    End Function

    ''' <summary>
    ''' Returns the set of column names that participate in the table's PRIMARY KEY
    ''' constraint (constraint_type = 'P' in Oracle's all_constraints). Composite
    ''' PKs return every column.
    ''' </summary>
    Friend Function GetOraclePrimaryKeyColumns(ByVal Connection As OracleConnection,
                                               ByVal Owner As String,
                                               ByVal TableName As String) As System.Collections.Generic.HashSet(Of String)
        Dim result As New System.Collections.Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim table = NormalizeOracleMetadataValue(TableName)
        If table = "" Then Return result

        Dim sql As String = "SELECT DISTINCT acc.column_name " &
                            "FROM all_constraints ac " &
                            "INNER JOIN all_cons_columns acc " &
                            "ON ac.owner = acc.owner AND ac.constraint_name = acc.constraint_name AND ac.table_name = acc.table_name " &
                            "WHERE ac.constraint_type = 'P' " &
                            "AND UPPER(ac.table_name) = :table_name"
        If NormalizeOracleMetadataValue(Owner) <> "" Then
            sql += " AND UPPER(ac.owner) = :owner"
        End If

        Try
            Using command As New OracleCommand(sql, Connection)
                command.Parameters.Add(":table_name", OracleDbType.Varchar2).Value = table
                If NormalizeOracleMetadataValue(Owner) <> "" Then
                    command.Parameters.Add(":owner", OracleDbType.Varchar2).Value = NormalizeOracleMetadataValue(Owner)
                End If

                Using reader As OracleDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        Catch ex As System.Exception
        End Try

        Return result
    End Function

    Private Function NormalizeOracleMetadataValue(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        ' Double quotes are stripped and the value is upper-cased so it matches the UPPER(...)
        ' comparisons in the queries. For example, ' "Orders" ' becomes ORDERS.
        Return Value.Replace(Chr(34), "").Trim().ToUpperInvariant()
    End Function

End Module
