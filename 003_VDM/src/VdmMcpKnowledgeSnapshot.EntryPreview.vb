Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class VdmMcpKnowledgeSnapshot

    ''' <summary>The Id of a stored knowledge record ("" when it has none).</summary>
    Friend Shared Function Id(record As JObject) As String
        Return If(CStr(record?("Id")), "")
    End Function

    ''' <summary>
    ''' A bounded preview of one entry for ranked results: its JSON when it fits in 2,000
    ''' characters, otherwise the first 2,000 characters as text (get_knowledge_entry reads all
    ''' of it). Nothing when the snapshot has no such entry.
    ''' </summary>
    Friend Function BoundJson(entryId As String, category As String) As Object
        Dim found = entries.FirstOrDefault(Function(item) item.Category = category AndAlso item.Id = entryId)
        If found Is Nothing Then Return Nothing
        If found.Content.Length > 2000 Then Return found.Content.Substring(0, 2000)
        Using document = Text.Json.JsonDocument.Parse(found.Content)
            Return document.RootElement.Clone()
        End Using
    End Function

End Class
