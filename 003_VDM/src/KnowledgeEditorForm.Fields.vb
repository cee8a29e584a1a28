' State fields that the KnowledgeEditorForm partial files read and set but no file declared.
Partial Public Class KnowledgeEditorForm
    Private _profile As ConnectionKnowledgeProfile
    Private _lastKnowledgeHealthReport As ReportBuilderKnowledgeHealthReport
    Private _suppressKnowledgeSelectionOperations As Boolean
    Private _knowledgeRevalidationCancellation As System.Threading.CancellationTokenSource
    Private _busyOverlayHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
    Private _knowledgeHealthSplit As DevExpress.XtraEditors.SplitContainerControl
    Private _knowledgeHealthSplitterInitialized As Boolean
    Private _isRefreshingJoinRuleSchemaCatalog As Boolean
End Class
