' Holds every saved setting of one view as plain auto-properties: source tables, fields, links and
' expressions, query text, two parallel chart setups, export, gauge and map options, parameters,
' and VoV settings. The class has no methods, so other code reads and writes these properties
' directly. Each property starts with a default, so a new instance already has empty lists and
' empty strings rather than Nothing; LoadedDataSet is the only reference-typed property left as
' Nothing. The Serializable attribute lets the runtime serialize the whole object graph, nested
' lists included.
Imports Newtonsoft.Json
Imports DevExpress.XtraCharts

''' <summary>
''' Under runtime serialization, every auto-property's backing field is written out, so any type
''' added here must itself be serializable or serializing the whole object fails.
''' </summary>
<Serializable()> Public Class WRViewInfo
#Region "Properties"
    ''' <summary>
    ''' The parameterless Version constructor gives 0.0, so an instance that is never assigned a
    ''' version reads as 0.0.
    ''' </summary>
    Public Property Version As New Version
    ''' <summary>
    ''' ArrayList holds elements as Object, so readers must cast each item; the same applies to the
    ''' other ArrayList properties below.
    ''' </summary>
    Public Property SourceTables As New ArrayList  'This is a list of the tables the report was built from
    Public Property TableCount As Integer = 0      'If the number of tables change we need to re-create the base SQL
    ''' <summary>
    ''' This Boolean flag is a separate property from the EmbededExpressions list further down;
    ''' setting one does not affect the other.
    ''' </summary>
    Public Property EmbedExpressions As Boolean = True
    Public Property ReportFields As New List(Of ReportField)
    Public Property MDSLinkedFields As New List(Of ReportField)
    ''' <summary>
    ''' The flag and the AdvancedFiltering text are stored independently, so the text can be
    ''' non-empty while the option is off.
    ''' </summary>
    Public Property AdvancedFilteringOption As Boolean = False
    Public Property AdvancedFiltering As String = ""
    Public Property ReportTables As New List(Of VDMTable)
    Public Property VDMSourceTables As New List(Of VDMTable)
    Public Property TableLinks As New List(Of VDMTableLink)
    Public Property FormattingViewSpecific As New List(Of String)
    Public Property ViewExpressions As New List(Of VDMExpression)
    ''' <summary>
    ''' The From and Having clauses are kept as raw text and start empty.
    ''' </summary>
    Public Property FromStatement As String = ""
    Public Property HavingStatement As String = ""
    Public Property MDXCube As String = ""
    ''' <summary>
    ''' CSGrouping and CSSorting have no initializer, so they default to False like any unset
    ''' Boolean.
    ''' </summary>
    Public Property CSGrouping As Boolean
    Public Property CSSorting As Boolean
    Public Property UseAliasInQuery As Boolean = True
    Public Property ReplaceNumericNulls As Boolean = True
#End Region

#Region "Chart Properties"
    ''' <summary>
    ''' The first chart's settings run from here to Chart1BollingerBands; the second chart mirrors
    ''' them with a 2 suffix or a Chart2 prefix.
    ''' </summary>
    Public Property ChartType As String = ""
    Public Property GraphValueType As String = ""
    Public Property ChartOption1 As String = ""
    Public Property ChartOption2 As String = ""
    Public Property ShowTrend As Boolean = False
    Public Property ChartTitle As String = ""
    Public Property SortByY As Boolean = False
    Public Property ShowAvg As Boolean = False
    Public Property Animate As Boolean = False
    Public Property SmartLabels As Boolean = False
    Public Property _3D As Boolean = False
    Public Property Chart1ShowLegend As Boolean = False
    Public Property Chart1DateTime As Boolean = False
    Public Property Chart1ML1 As String = ""
    Public Property Chart1ML2 As String = ""
    Public Property Chart1ML3 As String = ""
    Public Property Chart1ML4 As String = ""
    Public Property Chart1ML5 As String = ""
    Public Property Chart1BollingerBands As Boolean = False
    Public Property ChartType2 As String = ""
    ''' <summary>
    ''' ChartValueType2 and GraphValueType2 are two distinct properties, both empty by default.
    ''' </summary>
    Public Property ChartValueType2 As String = ""
    Public Property ChartOption1_2 As String = ""
    Public Property ChartOption2_2 As String = ""
    Public Property ShowTrend2 As Boolean = False
    Public Property ChartTitle2 As String = ""
    Public Property GraphValueType2 As String = ""
    Public Property SortByY2 As Boolean = False
    Public Property ShowAvg2 As Boolean = False
    Public Property Animate2 As Boolean = False
    Public Property SmartLabels2 As Boolean = False
    Public Property _3D2 As Boolean = False
    Public Property Chart2ShowLegend As Boolean = False
    Public Property Chart2DateTime As Boolean = False
    Public Property Chart2ML1 As String = ""
    Public Property Chart2ML2 As String = ""
    Public Property Chart2ML3 As String = ""
    Public Property Chart2ML4 As String = ""
    Public Property Chart2ML5 As String = ""
    Public Property Chart2BollingerBands As Boolean = False

    Public Property ChartAdvanced As Boolean = False

    Public Property ExportTitle As String = ""
    Public Property ExportSubTitle1 As String = ""
    Public Property ExportSubTitle2 As String = ""
    Public Property ExportImage As String = ""
    Public Property ExportImageXAxis As String = ""
    Public Property ExportImageYAxis As String = ""
    ''' <summary>
    ''' An image height and width of 0 are the defaults when no size has been set.
    ''' </summary>
    Public Property ExportImageHeight As Integer = 0
    Public Property ExportImageWidth As Integer = 0
    Public Property ExportTitleLocation As String = ""
    Public Property ExportFirstRow As String = ""
    Public Property ExportAlternateRowColor As Boolean = False
#End Region

#Region "Date Grouping Options"
    Public Property DateGroupingOptions As String = ""
    Public Property DateGroupingIndex As Integer = 0
#End Region
    Public Property DaysBucketGrouping As String = ""
    Public Property SummaryOnlyView As Boolean = False
    Public Property SelectDistinct As Boolean = False
    Public Property AdvancedDetails As String = ""
    Public Property UseAdvancedQuery As Boolean = False
    Public Property VDMNotes As String = ""

#Region "Gauge Properties"
    Public Property GaugeValue As String = ""
    Public Property GaugeAggregate As String = ""
    Public Property GaugeTotal As Boolean = False
    ''' <summary>
    ''' Without an initializer, a Drawing.Color property starts as Color.Empty, which has IsEmpty
    ''' set and is not the same value as black.
    ''' </summary>
    Public Property GaugeBackground As Drawing.Color
    Public Property GaugeTitleColor As Drawing.Color
#End Region

#Region "Business Graphics Properties"
    Public Property CityLocation As String = ""
    Public Property StateLocation As String = ""
    Public Property ShowDetail As Boolean = False
    Public Property MapType As String = ""
    Public Property MapState As String = ""
    Public Property Value As String = ""
#End Region
    ''' <summary>
    ''' The finished-report table and the default control both start as "Details".
    ''' </summary>
    Public Property FinishedReportDatatable As String = "Details"
    Public Property SummaryPivotTable As Boolean = False
    Public Property ExpandableGroups As Boolean = False
    Public Property DefaultControl As String = "Details"

    Public Property Parameters As New List(Of ViewParameter)
    ''' <summary>
    ''' Starts at 1, so a view with parameters has one parameter page unless this is changed.
    ''' </summary>
    Public Property NumberOfParameterPages As Integer = 1
    Public Property FinishedReport As New ArrayList
    Public Property Visualize As New ArrayList
    Public Property GroupBy As New List(Of String) 'This is used for VoVs and defines what the Group By control should contian
    Public Property HiddenColumns As New ArrayList
    Public Property HiddenSummaryColumns As New ArrayList
    Public Property SavedParameters As New List(Of String)
    Public Property VariableFilters As New List(Of VDMVariableFilter)
    ''' <summary>
    ''' Starts as a DataTable with no columns or rows rather than Nothing.
    ''' </summary>
    Public Property SavedDetailData As New DataTable
    Public Property EmbededExpressions As New ArrayList
    Public Property ViewName As String = ""
    Public Property IsVoV As Boolean = False
    Public Property VoVGroupLevel As Integer = 0
    Public Property VoVOption As String = ""
    ''' <summary>
    ''' These jobs are ViewInfo objects, a different type from this class.
    ''' </summary>
    Public Property VoVJobs As New List(Of ViewInfo)
    Public Property VoVColumnOrder As New ArrayList
    Public Property VoVSummaryType As String = ""
    Public Property ViewConnections As New List(Of ConnectionProfile)
    Public Property Summary As New List(Of String)
    Public Property GroupTotals As Boolean = False
    Public Property GroupTotalsInfo As New ArrayList
    Public Property FormulaFields As New List(Of String)
    Public Property INORDER As Boolean = False
    Public Property ViewConnectionList As New List(Of String)

    Public Property SubReports As New List(Of FRSubReport)
    Public Property SubReportLinks As New List(Of SubReportLink)


#Region "Version 6 VDM Properties"
    Public Property AlternateDetails As New List(Of AlternateDVG)
    Public Property AlternateSummary As New List(Of AlternateDVG)
    Public Property VoVSettings As New VoVInfo
    Public Property VoVViewSettings As New VoVViewInfo
    Public Property RealName As String = ""
#End Region


#Region "Version 7 VDM Properties"
    Public Property VisualizeAutoRefresh As Boolean = False
    ''' <summary>
    ''' The refresh interval defaults to 10 and the slide-show interval to 30, in whatever unit
    ''' their readers apply.
    ''' </summary>
    Public Property VisualizeInterval As Integer = 10
    Public Property AutoDetectAceDataTypes As Boolean = False
    ''' <summary>
    ''' NativeSQL and RestoreBetweenSlides have no initializer and so default to False.
    ''' </summary>
    Public Property NativeSQL As Boolean
    Public Property VisualizeSlideShow As Boolean = False
    Public Property VisualizeSlideShowInterval As Integer = 30
    Public Property RestoreBetweenSlides As Boolean
#End Region

#Region "MDX Properties"
    Public Property Measures As New List(Of ViewMeasures)
#End Region

    Public Property NullValueText As String = ""
    ''' <summary>
    ''' Not pre-created, so callers must check for Nothing before using it.
    ''' </summary>
    Public Property LoadedDataSet As DataSet
End Class
