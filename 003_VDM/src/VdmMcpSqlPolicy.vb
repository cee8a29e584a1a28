' Decides whether SQL may run under read-only access. ValidateReport applies the shared text check
' and character normalization, then the access-level gate and a provider allowlist. It then sends
' the SQL either to ScriptDom parsing for SQL Server or to the portable validator for other
' providers, and reports through ByRef whether the final statement runs a stored procedure. SQL
' Server parsing checks the statement shape first and then walks every non-EXEC statement with
' ReadOnlyVisitor. Option Compare Text makes "=" on strings ignore case, while the allowlist below
' compares ordinally.
Option Compare Text

Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports System.IO
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpSqlPolicy

    ''' <summary>
    ''' The runtime type's full name must match a listed name exactly, including case. The two SQL
    ''' Server names go through IsSqlServer instead.
    ''' </summary>
    Friend Shared Function SupportsReadOnlyProvider(providerType As String) As Boolean
        Return IsSqlServer(providerType) OrElse
            {
                "InterSystems.Data.CacheClient.CacheConnection",
                "InterSystems.Data.IRISClient.IRISConnection",
                "Oracle.ManagedDataAccess.Client.OracleConnection",
                "MySql.Data.MySqlClient.MySqlConnection",
                "Microsoft.Data.Sqlite.SqliteConnection",
                "System.Data.SQLite.SQLiteConnection",
                "System.Data.Odbc.OdbcConnection",
                "U2.Data.Client.U2Connection"
            }.Contains(providerType, StringComparer.Ordinal)
    End Function

    ''' <summary>
    ''' Because of Option Compare Text, these comparisons ignore case, unlike the ordinal list
    ''' above.
    ''' </summary>
    Private Shared Function IsSqlServer(providerType As String) As Boolean
        Return providerType = "Microsoft.Data.SqlClient.SqlConnection" OrElse
            providerType = "System.Data.SqlClient.SqlConnection"
    End Function

    ''' <summary>
    ''' Runs the same checks as ValidateReport and discards the stored-procedure flag.
    ''' </summary>
    Friend Shared Sub Validate(provider As Type, sql As String, access As VdmMcpAccessLevel)
        Dim ignored As Boolean
        ValidateReport(provider, sql, access, ignored)
    End Sub

    Friend Shared Sub ValidateReport(provider As Type, sql As String, access As VdmMcpAccessLevel,
        ByRef executesProcedure As Boolean)
        executesProcedure = False
        VdmMcpQueryViewStore.ValidateSql(sql)
        sql = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(sql)
        ' ReadWriteSql is downgraded so it passes through the same read-only checks. Every other
        ' level except ReadOnlyQueries is rejected.
        If access = VdmMcpAccessLevel.ReadWriteSql Then access = VdmMcpAccessLevel.ReadOnlyQueries
        If access <> VdmMcpAccessLevel.ReadOnlyQueries Then
            Throw New McpException("Query execution is disabled for this profile.")
        End If
        ' The provider gate comes before any parsing, so valid SQL is still refused for a provider
        ' not on the list.
        If Not SupportsReadOnlyProvider(provider.FullName) Then
            Throw New McpException("Read-only execution has no verified policy for this runtime provider. No SQL was sent; the profile's selected access setting is unchanged.")
        End If
        If IsSqlServer(provider.FullName) Then
            ValidateSqlServerReport(sql, True, executesProcedure)
            Exit Sub
        End If
        VdmMcpPortableSqlReadOnly.Validate(sql, provider.FullName, executesProcedure)
    End Sub

    ''' <summary>
    ''' This is the strict path: exactly one SELECT, with no DECLARE, SET or EXEC allowed. It skips
    ''' the access-level and provider checks.
    ''' </summary>
    Friend Shared Sub ValidateSqlServerSelect(sql As String)
        Dim ignored As Boolean
        ValidateSqlServerReport(AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(sql), False, ignored)
    End Sub

    Private Shared Sub ValidateSqlServerReport(sql As String, allowReportStatements As Boolean, ByRef executesProcedure As Boolean)
        executesProcedure = False
        ' This check is repeated because ValidateSqlServerSelect reaches this method without
        ' passing through ValidateReport.
        VdmMcpQueryViewStore.ValidateSql(sql)

        Dim errors As IList(Of ParseError) = Nothing
        Dim script As TSqlScript
        Using reader As New StringReader(sql)
            script = TryCast(New TSql170Parser(True).Parse(reader, errors), TSqlScript)
        End Using
        ' The script is rejected on any parse error, more than one batch (GO splits batches), or
        ' an empty batch.
        If errors Is Nothing OrElse errors.Count > 0 OrElse script Is Nothing OrElse script.Batches.Count <> 1 OrElse
           script.Batches(0).Statements.Count = 0 Then
            Throw New McpException("Supply one valid SQL Server report batch without GO separators.")
        End If
        Dim statements = script.Batches(0).Statements
        Dim finalStatement = statements.Last()
        If Not allowReportStatements Then
            If statements.Count <> 1 OrElse TypeOf finalStatement IsNot SelectStatement Then
                Throw New McpException("Read-only access permits one SQL Server SELECT or CTE SELECT statement.")
            End If
        Else
            ' Every statement before the last must be a variable DECLARE or SET. "DECLARE @d date;
            ' SET @d = GETDATE(); SELECT ..." passes, while "UPDATE t ...; SELECT 1" fails here.
            If statements.Take(statements.Count - 1).Any(
                Function(statement) TypeOf statement IsNot DeclareVariableStatement AndAlso
                    TypeOf statement IsNot SetVariableStatement) Then
                Throw New McpException("Use DECLARE/SET for local variables followed by one SELECT or stored-procedure EXEC. Other SQL statements remain blocked.")
            End If
            If TypeOf finalStatement Is ExecuteStatement Then
                ' EXEC of a string or variable, which is dynamic SQL, has no procedure reference
                ' and is refused.
                If Not TypeOf CType(finalStatement, ExecuteStatement).ExecuteSpecification.ExecutableEntity Is ExecutableProcedureReference Then
                    Throw New McpException("Use a stored-procedure EXEC call; inline dynamic SQL is not supported.")
                End If
                executesProcedure = True
            ElseIf TypeOf finalStatement IsNot SelectStatement Then
                Throw New McpException("Read-only queries require a final SELECT or stored-procedure EXEC. Direct database-changing statements remain blocked.")
            End If
        End If

        Dim visitor = New ReadOnlyVisitor()
        For Each statement In statements
            ' An EXEC statement is not walked, so its arguments are not checked by the visitor.
            ' The caller learns of it only through executesProcedure.
            If TypeOf statement IsNot ExecuteStatement Then statement.Accept(visitor)
        Next
        If visitor.Blocked Then
            Throw New McpException("Read-only access blocks SELECT INTO, sequences, remote/ad-hoc sources, data-changing expressions and user-defined calls.")
        End If
    End Sub

    ''' <summary>
    ''' The visitor overrides the base Visit(TSqlFragment), which the walk reaches for each
    ''' fragment. It only raises a flag, so the whole tree is scanned before a single error is
    ''' thrown.
    ''' </summary>
    Private NotInheritable Class ReadOnlyVisitor
        Inherits TSqlFragmentVisitor
        Friend Property Blocked As Boolean
        Public Overrides Sub Visit(node As Microsoft.SqlServer.TransactSql.ScriptDom.TSqlFragment)
            ' SELECT ... INTO would create and fill a table.
            If TypeOf node Is SelectStatement AndAlso CType(node, SelectStatement).Into IsNot Nothing Then Blocked = True
            If TypeOf node Is NextValueForExpression OrElse TypeOf node Is DataModificationTableReference OrElse
               TypeOf node Is OpenQueryTableReference OrElse TypeOf node Is OpenRowsetTableReference OrElse
               TypeOf node Is AdHocTableReference OrElse TypeOf node Is BulkOpenRowset OrElse
               TypeOf node Is SchemaObjectFunctionTableReference OrElse TypeOf node Is UserDefinedTypeCallTarget OrElse
               TypeOf node Is SelectSetVariable Then Blocked = True
            ' A name with a server part, such as a four-part linked-server name, is blocked.
            If TypeOf node Is SchemaObjectName AndAlso CType(node, SchemaObjectName).ServerIdentifier IsNot Nothing Then Blocked = True
            ' A call with a target, such as dbo.fn(1), is blocked. A call without one, such as
            ' LEN(x), has no CallTarget and passes.
            If TypeOf node Is FunctionCall AndAlso CType(node, FunctionCall).CallTarget IsNot Nothing Then Blocked = True
        End Sub
    End Class

End Class
