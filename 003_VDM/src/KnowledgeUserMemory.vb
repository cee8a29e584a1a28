Imports Newtonsoft.Json

Partial Public Class KnowledgeUserMemory
    ''' <summary>
    ''' True on a memory copied in from the internal profile; MCP documents leave such memories out.
    ''' Not written when false.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)>
    Public Property InternalImportedProfile As Boolean
End Class
