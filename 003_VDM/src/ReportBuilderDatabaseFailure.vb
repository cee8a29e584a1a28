' Sorts an exception from a database operation into one of three kinds: a SQL error the chat can
' repair, an infrastructure failure, or a cancellation. It also records the exception type name
' and a five-character SQLSTATE. FromException walks the inner-exception chain and picks the first
' DbException. It reads that exception's state through ReadSqlState and NormalizeSqlState, then
' applies ordered checks. Each early return keeps the default Infrastructure kind unless it is a
' cancellation, so only a failure that passes every gate becomes DatabaseSql. SqlError and
' Unavailable build results directly from a message.
Option Compare Text
Option Explicit On

Imports System.Data.Common
Imports System.Data.Odbc

''' <summary>
''' The alias members share DatabaseSql's value, so comparing against any of the three names gives
''' the same result.
''' </summary>
Friend Enum ReportBuilderDatabaseFailureKind
    DatabaseSql
    Infrastructure
    Cancelled
    ' The names the main window reads for a SQL failure the chat can repair.
    SqlError = DatabaseSql
    RepairableSql = DatabaseSql
End Enum

''' <summary>Classifies database-operation failures without regex or keyword fallback.</summary>
Friend NotInheritable Class ReportBuilderDatabaseFailure
    ''' <summary>
    ''' Defaults to Infrastructure, so a failure that no rule reclassifies is treated as a host
    ''' fault rather than a repairable SQL error.
    ''' </summary>
    Friend Property Kind As ReportBuilderDatabaseFailureKind = ReportBuilderDatabaseFailureKind.Infrastructure
    Friend Property Message As String = ""
    Friend Property ExceptionType As String = ""
    Friend Property SqlState As String = ""

    Friend Shared Function SqlError(message As String) As ReportBuilderDatabaseFailure
        Return New ReportBuilderDatabaseFailure With {
            .Kind = ReportBuilderDatabaseFailureKind.DatabaseSql,
            .Message = If(message, "")
        }
    End Function

    Friend Shared Function Unavailable(message As String) As ReportBuilderDatabaseFailure
        Return New ReportBuilderDatabaseFailure With {
            .Kind = ReportBuilderDatabaseFailureKind.Infrastructure,
            .Message = If(message, "")
        }
    End Function

    ''' <summary>
    ''' connectionIsOpen defaults to True, so callers that omit it do not block the DatabaseSql
    ''' outcome on connection state.
    ''' </summary>
    Friend Shared Function FromException(ex As Exception, commandExecutionStarted As Boolean,
                                         Optional connectionIsOpen As Boolean = True) As ReportBuilderDatabaseFailure
        ' A null ex leaves seen empty and database Nothing, so the result stays Infrastructure
        ' with the fallback message.
        Dim result = Unavailable(If(ex?.Message, "The database operation failed."))
        Dim seen As New List(Of Exception)
        Dim current = ex
        ' The seen list stops on a cyclic InnerException chain and keeps the exceptions in order
        ' from outermost to innermost.
        Do While current IsNot Nothing AndAlso Not seen.Contains(current)
            seen.Add(current)
            current = current.InnerException
        Loop

        Dim database As DbException = Nothing
        For Each failure In seen
            ' Without a DbException or a cancellation, ExceptionType ends as the innermost
            ' exception's type.
            result.ExceptionType = failure.GetType().FullName
            If TypeOf failure Is OperationCanceledException Then
                result.Kind = ReportBuilderDatabaseFailureKind.Cancelled
                Return result
            End If
            ' Keeps the outermost DbException in the chain and ignores deeper ones.
            If database Is Nothing Then database = TryCast(failure, DbException)
        Next

        If database IsNot Nothing Then
            result.ExceptionType = database.GetType().FullName
            result.SqlState = ReadSqlState(database)
        End If

        ' A TimeoutException anywhere in the chain keeps the Infrastructure kind, even when a
        ' DbException is present.
        If seen.Exists(Function(failure) TypeOf failure Is TimeoutException) Then Return result

        ' These two states are classified as Cancelled before the execution and connection gates
        ' run.
        If result.SqlState = "HY008" OrElse result.SqlState = "57014" Then
            result.Kind = ReportBuilderDatabaseFailureKind.Cancelled
            Return result
        End If

        ' A failure can only be repairable SQL if a command was running on an open connection and
        ' the chain held a DbException.
        If Not commandExecutionStarted OrElse Not connectionIsOpen OrElse database Is Nothing Then Return result
        ' States starting with 08, 28 or IM, the three listed states, and a SQL Server Number of
        ' -2 all stay Infrastructure.
        If result.SqlState.StartsWith("08", StringComparison.Ordinal) OrElse
           result.SqlState.StartsWith("28", StringComparison.Ordinal) OrElse
           result.SqlState.StartsWith("IM", StringComparison.Ordinal) OrElse
           result.SqlState = "HYT00" OrElse result.SqlState = "HYT01" OrElse
           result.SqlState = "HY010" OrElse
           IsSqlServerTimeout(database) Then
            Return result
        End If

        ' Any exception thrown by IsTransient is swallowed, so that failure falls through to
        ' DatabaseSql.
        Try
            If database.IsTransient Then Return result
        Catch
        End Try

        result.Kind = ReportBuilderDatabaseFailureKind.DatabaseSql
        Return result
    End Function

    ''' <summary>
    ''' Tries DbException.SqlState first, then a reflected State property on the two InterSystems
    ''' types, then the first OdbcError whose SQLState normalizes. Returns "" when none yields a
    ''' valid state.
    ''' </summary>
    Private Shared Function ReadSqlState(database As DbException) As String
        Try
            Dim providerNormalizedSqlState = NormalizeSqlState(database.SqlState)
            If providerNormalizedSqlState.Length > 0 Then Return providerNormalizedSqlState
        Catch
        End Try
        If IsProviderException(database, "InterSystems.Data.CacheClient.CacheException") OrElse
           IsProviderException(database, "InterSystems.Data.IRISClient.IRISException") Then
            Try
                Return NormalizeSqlState(TryCast(database.GetType().GetProperty("State")?.GetValue(database), String))
            Catch
            End Try
        End If
        Dim odbc = TryCast(database, OdbcException)
        If odbc IsNot Nothing Then
            For Each providerError As OdbcError In odbc.Errors
                Dim sqlState = NormalizeSqlState(providerError.SQLState)
                If sqlState.Length > 0 Then Return sqlState
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Example: " hy008 " becomes "HY008", while a four-character or punctuated value becomes "".
    ''' Each character must pass Net48.IsAsciiLetterOrDigit.
    ''' </summary>
    Private Shared Function NormalizeSqlState(value As String) As String
        Dim state = (If(value, "")).Trim().ToUpperInvariant()
        If state.Length <> 5 Then Return ""
        For Each character In state
            If Not Net48.IsAsciiLetterOrDigit(character) Then Return ""
        Next

        Return state
    End Function

    ''' <summary>
    ''' Both SqlClient types are matched by name and read by reflection. The Number value must be a
    ''' boxed Integer equal to -2, and any reflection failure returns False.
    ''' </summary>
    Private Shared Function IsSqlServerTimeout(database As DbException) As Boolean
        If Not IsProviderException(database, "Microsoft.Data.SqlClient.SqlException") AndAlso
           Not IsProviderException(database, "System.Data.SqlClient.SqlException") Then Return False
        Try
            Dim number = database.GetType().GetProperty("Number")?.GetValue(database)
            Return TypeOf number Is Integer AndAlso CInt(number) = -2
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks base types too, so a provider subclass of a named exception type also matches.
    ''' </summary>
    Private Shared Function IsProviderException(database As DbException, fullName As String) As Boolean
        Dim currentType As Type = database.GetType()
        Do While currentType IsNot Nothing
            If String.Equals(currentType.FullName, fullName, StringComparison.Ordinal) Then Return True
            currentType = currentType.BaseType
        Loop
        Return False
    End Function
End Class
