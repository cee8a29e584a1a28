''' <summary>
''' Plain data holders with no behaviour of their own: they carry chart settings, the outcome of
''' applying designer changes, and captured report state. A chart series owns a list of indicator
''' entries. An apply result can carry one render-failure record. A captured context wraps one
''' snapshot, which groups the layout bytes, the DataSet, the bindings and the live XtraReport.
''' Every List-typed property starts as an empty list, so callers can add to it without a null
''' check, while the object and array members start as Nothing until assigned.
''' </summary>
Public Class FinishedReportDesignerChartSeries
    Public Property name As String = ""
    Public Property viewType As String = "Bar"
    Public Property argumentField As String = ""
    Public Property valueFields As New List(Of String)
    Public Property summaryFunction As String = ""
    Public Property filterExpression As String = ""
    Public Property dateTimeMeasureUnit As String = ""
    Public Property dateTimeMeasureUnitMultiplier As Integer = 1
    Public Property labelsVisibility As String = ""
    Public Property pointSortOrder As String = ""
    Public Property pointSortKey As String = ""
    Public Property color As String = ""
    ''' <summary>
    ''' Starts at 0, while an indicator's thickness starts at 1.
    ''' </summary>
    Public Property lineThickness As Integer = 0
    Public Property indicators As New List(Of FinishedReportDesignerIndicator)
End Class

Public Class FinishedReportDesignerIndicator
    Public Property nativeType As String = "SimpleMovingAverage"
    Public Property name As String = ""
    ''' <summary>
    ''' An Integer defaulting to 3; nothing in this class limits its range.
    ''' </summary>
    Public Property pointsCount As Integer = 3
    Public Property color As String = ""
    Public Property lineThickness As Integer = 1
    Public Property showInLegend As Boolean = True
End Class

Public Class FinishedReportDesignerChartParameter
    Public Property name As String = ""
    Public Property fieldName As String = ""
    Public Property reportParameterName As String = ""
End Class

Friend Class FinishedReportDesignerApplyResult
    Public Property Success As Boolean
    ''' <summary>
    ''' Kept apart from Success, so a result can report failure and staleness independently; both
    ''' default to False.
    ''' </summary>
    Public Property StaleState As Boolean
    Public Property ErrorMessage As String = ""
    Public Property StatusMarkdown As String = ""
    Public Property Revision As String = ""
    Public Property PageCount As Integer
    Public Property AppliedOperationCount As Integer
    Public Property RenderedPages As New List(Of Byte())
    Public Property PreviewCoverage As New List(Of String)
    Public Property RenderedText As String = ""
    Public Property LayoutGeometry As String = ""
    Public Property ArithmeticEvidence As New List(Of Object)
    Public Property ExportEvidence As New List(Of Object)
    Public Property ScriptEvidence As New List(Of Object)
    Public Property RuntimeCompatibilityIssues As New List(Of String)
    Public Property RenderDiagnostics As New List(Of Object)
    ''' <summary>
    ''' Stays Nothing unless a failure record is attached, so readers must check it before use.
    ''' </summary>
    Public Property RenderFailure As FinishedReportDesignerRenderFailure
    Friend Property LocalExceptionStack As String = ""
    Public Property CandidateId As String = ""
End Class

Friend Class FinishedReportDesignerRenderFailure
    ''' <summary>
    ''' With these defaults, a failure record created without further settings reports the
    ''' validation phase and the report component.
    ''' </summary>
    Public Property Phase As String = "validation"
    Public Property Component As String = "report"
    Public Property ExceptionType As String = ""
    Public Property Message As String = ""
    Public Property ElapsedSeconds As Double
    Public Property RowsVisited As Long
    Public Property Pages As Integer
    ''' <summary>
    ''' Long leaves room for byte counts above the Integer range; GdiHandles, below, is unsigned and
    ''' cannot hold a negative count.
    ''' </summary>
    Public Property PrivateBytes As Long
    Public Property GdiHandles As UInteger
End Class

Friend Class FinishedReportDesignerSnapshot
    Public Property Revision As String = ""
    Public Property ContentRevision As String = ""
    Public Property Context As String = ""
    Public Property Layout As Byte()
    Public Property Data As System.Data.DataSet
    Public Property Bindings As FinishedReportDesignerBoundData
    Public Property ActiveReport As DevExpress.XtraReports.UI.XtraReport
    Public Property ActiveView As ViewInfo
    Public Property DataMember As String = ""
    Public Property ConnectionName As String = ""
    Public Property IsReadOnly As Boolean
End Class

Friend Class FinishedReportDesignerCapturedContext
    ''' <summary>
    ''' Fields rather than properties, with no initializers, so each is Nothing until assigned.
    ''' </summary>
    Friend Snapshot As FinishedReportDesignerSnapshot
    Friend Filtered As DataTable
    Friend Metadata As String()
    Friend Payload As Object
    Friend Guidance As String
    Friend AttachmentId As String
    Friend UndoRevision As String
End Class

Friend NotInheritable Class FinishedReportDesignerRecoveryDraft
    Friend Property Id As String
    Friend Property Revision As String
    ''' <summary>
    ''' Array with no initializer, so it is Nothing rather than empty until set.
    ''' </summary>
    Friend Property MissingEvidence As String()
    Friend Property Observations As String
End Class
