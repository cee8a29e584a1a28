' Tracks the state of one background schema refresh job and hands readers consistent copies of it.
' A job starts Pending with the text "Queued". Workers then report progress through the
' MarkRunning overloads, either from a KnowledgeSchemaRefreshProgress object or from raw values.
' The job ends with MarkSucceeded or MarkFailed, and after that MarkRunning is ignored. Every
' change to private state and every Snapshot call runs under the same lock, so a reader never sees
' a half-applied update.
Option Explicit On
Option Strict Off

''' <summary>
''' Plain copy of a job's state with no locking of its own. IsActive here recomputes the job's rule
''' from the copied Status.
''' </summary>
Friend NotInheritable Class KnowledgeSchemaRefreshJobSnapshot

    Public Property Id As Guid
    Public Property ConnectionName As String = ""
    Public Property Status As KnowledgeSchemaRefreshStatus
    Public Property StatusText As String = ""
    Public Property DetailText As String = ""
    Public Property StepNumber As Integer
    Public Property StepCount As Integer
    Public Property StartedAtUtc As DateTime
    Public Property CompletedAtUtc As DateTime?
    Public Property TableCount As Integer
    Public Property FieldCount As Integer
    Public Property ImportedJoinRuleCount As Integer
    Public Property ErrorMessage As String = ""
    Public Property IsRetrievalIndexRefresh As Boolean

    Public ReadOnly Property IsActive As Boolean
        Get
            Return Status = KnowledgeSchemaRefreshStatus.Pending OrElse Status = KnowledgeSchemaRefreshStatus.Running
        End Get
    End Property

End Class

''' <summary>
''' Carries one progress report into MarkRunning. A zero table or field count keeps the previously
''' reported count.
''' </summary>
Friend NotInheritable Class KnowledgeSchemaRefreshProgress

    Public Property StepNumber As Integer
    Public Property StepCount As Integer
    Public Property StatusText As String = ""
    Public Property DetailText As String = ""
    Public Property TableCount As Integer
    Public Property FieldCount As Integer

End Class

Friend NotInheritable Class KnowledgeSchemaRefreshJob

    ''' <summary>
    ''' Guards every private state property below. The read-only values are fixed in the constructor
    ''' and are not guarded by it.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()

    Friend Sub New(connectionName As String, discoverySql As String)
        Me.New(connectionName, discoverySql, isRetrievalIndexRefresh:=False)
    End Sub

    Friend Sub New(connectionName As String, discoverySql As String, isRetrievalIndexRefresh As Boolean)
        ' Nothing becomes an empty string and surrounding whitespace is trimmed, so "  Main " is
        ' stored as "Main".
        Me.ConnectionName = If(connectionName, "").Trim()
        Me.DiscoverySql = If(discoverySql, "").Trim()
        Me.IsRetrievalIndexRefresh = isRetrievalIndexRefresh
        Me.StartedAtUtc = DateTime.UtcNow
        Me.Status = KnowledgeSchemaRefreshStatus.Pending
        Me.StatusText = "Queued"
    End Sub

    Friend ReadOnly Property Id As Guid = Guid.NewGuid()
    Friend ReadOnly Property ConnectionName As String
    Friend ReadOnly Property DiscoverySql As String
    Friend ReadOnly Property IsRetrievalIndexRefresh As Boolean
    Friend ReadOnly Property StartedAtUtc As DateTime
    Friend Property Task As Task
    Private Property Status As KnowledgeSchemaRefreshStatus
    Private Property StatusText As String
    Private Property DetailText As String
    Private Property StepNumber As Integer
    Private Property StepCount As Integer
    Private Property CompletedAtUtc As DateTime?
    Private Property TableCount As Integer
    Private Property FieldCount As Integer
    Private Property ImportedJoinRuleCount As Integer
    Private Property ErrorMessage As String

    Friend ReadOnly Property IsActive As Boolean
        Get
            SyncLock _syncRoot
                Return Status = KnowledgeSchemaRefreshStatus.Pending OrElse Status = KnowledgeSchemaRefreshStatus.Running
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reads all fields inside one lock so that status, step and counts belong to the same moment.
    ''' Nothing strings come out as empty strings.
    ''' </summary>
    Friend Function Snapshot() As KnowledgeSchemaRefreshJobSnapshot
        SyncLock _syncRoot
            Return New KnowledgeSchemaRefreshJobSnapshot With {
                .Id = Id,
                .ConnectionName = ConnectionName,
                .Status = Status,
                .StatusText = If(StatusText, ""),
                .DetailText = If(DetailText, ""),
                .StepNumber = StepNumber,
                .StepCount = StepCount,
                .StartedAtUtc = StartedAtUtc,
                .CompletedAtUtc = CompletedAtUtc,
                .TableCount = TableCount,
                .FieldCount = FieldCount,
                .ImportedJoinRuleCount = ImportedJoinRuleCount,
                .ErrorMessage = If(ErrorMessage, ""),
                .IsRetrievalIndexRefresh = IsRetrievalIndexRefresh
            }
        End SyncLock
    End Function

    Friend Sub MarkRunning(message As String)
        ' Resets the step to 0 of 0, so the status text gets no step prefix and the detail is
        ' cleared. The current counts are passed back so they are kept.
        MarkRunning(message, 0, 0, "", TableCount, FieldCount)
    End Sub

    Friend Sub MarkRunning(progress As KnowledgeSchemaRefreshProgress)
        ' A missing progress object is ignored without error.
        If progress Is Nothing Then Return

        MarkRunning(
            progress.StatusText,
            progress.StepNumber,
            progress.StepCount,
            progress.DetailText,
            progress.TableCount,
            progress.FieldCount)
    End Sub

    Friend Sub MarkRunning(message As String, stepNumber As Integer, stepCount As Integer, detail As String, Optional tables As Integer = 0, Optional fields As Integer = 0)
        SyncLock _syncRoot
            ' Once the job has succeeded or failed, late progress reports cannot move it back to
            ' Running.
            If Status = KnowledgeSchemaRefreshStatus.Succeeded OrElse Status = KnowledgeSchemaRefreshStatus.Failed Then Return
            Status = KnowledgeSchemaRefreshStatus.Running
            StatusText = BuildRunningStatusText(message, stepNumber, stepCount)
            DetailText = If(detail, "").Trim()
            Me.StepNumber = stepNumber
            Me.StepCount = stepCount
            ' Only positive counts overwrite the stored ones, so a report with 0 tables keeps the
            ' last known count.
            If tables > 0 Then TableCount = tables
            If fields > 0 Then FieldCount = fields
        End SyncLock
    End Sub

    Friend Sub MarkSucceeded(message As String, tables As Integer, fields As Integer, importedJoins As Integer)
        SyncLock _syncRoot
            Status = KnowledgeSchemaRefreshStatus.Succeeded
            StatusText = If(message, "").Trim()
            DetailText = ""
            ' Sets the step to the step count so a finished job reads as complete, for example 5
            ' of 5.
            StepNumber = StepCount
            TableCount = tables
            FieldCount = fields
            ImportedJoinRuleCount = importedJoins
            CompletedAtUtc = DateTime.UtcNow
            ErrorMessage = ""
        End SyncLock
    End Sub

    ''' <summary>
    ''' Keeps the last step and counts. The reason goes into ErrorMessage, while StatusText becomes
    ''' the fixed text "Failed".
    ''' </summary>
    Friend Sub MarkFailed(message As String)
        SyncLock _syncRoot
            Status = KnowledgeSchemaRefreshStatus.Failed
            StatusText = "Failed"
            DetailText = ""
            ErrorMessage = If(message, "").Trim()
            CompletedAtUtc = DateTime.UtcNow
        End SyncLock
    End Sub

    Private Shared Function BuildRunningStatusText(message As String, stepNumber As Integer, stepCount As Integer) As String
        Dim text = If(message, "").Trim()
        ' The text is returned unchanged when the step or count is not positive, or when it
        ' already starts with "Step ". This prevents a doubled prefix.
        If stepNumber <= 0 OrElse stepCount <= 0 OrElse text.StartsWith("Step ", StringComparison.OrdinalIgnoreCase) Then
            Return text
        End If

        ' For example, ("Reading tables", 2, 5) gives "Step 2 of 5: Reading tables". N0 adds
        ' culture-specific digit grouping for large numbers, such as 1,200.
        Return $"Step {stepNumber:N0} of {stepCount:N0}: {text}"
    End Function

End Class
