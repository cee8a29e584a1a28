Option Compare Text

''' <summary>
''' The main window's register of view-parameter tool contexts, one per assistant id. A context is
''' registered when Bridgit captures the view's tools and found again by the id on each tool call.
''' </summary>
Friend NotInheritable Class BridgitReportExtractionEntry

    Private ReadOnly contexts As New System.Collections.Concurrent.ConcurrentDictionary(Of String, BridgitViewParameterToolContext)(StringComparer.Ordinal)

    ''' <summary>Adds a context and drops the ones whose view or session is no longer current.</summary>
    Friend Sub Register(assistantId As String, context As BridgitViewParameterToolContext)
        For Each pair In contexts.ToArray()
            If Not pair.Value.IsCurrent() Then
                Dim removed As BridgitViewParameterToolContext = Nothing
                If contexts.TryRemove(pair.Key, removed) Then removed.SessionStore.Close()
            End If
        Next
        contexts(assistantId) = context
    End Sub

    ''' <summary>The context registered for the assistant id.</summary>
    Friend Function ActiveContextFactory(assistantId As String) As BridgitViewParameterToolContext
        Dim context As BridgitViewParameterToolContext = Nothing
        If Not contexts.TryGetValue(assistantId, context) Then Throw New InvalidOperationException("No view-parameter tool context is registered for assistant " & assistantId & ".")
        Return context
    End Function

End Class
