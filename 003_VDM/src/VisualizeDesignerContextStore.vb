''' <summary>The capability selection and context blocks last sent for each Visualize Designer chat.</summary>
Friend NotInheritable Class VisualizeDesignerContextStore
    ''' <summary>
    ''' Keyed by chat id with ordinal, case-sensitive comparison; each chat holds one selection and
    ''' block list, and a later Set for the same chat replaces both.
    ''' </summary>
    Private Shared ReadOnly entries As New Concurrent.ConcurrentDictionary(Of String, Tuple(Of VisualizeDesignerCapabilitySelection, List(Of VisualizeDesignerContextBlock)))(StringComparer.Ordinal)

    Private Sub New()
    End Sub

    Public Shared Sub [Set](chatId As String, selection As VisualizeDesignerCapabilitySelection, blocks As IEnumerable(Of VisualizeDesignerContextBlock))
        ' Blank chat ids are never stored, so TryGet reports False for them.
        If String.IsNullOrWhiteSpace(chatId) Then Return
        ' Copying the blocks into a new list keeps later changes to the caller's sequence out of
        ' the store; a null selection is stored as given.
        entries(chatId) = Tuple.Create(selection, If(blocks, Enumerable.Empty(Of VisualizeDesignerContextBlock)()).ToList())
    End Sub

    Public Shared Function TryGet(chatId As String, ByRef selection As VisualizeDesignerCapabilitySelection, ByRef blocks As List(Of VisualizeDesignerContextBlock)) As Boolean
        Dim entry As Tuple(Of VisualizeDesignerCapabilitySelection, List(Of VisualizeDesignerContextBlock)) = Nothing
        If String.IsNullOrWhiteSpace(chatId) OrElse Not entries.TryGetValue(chatId, entry) Then Return False
        selection = entry.Item1
        ' Returns a fresh copy, so the caller may change the list without altering the stored
        ' entry.
        blocks = entry.Item2.ToList()
        Return True
    End Function

    Public Shared Sub Remove(chatId As String)
        If chatId IsNot Nothing Then entries.TryRemove(chatId, Nothing)
    End Sub
End Class
