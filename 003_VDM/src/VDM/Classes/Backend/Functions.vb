Namespace VDM.Classes.Backend

''' <summary>Backend AI tool functions (the code interpreter) are usable once an API key is configured.</summary>
Module Functions
    Public Function IsInitialized() As Boolean
        Return Not String.IsNullOrWhiteSpace(BackendAIRequestService.ResolveApiKey(""))
    End Function
End Module

End Namespace
