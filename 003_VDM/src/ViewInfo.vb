' Holds every saved setting of one view as a property bag, with System.ComponentModel attributes
' steering how a property grid shows it: Browsable(False) hides a property, ReadOnly(True) shows
' it greyed out, and Category and DisplayName group and label it. The constructor seeds the
' sorting, grouping, command table and chat settings from GlobalVars.VDMSettings, so that object
' must exist before any instance is built, nested VoVJobs views included. Most lists, tables and
' memory streams come from initializers, so each instance starts with its own empty ones rather
' than Nothing. No setter validates its value or updates another property.
Imports System.ComponentModel

Public Class ViewInfo

    ''' <summary>
    ''' Each chat setting object is created in the constructor with its matching BridgitChatType, so
    ''' none is Nothing on a fresh instance, though a caller may still assign Nothing later.
    ''' </summary>
    <DisplayName("Finished Reports Viewer")>
    <Category("Chats")>
    Public Property FRViewerBridgitSettings As BridgeitSettings
    <DisplayName("Finished Reports Designer")>
    <Category("Chats")>
    Public Property FRDesignerBridgitSettings As BridgeitSettings
    <DisplayName("Visualize Viewer")>
    <Category("Chats")>
    Public Property VizViewerBridgitSettings As BridgeitSettings
    ''' <summary>
    ''' This one carries the same Chats labels as the other three but Browsable(False) keeps it out
    ''' of the grid, so only three chat settings are shown.
    ''' </summary>
    <DisplayName("Visualize Designer")>
    <Category("Chats")>
    <Browsable(False)>
    Public Property VizDesignerBridgitSettings As BridgeitSettings

    ''' <summary>
    ''' These warehouse properties carry no attributes, so the grid shows them as editable under its
    ''' default category.
    ''' </summary>
    Public Property DataWarehouseSummaryAppend As Boolean
    Public Property DataWarehouseDetailsAppend As Boolean
    ''' <summary>
    ''' The two connection strings start as empty strings, but the two table names below have no
    ''' initializer and start as Nothing, so readers must allow for both.
    ''' </summary>
    Public Property DataWarehouseDetailsConnection As String = ""
    Public Property DataWarehouseSummaryConnection As String = ""
    Public Property DataWarehouseSummaryTable As String
    Public Property DataWarehouseDetailsTable As String
    Public Property DataWarehouseSummary As Boolean
    Public Property DataWarehouseDetails As Boolean
    Public Property ViewOpenend As Boolean

    ''' <summary>
    ''' Both splitters start with fixed default text and are not taken from GlobalVars, unlike the
    ''' options set in the constructor.
    ''' </summary>
    Public Property MultiQuerySplitter As String = ";;"
    Public Property MultiQueryNameSplitter As String = "MQN_As"
    Public Property TransposeSummary As Boolean
    Public Property TransposeDetail As Boolean
    Public Property DisplayFR As Boolean
    Public Property RedactQuery As Boolean = False
    ''' <summary>
    ''' Created inline, so each view gets its own empty list rather than one shared with other
    ''' views.
    ''' </summary>
    Public Property CommandTables As List(Of CTable) = New List(Of CTable)
    Public Property EmbededCommandTables As Boolean
    <Browsable(False)>
    Public Property ManageMedOption As String

    ''' <summary>
    ''' The body runs after the property initializers, so values assigned here win over any default;
    ''' CSGrouping and CSSorting have no initializer and get their value only here.
    ''' </summary>
    Public Sub New()

        'Performance Settings
        If GlobalVars.VDMSettings.CSG Then
            ' The flag is copied once, so later changes to the global CSG setting do not reach
            ' views already built; CSS below works the same way.
            Me.CSGrouping = True
        Else
            Me.CSGrouping = False
        End If
        If GlobalVars.VDMSettings.CSS Then
            Me.CSSorting = True
        Else
            Me.CSSorting = False
        End If
        ' ManageMedOption and EmbededCommandTables are likewise snapshots of the global settings
        ' taken at construction.
        Me.ManageMedOption = GlobalVars.VDMSettings.ManageMedOption
        Me.EmbededCommandTables = GlobalVars.VDMSettings.EmbeddedCommandTables
        ' Each chat type gets its own new BridgeitSettings, so the four properties never share one
        ' object when the view is built.
        Me.FRViewerBridgitSettings = New BridgeitSettings(BridgitChatType.FRViewer)
        Me.FRDesignerBridgitSettings = New BridgeitSettings(BridgitChatType.FRDesigner)
        Me.VizDesignerBridgitSettings = New BridgeitSettings(BridgitChatType.VizDesigner)
        Me.VizViewerBridgitSettings = New BridgeitSettings(BridgitChatType.VizViewer)

    End Sub

    <Browsable(False)>
    Public Property LoadedDataSet As New DataSet
    <Browsable(False)>
    Public Property NullValueText As String = ""

    'MDX
    <Browsable(False)>
    Public Property Measures As New List(Of ViewMeasures)
    <Browsable(False)>
    Public Property MDXCube As String = ""
    ''' <summary>
    ''' The MDX streams start empty at position zero; a MemoryStream reads from where the last write
    ''' left its Position, so code that writes then reads one must reset it first.
    ''' </summary>
    <Browsable(False)>
    Public Property MDXMeasureInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property MDXRowInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property MDXColumnInfo As New System.IO.MemoryStream
    ''' <summary>
    ''' ReadOnly(True) only greys these out in the property grid; code can still assign them.
    ''' </summary>
    <[ReadOnly](True)>
    <Category("Visualize")>
    Public Property RestoreBetweenSlides As Boolean
    <[ReadOnly](True)>
    <Category("Visualize")>
    Public Property VisualizeSlideShow As Boolean = False
    ''' <summary>
    ''' Both Visualize intervals are plain integers with no range check, so zero or negative values
    ''' are stored as given.
    ''' </summary>
    <[ReadOnly](True)>
    <Category("Visualize")>
    Public Property VisualizeSlideShowInterval As Integer = 30
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property NativeSQL As Boolean
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property UseAliasInQuery As Boolean = True
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property AutoDetectAceDataTypes As Boolean = False
    <[ReadOnly](True)>
    <Category("Visualize")>
    Public Property VisualizeInterval As Integer = 10
    <[ReadOnly](True)>
    <Category("Visualize")>
    Public Property VisualizeAutoRefresh As Boolean = False
    <Browsable(False)>
    Public Property MDSLinkedFields As List(Of ReportField) = New List(Of ReportField)
    <Browsable(False)>
    Public Property RealName As String = ""
    <Browsable(False)>
    Public Property AlternateSummary As New List(Of AlternateDVG)
    <Browsable(False)>
    Public Property AlternateDetails As New List(Of AlternateDVG)
    <Browsable(False)>
    Public Property SubReportLinks As New List(Of SubReportLink)
    <Browsable(False)>
    Public Property SubReports As New List(Of FRSubReport)
    ''' <summary>
    ''' ViewConnectionList holds strings and ViewConnections holds ConnectionProfile objects;
    ''' nothing in this class keeps the two in step.
    ''' </summary>
    <Browsable(False)>
    Public Property ViewConnectionList As List(Of String) = New List(Of String)
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property INORDER As Boolean = False                      'Bug Report 676
    <Browsable(False)>
    Public Property ViewExpressions As New List(Of VDMExpression)
    <Browsable(False)>
    Public Property FormulaFields As New List(Of String)
    ''' <summary>
    ''' ArrayList properties such as this one are untyped, so any object can be added and readers
    ''' must cast each item back.
    ''' </summary>
    <Browsable(False)>
    Public Property GroupTotalsInfo As New ArrayList
    <Browsable(False)>
    Public Property GroupTotals As Boolean = False
    <Browsable(False)>
    Public Property Summary As New List(Of String)
    <Browsable(False)>
    Public Property VoVSummaryType As String = ""
    <Browsable(False)>
    Public Property ViewConnections As New List(Of ConnectionProfile)
    <Browsable(False)>
    Public Property VoVColumnOrder As New ArrayList
    ''' <summary>
    ''' Each nested ViewInfo runs the same constructor, so building one also reads
    ''' GlobalVars.VDMSettings.
    ''' </summary>
    <Browsable(False)>
    Public Property VoVJobs As New List(Of ViewInfo)
    <Browsable(False)>
    Public Property VoVOption As String = ""
    <Browsable(False)>
    Public Property VoVGroupLevel As Integer = 0
    <Browsable(False)>
    Public Property IsVoV As Boolean = False
    <[ReadOnly](True)>
    <Category("Info")>
    Public Property ViewName As String = ""
    <Browsable(False)>
    Public Property EmbededExpressions As New ArrayList
    <Browsable(False)>
    Public Property SavedDetailData As New DataTable
    <Browsable(False)>
    Public Property VariableFilters As New List(Of VDMVariableFilter)
    <Browsable(False)>
    Public Property SavedParameters As New List(Of String)
    <Browsable(False)>
    Public Property GraphValueType2 As String = ""
    <Browsable(False)>
    Public Property HiddenSummaryColumns As New ArrayList
    <Browsable(False)>
    Public Property HiddenColumns As New ArrayList
    <Browsable(False)>
    Public Property GroupBy As New List(Of String)
    <Browsable(False)>
    Public Property VDMSourceTables As New List(Of VDMTable)
    <Browsable(False)>
    Public Property Visualize As New ArrayList
    <Browsable(False)>
    Public Property FinishedReport As New ArrayList
    <Browsable(False)>
    Public Property PivotInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property ChartInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property TableInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property SortingInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property SummaryInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property GroupInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property FilterInfo As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property DVGSummary As New System.IO.MemoryStream
    <Browsable(False)>
    Public Property DVGDetails As New System.IO.MemoryStream

    ''' <summary>
    ''' Backing fields for the two explicit properties below; the page count starts at 1 even while
    ''' the parameter list is empty.
    ''' </summary>
    Private m_NumberOfParameterPages As Integer = 1
    Private m_Parameters As New List(Of ViewParameter)

    ''' <summary>
    ''' No check ties this to Parameters, so zero or negative counts are also kept as given.
    ''' </summary>
    <Browsable(False)>
    Public Property NumberOfParameterPages As Integer
        Get
            Return Me.m_NumberOfParameterPages
        End Get
        Set(ByVal value As Integer)
            ' The value is stored as given, also above Parameters.Count, as prompt pages may leave
            ' gaps, and also before Parameters is filled. Example: with 2 parameters on pages 1
            ' and 3, setting 3 stores 3.
            Me.m_NumberOfParameterPages = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the live list, not a copy, so adding or removing items through it
    ''' changes this view's parameters directly.
    ''' </summary>
    <Browsable(False)>
    Public Property Parameters As List(Of ViewParameter)
        Get
            Return Me.m_Parameters
        End Get
        Set(ByVal value As List(Of ViewParameter))
            ' This swaps the list reference without re-checking NumberOfParameterPages.
            Me.m_Parameters = value
        End Set
    End Property
    ''' <summary>
    ''' DefaultControl and FinishedReportDatatable both default to "Details" but are separate
    ''' properties, so changing one leaves the other as it was.
    ''' </summary>
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property DefaultControl As String = "Details"        'User Story 926
    <Browsable(False)>
    Public Property ExpandableGroups As Boolean = False
    <Browsable(False)>
    Public Property SummaryPivotTable As Boolean = False
    <Browsable(False)>
    Public Property FinishedReportDatatable As String = "Details"
    <Browsable(False)>
    Public Property Value As String = ""
    <Browsable(False)>
    Public Property ShowDetail As Boolean = False
    <Browsable(False)>
    Public Property StateLocation As String = ""
    <Browsable(False)>
    Public Property CityLocation As String = ""
    <Browsable(False)>
    Public Property VDMNotes As String = ""
    ''' <summary>
    ''' UseAdvancedQuery and AdvancedDetails are independent; setting the flag does not fill or
    ''' clear the text.
    ''' </summary>
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property UseAdvancedQuery As Boolean = False
    <Browsable(False)>
    Public Property AdvancedDetails As String = ""
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property SelectDistinct As Boolean = False
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property SummaryOnlyView As Boolean = False       'VDM - 5472, VDM 7564
    <Browsable(False)>
    Public Property DaysBucketGrouping As String = ""
    <Browsable(False)>
    Public Property DateGroupingIndex As Integer = 0
    <Browsable(False)>
    Public Property DateGroupingOptions As String = ""
    <Browsable(False)>
    Public Property ExportAlternateRowColor As Boolean = False
    <Browsable(False)>
    Public Property ExportFirstRow As String = ""
    <Browsable(False)>
    Public Property ExportTitleLocation As String = ""
    ''' <summary>
    ''' Image width and height start at 0 and accept any integer, as nothing here checks them.
    ''' </summary>
    <Browsable(False)>
    Public Property ExportImageWidth As Integer = 0
    <Browsable(False)>
    Public Property ExportImageHeight As Integer = 0
    <Browsable(False)>
    Public Property ExportImageYAxis As String = ""
    <Browsable(False)>
    Public Property ExportImageXAxis As String = ""
    <Browsable(False)>
    Public Property ExportImage As String = ""
    <Browsable(False)>
    Public Property ExportSubTitle2 As String = ""
    <Browsable(False)>
    Public Property ExportSubTitle1 As String = ""
    <Browsable(False)>
    Public Property ExportTitle As String = ""
    <Browsable(False)>
    Public Property ChartAdvanced As Boolean = False
    ''' <summary>
    ''' The Chart2 and suffix-2 properties mirror the first chart's set below one for one with the
    ''' same defaults, except that the second set's value type is ChartValueType2 while the first
    ''' uses GraphValueType; GraphValueType2 further up is a separate property.
    ''' </summary>
    <Browsable(False)>
    Public Property Chart2BollingerBands As Boolean = False
    <Browsable(False)>
    Public Property Chart2ML5 As String = ""
    <Browsable(False)>
    Public Property Chart2ML4 As String = ""
    <Browsable(False)>
    Public Property Chart2ML3 As String = ""
    <Browsable(False)>
    Public Property Chart2ML2 As String = ""
    <Browsable(False)>
    Public Property Chart2ML1 As String = ""
    <Browsable(False)>
    Public Property Chart2DateTime As Boolean = False
    <Browsable(False)>
    Public Property Chart2ShowLegend As Boolean = False
    <Browsable(False)>
    Public Property _3D2 As Boolean = False
    <Browsable(False)>
    Public Property SmartLabels2 As Boolean = False
    <Browsable(False)>
    Public Property Animate2 As Boolean = False
    <Browsable(False)>
    Public Property ShowAvg2 As Boolean = False
    <Browsable(False)>
    Public Property SortByY2 As Boolean = False
    <Browsable(False)>
    Public Property ChartTitle2 As String = ""
    <Browsable(False)>
    Public Property ShowTrend2 As Boolean = False
    <Browsable(False)>
    Public Property ChartOption2_2 As String = ""
    <Browsable(False)>
    Public Property ChartOption1_2 As String = ""
    <Browsable(False)>
    Public Property ChartValueType2 As String = ""
    <Browsable(False)>
    Public Property ChartType2 As String = ""
    <Browsable(False)>
    Public Property Chart1BollingerBands As Boolean = False
    <Browsable(False)>
    Public Property Chart1ML5 As String = ""
    <Browsable(False)>
    Public Property Chart1ML4 As String = ""
    <Browsable(False)>
    Public Property Chart1ML3 As String = ""
    <Browsable(False)>
    Public Property Chart1ML2 As String = ""
    <Browsable(False)>
    Public Property Chart1ML1 As String = ""
    <Browsable(False)>
    Public Property Chart1DateTime As Boolean = False
    <Browsable(False)>
    Public Property Chart1ShowLegend As Boolean = False
    ''' <summary>
    ''' The leading underscore is needed because a Visual Basic identifier cannot begin with a
    ''' digit; _3D2 follows the same pattern.
    ''' </summary>
    <Browsable(False)>
    Public Property _3D As Boolean = False
    <Browsable(False)>
    Public Property SmartLabels As Boolean = False
    <Browsable(False)>
    Public Property Animate As Boolean = False
    <Browsable(False)>
    Public Property ShowAvg As Boolean = False
    <Browsable(False)>
    Public Property SortByY As Boolean = False
    <Browsable(False)>
    Public Property ChartTitle As String = ""
    <Browsable(False)>
    Public Property ShowTrend As Boolean = False
    <Browsable(False)>
    Public Property ChartOption2 As String = ""
    <Browsable(False)>
    Public Property ChartOption1 As String = ""
    <Browsable(False)>
    Public Property GraphValueType As String = ""
    <Browsable(False)>
    Public Property ChartType As String = ""
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property ReplaceNumericNulls As Boolean = True
    ''' <summary>
    ''' These two show greyed out in the grid but always hold the global CSS and CSG values copied
    ''' in the constructor until code assigns them.
    ''' </summary>
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property CSSorting As Boolean
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property CSGrouping As Boolean
    <Browsable(False)>
    Public Property HavingStatement As String = ""
    <Browsable(False)>
    Public Property FromStatement As String = ""
    <Browsable(False)>
    Public Property FormattingViewSpecific As New List(Of String)
    <Browsable(False)>
    Public Property TableLinks As New List(Of VDMTableLink)
    <Browsable(False)>
    Public Property ReportTables As New List(Of VDMTable)
    <Browsable(False)>
    Public Property AdvancedFiltering As String = ""
    <Browsable(False)>
    Public Property AdvancedFilteringPost As String = ""
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property AdvancedFilteringOption As Boolean = False
    <Browsable(False)>
    Public Property ReportFields As New List(Of ReportField)
    <[ReadOnly](True)>
    <Category("Options")>
    Public Property EmbedExpressions As Boolean = True
    ''' <summary>
    ''' TableCount starts at 0 and is not computed from ReportTables, SourceTables or
    ''' VDMSourceTables, so it changes only when assigned.
    ''' </summary>
    <Browsable(False)>
    Public Property TableCount As Integer = 0
    <Browsable(False)>
    Public Property SourceTables As New ArrayList
    ''' <summary>
    ''' The parameterless System.Version constructor gives 0.0, so a view whose version is never
    ''' assigned reads as 0.0.
    ''' </summary>
    <[ReadOnly](True)>
    <Category("Info")>
    Public Property Version As New System.Version
    ''' <summary>
    ''' Both VoV setting objects are created per instance, so each view edits its own copy.
    ''' </summary>
    <Browsable(False)>
    Public Property VoVSettings As New VoVInfo
    <Browsable(False)>
    Public Property VoVViewSettings As New VoVViewInfo

End Class
