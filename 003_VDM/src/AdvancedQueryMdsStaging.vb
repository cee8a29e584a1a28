Imports System.Data
Imports System.Globalization
Imports System.Text
Imports Microsoft.Data.SqlClient

''' <summary>
''' Persists advanced-query MDS result sets into SQL Server temp tables on the
''' given connection so later queries can work against them.
''' </summary>
Friend NotInheritable Class AdvancedQueryMdsStaging

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates [#SourceName] with an explicit SQL Server schema inferred from
    ''' the DataTable and copies all rows there.
    ''' </summary>
    Friend Shared Async Function StageAsync(
        connection As SqlConnection,
        source As DataTable,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task

        ' Normalize column types once so the schema and the copied data agree;
        ' the decimal width adapts to the row data.
        Dim staged As DataTable = PrepareTable(source)
        ' The "#" prefix makes this a session-local temp table. Closing brackets in the name are
        ' doubled so the bracket quoting holds, e.g. "a]b" becomes [#a]]b].
        Dim tableName As String = "[#" & source.TableName.Replace("]", "]]") & "]"
        ' The table is created before the row check, so an empty result set still yields a table
        ' with the right columns.
        Using command As New SqlCommand(BuildCreateTable(tableName, staged), connection)
            ' Do not impose the connection's short query timeout on the DDL.
            command.CommandTimeout = 0
            ' Cancel the server command if the caller cancels while it runs.
            Using cancellationRegistration As Threading.CancellationTokenRegistration = cancellationToken.Register(AddressOf command.Cancel)
                ' If the token is already cancelled, Register runs Cancel at once, before the
                ' command has started, which has no effect. This check covers that case.
                cancellationToken.ThrowIfCancellationRequested()
                Await command.ExecuteNonQueryAsync(cancellationToken).ConfigureAwait(False)
            End Using
        End Using

        ' No rows means nothing to copy, but the empty table above still exists.
        If staged.Rows.Count = 0 Then Return

        ' SqlBulkCopy streams directly from the DataTable and avoids one INSERT
        ' round-trip per row. Its timeout is unlimited as well.
        Using bulkCopy As New SqlBulkCopy(connection, SqlBulkCopyOptions.TableLock, Nothing)
            bulkCopy.DestinationTableName = tableName
            bulkCopy.BulkCopyTimeout = 0
            ' Bind ordinally. The staged table preserves source column order,
            ' while user aliases can contain arbitrary text; name mappings would
            ' bind by the first matching name.
            For column As Integer = 0 To staged.Columns.Count - 1
                bulkCopy.ColumnMappings.Add(column, column)
            Next
            Await bulkCopy.WriteToServerAsync(staged, cancellationToken).ConfigureAwait(False)
        End Using

    End Function

    '---------------------------------------------------------------------------
    ' Builds the CREATE TABLE statement. Every column is nullable and column
    ' names are bracket-quoted.
    '---------------------------------------------------------------------------
    Private Shared Function BuildCreateTable(tableName As String, table As DataTable) As String

        Dim sql As New StringBuilder()
        sql.Append("CREATE TABLE ").Append(tableName).Append(" (")

        For i As Integer = 0 To table.Columns.Count - 1
            Dim column As DataColumn = table.Columns(i)
            If i > 0 Then sql.Append(", ")
            sql.Append("[").Append(column.ColumnName.Replace("]", "]]")).Append("] ")
            sql.Append(GetSqlType(table, column)).Append(" NULL")
        Next

        sql.Append(")")
        Return sql.ToString()

    End Function

    '---------------------------------------------------------------------------
    ' Derives SQL Server types from the column types and, for text and decimals,
    ' from the actual in-memory values. NVARCHAR widens to MAX only when the
    ' longest value exceeds 4000 characters.
    '---------------------------------------------------------------------------
    Private Shared Function GetSqlType(table As DataTable, column As DataColumn) As String

        Select Case column.DataType

            Case GetType(String)
                ' Text columns are at least NVARCHAR(255). A longest value of 300 characters gives
                ' NVARCHAR(300), and 5000 characters gives NVARCHAR(MAX).
                Dim length As Integer = 255
                For Each row As DataRow In table.Rows
                    Dim value As Object = row(column)
                    If value IsNot DBNull.Value Then
                        length = Math.Max(length, CType(value, String).Length)
                    End If
                Next
                Return If(length > 4000, "NVARCHAR(MAX)", "NVARCHAR(" & length.ToString() & ")")

            Case GetType(Decimal)
                Dim wholeDigits As Integer = 1
                Dim scale As Integer = 0
                For Each row As DataRow In table.Rows
                    Dim value As Object = row(column)
                    If value IsNot DBNull.Value Then
                        Dim decimalValue As Decimal = CType(value, Decimal)
                        ' Use the CLR's scale metadata instead of reconstructing
                        ' it from ToString(): decimal preserves trailing zeroes
                        ' (e.g. 1.000000m) and SQL DECIMAL must represent them.
                        scale = Math.Max(scale, (decimal.GetBits(decimalValue)(3) >> 16) And 255)
                        ' Only the integer part is counted, ignoring sign. -123.45 gives "123", so
                        ' 3 digits; 0.5 gives "0", still 1 digit.
                        wholeDigits = Math.Max(wholeDigits, decimal.Truncate(Math.Abs(decimalValue)).ToString(CultureInfo.InvariantCulture).Length)
                    End If
                Next
                ' Whole digits win over scale when the total passes 38. For example, 29 whole
                ' digits in one row and scale 28 in another give scale 9.
                If wholeDigits + scale > 38 Then scale = Math.Max(0, 38 - wholeDigits)
                ' Precision is kept between 18 and 38. Whole 3 with scale 2 gives DECIMAL(18,2);
                ' whole 25 with scale 10 gives DECIMAL(35,10).
                Dim precision As Integer = Math.Min(38, Math.Max(18, wholeDigits + scale))
                Return "DECIMAL(" & precision.ToString() & "," & scale.ToString() & ")"

            Case GetType(Boolean)
                Return "BIT"
            Case GetType(Byte)
                Return "TINYINT"
            Case GetType(Int16)
                Return "SMALLINT"
            Case GetType(Int32)
                Return "INT"
            Case GetType(Int64)
                Return "BIGINT"
            Case GetType(Single)
                Return "REAL"
            Case GetType(Double)
                Return "FLOAT"
            Case GetType(Date)
                ' Precision 7 matches the 100 ns tick of Date, so no sub-second part is lost.
                Return "DATETIME2(7)"
            Case GetType(DateTimeOffset)
                Return "DATETIMEOFFSET(7)"
            Case GetType(TimeSpan)
                ' TimeSpan reaches this point only when every value is non-negative and under one
                ' day; otherwise GetStagingType has already turned the column into text.
                Return "TIME(7)"
            Case GetType(Guid)
                Return "UNIQUEIDENTIFIER"
            Case GetType(Byte()) ' BLOB
                Return "VARBINARY(MAX)"
            Case Else
                ' GetStagingType maps every other type to String, so this branch is reached only
                ' if the two type lists disagree.
                Throw New InvalidOperationException("Column '" & column.ColumnName & "' has the unsupported type " & column.DataType.FullName & ".")

        End Select

    End Function

    '---------------------------------------------------------------------------
    ' Returns the source unchanged when every column already has a supported
    ' type; otherwise copies it into a table with the staging types.
    '---------------------------------------------------------------------------
    Private Shared Function PrepareTable(source As DataTable) As DataTable

        ' Different providers return different CLR representations. Widen
        ' unsigned and narrow integer types, and fall back to text for anything
        ' SQL Server cannot hold directly.
        Dim targetTypes(source.Columns.Count - 1) As Type
        ' When nothing changes, the caller gets the source table itself, not a copy.
        Dim changed As Boolean = False
        For column As Integer = 0 To source.Columns.Count - 1
            targetTypes(column) = GetStagingType(source, source.Columns(column))
            If Not targetTypes(column) Is source.Columns(column).DataType Then changed = True
        Next
        If Not changed Then Return source

        ' Names and order stay the same as the source, which the ordinal bulk-copy mappings rely
        ' on.
        Dim prepared As New DataTable(source.TableName)
        For column As Integer = 0 To source.Columns.Count - 1
            prepared.Columns.Add(source.Columns(column).ColumnName, targetTypes(column))
        Next

        ' EndLoadData sits in Finally so that a failed conversion still leaves the table out of
        ' load mode.
        prepared.BeginLoadData()
        Try
            For Each sourceRow As DataRow In source.Rows
                Dim preparedRow(source.Columns.Count - 1) As Object
                For column As Integer = 0 To source.Columns.Count - 1
                    Dim value As Object = sourceRow(column)
                    ' DBNull and values whose column type is unchanged are copied as they are.
                    If value Is DBNull.Value OrElse targetTypes(column) Is source.Columns(column).DataType Then
                        preparedRow(column) = value
                    ElseIf targetTypes(column) Is GetType(String) Then
                        ' Store the value as invariant text.
                        preparedRow(column) = Convert.ToString(value, CultureInfo.InvariantCulture)
                    Else
                        ' Widen to the staging type.
                        preparedRow(column) = Convert.ChangeType(value, targetTypes(column), CultureInfo.InvariantCulture)
                    End If
                Next
                prepared.Rows.Add(preparedRow)
            Next
        Finally
            prepared.EndLoadData()
        End Try

        Return prepared

    End Function

    Private Shared Function GetStagingType(table As DataTable, column As DataColumn) As Type

        Select Case column.DataType
            ' Each target type covers the full range of its source, so the conversion below cannot
            ' overflow. UInt64 has up to 20 digits and fits Decimal.
            Case GetType(SByte)
                Return GetType(Short)
            Case GetType(UInt16)
                Return GetType(Integer)
            Case GetType(UInt32)
                Return GetType(Long)
            Case GetType(UInt64)
                Return GetType(Decimal)
            Case GetType(Char)
                Return GetType(String)
            Case GetType(TimeSpan)
                ' A single out-of-range value turns the whole column into text.
                For Each row As DataRow In table.Rows
                    Dim value As Object = row(column)
                    If value IsNot DBNull.Value Then
                        Dim interval As TimeSpan = CType(value, TimeSpan)
                        ' TIME only holds non-negative values under one day;
                        ' any other interval is staged as text.
                        If interval < TimeSpan.Zero OrElse interval >= TimeSpan.FromDays(1) Then Return GetType(String)
                    End If
                Next
                Return column.DataType
            Case GetType(String), GetType(Decimal), GetType(Boolean), GetType(Byte), GetType(Int16), GetType(Int32), GetType(Int64), GetType(Single), GetType(Double), GetType(Date), GetType(DateTimeOffset), GetType(Guid), GetType(Byte())
                Return column.DataType
            Case Else
                ' Any unlisted type, such as a provider-specific one, is staged as invariant text.
                Return GetType(String)
        End Select

    End Function

End Class
