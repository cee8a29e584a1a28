''' <summary>Marks Visualize Designer replies with what the host made of them, in the reply's additional properties.</summary>
Friend NotInheritable Class VisualizeDesignerResponseVerifier

    Private Sub New()
    End Sub

    Private Shared Function Properties(response As Microsoft.Extensions.AI.ChatResponse) As Microsoft.Extensions.AI.AdditionalPropertiesDictionary
        If response.AdditionalProperties Is Nothing Then response.AdditionalProperties = New Microsoft.Extensions.AI.AdditionalPropertiesDictionary()
        Return response.AdditionalProperties
    End Function

    ''' <summary>The validated contract's kind, action and progress, for whoever acts on the reply.</summary>
    Public Shared Function ApplyActionMetadata(response As Microsoft.Extensions.AI.ChatResponse, contract As VisualizeDesignerAssistantContract) As Microsoft.Extensions.AI.ChatResponse
        If response Is Nothing OrElse contract Is Nothing Then Return response
        Dim values = Properties(response)
        values("visualizeResponseKind") = If(contract.responseKind, "")
        values("visualizeAction") = contract.action
        values("visualizeProgressPercent") = contract.progressPercent
        values("visualizeExpectedRevision") = If(contract.expectedRevision, "")
        Return response
    End Function

    ''' <summary>Tells the agent loop to stop here, and why.</summary>
    Public Shared Function WithInternalAutoAgentStop(response As Microsoft.Extensions.AI.ChatResponse, reason As String) As Microsoft.Extensions.AI.ChatResponse
        If response Is Nothing Then Return response
        Dim values = Properties(response)
        values("internalAutoAgentStop") = True
        values("internalAutoAgentStopReason") = If(reason, "")
        Return response
    End Function

End Class
