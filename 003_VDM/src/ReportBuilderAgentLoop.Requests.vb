' Request and response shapes for one agent-loop model call. The request carries chat and stage
' keys, the model, the prior response id for chaining, a JSON payload and file ids. The response
' returns the new id, output text, token usage and the raw JSON.
#Region "ReportBuilderAgentRequest"

Friend NotInheritable Class ReportBuilderAgentRequest

#Region "Properties"

    Public Property ChatId As String = ""
    Public Property StageName As String = ""
    Public Property StageConversationKey As String = ""
    Public Property ModelName As String = ""
    Public Property PreviousResponseId As String = ""
    Public Property Payload As System.Text.Json.Nodes.JsonObject
    Public Property UploadedFileIds As IReadOnlyList(Of String) = System.Array.Empty(Of String)()

#End Region

End Class

#End Region


#Region "ReportBuilderAgentResponse"

Friend NotInheritable Class ReportBuilderAgentResponse

#Region "Properties"

    Public Property ResponseId As String = ""
    Public Property OutputText As String = ""
    Public Property Usage As BridgitTokenUsage
    Public Property RawJson As System.Text.Json.Nodes.JsonObject

#End Region

End Class

#End Region
