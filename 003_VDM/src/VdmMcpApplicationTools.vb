' Declares the interfaces through which MCP tools reach VDM workspace features. A broad
' application contract covers knowledge, scheduling, jobs, logs, designers, the parameter library,
' queries, schema discovery and view persistence. Narrower contracts cover artifact history, saved
' calendars, visible workspace actions, QuaneVo, query feedback, job-run results and email
' profiles. Many members share one shape: an operation string, a typed request and a cancellation
' token, returning a Task of Object, so the operation name selects the action and the signature
' does not fix the result's shape. View members identify work by connectionId and viewId, with
' queryIndex choosing one query in a view.
Imports System.Text.Json

''' <summary>
''' Complete MCP-facing contract for Virtual Data Model workspace behavior.
''' </summary>
Friend Interface IVdmMcpApplicationTools

    ''' <summary>
    ''' Takes nothing and returns nothing, so it can only act on session state the implementation
    ''' keeps between calls.
    ''' </summary>
    Sub ClearSession()

    Function GetHelpAccess() As VdmMcpHelpAccess

    ' Knowledge integration.
    Function KnowledgeAsync(operation As String, request As VdmMcpKnowledgeRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    ''' <summary>
    ''' Calendar, scheduler, master job, log, Visualize and Finished Report calls all follow the
    ''' KnowledgeAsync shape: the operation string picks the action and the matching request type
    ''' carries its inputs, so adding an operation needs no change to the signature.
    ''' </summary>
    Function CalendarAsync(operation As String, request As VdmMcpCalendarRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function SchedulerAsync(operation As String, request As VdmMcpSchedulerRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function MasterJobAsync(operation As String, request As VdmMcpMasterJobRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function LogAsync(operation As String, request As VdmMcpLogRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function VisualizeAsync(operation As String, request As VdmMcpVisualizeRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function FinishedReportAsync(operation As String, request As VdmMcpFinishedReportRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ' Shared parameter library.
    Function ParameterLibraryAsync(operation As String, request As VdmMcpLibraryRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ''' <summary>
    ''' Applies one library parameter to the query at queryIndex in the given view. replaceExisting
    ''' is a required Boolean, so every caller states the replace choice explicitly, and sql travels
    ''' with the call alongside the view and index.
    ''' </summary>
    Function ApplyLibraryParameterAsync(
        connectionId As String,
        viewId As String,
        category As String,
        parameterName As String,
        targetName As String,
        replaceExisting As Boolean,
        sql As String,
        queryIndex As Integer,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ' Query execution, schema discovery, and native view reads.
    Function ExecuteQueryAsync(
        connectionId As String,
        sql As String,
        maxRows As Integer,
        timeoutSeconds As Integer,
        cancellationToken As Threading.CancellationToken,
        Optional parameters As List(Of VdmMcpViewParameter) = Nothing,
        Optional parameterValues As Dictionary(Of String, JsonElement) = Nothing,
        Optional viewId As String = Nothing,
        Optional queryIndex As Integer = 1) As Threading.Tasks.Task(Of Object)

    ''' <summary>
    ''' Uses the same VdmMcpViewParameter list type as ExecuteQueryAsync and ShowViewAsync, so one
    ''' parameter list can be handed to setting, running and showing a view.
    ''' </summary>
    Function SetViewParametersAsync(
        connectionId As String,
        viewId As String,
        parameters As List(Of VdmMcpViewParameter),
        sql As String,
        queryIndex As Integer,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ''' <summary>
    ''' Takes a VdmMcpSchemaRefreshProgress object beside the token, which gives progress a channel
    ''' separate from the single result the Task returns.
    ''' </summary>
    Function RefreshSchemaAsync(connectionId As String, progress As VdmMcpSchemaRefreshProgress, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ''' <summary>
    ''' The operation string chooses the discovery action; the other strings, such as the schema and
    ''' join SQL, the expected revision and the test id, are inputs that action reads.
    ''' </summary>
    Function SchemaDiscoveryAsync(
        operation As String,
        connectionId As String,
        schemaSql As String,
        joinSql As String,
        expectedRevision As String,
        testId As String,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ' Native query and view persistence.
    Function OpenQueryViewAsync(connectionId As String, sql As String, cancellationToken As Threading.CancellationToken, Optional mqName As String = Nothing) As Threading.Tasks.Task(Of Object)
    ''' <summary>
    ''' Differs from OpenQueryViewAsync only by viewName; both accept an optional mqName that
    ''' defaults to Nothing.
    ''' </summary>
    Function SaveQueryViewAsync(connectionId As String, sql As String, viewName As String, cancellationToken As Threading.CancellationToken, Optional mqName As String = Nothing) As Threading.Tasks.Task(Of Object)
    ''' <summary>
    ''' queryConnectionId is separate from connectionId, so a query added to a view can carry a
    ''' connection of its own.
    ''' </summary>
    Function AddQueryToViewAsync(connectionId As String, viewId As String, sql As String, queryConnectionId As String, mqName As String, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function SetQueryNameAsync(connectionId As String, viewId As String, queryIndex As Integer, mqName As String, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function SaveViewAsync(connectionId As String, viewId As String, viewName As String, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    Function OpenViewAsync(connectionId As String, viewName As String, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)
    ''' <summary>
    ''' Takes only a view id, whereas IVdmMcpUserInterface.ShowViewAsync takes raw sql and a saved
    ''' path.
    ''' </summary>
    Function ShowViewInVdmAsync(connectionId As String, viewId As String, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

End Interface

''' <summary>
''' Device-assistant artifact history and restoration.
''' </summary>
Friend Interface IVdmMcpArtifactHistoryTools

    Function ArtifactHistoryAsync(operation As String, request As VdmMcpArtifactRequest, token As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

End Interface

''' <summary>
''' Native persistent calendars and their schedule dates.
''' </summary>
Friend Interface IVdmMcpSavedCalendarTools

    Function SavedCalendarAsync(operation As String, request As VdmMcpSavedCalendarRequest, token As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

End Interface

''' <summary>
''' Visible native workspace actions that may use the VDM card and editors.
''' </summary>
Friend Interface IVdmMcpUserInterface

    Function ShowViewAsync(
        connectionId As String,
        sql As String,
        savedPath As String,
        cancellationToken As Threading.CancellationToken,
        Optional parameters As List(Of VdmMcpViewParameter) = Nothing) As Threading.Tasks.Task(Of Object)

    ''' <summary>
    ''' verify is an Action and returns no value, so any check it performs can report failure only
    ''' by throwing or through side effects.
    ''' </summary>
    Function ShowSavedViewAsync(connectionId As String, document As VdmMcpNativeViewDocument, verify As Action, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ''' <summary>
    ''' Uses the same verify Action shape as ShowSavedViewAsync and runs from a prepared
    ''' VdmMcpMasterJobRunPlan.
    ''' </summary>
    Function RunMasterJobAsync(plan As VdmMcpMasterJobRunPlan, verify As Action, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

End Interface

''' <summary>
''' QuaneVo discovery, import, and publication.
''' </summary>
Friend Interface IVdmMcpQuaneVoTools

    ''' <summary>
    ''' Synchronous and takes no token, unlike the other QuaneVo calls.
    ''' </summary>
    Function ListQuaneVoProfiles() As Object

    ''' <summary>
    ''' offset and limit select a window of results; for example, offset 20 with limit 10 asks for
    ''' up to ten entries after the first twenty.
    ''' </summary>
    Function ListQuaneVoViewsAsync(profile As String, search As String, offset As Integer, limit As Integer, token As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    Function PullQuaneVoViewAsync(profile As String, reportName As String, viewName As String, connectionId As String, token As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    Function PublishQuaneVoViewAsync(profile As String, connectionId As String, viewName As String, source As String, includeSavedData As Boolean, quanevoDatabase As String, token As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

End Interface

''' <summary>
''' Trusted VDM-owned SQL feedback loop surfaced only to document agents.
''' </summary>
Friend Interface IVdmMcpQueryFeedbackTools

    ''' <summary>
    ''' Requires every argument that ExecuteQueryAsync leaves optional, and adds retrievalId,
    ''' usedKnowledgeIds and repairOf to link the run with feedback data.
    ''' </summary>
    Function ExecuteQueryWithFeedbackAsync(
        connectionId As String,
        sql As String,
        maxRows As Integer,
        timeoutSeconds As Integer,
        cancellationToken As Threading.CancellationToken,
        parameters As List(Of VdmMcpViewParameter),
        parameterValues As Dictionary(Of String, JsonElement),
        viewId As String,
        queryIndex As Integer,
        retrievalId As String,
        usedKnowledgeIds As List(Of String),
        repairOf As String) As Threading.Tasks.Task(Of Object)

    Function SubmitQueryFeedbackAsync(
        connectionId As String,
        feedbackId As String,
        decision As String,
        userRequest As String,
        cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    Sub InvalidateQueryFeedback()

End Interface

''' <summary>
''' Immutable VDM job-run evidence access shared by skill and Bridgit surfaces.
''' </summary>
Friend Interface IVdmMcpJobRunResults

    ''' <summary>
    ''' Pages run entries by offset and limit, while ReadJobOutputAsync pages one output by byte
    ''' offset and byte cap.
    ''' </summary>
    Function GetJobRunAsync(runId As String, offset As Integer, limit As Integer, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

    ''' <summary>
    ''' offsetBytes and maxBytes are Integer, so no offset past Integer.MaxValue, about 2.1 billion
    ''' bytes, can be requested.
    ''' </summary>
    Function ReadJobOutputAsync(runId As String, outputId As String, offsetBytes As Integer, maxBytes As Integer, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

End Interface

''' <summary>
''' Manages the current user's mutable VDM email profile.
''' </summary>
Friend Interface IVdmMcpEmailProfileTools

    ''' <summary>
    ''' Follows the operation-string and request-object shape of KnowledgeAsync.
    ''' </summary>
    Function EmailProfileAsync(operation As String, request As VdmMcpEmailProfileRequest, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Object)

End Interface
