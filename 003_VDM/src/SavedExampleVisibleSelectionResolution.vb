''' <summary>
''' Outcome of resolving a visible saved-example selection: the kind, the candidates, details of the
''' displayed list, the chosen number, the available count and the matching labels.
''' RequiresClarification is True exactly when Kind is Invalid or Ambiguous; lists and strings start
''' empty rather than Nothing.
''' </summary>
Friend NotInheritable Class SavedExampleVisibleSelectionResolution
    Public Property Kind As SavedExampleVisibleSelectionKind = SavedExampleVisibleSelectionKind.None
    Public Property Candidates As New List(Of SavedExampleQueryCandidate)
    Public Property DisplayKind As String = ""
    Public Property DisplayVersion As Long
    Public Property DisplayLabel As String = ""
    Public Property SelectionText As String = ""
    Public Property SelectedNumber As Integer
    Public Property AvailableCount As Integer
    Public Property MatchingLabels As New List(Of String)
    Public ReadOnly Property RequiresClarification As Boolean
        Get
            Return Kind = SavedExampleVisibleSelectionKind.Invalid OrElse
                   Kind = SavedExampleVisibleSelectionKind.Ambiguous
        End Get
    End Property
End Class
