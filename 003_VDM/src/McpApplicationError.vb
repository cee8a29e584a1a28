Option Compare Text

Imports System.Data.Common
Imports System.Diagnostics
Imports System.Text.Json
Imports ModelContextProtocol.Protocol

Friend NotInheritable Class VdmMcpApplicationErrors

    Friend Shared Function Validation(ByVal tool As String, ByVal field As String, ByVal code As String,
                                      ByVal message As String, ByVal allowed As Object,
                                      ByVal nextAction As String,
                                      Optional ByVal category As String = "validation_error") As CallToolResult
        ' Each call gets a new trace id of 32 hex digits with no hyphens.
        Dim payload = JsonSerializer.SerializeToElement(New With {
            .[error] = New With {
                .category = category, .code = code, .traceId = Guid.NewGuid().ToString("N"),
                .field = field, .message = message, .allowed = allowed, .nextAction = nextAction},
            .tool = tool, .executed = False, .status = "rejected", .retryable = False})
        Return New CallToolResult With {
            .IsError = True,
            .StructuredContent = payload,
            .Content = New ContentBlock() {New TextContentBlock With {.Text = payload.GetRawText()}}}
    End Function

    Friend Shared Function Create(ByVal tool As String, ByVal failure As Exception) As CallToolResult
        Dim baseFailure = failure.GetBaseException()
        Dim database = TryCast(failure, DbException)
        If database Is Nothing Then database = TryCast(baseFailure, DbException)
        Dim providerCode As Integer? = If(database Is Nothing, New Integer?(), database.ErrorCode)
        Dim sqlNumber As Integer? = Nothing
        If TypeOf database Is Microsoft.Data.SqlClient.SqlException Then
            sqlNumber = CType(database, Microsoft.Data.SqlClient.SqlException).Number
        End If
        ' The stage is read from the outer exception's Data, not from the base exception.
        Dim stage = TryCast(failure.Data("VDM.MCP.execution_stage"), String)
        Dim sqlState = If(database Is Nothing, Nothing, database.SqlState)
        ' Only a five-character ASCII letter-or-digit SQLSTATE is kept, so the Substring(0, 2)
        ' below cannot throw, and malformed values are left out of the payload.
        If sqlState IsNot Nothing AndAlso
           (sqlState.Length <> 5 OrElse
            Not sqlState.All(Function(ch As Char) Net48.IsAsciiLetterOrDigit(ch))) Then
            sqlState = Nothing
        End If
        Dim category = "application_error"
        ' Order sets precedence: cancellation wins over timeout, timeout over the connection
        ' stage, and both over SQL classification. Under Option Compare Text, the SQLSTATE and
        ' stage comparisons ignore case.
        If TypeOf baseFailure Is OperationCanceledException Then
            category = "cancelled"
        ElseIf TypeOf baseFailure Is TimeoutException OrElse
               sqlNumber = -2 OrElse sqlState = "HYT00" OrElse sqlState = "HYT01" Then
            category = "deadline_exceeded"
        ElseIf stage = "connection_open" Then
            category = "connection_failed"
        ElseIf database IsNot Nothing Then
            ' A missing number becomes 0, which matches none of these, so only the SQLSTATE class
            ' can make it a SQL error.
            Dim sqlServerMessage = sqlNumber.GetValueOrDefault() = 102 OrElse
                sqlNumber.GetValueOrDefault() = 156 OrElse
                sqlNumber.GetValueOrDefault() = 207 OrElse
                sqlNumber.GetValueOrDefault() = 208 OrElse
                sqlNumber.GetValueOrDefault() = 209 OrElse
                sqlNumber.GetValueOrDefault() = 4104 OrElse
                sqlNumber.GetValueOrDefault() = 8120 OrElse
                sqlNumber.GetValueOrDefault() = 8155
            Dim sqlState2022 = sqlState IsNot Nothing AndAlso
                {"22", "23", "42"}.Contains(sqlState.Substring(0, 2))
            category = If(sqlServerMessage OrElse sqlState2022, "database_sql_error",
                          "database_or_provider_error")
        End If
        ' The first frame of the base exception is where it was thrown. With no trace, throwSite
        ' stays Nothing.
        Dim frame = New StackTrace(baseFailure, False).GetFrames()?.FirstOrDefault()?.GetMethod()
        Dim throwSite = If(frame Is Nothing, Nothing, $"{frame.DeclaringType?.FullName}.{frame.Name}")
        ' Ordinal comparison, so tool names must match exactly, unlike the case-insensitive string
        ' comparisons elsewhere in this file.
        Dim diagnosticTool = New String() {
            "execute_query",
            "create_finished_report",
            "create_visualize"
        }.Contains(tool, StringComparer.Ordinal)
        Dim diagnosticMessage = If(diagnosticTool,
            "The report query or preview initialization failed. Execution completion is not confirmed. Database details are withheld; inspect the diagnostic metadata and current profile/schema before retrying.",
            "VDM could not complete the operation. Completion is not confirmed. Inspect the diagnostic metadata and current state before retrying.")
        ' The exception message is never included. Only the type name, the throw site and the
        ' codes leave this method.
        Dim payload = JsonSerializer.SerializeToElement(New With {
            .[error] = New With {
                .category = category, .code = category, .traceId = Guid.NewGuid().ToString("N"),
                .execution_stage = stage, .sqlstate = sqlState, .throwSite = throwSite,
                .informationalExceptionType = baseFailure.GetType().FullName,
                .provider_code = providerCode, .provider_number = sqlNumber,
                .detail = diagnosticMessage},
            .tool = tool, .status = "failed", .completion = "not_confirmed",
            .reportCreated = CType(Nothing, Boolean?),
            .nextAction = If(diagnosticTool, "profile_permissions", Nothing),
            .retryable = False})
        Return New CallToolResult With {
            .IsError = True,
            .StructuredContent = payload,
            .Content = New ContentBlock() {New TextContentBlock With {.Text = payload.GetRawText()}}}
    End Function

End Class

Friend NotInheritable Class VdmMcpErrorOutput
    Friend ReadOnly Result As CallToolResult

    Friend Sub New(ByVal result As CallToolResult)
        Me.Result = result
    End Sub
End Class
