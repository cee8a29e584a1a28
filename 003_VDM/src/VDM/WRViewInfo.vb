' Holds the saved definition of a single view as one serializable settings object: the query
' inputs (tables, links, fields, expressions, filters, FROM and HAVING text), settings for two
' charts, export layout, date grouping, gauge and map options, parameters, sub-reports and the VoV
' settings and jobs. The class has no behaviour beyond its constructor. The constructor gives
' nearly every collection an empty instance and nearly every string an empty value, so a new
' object can be filled in without null checks. A few members are left at their type defaults and
' must be assigned by whoever uses them.
Imports VDM.VDMQueryInfo
Namespace VDM
''' <summary>
''' Serializable marks the auto-property backing fields for runtime serialization, so any object
''' stored in these properties must itself be serializable or serializing the whole view fails.
''' </summary>
<Serializable()> Public Class WRViewInfo
    ''' <summary>
    ''' Each List and ArrayList assigned here starts empty rather than Nothing. CSGrouping,
    ''' CSSorting, NativeSQL and RestoreBetweenSlides are not assigned and stay False.
    ''' GaugeBackground and GaugeTitleColor keep the default Color value, and LoadedDataSet stays
    ''' Nothing.
    ''' </summary>
    Sub New()
        VoVViewSettings = New VoVViewInfo
        VoVSettings = New VoVInfo
        AlternateDetails = New List(Of AlternateDVG)
        AlternateSummary = New List(Of AlternateDVG)
        ViewExpressions = New List(Of VDMExpression)
        IsVoV = False
        ViewName = ""
        RealName = ""
        ' The parameterless Version constructor gives 0.0, with Build and Revision reported as -1.
        Me.Version = New Version()
        Me.SourceTables = New ArrayList
        ' TableCount is set independently of SourceTables, and nothing in this class keeps the
        ' count in step with the list.
        Me.TableCount = 0
        ' This Boolean and the EmbededExpressions list assigned further down are separate members.
        ' Setting one does not change the other.
        Me.EmbedExpressions = True
        Me.ReportFields = New List(Of ReportField)
        Me.MDSLinkedFields = New List(Of ReportField)
        Me.AdvancedFilteringOption = False
        Me.AdvancedFiltering = ""
        Me.ReportTables = New List(Of VDMTable)
        Me.VDMSourceTables = New List(Of VDMTable)
        Me.TableLinks = New List(Of VDMTableLink)
        Me.FormattingViewSpecific = New List(Of String)
        Me.FromStatement = ""
        Me.HavingStatement = ""
        Me.MDXCube = ""
        ' Both query-building flags default to True, so a new view is set to alias columns and
        ' replace numeric nulls unless told otherwise.
        Me.UseAliasInQuery = True
        Me.ReplaceNumericNulls = True
        Me.ChartType = ""
        Me.GraphValueType = ""
        Me.ChartOption1 = ""
        Me.ChartOption2 = ""
        Me.ShowTrend = False
        Me.ChartTitle = ""
        Me.SortByY = False
        Me.ShowAvg = False
        Me.Animate = False
        Me.SmartLabels = False
        ' The leading underscore is needed because a Visual Basic identifier cannot begin with a
        ' digit.
        Me._3D = False
        Me.Chart1ShowLegend = False
        Me.Chart1DateTime = False
        Me.Chart1ML1 = ""
        Me.Chart1ML2 = ""
        Me.Chart1ML3 = ""
        Me.Chart1ML4 = ""
        Me.Chart1ML5 = ""
        Me.Chart1BollingerBands = False
        ' The second chart's settings mirror the first chart's block one for one, with a 2 suffix,
        ' so each chart's settings are stored independently.
        Me.ChartType2 = ""
        Me.ChartValueType2 = ""
        Me.ChartOption1_2 = ""
        Me.ChartOption2_2 = ""
        Me.ShowTrend2 = False
        Me.ChartTitle2 = ""
        ' GraphValueType2 and ChartValueType2 are two separate properties. Each is initialised to
        ' an empty string on its own.
        Me.GraphValueType2 = ""
        Me.SortByY2 = False
        Me.ShowAvg2 = False
        Me.Animate2 = False
        Me.SmartLabels2 = False
        Me._3D2 = False
        Me.Chart2ShowLegend = False
        Me.Chart2DateTime = False
        Me.Chart2ML1 = ""
        Me.Chart2ML2 = ""
        Me.Chart2ML3 = ""
        Me.Chart2ML4 = ""
        Me.Chart2ML5 = ""
        Me.Chart2BollingerBands = False
        Me.ChartAdvanced = False
        Me.ExportTitle = ""
        Me.ExportSubTitle1 = ""
        Me.ExportSubTitle2 = ""
        Me.ExportImage = ""
        Me.ExportImageXAxis = ""
        Me.ExportImageYAxis = ""
        ' A zero height and width is the starting state; no size is chosen until these are set.
        Me.ExportImageHeight = 0
        Me.ExportImageWidth = 0
        Me.ExportTitleLocation = ""
        Me.ExportFirstRow = ""
        Me.ExportAlternateRowColor = False
        Me.DateGroupingOptions = ""
        Me.DateGroupingIndex = 0
        Me.DaysBucketGrouping = ""
        Me.SummaryOnlyView = False
        Me.SelectDistinct = False
        Me.AdvancedDetails = ""
        Me.UseAdvancedQuery = False
        Me.VDMNotes = ""
        Me.GaugeValue = ""
        Me.GaugeAggregate = ""
        Me.GaugeTotal = False
        Me.CityLocation = ""
        Me.StateLocation = ""
        Me.ShowDetail = False
        Me.MapType = ""
        Me.MapState = ""
        Me.Value = ""
        Me.FinishedReportDatatable = ""
        Me.SummaryPivotTable = False
        Me.ExpandableGroups = False
        Me.DefaultControl = ""
        Me.Parameters = New List(Of ViewParameter)
        ' The view starts with one parameter page even though the Parameters list is still empty.
        Me.NumberOfParameterPages = 1

        Me.FinishedReport = New ArrayList
        Me.Visualize = New ArrayList
        Me.GroupBy = New List(Of String)
        Me.HiddenColumns = New ArrayList
        Me.HiddenSummaryColumns = New ArrayList
        Me.SavedParameters = New List(Of String)
        Me.VariableFilters = New List(Of VDMVariableFilter)
        ' The DataTable starts with no columns and no rows.
        Me.SavedDetailData = New DataTable
        Me.EmbededExpressions = New ArrayList
        Me.VoVGroupLevel = 0
        Me.VoVOption = ""
        ' The jobs list holds ViewInfo objects, not WRViewInfo objects.
        Me.VoVJobs = New List(Of ViewInfo)
        Me.VoVColumnOrder = New ArrayList
        Me.VoVSummaryType = ""
        Me.ViewConnections = New List(Of ConnectionProfile)
        Me.Summary = New List(Of String)
        Me.GroupTotals = False
        Me.GroupTotalsInfo = New ArrayList
        Me.FormulaFields = New List(Of String)
        Me.INORDER = False
        Me.ViewConnectionList = New List(Of String)
        Me.SubReports = New List(Of FRSubReport)
        Me.SubReportLinks = New List(Of SubReportLink)
        Me.VisualizeAutoRefresh = False
        ' Only the numbers 10 and 30 are set here; nothing in this class defines their unit.
        Me.VisualizeInterval = 10
        Me.VisualizeSlideShow = False
        Me.VisualizeSlideShowInterval = 30
        Me.Measures = New List(Of ViewMeasures)
        ' The string settings therefore end up empty, and every collection but LoadedDataSet
        ' exists once the constructor returns.
        Me.NullValueText = ""
    End Sub
    Public Property Version As Version
    Public Property SourceTables As ArrayList
    Public Property TableCount As Integer
    Public Property EmbedExpressions As Boolean
    Public Property ReportFields As List(Of ReportField)
    Public Property AdvancedFilteringOption As Boolean
    Public Property AdvancedFiltering As String
    Public Property ReportTables As List(Of VDMTable)
    Public Property VDMSourceTables As List(Of VDMTable)
    Public Property TableLinks As List(Of VDMTableLink)
    Public Property FormattingViewSpecific As List(Of String)
    Public Property ViewExpressions As List(Of VDMExpression)
    Public Property FromStatement As String
    Public Property HavingStatement As String
    ''' <summary>
    ''' Neither flag is assigned in the constructor, so both read False on a new instance.
    ''' </summary>
    Public Property CSGrouping As Boolean
    Public Property CSSorting As Boolean
    Public Property ReplaceNumericNulls As Boolean
    'Visualize
    Public Property ChartType As String
    Public Property GraphValueType As String
    Public Property ChartOption1 As String
    Public Property ChartOption2 As String
    Public Property ShowTrend As Boolean
    Public Property ChartTitle As String
    Public Property SortByY As Boolean
    Public Property ShowAvg As Boolean
    Public Property Animate As Boolean
    Public Property SmartLabels As Boolean
    ''' <summary>
    ''' The second chart's counterpart is _3D2.
    ''' </summary>
    Public Property _3D As Boolean
    Public Property Chart1ShowLegend As Boolean
    Public Property Chart1DateTime As Boolean
    Public Property Chart1ML1 As String
    Public Property Chart1ML2 As String
    Public Property Chart1ML3 As String
    Public Property Chart1ML4 As String
    Public Property Chart1ML5 As String
    Public Property Chart1BollingerBands As Boolean
    Public Property ChartType2 As String
    Public Property ChartValueType2 As String
    Public Property ChartOption1_2 As String
    Public Property ChartOption2_2 As String
    Public Property ShowTrend2 As Boolean
    Public Property ChartTitle2 As String
    Public Property SortByY2 As Boolean
    Public Property ShowAvg2 As Boolean
    Public Property Animate2 As Boolean
    Public Property SmartLabels2 As Boolean
    Public Property _3D2 As Boolean
    Public Property Chart2ShowLegend As Boolean
    Public Property Chart2DateTime As Boolean
    Public Property Chart2ML1 As String
    Public Property Chart2ML2 As String
    Public Property Chart2ML3 As String
    Public Property Chart2ML4 As String
    Public Property Chart2ML5 As String
    Public Property Chart2BollingerBands As Boolean
    Public Property ChartAdvanced As Boolean
    'Export Properties
    Public Property ExportTitle As String
    Public Property ExportSubTitle1 As String
    Public Property ExportSubTitle2 As String
    Public Property ExportImage As String
    Public Property ExportImageXAxis As String
    Public Property ExportImageYAxis As String
    Public Property ExportImageHeight As Integer
    Public Property ExportImageWidth As Integer
    Public Property ExportTitleLocation As String
    Public Property ExportFirstRow As String
    Public Property ExportAlternateRowColor As Boolean
    'DateGroup
    Public Property DateGroupingOptions As String
    Public Property DateGroupingIndex As Integer
    Public Property DaysBucketGrouping As String
    Public Property SummaryOnlyView As Boolean
    Public Property SelectDistinct As Boolean
    Public Property AdvancedDetails As String
    Public Property UseAdvancedQuery As Boolean
    Public Property VDMNotes As String
    Public Property GaugeValue As String
    Public Property GaugeAggregate As String
    Public Property GaugeTotal As Boolean
    ''' <summary>
    ''' Neither colour is assigned in the constructor, so both hold the Color structure's default
    ''' value until set.
    ''' </summary>
    Public Property GaugeBackground As Color
    Public Property GaugeTitleColor As Color
    Public Property CityLocation As String
    Public Property StateLocation As String
    Public Property ShowDetail As Boolean
    Public Property MapType As String
    Public Property MapState As String
    Public Property Value As String
    Public Property FinishedReportDatatable As String
    Public Property SummaryPivotTable As Boolean
    Public Property ExpandableGroups As Boolean
    Public Property DefaultControl As String
    Public Property Parameters As List(Of ViewParameter)
    Public Property NumberOfParameterPages As Integer
    Public Property FinishedReport As ArrayList
    Public Property Visualize As ArrayList
    Public Property GroupBy As List(Of String)
    Public Property HiddenColumns As ArrayList
    Public Property HiddenSummaryColumns As ArrayList
    ''' <summary>
    ''' This belongs with the second chart's settings even though it is declared away from that
    ''' block.
    ''' </summary>
    Public Property GraphValueType2 As String
    Public Property SavedParameters As List(Of String)
    Public Property VariableFilters As List(Of VDMVariableFilter)
    Public Property SavedDetailData As DataTable
    Public Property EmbededExpressions As ArrayList
    Public Property ViewName As String
    ''' <summary>
    ''' IsVoV starts False, while VoVSettings and VoVViewSettings are still created in the
    ''' constructor, so both objects exist whatever this flag says.
    ''' </summary>
    Public Property IsVoV As Boolean
    Public Property VoVGroupLevel As Integer
    Public Property VoVOption As String
    ''' <summary>
    ''' Each entry is a separate view object, making this the place where one view holds others.
    ''' </summary>
    Public Property VoVJobs As List(Of ViewInfo)
    Public Property VoVColumnOrder As ArrayList
    Public Property ViewConnections As List(Of ConnectionProfile)
    Public Property VoVSummaryType As String
    Public Property Summary As List(Of String)
    Public Property GroupTotals As Boolean
    Public Property GroupTotalsInfo As ArrayList
    Public Property FormulaFields As List(Of String)
    Public Property INORDER As Boolean
    Public Property ViewConnectionList As List(Of String)
    Public Property SubReports As List(Of FRSubReport)
    Public Property SubReportLinks As List(Of SubReportLink)
    Public Property AlternateDetails As List(Of AlternateDVG)
    Public Property AlternateSummary As List(Of AlternateDVG)
    Public Property VoVSettings As VoVInfo
    Public Property VoVViewSettings As VoVViewInfo
    Public Property RealName As String
    Public Property MDSLinkedFields As List(Of ReportField)
    Public Property VisualizeAutoRefresh As Boolean
    Public Property VisualizeInterval As Integer
    Public Property UseAliasInQuery As Boolean
    ''' <summary>
    ''' Not assigned in the constructor, so it reads False until set.
    ''' </summary>
    Public Property NativeSQL As Boolean
    Public Property VisualizeSlideShow As Boolean
    Public Property VisualizeSlideShowInterval As Integer
    ''' <summary>
    ''' Not assigned in the constructor, unlike the other slide-show settings, so it reads False on
    ''' a new instance.
    ''' </summary>
    Public Property RestoreBetweenSlides As Boolean
    Public Property MDXCube As String
    Public Property Measures As List(Of ViewMeasures)
    Public Property NullValueText As String
    ''' <summary>
    ''' This is the only collection-like property left as Nothing after construction, so callers
    ''' must check it or assign it before use.
    ''' </summary>
    Public Property LoadedDataSet As DataSet
End Class
End Namespace
