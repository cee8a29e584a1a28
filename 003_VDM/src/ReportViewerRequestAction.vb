''' <summary>What a report viewer request mainly asks for.</summary>
Friend Enum ReportViewerRequestAction
    ''' <summary>An answer about the open report.</summary>
    Answer
    ''' <summary>A new report or dashboard built from the open one.</summary>
    Create
End Enum
