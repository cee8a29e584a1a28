' Declares the main ribbon form's shared state and sets up the form when it is built. Fields hold
' delegates for worker-thread entry points and parameterless callbacks, together with state for
' queries, searches, summaries, grid dragging, screen capture and drawing. The shared constructor
' registers skins once per process, before any form exists. The instance constructor builds the
' designer controls first, then sets up the rich-edit boxes, and then derives display scale
' factors from the measured auto-scale dimensions. Dispose releases the designer's component
' container before handing off to the base form.
Imports System.Globalization
Imports System.Threading
Imports System.Drawing.Printing

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Container for the designer-created components; it is Nothing until InitializeComponent fills
    ''' it, which is why Dispose checks it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    '****************************************************************************
    Public UpdateThreadStart As New ThreadStart(AddressOf RunUpdateThread)
    ''' <summary>
    ''' Being parameterless and returning nothing, these MethodInvoker delegates fit Control.Invoke
    ''' and BeginInvoke, while the ThreadStart fields are thread entry points.
    ''' </summary>
    Public FinishGetSQLQuery As New MethodInvoker(AddressOf OnFinishGetSQLQuery)
    Public CallDataBindToDataGrid As New MethodInvoker(AddressOf BindDataToDataGrid)
    Public SearchFailed As New MethodInvoker(AddressOf OnSearchFailed)
    Public SummaryThreadStart As New ThreadStart(AddressOf RunSummaryThread)
    Public SummaryThreadBind As New MethodInvoker(AddressOf BindSummary)

    ' 新 define ThreadStart 以及 MethodInvoker OK 且已经取代了旧的 ThreadStart 以及 MethodInvoker
    Dim startupThreadStart1 As New ThreadStart(AddressOf RunStartupStep1)
    Dim startupThreadStart2 As New ThreadStart(AddressOf RunStartupStep2)
    Dim startupThreadStart3 As New ThreadStart(AddressOf RunStartupStep3)
    Dim startupThreadStart4 As New ThreadStart(AddressOf RunStartupStep4)
    Dim startupThreadStart5 As New ThreadStart(AddressOf RunStartupStep5)
    ''' <summary>
    ''' These field initializers take AddressOf instance methods, so each form gets its own delegate
    ''' set, bound to that instance.
    ''' </summary>
    Private startupFinishInvoker As New MethodInvoker(AddressOf FinishStartup)
    Public SchedulerInfo As New SchedulerModel
    Dim stepCounter As Int32 = 0
    Dim statusText As String = ""
    Dim isBusy As Boolean = False
    ''' <summary>
    ''' The culture name comes from EncodedStrings at construction time and is not a literal.
    ''' </summary>
    Dim appCulture As New CultureInfo(EncodedStrings.GetString(105777))

    Dim resultBindingSource As New BindingSource
    Dim currentQuery As String = ""
    Dim summaryBindingSource As New BindingSource
    Public PivotFieldCount As Integer = 0

    Dim isSearching As Boolean = False
    Dim searchKeyword As String = ""
    Dim searchFilter As String = ""

    Dim rowCount As Integer = 0
    Dim columnCount As Integer = 0
    Dim selectedTable As String = ""
    Dim isSummaryRunning As Boolean = False
    Public rj As Integer = 0
    Dim resultList As New ArrayList
    Dim lastSearchText As String = ""
    Dim lastSearchType As String = ""

    Public SearchType As String = ""
    Dim searchMode As String = ""

    '任何地方都可以访问的页面设置PageSettings
    Public DefaultPageSettings As New PageSettings()

    Public SelectedVDMFormulaNode As String = EncodedStrings.GetString(14636) '定义并赋值没毛病，被函数访问强行赋值时才有问题，——这个潮流不只要规范函数内的所有赋值语句，也要杜绝外部代码！

    Private isGridDragging As Boolean = False
    Private gridHitInfo As DevExpress.XtraGrid.Views.Base.ViewInfo.BaseHitInfo = Nothing
    Private dragText As String = ""
    Private dragColumnName As String = ""
    Private isRowSelected As Boolean = False
    Public AdvancedSearchString As String = "" '定义一个公共变量用于高级搜索
    Private firstSelectedRow As String = "" '定义一个变量用于存放选中GRID的第一行
    Private isFirstLoad As Boolean = True

    Dim logDate As String = ""
    Dim logTime As String = ""
    Dim logText As String = ""

    '20241201
    '读取并保存searchedfiles,确认重复或相似问题
    Dim searchHistoryTable As New DataTable

    Private screenshotPictureBox As New PictureBox

    Private isFirstShown As Boolean = True
    Private isClosing As Boolean = False
    ''' <summary>
    ''' This initializer runs before InitializeComponent sets the form's auto-scale values, so the
    ''' constructor reads the value again afterwards.
    ''' </summary>
    Dim scaleDimensions As Object = MyBase.CurrentAutoScaleDimensions

#Region "初始化变量"

    Private selectedNodeText As String = ""
    Private selectedNodePath As String = ""
    Private nodeList As New ArrayList
    Private nodeTextList As New ArrayList
    Private filterText As String = ""
    Private filterList As New ArrayList
    Dim filterApplied As Boolean = False
    Private nlqQuestion As String = ""
    Private nlqAnswer As String = ""
    Private nlqSql As String = ""
    Private nlqTable As String = ""
    Private nlqCondition As String = ""
    Private nlqResultText As String = ""
    Private nlqRunning As Boolean = False
    Private summaryText As String = ""
    Private summaryTitle As String = ""
    Private summarySource As String = ""
    '屏幕截图 Screen Capture
    Private captureDate As String = "" '截图日期. Capture Screen Date e.g. "20250418_103925"
    Private captureTime As String = "" '截图时间. Capture Screen Time e.g. "15:39:33"
    Private capturePath As String = ""
    Private captureTranscript As String = "" '存储截图摘要。 Store the screen capture transcript.

    Private drawingText As String = ""

    Private drawGraphics As Graphics = Nothing
    Private isDrawing As Boolean = False
    Private drawStartPoint As Point = Point.Empty
    Private drawEndPoint As Point = Point.Empty

    Private uiLocked As Boolean = False 'UI未完成时，锁定所有搜索过程。
#End Region

    ''' <summary>
    ''' A shared constructor runs once, before the first instance, so skins and form skinning are
    ''' registered before InitializeComponent applies any skin.
    ''' </summary>
    Shared Sub New()
        DevExpress.UserSkins.BonusSkins.Register()
        DevExpress.Skins.SkinManager.EnableFormSkins()
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first because the rich-edit setup and the scale reading depend
    ''' on controls and values it creates.
    ''' </summary>
    Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

        InitializeRichedit()
        InitializeRicheditFilter()
        InitializeRicheditNLQ() '新增20250519 位置最好不要变
        InitializeRicheditNLQResult() '新增20250611 搜索结果框，用搜索小标题和简短文字给搜索结果分组

        ' Reread here so that the dimensions set by InitializeComponent are the ones used.
        scaleDimensions = MyBase.CurrentAutoScaleDimensions
        ' Scale factors are relative to 96 units. For example, a width of 144 gives ScaleX = 144 /
        ' 96 = 1.5.
        DisplayScale.ScaleX = scaleDimensions.Width / 96
        DisplayScale.ScaleY = scaleDimensions.Height / 96

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit dispose (disposing True) and only
        ' once the container exists; the base form is always disposed.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

End Namespace
