' State fields that the KnowledgeEditorForm partial files read and set.
Partial Public Class KnowledgeEditorForm
    ''' <summary>
    ''' Working copy of the profile. After each save the editor lists are rebuilt as clones of its
    ''' lists, and refreshes merge only the named fields of a freshly loaded profile into it.
    ''' </summary>
    Private _profile As ConnectionKnowledgeProfile
    Private _lastKnowledgeHealthReport As ReportBuilderKnowledgeHealthReport
    Private _suppressKnowledgeSelectionOperations As Boolean
    Private _knowledgeRevalidationCancellation As System.Threading.CancellationTokenSource
    Private _busyOverlayHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
    Private _knowledgeHealthSplit As DevExpress.XtraEditors.SplitContainerControl
    Private _knowledgeHealthSplitterInitialized As Boolean
    ''' <summary>
    ''' True only while ReloadJoinRuleSchemaCatalogAsync runs. Its Finally clears it on every exit,
    ''' including stale or failed loads.
    ''' </summary>
    Private _isRefreshingJoinRuleSchemaCatalog As Boolean
End Class

' Layout sizes the partial files use (logical pixels).
Partial Public Class KnowledgeEditorForm
    Private Const HeaderMinimumHeight As Integer = 64
    Private Const KnowledgeGridSplitterPosition As Integer = 420
    Private Const KnowledgeHealthSplitterMinimumLogicalWidth As Integer = 320
    Private Const ContextMenuGlyphSize As Integer = 16
    Private Shared ReadOnly RestoredMinimumSize As New Size(1100, 700)
    Private Shared ReadOnly RestoredMaximumSize As New Size(1600, 1000)
End Class
