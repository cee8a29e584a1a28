' Holds the saved settings of one report view as a property bag. It covers source tables and
' links, fields, filters, grouping, two chart slots, export layout, parameters, data warehouse
' output, and several MemoryStream blobs of grid, filter, sort, chart and pivot state. Every
' property except NumberOfParameterPages just reads or writes its backing field, so list and
' stream properties hand out the live objects, and setters swap references without copying or null
' checks. Construction first runs all field initializers, some of which read CF.DBConfig and
' General.GetText, and then the constructor body copies more CF.DBConfig values.
' NumberOfParameterPages is clamped against the current Parameters count, so Parameters has to be
' filled before that value is assigned.
Namespace VDM
Public Class ViewInfo
    ''' <summary>
    ''' System.Version's parameterless constructor yields 0.0, with Build and Revision at -1. A view
    ''' whose Version is never assigned therefore reports 0.0 rather than Nothing.
    ''' </summary>
    Private m_Version As System.Version = New System.Version()
    ''' <summary>
    ''' This is an untyped ArrayList, kept apart from the typed VDMSourceTables list. Nothing in
    ''' this class copies entries between the two or keeps them in step.
    ''' </summary>
    Private m_SourceTables As ArrayList = New ArrayList()
    ''' <summary>
    ''' This is a plain stored number, not computed from SourceTables or ReportTables. It only
    ''' matches those lists if callers update it along with them.
    ''' </summary>
    Private m_TableCount As Integer = 0
    ''' <summary>
    ''' This Boolean defaults to True and is a different member from the ArrayList
    ''' m_EmbededExpressions further down. The two names differ only in the spelling "Embed" versus
    ''' "Embeded".
    ''' </summary>
    Private m_EmbedExpressions As Boolean = True
    ''' <summary>
    ''' Every List and ArrayList field in this class starts as an empty instance, not Nothing.
    ''' Callers can Add without a null check unless a setter later assigns Nothing.
    ''' </summary>
    Private m_ReportFields As Generic.List(Of ReportField) = New Generic.List(Of ReportField)
    ''' <summary>
    ''' This flag and the two text fields below are independent. Setting AdvancedFilteringOption
    ''' neither fills nor clears AdvancedFiltering or AdvancedFilteringPost.
    ''' </summary>
    Private m_AdvancedFilteringOption As Boolean = False
    Private m_AdvancedFiltering As String = ""
    Private m_AdvancedFilteringPost As String = ""
    ''' <summary>
    ''' ReportTables and VDMSourceTables share the element type VDMTable but are separate lists. The
    ''' same VDMTable object can sit in both, and removing it from one leaves the other untouched.
    ''' </summary>
    Private m_ReportTables As System.Collections.Generic.List(Of VDMTable) = New System.Collections.Generic.List(Of VDMTable)
    Private m_VDMSourceTables As System.Collections.Generic.List(Of VDMTable) = New System.Collections.Generic.List(Of VDMTable)
    ''' <summary>
    ''' Links are held only as a list here. No check ties a VDMTableLink to a table in ReportTables
    ''' or VDMSourceTables.
    ''' </summary>
    Private m_TableLinks As System.Collections.Generic.List(Of VDMTableLink) = New System.Collections.Generic.List(Of VDMTableLink)
    Private m_FormattingViewSpecific As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' FromStatement and HavingStatement start as empty strings and are only stored. This class
    ''' never builds them from TableLinks, GroupBy or Summary.
    ''' </summary>
    Private m_FromStatement As String = ""
    Private m_HavingStatement As String = ""
    ''' <summary>
    ''' These two have no initializer, so they hold False until the constructor body assigns them
    ''' from CF.DBConfig.
    ''' </summary>
    Private m_CSGrouping As Boolean
    Private m_CSSorting As Boolean
    ''' <summary>
    ''' This is one of the few flags that start True, together with EmbedExpressions and
    ''' UseAliasInQuery. Code that treats a fresh instance as all-False would misread these three.
    ''' </summary>
    Private m_ReplaceNumericNulls As Boolean = True
    ''' <summary>
    ''' The fields from here through m_Chart1BollingerBands form the first chart slot. The block
    ''' from m_ChartType2 to m_Chart2BollingerBands mirrors it with a "2" suffix or a "Chart2"
    ''' prefix, and the two slots share no storage.
    ''' </summary>
    Private m_ChartType As String = ""
    Private m_GraphValueType As String = ""
    Private m_ChartOption1 As String = ""
    Private m_ChartOption2 As String = ""
    Private m_ShowTrend As Boolean = False
    Private m_ChartTitle As String = ""
    Private m_SortByY As Boolean = False
    Private m_ShowAvg As Boolean = False
    Private m_Animate As Boolean = False
    Private m_SmartLabels As Boolean = False
    Private m_3D As Boolean = False
    Private m_Chart1ShowLegend As Boolean = False
    Private m_Chart1DateTime As Boolean = False
    ''' <summary>
    ''' The five ML strings per slot are separate fields, not a list. Adding a sixth means a new
    ''' field and property in both slots.
    ''' </summary>
    Private m_Chart1ML1 As String = ""
    Private m_Chart1ML2 As String = ""
    Private m_Chart1ML3 As String = ""
    Private m_Chart1ML4 As String = ""
    Private m_Chart1ML5 As String = ""
    Private m_Chart1BollingerBands As Boolean = False
    ''' <summary>
    ''' The second slot has both m_ChartValueType2 here and m_GraphValueType2 further down. The
    ''' first slot has only m_GraphValueType, so the second slot has one more value-type string than
    ''' the first.
    ''' </summary>
    Private m_ChartType2 As String = ""
    Private m_ChartValueType2 As String = ""
    Private m_ChartOption1_2 As String = ""
    Private m_ChartOption2_2 As String = ""
    Private m_ShowTrend2 As Boolean = False
    Private m_ChartTitle2 As String = ""
    Private m_SortByY2 As Boolean = False
    Private m_ShowAvg2 As Boolean = False
    Private m_Animate2 As Boolean = False
    Private m_SmartLabels2 As Boolean = False
    Private m_3D2 As Boolean = False
    Private m_Chart2ShowLegend As Boolean = False
    Private m_Chart2DateTime As Boolean = False
    Private m_Chart2ML1 As String = ""
    Private m_Chart2ML2 As String = ""
    Private m_Chart2ML3 As String = ""
    Private m_Chart2ML4 As String = ""
    Private m_Chart2ML5 As String = ""
    Private m_Chart2BollingerBands As Boolean = False
    ''' <summary>
    ''' This single flag is not split by slot, so it applies to the instance as a whole rather than
    ''' to either chart's field set.
    ''' </summary>
    Private m_ChartAdvanced As Boolean = False
    Private m_ExportTitle As String = ""
    Private m_ExportSubTitle1 As String = ""
    Private m_ExportSubTitle2 As String = ""
    Private m_ExportImage As String = ""
    Private m_ExportImageXAxis As String = ""
    Private m_ExportImageYAxis As String = ""
    ''' <summary>
    ''' Height and width start at 0 and are stored without range checks. Zero or negative sizes pass
    ''' through unchanged.
    ''' </summary>
    Private m_ExportImageHeight As Integer = 0
    Private m_ExportImageWidth As Integer = 0
    Private m_ExportTitleLocation As String = ""
    Private m_ExportFirstRow As String = ""
    Private m_ExportAlternateRowColor As Boolean = False
    ''' <summary>
    ''' The options text and the index are stored apart. Nothing checks that DateGroupingIndex
    ''' points inside whatever DateGroupingOptions holds.
    ''' </summary>
    Private m_DateGroupingOptions As String = ""
    Private m_DateGroupingIndex As Integer = 0
    Private m_DaysBucketGrouping As String = ""
    Private m_SummaryOnlyView As Boolean = False
    Private m_SelectDistinct As Boolean = False
    Private m_AdvancedDetails As String = ""
    Private m_UseAdvancedQuery As Boolean = False
    Private m_VDMNotes As String = ""
    Private m_CityLocation As String = ""
    Private m_StateLocation As String = ""
    Private m_ShowDetail As Boolean = False
    Private m_Value As String = ""
    ''' <summary>
    ''' This and m_DefaultControl are set from General.GetText with the same id, so a new instance
    ''' starts with both strings equal. The call runs once per construction.
    ''' </summary>
    Private m_FinishedReportDatatable As String = General.GetText(18175)
    Private m_SummaryPivotTable As Boolean = False
    Private m_ExpandableGroups As Boolean = False
    Private m_DefaultControl As String = General.GetText(18175)
    ''' <summary>
    ''' The NumberOfParameterPages setter reads this list's Count. The initializer makes sure the
    ''' list exists before any assignment to that property.
    ''' </summary>
    Private m_Parameters As New System.Collections.Generic.List(Of ViewParameter)
    ''' <summary>
    ''' The initializer writes 1 straight into the field and skips the property's clamp. A new view
    ''' therefore has 1 page while Parameters is still empty.
    ''' </summary>
    Private m_NumberOfParameterPages As Integer = 1
    ''' <summary>
    ''' Each stream field gets its own empty MemoryStream. The property returns that same instance,
    ''' so every reader shares one Position, and reading to the end leaves the next reader at the
    ''' end unless it seeks back.
    ''' </summary>
    Private m_DVGDetails As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_DVGSummary As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_FilterInfo As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_GroupInfo As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_SummaryInfo As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_SortingInfo As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_TableInfo As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_ChartInfo As IO.MemoryStream = New System.IO.MemoryStream()
    Private m_PivotInfo As IO.MemoryStream = New System.IO.MemoryStream()
    ''' <summary>
    ''' FinishedReport and Visualize are untyped ArrayLists. Element types are not enforced here, so
    ''' readers must cast whatever they find.
    ''' </summary>
    Private m_FinishedReport As System.Collections.ArrayList = New ArrayList()
    Private m_Visualize As System.Collections.ArrayList = New ArrayList()
    Private m_GroupBy As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Hidden columns are tracked in two separate lists, one for the detail grid state and one for
    ''' the summary. Adding a column to one doesn't affect the other.
    ''' </summary>
    Private m_HiddenColumns As System.Collections.ArrayList = New ArrayList()
    Private m_HiddenSummaryColumns As System.Collections.ArrayList = New ArrayList()
    ''' <summary>
    ''' This field is declared apart from the other second-slot chart fields but is read and written
    ''' only through GraphValueType2. It is distinct from m_ChartValueType2.
    ''' </summary>
    Private m_GraphValueType2 As String = ""
    Private m_SavedParameters As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
    Private m_VariableFilters As System.Collections.Generic.List(Of VDMVariableFilter) = New System.Collections.Generic.List(Of VDMVariableFilter)
    ''' <summary>
    ''' This starts as a new empty DataTable, whereas m_LoadedDataSet further down starts as
    ''' Nothing. Callers can read Rows.Count here without a null check, but not on LoadedDataSet.
    ''' </summary>
    Private m_SavedDetailData As System.Data.DataTable = New System.Data.DataTable()
    Private m_EmbededExpressions As ArrayList = New ArrayList()
    Private m_ViewName As String = ""
    ''' <summary>
    ''' IsVoV is a plain flag. It is not derived from VoVJobs being non-empty, so the flag and the
    ''' list can disagree.
    ''' </summary>
    Private m_IsVoV As Boolean = False
    ''' <summary>
    ''' VB runs every instance field initializer before this body, including the fields declared
    ''' textually after it. By the time these lines run, m_EmbededCommandTables and the
    ''' GetText-based strings already hold their values.
    ''' </summary>
    Public Sub New()
        ' The If/Else maps the CF.DBConfig.CSG test onto True or False. Assigning through
        ' CSGrouping is the same as writing m_CSGrouping, because that setter does nothing else.
        If CF.DBConfig.CSG Then
            CSGrouping = True
        Else
            CSGrouping = False
        End If
        ' CSSorting follows the same pattern from CF.DBConfig.CSS. The value is read once here, so
        ' later changes to CF.DBConfig do not reach instances that already exist.
        If CF.DBConfig.CSS Then
            CSSorting = True
        Else
            CSSorting = False
        End If
        ' The string is copied by reference at construction. Because .NET strings are immutable,
        ' later reassignments of CF.DBConfig.ManageMedOption leave this instance's value
        ' unchanged.
        ManageMedOption = CF.DBConfig.ManageMedOption
    End Sub
    Private m_VoVGroupLevel As Integer = 0
    Private m_VoVOption As String = ""
    ''' <summary>
    ''' VoVJobs holds further ViewInfo instances. Each one's own list starts empty, so constructing
    ''' a ViewInfo never recurses into building children.
    ''' </summary>
    Private m_VoVJobs As New Generic.List(Of ViewInfo)
    Private m_VoVColumnOrder As New ArrayList
    Private m_VoVSummaryType As String = ""
    ''' <summary>
    ''' ViewConnections holds ConnectionProfile objects, while ViewConnectionList further down holds
    ''' plain strings. The two lists are independent and nothing keeps them aligned.
    ''' </summary>
    Private m_ViewConnections As New System.Collections.Generic.List(Of ConnectionProfile)
    Private m_Summary As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
    Private m_GroupTotals As Boolean = False
    ''' <summary>
    ''' GroupTotalsInfo is an untyped ArrayList kept separately from the GroupTotals flag. Turning
    ''' the flag off does not clear this list.
    ''' </summary>
    Private m_GroupTotalsInfo As System.Collections.ArrayList = New ArrayList()
    Private m_FormulaFields As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
    Private m_ViewExpressions As System.Collections.Generic.List(Of VDMExpression) = New System.Collections.Generic.List(Of VDMExpression)
    Private m_INORDER As Boolean = False
    Private m_ViewConnectionList As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
    Private m_SubReports As System.Collections.Generic.List(Of FRSubReport) = New System.Collections.Generic.List(Of FRSubReport)
    Private m_SubReportLinks As System.Collections.Generic.List(Of SubReportLink) = New System.Collections.Generic.List(Of SubReportLink)
    Private m_AlternateDetails As List(Of AlternateDVG) = New Generic.List(Of AlternateDVG)
    Private m_AlternateSummary As List(Of AlternateDVG) = New Generic.List(Of AlternateDVG)
    ''' <summary>
    ''' Both settings objects are created with New for every ViewInfo. A fresh instance always has
    ''' non-null VoVSettings and VoVViewSettings until a setter assigns Nothing.
    ''' </summary>
    Private m_VoVSettings As New VoVInfo
    Private m_VoVViewSettings As New VoVViewInfo
    Private m_RealName As String = ""
    Private m_MDSLinkedFields As List(Of ReportField) = New Generic.List(Of ReportField)
    Private m_VisualizeAutoRefresh As Boolean = False
    ''' <summary>
    ''' The defaults are 10 here and 30 for m_VisualizeSlideShowInterval. Both are stored without
    ''' range checks, so 0 or negative values pass through.
    ''' </summary>
    Private m_VisualizeInterval As Integer = 10
    Private m_UseAliasInQuery As Boolean = True
    ''' <summary>
    ''' This field and m_RestoreBetweenSlides have no initializer, so both start False.
    ''' </summary>
    Private m_NativeSQL As Boolean
    Private m_VisualizeSlideShow As Boolean = False
    Private m_VisualizeSlideShowInterval As Integer = 30
    Private m_RestoreBetweenSlides As Boolean
    ''' <summary>
    ''' These three streams are separate from the grid-state streams above. They follow the same
    ''' sharing rule: one instance per property, with a single shared Position.
    ''' </summary>
    Private m_MDXColumnInfo As New IO.MemoryStream
    Private m_MDXRowInfo As New IO.MemoryStream
    Private m_MDXMeasureInfo As New IO.MemoryStream
    Private m_MDXCube As String = ""
    Private m_Measures As List(Of ViewMeasures) = New Generic.List(Of ViewMeasures)
    Private m_NullValueText As String = ""
    ''' <summary>
    ''' This has no initializer, so a new instance has LoadedDataSet = Nothing until something
    ''' assigns it.
    ''' </summary>
    Private m_LoadedDataSet As DataSet
    ''' <summary>
    ''' This is declared without a value and is filled by the constructor body from
    ''' CF.DBConfig.ManageMedOption.
    ''' </summary>
    Private m_ManageMedOption As String
    ''' <summary>
    ''' This reads CF.DBConfig.EmbeddedCommandTables in the field initializer rather than in the
    ''' constructor body. Either way the value is a snapshot taken during construction.
    ''' </summary>
    Private m_EmbededCommandTables As Boolean = CF.DBConfig.EmbeddedCommandTables
    Private m_CommandTables As Generic.List(Of CTable) = New Generic.List(Of CTable)
    Private m_RedactQuery As Boolean = False
    Private m_DisplayFR As Boolean
    ''' <summary>
    ''' The two NLQ strings have no initializer, so they start as Nothing. Most other string fields
    ''' here start as "", so callers must test for Nothing before calling string methods on these.
    ''' </summary>
    Private m_NLQQuestion As String
    Private m_NLQResult As String
    Private m_UseNLQ As Boolean
    Private m_TransposeDetail As Boolean
    Private m_TransposeSummary As Boolean
    ''' <summary>
    ''' Both splitters come from General.GetText at construction. Setting either property later
    ''' changes only this instance.
    ''' </summary>
    Private m_MultiQuerySplitter As String = General.GetText(117358)
    Private m_MultiQueryNameSplitter As String = General.GetText(117363)
    Private m_ViewOpenend As Boolean
    Private m_DataWarehouseDetails As Boolean
    Private m_DataWarehouseSummary As Boolean
    ''' <summary>
    ''' The two warehouse table names start as Nothing, while the two connection fields below start
    ''' as "". A String.IsNullOrEmpty test covers both states.
    ''' </summary>
    Private m_DataWarehouseDetailsTable As String
    Private m_DataWarehouseSummaryTable As String
    Private m_DataWarehouseSummaryConnection As String = ""
    Private m_DataWarehouseDetailsConnection As String = ""
    ''' <summary>
    ''' The two append flags start False. Each pairs with the matching Details or Summary flag,
    ''' table and connection, but no setter here checks the others.
    ''' </summary>
    Private m_DataWarehouseDetailsAppend As Boolean
    Private m_DataWarehouseSummaryAppend As Boolean

#Region "properties"

    ''' <summary>
    ''' The data warehouse properties come in Details/Summary sets of flag, table, connection and
    ''' append. Each setter stores only its own field, so DataWarehouseSummary can be True while
    ''' DataWarehouseSummaryTable is still Nothing.
    ''' </summary>
    Public Property DataWarehouseSummaryAppend As Boolean
        Get
            Return m_DataWarehouseSummaryAppend
        End Get
        Set(value As Boolean)
            m_DataWarehouseSummaryAppend = value
        End Set
    End Property

    Public Property DataWarehouseDetailsAppend As Boolean
        Get
            Return m_DataWarehouseDetailsAppend
        End Get
        Set(value As Boolean)
            m_DataWarehouseDetailsAppend = value
        End Set
    End Property

    Public Property DataWarehouseDetailsConnection As String
        Get
            Return m_DataWarehouseDetailsConnection
        End Get
        Set(value As String)
            m_DataWarehouseDetailsConnection = value
        End Set
    End Property

    Public Property DataWarehouseSummaryConnection As String
        Get
            Return m_DataWarehouseSummaryConnection
        End Get
        Set(value As String)
            m_DataWarehouseSummaryConnection = value
        End Set
    End Property

    Public Property DataWarehouseSummaryTable As String
        Get
            Return m_DataWarehouseSummaryTable
        End Get
        Set(value As String)
            m_DataWarehouseSummaryTable = value
        End Set
    End Property

    Public Property DataWarehouseDetailsTable As String
        Get
            Return m_DataWarehouseDetailsTable
        End Get
        Set(value As String)
            m_DataWarehouseDetailsTable = value
        End Set
    End Property

    Public Property DataWarehouseSummary As Boolean
        Get
            Return m_DataWarehouseSummary
        End Get
        Set(value As Boolean)
            m_DataWarehouseSummary = value
        End Set
    End Property

    Public Property DataWarehouseDetails As Boolean
        Get
            Return m_DataWarehouseDetails
        End Get
        Set(value As Boolean)
            m_DataWarehouseDetails = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is stored only. Nothing in this class sets it when the view is built or loaded.
    ''' </summary>
    Public Property ViewOpenend As Boolean
        Get
            Return m_ViewOpenend
        End Get
        Set(value As Boolean)
            m_ViewOpenend = value
        End Set
    End Property

    ''' <summary>
    ''' Any string is accepted, including "" or Nothing. There is no check that MultiQuerySplitter
    ''' differs from MultiQueryNameSplitter.
    ''' </summary>
    Public Property MultiQuerySplitter As String
        Get
            Return m_MultiQuerySplitter
        End Get
        Set(value As String)
            m_MultiQuerySplitter = value
        End Set
    End Property

    Public Property MultiQueryNameSplitter As String
        Get
            Return m_MultiQueryNameSplitter
        End Get
        Set(value As String)
            m_MultiQueryNameSplitter = value
        End Set
    End Property

    ''' <summary>
    ''' TransposeSummary and TransposeDetail are independent flags, so either, both or neither can
    ''' be on.
    ''' </summary>
    Public Property TransposeSummary As Boolean
        Get
            Return m_TransposeSummary
        End Get
        Set(value As Boolean)
            m_TransposeSummary = value
        End Set
    End Property

    Public Property TransposeDetail As Boolean
        Get
            Return m_TransposeDetail
        End Get
        Set(value As Boolean)
            m_TransposeDetail = value
        End Set
    End Property

    Public Property UseNLQ As Boolean
        Get
            Return m_UseNLQ
        End Get
        Set(value As Boolean)
            m_UseNLQ = value
        End Set
    End Property

    ''' <summary>
    ''' The getter can return Nothing, because the backing field has no initializer. This applies
    ''' until some code stores a result.
    ''' </summary>
    Public Property NLQResult As String
        Get
            Return m_NLQResult
        End Get
        Set(value As String)
            m_NLQResult = value
        End Set
    End Property

    Public Property NLQQuestion As String
        Get
            Return m_NLQQuestion
        End Get
        Set(value As String)
            m_NLQQuestion = value
        End Set
    End Property

    Public Property DisplayFR As Boolean
        Get
            Return m_DisplayFR
        End Get
        Set(value As Boolean)
            m_DisplayFR = value
        End Set
    End Property

    Public Property RedactQuery As Boolean
        Get
            Return m_RedactQuery
        End Get
        Set(value As Boolean)
            m_RedactQuery = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live list, so Add or Remove on it changes this view. Replacing the
    ''' list through the setter does not touch the EmbededCommandTables flag.
    ''' </summary>
    Public Property CommandTables As Generic.List(Of CTable)
        Get
            Return m_CommandTables
        End Get
        Set(value As Generic.List(Of CTable))
            m_CommandTables = value
        End Set
    End Property

    Public Property EmbededCommandTables As Boolean
        Get
            Return m_EmbededCommandTables
        End Get
        Set(value As Boolean)
            m_EmbededCommandTables = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides a property from designer grids such as PropertyGrid only. Code can
    ''' still read and write it normally.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property ManageMedOption() As String
        Get
            Return Me.m_ManageMedOption
        End Get
        Set(ByVal Value As String)
            Me.m_ManageMedOption = Value
        End Set
    End Property

    ''' <summary>
    ''' This may return Nothing on a new instance. Unlike SavedDetailData, no empty default is
    ''' created.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property LoadedDataSet As DataSet
        Get
            Return m_LoadedDataSet
        End Get
        Set(value As DataSet)
            m_LoadedDataSet = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property NullValueText As String
        Get
            Return m_NullValueText
        End Get
        Set(value As String)
            m_NullValueText = value
        End Set
    End Property

    ''' <summary>
    ''' This returns the live list. Assigning Nothing through the setter means later Measures.Add
    ''' calls throw NullReferenceException.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Measures As List(Of ViewMeasures)
        Get
            Return m_Measures
        End Get
        Set(value As List(Of ViewMeasures))
            m_Measures = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MDXCube As String
        Get
            Return m_MDXCube
        End Get
        Set(value As String)
            m_MDXCube = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MDXMeasureInfo As IO.MemoryStream
        Get
            Return m_MDXMeasureInfo
        End Get
        Set(value As IO.MemoryStream)
            m_MDXMeasureInfo = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MDXRowInfo As IO.MemoryStream
        Get
            Return m_MDXRowInfo
        End Get
        Set(value As IO.MemoryStream)
            m_MDXRowInfo = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MDXColumnInfo As IO.MemoryStream
        Get
            Return m_MDXColumnInfo
        End Get
        Set(value As IO.MemoryStream)
            m_MDXColumnInfo = value
        End Set
    End Property

    ''' <summary>
    ''' ReadOnly(True) only tells designer grids to show the value as not editable. The setter below
    ''' still runs when code assigns it.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Visualize"), System.ComponentModel.ReadOnly(True)>
    Public Property RestoreBetweenSlides As Boolean
        Get
            Return m_RestoreBetweenSlides
        End Get
        Set(value As Boolean)
            m_RestoreBetweenSlides = value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Visualize"), System.ComponentModel.ReadOnly(True)>
    Public Property VisualizeSlideShow As Boolean
        Get
            Return m_VisualizeSlideShow
        End Get
        Set(value As Boolean)
            m_VisualizeSlideShow = value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as given, with no lower bound. A caller that uses it as a timer period
    ''' must handle 0 or negative values itself.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Visualize"), System.ComponentModel.ReadOnly(True)>
    Public Property VisualizeSlideShowInterval As Integer
        Get
            Return m_VisualizeSlideShowInterval
        End Get
        Set(value As Integer)
            m_VisualizeSlideShowInterval = value
        End Set
    End Property

    ''' <summary>
    ''' NativeSQL starts False because its field has no initializer. UseAliasInQuery, next, starts
    ''' True.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property NativeSQL As Boolean
        Get
            Return m_NativeSQL
        End Get
        Set(value As Boolean)
            m_NativeSQL = value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property UseAliasInQuery As Boolean
        Get
            Return m_UseAliasInQuery
        End Get
        Set(value As Boolean)
            m_UseAliasInQuery = value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Visualize"), System.ComponentModel.ReadOnly(True)>
    Public Property VisualizeInterval As Integer
        Get
            Return m_VisualizeInterval
        End Get
        Set(value As Integer)
            m_VisualizeInterval = value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Visualize"), System.ComponentModel.ReadOnly(True)>
    Public Property VisualizeAutoRefresh As Boolean
        Get
            Return m_VisualizeAutoRefresh
        End Get
        Set(value As Boolean)
            m_VisualizeAutoRefresh = value
        End Set
    End Property

    ''' <summary>
    ''' This is a second ReportField list, separate from ReportFields. A ReportField object can be
    ''' referenced from both, and edits to that object show through either list.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property MDSLinkedFields As List(Of ReportField)
        Get
            Return m_MDSLinkedFields
        End Get
        Set(value As List(Of ReportField))
            m_MDSLinkedFields = value
        End Set
    End Property

    ''' <summary>
    ''' RealName and ViewName are separate strings. Neither is derived from or updated by the other.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property RealName As String
        Get
            Return m_RealName
        End Get
        Set(value As String)
            m_RealName = value
        End Set
    End Property

    ''' <summary>
    ''' The summary and detail alternates are separate lists of AlternateDVG, each starting empty.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property AlternateSummary As List(Of AlternateDVG)
        Get
            Return m_AlternateSummary
        End Get
        Set(value As List(Of AlternateDVG))
            m_AlternateSummary = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property AlternateDetails As List(Of AlternateDVG)
        Get
            Return m_AlternateDetails
        End Get
        Set(value As List(Of AlternateDVG))
            m_AlternateDetails = value
        End Set
    End Property

    ''' <summary>
    ''' SubReportLinks and SubReports are stored apart. No check here ties a link to an entry in
    ''' SubReports.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SubReportLinks As System.Collections.Generic.List(Of SubReportLink)
        Get
            Return m_SubReportLinks
        End Get
        Set(value As System.Collections.Generic.List(Of SubReportLink))
            m_SubReportLinks = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SubReports As System.Collections.Generic.List(Of FRSubReport)
        Get
            Return m_SubReports
        End Get
        Set(value As System.Collections.Generic.List(Of FRSubReport))
            m_SubReports = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ViewConnectionList As System.Collections.Generic.List(Of String)
        Get
            Return m_ViewConnectionList
        End Get
        Set(value As System.Collections.Generic.List(Of String))
            m_ViewConnectionList = value
        End Set
    End Property
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property INORDER As Boolean
        Get
            Return m_INORDER
        End Get
        Set(value As Boolean)
            m_INORDER = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ViewExpressions As System.Collections.Generic.List(Of VDMExpression)
        Get
            Return m_ViewExpressions
        End Get
        Set(value As System.Collections.Generic.List(Of VDMExpression))
            m_ViewExpressions = value
        End Set
    End Property

    ''' <summary>
    ''' FormulaFields holds strings, while ViewExpressions above holds VDMExpression objects.
    ''' Nothing here converts between them.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property FormulaFields As System.Collections.Generic.List(Of String)
        Get
            Return m_FormulaFields
        End Get
        Set(value As System.Collections.Generic.List(Of String))
            m_FormulaFields = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property GroupTotalsInfo As ArrayList
        Get
            Return m_GroupTotalsInfo
        End Get
        Set(value As ArrayList)
            m_GroupTotalsInfo = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is independent of GroupTotalsInfo, so clearing it leaves that list's entries in
    ''' place.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property GroupTotals As Boolean
        Get
            Return m_GroupTotals
        End Get
        Set(value As Boolean)
            m_GroupTotals = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Summary As Generic.List(Of String)
        Get
            Return m_Summary
        End Get
        Set(value As Generic.List(Of String))
            m_Summary = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property VoVSummaryType As String
        Get
            Return m_VoVSummaryType
        End Get
        Set(value As String)
            m_VoVSummaryType = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ViewConnections As System.Collections.Generic.List(Of ConnectionProfile)
        Get
            Return m_ViewConnections
        End Get
        Set(value As System.Collections.Generic.List(Of ConnectionProfile))
            m_ViewConnections = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property VoVColumnOrder As ArrayList
        Get
            Return m_VoVColumnOrder
        End Get
        Set(value As ArrayList)
            m_VoVColumnOrder = value
        End Set
    End Property

    ''' <summary>
    ''' The list is returned live. A nested ViewInfo added here keeps its own settings and is not
    ''' merged into this instance.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property VoVJobs As Generic.List(Of ViewInfo)
        Get
            Return m_VoVJobs
        End Get
        Set(value As Generic.List(Of ViewInfo))
            m_VoVJobs = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property VoVOption As String
        Get
            Return m_VoVOption
        End Get
        Set(value As String)
            m_VoVOption = value
        End Set
    End Property

    ''' <summary>
    ''' VoVGroupLevel defaults to 0 and is stored without range checks.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property VoVGroupLevel As Integer
        Get
            Return m_VoVGroupLevel
        End Get
        Set(value As Integer)
            m_VoVGroupLevel = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property IsVoV As Boolean
        Get
            Return m_IsVoV
        End Get
        Set(value As Boolean)
            m_IsVoV = value
        End Set
    End Property

    ''' <summary>
    ''' This is shown read-only under "Info" in designer grids, but code can still assign any
    ''' string, including "" or Nothing.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Info"), System.ComponentModel.ReadOnly(True)>
    Public Property ViewName As String
        Get
            Return m_ViewName
        End Get
        Set(value As String)
            m_ViewName = value
        End Set
    End Property

    ''' <summary>
    ''' This is the ArrayList member. It is distinct from the EmbedExpressions Boolean despite the
    ''' near-identical name.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property EmbededExpressions As ArrayList
        Get
            Return m_EmbededExpressions
        End Get
        Set(value As ArrayList)
            m_EmbededExpressions = value
        End Set
    End Property

    ''' <summary>
    ''' This returns a DataTable that is empty but not Nothing on a new instance. The setter
    ''' replaces the reference and does not copy rows.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SavedDetailData As System.Data.DataTable
        Get
            Return m_SavedDetailData
        End Get
        Set(value As System.Data.DataTable)
            m_SavedDetailData = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property VariableFilters As System.Collections.Generic.List(Of VDMVariableFilter)
        Get
            Return m_VariableFilters
        End Get
        Set(value As System.Collections.Generic.List(Of VDMVariableFilter))
            m_VariableFilters = value
        End Set
    End Property

    ''' <summary>
    ''' SavedParameters is a list of strings and is separate from Parameters. Filling one does not
    ''' fill the other or affect NumberOfParameterPages.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property SavedParameters As System.Collections.Generic.List(Of String)
        Get
            Return m_SavedParameters
        End Get
        Set(value As System.Collections.Generic.List(Of String))
            m_SavedParameters = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property GraphValueType2 As String
        Get
            Return m_GraphValueType2
        End Get
        Set(value As String)
            m_GraphValueType2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property HiddenSummaryColumns As ArrayList
        Get
            Return m_HiddenSummaryColumns
        End Get
        Set(value As ArrayList)
            m_HiddenSummaryColumns = value
        End Set
    End Property

    ''' <summary>
    ''' The detail and summary hidden-column lists are separate ArrayLists. Adding a column name to
    ''' one leaves the other unchanged.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property HiddenColumns As ArrayList
        Get
            Return m_HiddenColumns
        End Get
        Set(value As ArrayList)
            m_HiddenColumns = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property GroupBy As System.Collections.Generic.List(Of String)
        Get
            Return m_GroupBy
        End Get
        Set(value As System.Collections.Generic.List(Of String))
            m_GroupBy = value
        End Set
    End Property

    ''' <summary>
    ''' This is the typed counterpart of SourceTables. The setter swaps the whole list and leaves
    ''' SourceTables and TableCount as they were.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property VDMSourceTables As System.Collections.Generic.List(Of VDMTable)
        Get
            Return m_VDMSourceTables
        End Get
        Set(value As System.Collections.Generic.List(Of VDMTable))
            m_VDMSourceTables = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Visualize As ArrayList
        Get
            Return m_Visualize
        End Get
        Set(value As ArrayList)
            m_Visualize = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property FinishedReport As ArrayList
        Get
            Return m_FinishedReport
        End Get
        Set(value As ArrayList)
            m_FinishedReport = value
        End Set
    End Property

    ''' <summary>
    ''' The setter swaps in a new stream reference; the previous stream is neither closed nor
    ''' disposed here. The same holds for every MemoryStream property in this class.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property PivotInfo() As IO.MemoryStream
        Get
            Return m_PivotInfo
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_PivotInfo = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartInfo() As IO.MemoryStream
        Get
            Return m_ChartInfo
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_ChartInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the same stream each time. A reader that leaves Position at the end
    ''' makes the next reader see no bytes unless it seeks to 0 first.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property TableInfo() As IO.MemoryStream
        Get
            Return m_TableInfo
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_TableInfo = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SortingInfo() As IO.MemoryStream
        Get
            Return m_SortingInfo
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_SortingInfo = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SummaryInfo() As IO.MemoryStream
        Get
            Return m_SummaryInfo
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_SummaryInfo = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property GroupInfo() As IO.MemoryStream
        Get
            Return m_GroupInfo
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_GroupInfo = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property FilterInfo() As IO.MemoryStream
        Get
            Return m_FilterInfo
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_FilterInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' DVGSummary and DVGDetails are two separate streams, each starting empty on construction.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property DVGSummary() As IO.MemoryStream
        Get
            Return m_DVGSummary
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_DVGSummary = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property DVGDetails() As IO.MemoryStream
        Get
            Return m_DVGDetails
        End Get
        Set(ByVal Value As IO.MemoryStream)
            m_DVGDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored number, and the clamp runs only on assignment. If parameters
    ''' are removed later, the stored page count can exceed Parameters.Count until the property is
    ''' set again. Any value at or below the count, including 0 or a negative number, is not caught
    ''' by the check. For example, with three parameters, assigning 0 stores 0.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property NumberOfParameterPages() As Integer
        Get
            Return m_NumberOfParameterPages
        End Get
        Set(ByVal Value As Integer)
            ' The check compares the incoming Value with Parameters.Count. If Value is higher,
            ' the count is clamped to Parameters.Count, or to 1 when there are no parameters.
            ' Otherwise Value is stored as given. So Parameters has to be filled before this
            ' property is set.
            ' Example: with an empty list and the default of 1, setting 4 leaves 1. After four
            ' parameters are added, setting 4 stores 4.
            If Value > m_Parameters.Count Then
                If m_Parameters.Count > 0 Then
                    m_NumberOfParameterPages = m_Parameters.Count
                Else
                    m_NumberOfParameterPages = 1
                End If
            Else
                m_NumberOfParameterPages = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Replacing the list here does not re-run the NumberOfParameterPages clamp. If this is set to
    ''' Nothing, the next NumberOfParameterPages assignment throws NullReferenceException when it
    ''' reads Count.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Parameters() As System.Collections.Generic.List(Of ViewParameter)
        Get
            Return m_Parameters
        End Get
        Set(ByVal Value As System.Collections.Generic.List(Of ViewParameter))
            m_Parameters = Value
        End Set
    End Property

    ''' <summary>
    ''' The default comes from General.GetText during construction and matches
    ''' FinishedReportDatatable's initial text.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property DefaultControl As String
        Get
            Return m_DefaultControl
        End Get
        Set(value As String)
            m_DefaultControl = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExpandableGroups As Boolean
        Get
            Return m_ExpandableGroups
        End Get
        Set(value As Boolean)
            m_ExpandableGroups = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SummaryPivotTable As Boolean
        Get
            Return m_SummaryPivotTable
        End Get
        Set(value As Boolean)
            m_SummaryPivotTable = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property FinishedReportDatatable As String
        Get
            Return m_FinishedReportDatatable
        End Get
        Set(value As String)
            m_FinishedReportDatatable = value
        End Set
    End Property

    ''' <summary>
    ''' VB names are case-insensitive, so inside this setter the parameter value hides the property
    ''' name Value. The assignment stores the parameter, not the current property value.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Value As String
        Get
            Return m_Value
        End Get
        Set(value As String)
            m_Value = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ShowDetail As Boolean
        Get
            Return m_ShowDetail
        End Get
        Set(value As Boolean)
            m_ShowDetail = value
        End Set
    End Property
    ''' <summary>
    ''' StateLocation and CityLocation are plain strings, each starting as "", with no check between
    ''' them.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property StateLocation As String
        Get
            Return m_StateLocation
        End Get
        Set(value As String)
            m_StateLocation = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property CityLocation As String
        Get
            Return m_CityLocation
        End Get
        Set(value As String)
            m_CityLocation = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property VDMNotes As String
        Get
            Return m_VDMNotes
        End Get
        Set(value As String)
            m_VDMNotes = value
        End Set
    End Property

    ''' <summary>
    ''' UseAdvancedQuery and AdvancedDetails are stored apart. Setting the flag does not require or
    ''' clear any AdvancedDetails text.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property UseAdvancedQuery As Boolean
        Get
            Return m_UseAdvancedQuery
        End Get
        Set(value As Boolean)
            m_UseAdvancedQuery = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property AdvancedDetails As String
        Get
            Return m_AdvancedDetails
        End Get
        Set(value As String)
            m_AdvancedDetails = value
        End Set
    End Property

    ''' <summary>
    ''' SelectDistinct and SummaryOnlyView are both off by default and do not affect each other.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property SelectDistinct As Boolean
        Get
            Return m_SelectDistinct
        End Get
        Set(value As Boolean)
            m_SelectDistinct = value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property SummaryOnlyView As Boolean
        Get
            Return m_SummaryOnlyView
        End Get
        Set(value As Boolean)
            m_SummaryOnlyView = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property DaysBucketGrouping As String
        Get
            Return m_DaysBucketGrouping
        End Get
        Set(value As String)
            m_DaysBucketGrouping = value
        End Set
    End Property

    ''' <summary>
    ''' The index is stored as given and is not checked against DateGroupingOptions. -1 or values
    ''' past the options' range pass through.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property DateGroupingIndex As Integer
        Get
            Return m_DateGroupingIndex
        End Get
        Set(value As Integer)
            m_DateGroupingIndex = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property DateGroupingOptions As String
        Get
            Return m_DateGroupingOptions
        End Get
        Set(value As String)
            m_DateGroupingOptions = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportAlternateRowColor As Boolean
        Get
            Return m_ExportAlternateRowColor
        End Get
        Set(value As Boolean)
            m_ExportAlternateRowColor = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportFirstRow As String
        Get
            Return m_ExportFirstRow
        End Get
        Set(value As String)
            m_ExportFirstRow = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportTitleLocation As String
        Get
            Return m_ExportTitleLocation
        End Get
        Set(value As String)
            m_ExportTitleLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Width and height default to 0 and are stored without limits, so callers decide what 0 means
    ''' when sizing an exported image.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property ExportImageWidth As Integer
        Get
            Return m_ExportImageWidth
        End Get
        Set(value As Integer)
            m_ExportImageWidth = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportImageHeight As Integer
        Get
            Return m_ExportImageHeight
        End Get
        Set(value As Integer)
            m_ExportImageHeight = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportImageYAxis As String
        Get
            Return m_ExportImageYAxis
        End Get
        Set(value As String)
            m_ExportImageYAxis = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportImageXAxis As String
        Get
            Return m_ExportImageXAxis
        End Get
        Set(value As String)
            m_ExportImageXAxis = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportImage As String
        Get
            Return m_ExportImage
        End Get
        Set(value As String)
            m_ExportImage = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportSubTitle2 As String
        Get
            Return m_ExportSubTitle2
        End Get
        Set(value As String)
            m_ExportSubTitle2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportSubTitle1 As String
        Get
            Return m_ExportSubTitle1
        End Get
        Set(value As String)
            m_ExportSubTitle1 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ExportTitle As String
        Get
            Return m_ExportTitle
        End Get
        Set(value As String)
            m_ExportTitle = value
        End Set
    End Property

    ''' <summary>
    ''' ChartAdvanced is a single flag, not split between the two chart slots.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property ChartAdvanced As Boolean
        Get
            Return m_ChartAdvanced
        End Get
        Set(value As Boolean)
            m_ChartAdvanced = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2BollingerBands As Boolean
        Get
            Return m_Chart2BollingerBands
        End Get
        Set(value As Boolean)
            m_Chart2BollingerBands = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2ML5 As String
        Get
            Return m_Chart2ML5
        End Get
        Set(value As String)
            m_Chart2ML5 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2ML4 As String
        Get
            Return m_Chart2ML4
        End Get
        Set(value As String)
            m_Chart2ML4 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2ML3 As String
        Get
            Return m_Chart2ML3
        End Get
        Set(value As String)
            m_Chart2ML3 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2ML2 As String
        Get
            Return m_Chart2ML2
        End Get
        Set(value As String)
            m_Chart2ML2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2ML1 As String
        Get
            Return m_Chart2ML1
        End Get
        Set(value As String)
            m_Chart2ML1 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2DateTime As Boolean
        Get
            Return m_Chart2DateTime
        End Get
        Set(value As Boolean)
            m_Chart2DateTime = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart2ShowLegend As Boolean
        Get
            Return m_Chart2ShowLegend
        End Get
        Set(value As Boolean)
            m_Chart2ShowLegend = value
        End Set
    End Property

    ''' <summary>
    ''' The leading underscore is needed because a VB identifier cannot start with a digit. _3D2 is
    ''' the second slot's counterpart of _3D.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property _3D2 As Boolean
        Get
            Return m_3D2
        End Get
        Set(value As Boolean)
            m_3D2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SmartLabels2 As Boolean
        Get
            Return m_SmartLabels2
        End Get
        Set(value As Boolean)
            m_SmartLabels2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Animate2 As Boolean
        Get
            Return m_Animate2
        End Get
        Set(value As Boolean)
            m_Animate2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ShowAvg2 As Boolean
        Get
            Return m_ShowAvg2
        End Get
        Set(value As Boolean)
            m_ShowAvg2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SortByY2 As Boolean
        Get
            Return m_SortByY2
        End Get
        Set(value As Boolean)
            m_SortByY2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartTitle2 As String
        Get
            Return m_ChartTitle2
        End Get
        Set(value As String)
            m_ChartTitle2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ShowTrend2 As Boolean
        Get
            Return m_ShowTrend2
        End Get
        Set(value As Boolean)
            m_ShowTrend2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartOption2_2 As String
        Get
            Return m_ChartOption2_2
        End Get
        Set(value As String)
            m_ChartOption2_2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartOption1_2 As String
        Get
            Return m_ChartOption1_2
        End Get
        Set(value As String)
            m_ChartOption1_2 = value
        End Set
    End Property

    ''' <summary>
    ''' This is separate from GraphValueType2. Writing one leaves the other unchanged, so code that
    ''' sets the second slot's value type must pick the property it reads back.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property ChartValueType2 As String
        Get
            Return m_ChartValueType2
        End Get
        Set(value As String)
            m_ChartValueType2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartType2 As String
        Get
            Return m_ChartType2
        End Get
        Set(value As String)
            m_ChartType2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1BollingerBands As Boolean
        Get
            Return m_Chart1BollingerBands
        End Get
        Set(value As Boolean)
            m_Chart1BollingerBands = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1ML5 As String
        Get
            Return m_Chart1ML5
        End Get
        Set(value As String)
            m_Chart1ML5 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1ML4 As String
        Get
            Return m_Chart1ML4
        End Get
        Set(value As String)
            m_Chart1ML4 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1ML3 As String
        Get
            Return m_Chart1ML3
        End Get
        Set(value As String)
            m_Chart1ML3 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1ML2 As String
        Get
            Return m_Chart1ML2
        End Get
        Set(value As String)
            m_Chart1ML2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1ML1 As String
        Get
            Return m_Chart1ML1
        End Get
        Set(value As String)
            m_Chart1ML1 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1DateTime As Boolean
        Get
            Return m_Chart1DateTime
        End Get
        Set(value As Boolean)
            m_Chart1DateTime = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Chart1ShowLegend As Boolean
        Get
            Return m_Chart1ShowLegend
        End Get
        Set(value As Boolean)
            m_Chart1ShowLegend = value
        End Set
    End Property

    ''' <summary>
    ''' This is the first slot's flag, backed by m_3D. It shares nothing with _3D2.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property _3D As Boolean
        Get
            Return m_3D
        End Get
        Set(value As Boolean)
            m_3D = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SmartLabels As Boolean
        Get
            Return m_SmartLabels
        End Get
        Set(value As Boolean)
            m_SmartLabels = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Animate As Boolean
        Get
            Return m_Animate
        End Get
        Set(value As Boolean)
            m_Animate = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ShowAvg As Boolean
        Get
            Return m_ShowAvg
        End Get
        Set(value As Boolean)
            m_ShowAvg = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SortByY As Boolean
        Get
            Return m_SortByY
        End Get
        Set(value As Boolean)
            m_SortByY = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartTitle As String
        Get
            Return m_ChartTitle
        End Get
        Set(value As String)
            m_ChartTitle = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ShowTrend As Boolean
        Get
            Return m_ShowTrend
        End Get
        Set(value As Boolean)
            m_ShowTrend = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartOption2 As String
        Get
            Return m_ChartOption2
        End Get
        Set(value As String)
            m_ChartOption2 = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartOption1 As String
        Get
            Return m_ChartOption1
        End Get
        Set(value As String)
            m_ChartOption1 = value
        End Set
    End Property

    ''' <summary>
    ''' The first slot has only this value-type string, while the second slot has both
    ''' ChartValueType2 and GraphValueType2.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property GraphValueType As String
        Get
            Return m_GraphValueType
        End Get
        Set(value As String)
            m_GraphValueType = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ChartType As String
        Get
            Return m_ChartType
        End Get
        Set(value As String)
            m_ChartType = value
        End Set
    End Property

    ''' <summary>
    ''' ReplaceNumericNulls is stored only and starts True. Nothing in this class touches
    ''' NullValueText when it changes.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property ReplaceNumericNulls As Boolean
        Get
            Return m_ReplaceNumericNulls
        End Get
        Set(value As Boolean)
            m_ReplaceNumericNulls = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this from CF.DBConfig.CSS, and later assignments override that value
    ''' for this instance only.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property CSSorting As Boolean
        Get
            Return m_CSSorting
        End Get
        Set(value As Boolean)
            m_CSSorting = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this from CF.DBConfig.CSG. Like CSSorting, any later assignment
    ''' replaces that value for this instance only.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property CSGrouping As Boolean
        Get
            Return m_CSGrouping
        End Get
        Set(value As Boolean)
            m_CSGrouping = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property HavingStatement As String
        Get
            Return m_HavingStatement
        End Get
        Set(value As String)
            m_HavingStatement = value
        End Set
    End Property

    ''' <summary>
    ''' FromStatement is stored only. Changing ReportTables or TableLinks does not rebuild it.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property FromStatement As String
        Get
            Return m_FromStatement
        End Get
        Set(value As String)
            m_FromStatement = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property FormattingViewSpecific As Generic.List(Of String)
        Get
            Return m_FormattingViewSpecific
        End Get
        Set(value As Generic.List(Of String))
            m_FormattingViewSpecific = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property TableLinks As System.Collections.Generic.List(Of VDMTableLink)
        Get
            Return m_TableLinks
        End Get
        Set(value As System.Collections.Generic.List(Of VDMTableLink))
            m_TableLinks = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ReportTables As System.Collections.Generic.List(Of VDMTable)
        Get
            Return m_ReportTables
        End Get
        Set(value As System.Collections.Generic.List(Of VDMTable))
            m_ReportTables = value
        End Set
    End Property

    ''' <summary>
    ''' AdvancedFiltering and AdvancedFilteringPost are two independent strings, each starting as
    ''' "".
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property AdvancedFiltering As String
        Get
            Return m_AdvancedFiltering
        End Get
        Set(value As String)
            m_AdvancedFiltering = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property AdvancedFilteringPost As String
        Get
            Return m_AdvancedFilteringPost
        End Get
        Set(value As String)
            m_AdvancedFilteringPost = value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property AdvancedFilteringOption As Boolean
        Get
            Return m_AdvancedFilteringOption
        End Get
        Set(value As Boolean)
            m_AdvancedFilteringOption = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ReportFields As Generic.List(Of ReportField)
        Get
            Return m_ReportFields
        End Get
        Set(value As Generic.List(Of ReportField))
            m_ReportFields = value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Options"), System.ComponentModel.ReadOnly(True)>
    Public Property EmbedExpressions As Boolean
        Get
            Return m_EmbedExpressions
        End Get
        Set(value As Boolean)
            m_EmbedExpressions = value
        End Set
    End Property

    ''' <summary>
    ''' TableCount is not updated when ReportTables, VDMSourceTables or SourceTables change size. It
    ''' only reflects what was last assigned.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property TableCount As Integer
        Get
            Return m_TableCount
        End Get
        Set(value As Integer)
            m_TableCount = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SourceTables As ArrayList
        Get
            Return m_SourceTables
        End Get
        Set(value As ArrayList)
            m_SourceTables = value
        End Set
    End Property

    ''' <summary>
    ''' A new instance reports 0.0. The setter accepts Nothing, after which reading members such as
    ''' Major throws.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Info"), System.ComponentModel.ReadOnly(True)>
    Public Property Version As System.Version
        Get
            Return m_Version
        End Get
        Set(value As System.Version)
            m_Version = value
        End Set
    End Property

    ''' <summary>
    ''' A new VoVInfo is created per instance. Replacing it through the setter does not change IsVoV
    ''' or VoVJobs.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property VoVSettings As VoVInfo
        Get
            Return m_VoVSettings
        End Get
        Set(value As VoVInfo)
            m_VoVSettings = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property VoVViewSettings As VoVViewInfo
        Get
            Return m_VoVViewSettings
        End Get
        Set(value As VoVViewInfo)
            m_VoVViewSettings = value
        End Set
    End Property

#End Region

End Class
End Namespace
