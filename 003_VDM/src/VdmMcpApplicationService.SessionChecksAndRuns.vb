Option Compare Text

Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService

    ''' <summary>
    ''' Runs before each write or query of a tool call: fails once Configure or ClearSession has
    ''' replaced the configuration the call captured.
    ''' </summary>
    Private Sub RequireSession(captured As VdmMcpRuntimeConfiguration)
        SyncLock syncRoot
            If configuration IsNot captured Then Throw New McpException("The MCP application session changed.")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Verification of a tool's later steps: the connection is still shared and the session the
    ''' call captured is still the current one.
    ''' </summary>
    Private Sub Connection(captured As VdmMcpRuntimeConfiguration, connectionId As String)
        Context(connectionId)
        RequireSession(captured)
    End Sub

    ''' <summary>
    ''' Fails when the profile's sharing approval changed since the request captured its version.
    ''' </summary>
    Private Sub RequireSameApproval(connectionId As String, version As Long)
        If schemas.RequireApproval(connectionId) <> version Then _
            Throw New McpException("Profile sharing changed during this knowledge request.")
    End Sub

    Private Partial NotInheritable Class DiscoveryTest
        ''' <summary>Hash of the trimmed schema and join SQL that the test ran.</summary>
        Friend SchemaHash As String
    End Class

    ''' <summary>
    ''' Hands a prepared master-job run plan to the VDM desktop bridge. Before each job the bridge
    ''' runs verify, which also re-authorizes every connection the plan executes on.
    ''' </summary>
    Private Async Function ExecutePrepared(plan As VdmMcpMasterJobRunPlan, verify As Action, observer As Object,
                                           token As Threading.CancellationToken) As Task(Of Object)
        Dim bridge = UserInterface
        If bridge Is Nothing Then Throw New McpException("No VDM desktop execution bridge is attached. No master job was started.")
        Return Await bridge.RunMasterJobAsync(plan,
            Sub()
                verify()
                For Each planConnectionId In plan.ConnectionIds
                    schemas.AuthorizeExecution(planConnectionId)
                Next
            End Sub, token).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' The values one feedback-capturing query run (RunAsync) works on, captured when it starts.
    ''' </summary>
    Partial Friend NotInheritable Class QueryRun
        Public connectionId As String
        Public approval As VdmMcpExecutionApproval
        Public session As VdmMcpRuntimeConfiguration                ' captured session
        Public verifyApproval As Action                             ' verifies the approval still holds
        Public boundedToken As Threading.CancellationToken
        Public databaseFactory As Func(Of Data.Common.DbConnection) ' connection factory
        Public recordFeedback As Boolean
        Public activeKnowledge As VdmMcpKnowledgeService
        Public sql As String
        Public lineage As String
        Public queryIndex As Integer                                ' query slot (query index)
        Public parameters As List(Of VdmMcpViewParameter)           ' view parameters
        Public activeQueryFeedback As VdmMcpQueryFeedback
        Public retrievalId As String
        Public usedKnowledgeIds As List(Of String)
        Public repairOf As String
        Public repairRetrieval As Boolean                           ' repair fields were supplied
        Public maxRows As Integer
        Public timeoutSeconds As Integer
        Public input As VdmMcpParameterInput                        ' bound parameter values
        Public reportData As Data.DataSet
        Public prepareConnection As Func(Of Data.Common.DbConnection, Threading.CancellationToken, Task)
        Public boundedScope As Threading.CancellationTokenSource    ' timeout scope, disposed at the end
        Public service As VdmMcpApplicationService
    End Class

End Class
