' Stands in for DevExpress DevExpress.XtraReports.UserDesigner (+ Design, Design.Commands): the report designer; a design panel shows the open report's bands and controls, commands and ribbon items keep what they are given.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports DevExpress.XtraReports.UI

Namespace DevExpress.XtraReports.UserDesigner
    ''' <summary>
    ''' Imitates the DevExpress report designer with plain WinForms controls. XRDesignPanel sites
    ''' the opened report and its controls in a container behind a DesignPanelHost registered as its
    ''' IDesignerHost, and lists them in a TreeView in place of a design surface.
    ''' XRDesignMdiController creates one panel per report, copies its remembered services into
    ''' each, and follows tab activation to set the active panel. Command handlers are asked in
    ''' reverse order of adding, and only the Close and SaveFile commands have built-in effects.
    ''' </summary>
    Public Enum ReportCommand
        None
        [AboutDevExpress]
        [AddAreaSeries]
        [AddBarSeries]
        [AddChartDataSource]
        [AddLineSeries]
        [AddNewDataSource]
        [AddOtherSeries]
        [AddPieAndDoughnutSeries]
        [AddPivotGridDataSource]
        [AddPivotGridField]
        [AddRadarAndPolarSeries]
        [AddRangeSeries]
        [AlignBottom]
        [AlignHorizontalCenters]
        [AlignLeft]
        [AlignRight]
        [AlignSectionsToGrid]
        [AlignToGrid]
        [AlignTop]
        [AlignVerticalCenters]
        [BackColor]
        [BandsCollapse]
        [BandsExpand]
        [BarCodeAutoModule]
        [BarCodeShowText]
        [BorderColor]
        [BorderDashStyle]
        [BorderWidth]
        [BordersAll]
        [BordersBottom]
        [BordersLeft]
        [BordersNone]
        [BordersRight]
        [BordersTop]
        [BringToFront]
        [CellChangeMergeState]
        [CellHeight]
        [CellWidth]
        [CenterHorizontally]
        [CenterVertically]
        [ChangeChartPalette]
        [ChartAddImageAnnotation]
        [ChartAddTextAnnotation]
        [ChartRemoveAnnotation]
        [Close]
        [ConvertToChart]
        [ConvertToPivotGrid]
        [Copy]
        [Culture]
        [Cut]
        [DeleteCell]
        [DeleteColumn]
        [DeleteRow]
        [DeleteTable]
        [DistributeColumnsHorizontally]
        [DistributeRowsVertically]
        [Escape]
        [Exit]
        [ExtractStyle]
        [FieldListSorting]
        [FitBoundsToContainer]
        [FitBoundsToText]
        [FitTextToBounds]
        [FontBold]
        [FontItalic]
        [FontStrikeout]
        [FontUnderline]
        [ForeColor]
        [GaugeThemeFlatDark]
        [GaugeThemeFlatLight]
        [HorizSpaceConcatenate]
        [HorizSpaceDecrease]
        [HorizSpaceIncrease]
        [HorizSpaceMakeEqual]
        [HorizontalSpacing]
        [ImportReport]
        [InsertColumnToLeft]
        [InsertColumnToRight]
        [InsertRowAbove]
        [InsertRowBelow]
        [JustifyCenter]
        [JustifyJustify]
        [JustifyLeft]
        [JustifyRight]
        [LabelAutoWidth]
        [LabelCanGrow]
        [LabelCanShrink]
        [LabelWordWrap]
        [LoadChartFromFile]
        [MarginsSettings]
        [MergeCells]
        [NewReport]
        [NewReportWizard]
        [NewSubreport]
        [OpenReport]
        [PageColor]
        [PageOrientation]
        [PageSize]
        [Paste]
        [Redo]
        [RemoveChartSeries]
        [RemovePivotGridField]
        [RepeatPivotGridColumnArea]
        [RepeatPivotGridRowArea]
        [ReportScript]
        [ReportUnbound]
        [ReportWizard]
        [RunChartDesigner]
        [RunPivotGridDesigner]
        [SaveChartToFile]
        [SaveFile]
        [SaveFileAs]
        [SelectColumn]
        [SelectControlActionEvent]
        [SelectControlActionEventControl]
        [SelectRow]
        [SelectTable]
        [SendToBack]
        [SetParentCellVerticalSpacing]
        [ShapeStretch]
        [ShowDesignerTab]
        [ShowExportWarnings]
        [ShowGridLines]
        [ShowLocalizableProperty]
        [ShowPivotGridColumnHeaders]
        [ShowPivotGridDataHeaders]
        [ShowPivotGridHorizontalLines]
        [ShowPivotGridRowHeaders]
        [ShowPivotGridVerticalLines]
        [ShowPreviewTab]
        [ShowPrintingWarnings]
        [ShowScriptsTab]
        [ShowWatermark]
        [SizeToControl]
        [SizeToControlHeight]
        [SizeToControlWidth]
        [SizeToGrid]
        [SnapLines]
        [SnapToGrid]
        [SparklineEditDataSource]
        [SplitCells]
        [TableCellAutoHeight]
        [TableCellAutoWidth]
        [TablePredefinedFormats]
        [Undo]
        [ValidateScripts]
        [VertAlignBottom]
        [VertAlignMiddle]
        [VertAlignTop]
        [VertSpaceConcatenate]
        [VertSpaceDecrease]
        [VertSpaceIncrease]
        [VertSpaceMakeEqual]
        [WatermarkSettings]
        [Zoom]
        [ZoomIn]
        [ZoomOut]
    End Enum
    Public Enum XRDesignRibbonPageGroupKind
        None
        [Alignment]
        [Annotations]
        [Appearance]
        [Arranging]
        [Bands]
        [BandsAndParts]
        [BarCodeSymbology]
        [Borders]
        [ChartAndPivotGridLayout]
        [ChartLayout]
        [Clipboard]
        [Data]
        [Delete]
        [Design]
        [Distribute]
        [Edit]
        [Fields]
        [Font]
        [GaugeTheme]
        [Insert]
        [Localization]
        [Merge]
        [Options]
        [PageSetup]
        [PrintOptions]
        [Report]
        [Selection]
        [Series]
        [Snapping]
        [Styles]
        [TableAlignment]
        [TableToolsDesignCellSize]
        [View]
        [Zoom]
        [Scripts]
        [Layout]
        [Page]
        [Charts]
    End Enum

    Public Enum ReportState
        None
        Opened
        Changed
        Saved
        VSDesigner
    End Enum

    Public Enum CommandVisibility
        None
        Verb
        ContextMenu
        All
    End Enum

    Public Enum MenuKind
        None
        Selection
        FieldList
        ReportComponentMenu
        Band
        PropertyGrid
    End Enum

    Public Interface ICommandHandler
        Sub HandleCommand(command As ReportCommand, args As Object())
        Function CanHandleCommand(command As ReportCommand, ByRef useNextHandler As Boolean) As Boolean
    End Interface

    Public Class MenuItemDescription
        Public Sub New(text As String, image As Image, command As CommandID)
            Me.Text = text : Me.Image = image : Me.CommandID = command
        End Sub
        Public Property Text As String
        Public Property Image As Image
        Public Property CommandID As CommandID
    End Class

    Public Class MenuItemDescriptionCollection
        Inherits List(Of MenuItemDescription)
    End Class

    Public Class MenuCommandDescription
        ''' <summary>
        ''' The invoke and status handlers are dropped and only the CommandID is kept. Nothing in
        ''' this stub reads IMenuCreationService, so a custom menu command never runs and never
        ''' updates its state here, unlike DevExpress, where the designer calls these handlers.
        ''' </summary>
        Public Sub New(command As CommandID, invokeHandler As EventHandler(Of DevExpress.XtraReports.Design.Commands.CommandExecuteEventArgs), statusHandler As EventHandler)
            Me.Command = command
        End Sub
        Public ReadOnly Property Command As CommandID
    End Class

    Public Interface IMenuCreationService
        Function GetCustomMenuCommands() As MenuCommandDescription()
        Sub ProcessMenuItems(menuKind As MenuKind, items As MenuItemDescriptionCollection)
    End Interface

    Public Class DesignerLoadedEventArgs
        Inherits EventArgs
        Public Sub New(host As IDesignerHost)
            DesignerHost = host
        End Sub
        Public ReadOnly Property DesignerHost As IDesignerHost
    End Class

    Public Delegate Sub DesignerLoadedEventHandler(sender As Object, e As DesignerLoadedEventArgs)

    ''' <summary>A design surface: shows the open report's bands and controls as a tree and keeps its state.</summary>
    ''' <summary>The design host of an open report: its container holds the report and its controls.
    ''' There is no design surface here, so transactions only bracket the changes and nothing is undone.</summary>
    Friend Class DesignPanelHost
        Implements IDesignerHost

        Private ReadOnly panel As XRDesignPanel
        Private ReadOnly components As IContainer
        Private transactions As Integer

        Public Sub New(panel As XRDesignPanel, components As IContainer)
            Me.panel = panel : Me.components = components
        End Sub

        Public ReadOnly Property Container As IContainer Implements IDesignerHost.Container
            Get
                Return components
            End Get
        End Property
        Public ReadOnly Property RootComponent As IComponent Implements IDesignerHost.RootComponent
            Get
                Return panel.Report
            End Get
        End Property
        Public ReadOnly Property RootComponentClassName As String Implements IDesignerHost.RootComponentClassName
            Get
                Return panel.Report?.GetType().FullName
            End Get
        End Property
        Public ReadOnly Property Loading As Boolean Implements IDesignerHost.Loading
        Public ReadOnly Property InTransaction As Boolean Implements IDesignerHost.InTransaction
            Get
                Return transactions > 0
            End Get
        End Property
        Public ReadOnly Property TransactionDescription As String Implements IDesignerHost.TransactionDescription
        Public Event Activated As EventHandler Implements IDesignerHost.Activated
        Public Event Deactivated As EventHandler Implements IDesignerHost.Deactivated
        Public Event LoadComplete As EventHandler Implements IDesignerHost.LoadComplete
        Public Event TransactionClosed As DesignerTransactionCloseEventHandler Implements IDesignerHost.TransactionClosed
        Public Event TransactionClosing As DesignerTransactionCloseEventHandler Implements IDesignerHost.TransactionClosing
        Public Event TransactionOpened As EventHandler Implements IDesignerHost.TransactionOpened
        Public Event TransactionOpening As EventHandler Implements IDesignerHost.TransactionOpening

        Public Sub Activate() Implements IDesignerHost.Activate
            RaiseEvent Activated(Me, EventArgs.Empty)
        End Sub
        Public Function CreateComponent(componentClass As Type) As IComponent Implements IDesignerHost.CreateComponent
            Return CreateComponent(componentClass, Nothing)
        End Function
        Public Function CreateComponent(componentClass As Type, name As String) As IComponent Implements IDesignerHost.CreateComponent
            Dim component = CType(Activator.CreateInstance(componentClass), IComponent)
            components.Add(component, name)
            Return component
        End Function
        Public Sub DestroyComponent(component As IComponent) Implements IDesignerHost.DestroyComponent
            components.Remove(component)
            component.Dispose()
        End Sub
        Public Function CreateTransaction() As DesignerTransaction Implements IDesignerHost.CreateTransaction
            Return CreateTransaction("")
        End Function
        Public Function CreateTransaction(description As String) As DesignerTransaction Implements IDesignerHost.CreateTransaction
            RaiseEvent TransactionOpening(Me, EventArgs.Empty)
            transactions += 1
            RaiseEvent TransactionOpened(Me, EventArgs.Empty)
            Return New PanelTransaction(Me, description)
        End Function
        Private Sub CloseTransaction(commit As Boolean)
            Dim e As New DesignerTransactionCloseEventArgs(commit, transactions = 1)
            RaiseEvent TransactionClosing(Me, e)
            transactions -= 1
            RaiseEvent TransactionClosed(Me, e)
        End Sub
        ''' <summary>
        ''' Always returns Nothing, so no sited component has a designer here, unlike the DevExpress
        ''' designer host, which gives each report control its designer.
        ''' </summary>
        Public Function GetDesigner(component As IComponent) As IDesigner Implements IDesignerHost.GetDesigner
            Return Nothing
        End Function
        Public Function [GetType](typeName As String) As Type Implements IDesignerHost.GetType
            Return Type.GetType(typeName)
        End Function
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return panel.GetService(serviceType)
        End Function
        Public Sub AddService(serviceType As Type, serviceInstance As Object) Implements IServiceContainer.AddService
            panel.AddService(serviceType, serviceInstance)
        End Sub
        ''' <summary>
        ''' The promote flag is ignored. The service is only registered on the panel, unlike
        ''' ServiceContainer, which passes a promoted service up to its parent container.
        ''' </summary>
        Public Sub AddService(serviceType As Type, serviceInstance As Object, promote As Boolean) Implements IServiceContainer.AddService
            panel.AddService(serviceType, serviceInstance)
        End Sub
        ''' <summary>
        ''' The callback is invoked at once and its result is stored.
        ''' System.ComponentModel.Design.ServiceContainer instead keeps the callback and invokes it
        ''' on the first GetService call for that type.
        ''' </summary>
        Public Sub AddService(serviceType As Type, callback As ServiceCreatorCallback) Implements IServiceContainer.AddService
            panel.AddService(serviceType, callback(Me, serviceType))
        End Sub
        Public Sub AddService(serviceType As Type, callback As ServiceCreatorCallback, promote As Boolean) Implements IServiceContainer.AddService
            panel.AddService(serviceType, callback(Me, serviceType))
        End Sub
        Public Sub RemoveService(serviceType As Type) Implements IServiceContainer.RemoveService
            panel.RemoveService(serviceType)
        End Sub
        Public Sub RemoveService(serviceType As Type, promote As Boolean) Implements IServiceContainer.RemoveService
            panel.RemoveService(serviceType)
        End Sub

        Private Class PanelTransaction
            Inherits DesignerTransaction
            Private ReadOnly host As DesignPanelHost
            Public Sub New(host As DesignPanelHost, description As String)
                MyBase.New(description)
                Me.host = host
            End Sub
            Protected Overrides Sub OnCommit()
                host.CloseTransaction(True)
            End Sub
            Protected Overrides Sub OnCancel()
                host.CloseTransaction(False)
            End Sub
        End Class
    End Class

    Public Class XRDesignPanel
        Inherits Panel

        Private ReadOnly tree As New TreeView() With {.Dock = DockStyle.Fill}
        Private ReadOnly services As New ServiceContainer()
        Private ReadOnly visibility As New Dictionary(Of ReportCommand, CommandVisibility)
        Private ReadOnly handlers As New List(Of ICommandHandler)

        Public Sub New()
            Controls.Add(tree)
        End Sub

        Public Property Report As XtraReport
        Public Property ReportState As ReportState = ReportState.None
        Public Property FileName As String = ""

        Public Event ComponentAdded As ComponentEventHandler
        Public Event ComponentRemoved As ComponentEventHandler
        Public Event ComponentChanged As ComponentChangedEventHandler

        Private designContainer As Container

        ''' <summary>Opens a report: the report and its controls are sited in the panel's container, as on a design surface.</summary>
        Public Sub OpenReport(report As XtraReport)
            If Me.Report IsNot Nothing Then CloseReport()
            Me.Report = report
            designContainer = New Container()
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each c In New XRControl() {report}.Concat(report.AllControls(Of XRControl)())
                If c.Site IsNot Nothing Then Continue For
                If Not String.IsNullOrEmpty(c.Name) AndAlso names.Add(c.Name) Then designContainer.Add(c, c.Name) Else designContainer.Add(c)
            Next
            ReportState = ReportState.Opened
            AddService(GetType(IDesignerHost), New DesignPanelHost(Me, designContainer))
            ShowStructure()
        End Sub

        Public Sub OpenReport(fileName As String)
            OpenReport(XtraReport.FromFile(fileName))
            Me.FileName = fileName
        End Sub

        Public Sub CloseReport()
            If designContainer IsNot Nothing Then
                For Each c As IComponent In designContainer.Components.Cast(Of IComponent)().ToList()
                    designContainer.Remove(c)
                Next
                designContainer = Nothing
            End If
            Report = Nothing
            ReportState = ReportState.None
            tree.Nodes.Clear()
        End Sub

        Public Sub SaveReport(fileName As String)
            Report?.SaveLayoutToXml(fileName)
            Me.FileName = fileName
            ReportState = ReportState.Saved
        End Sub

        ''' <summary>Fills the tree: report, bands, controls.</summary>
        Private Sub ShowStructure()
            tree.Nodes.Clear()
            If Report Is Nothing Then Return
            Dim root = tree.Nodes.Add(If(Report.DisplayName <> "", Report.DisplayName, If(Report.Name, "Report")))
            For Each b In Report.Bands
                AddNode(root.Nodes, b)
            Next
            root.ExpandAll()
        End Sub

        Private Sub AddNode(nodes As TreeNodeCollection, c As XRControl)
            Dim n = nodes.Add(c.GetType().Name & " " & c.Name & If(String.IsNullOrEmpty(c.Text), "", ": " & c.Text))
            n.Tag = c
            For Each child In c.Controls
                AddNode(n.Nodes, child)
            Next
        End Sub

        ''' <summary>
        ''' Reads the tree's selected node rather than a selection service, so at most one control
        ''' is returned. The array is empty when no node is selected or when the node holds the
        ''' report root, because the root node has no Tag.
        ''' </summary>
        Public Function GetSelectedComponents() As Object()
            Dim c = TryCast(tree.SelectedNode?.Tag, XRControl)
            Return If(c Is Nothing, New Object() {}, New Object() {c})
        End Function


        Private Iterator Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
            For Each n As TreeNode In nodes
                Yield n
                For Each m In AllNodes(n.Nodes)
                    Yield m
                Next
            Next
        End Function

        ''' <summary>
        ''' Visibility is only stored and nothing in this stub reads it. Hiding a command therefore
        ''' changes no menu or ribbon item and does not stop ExecCommand, unlike DevExpress, where
        ''' hidden commands disappear from the designer UI.
        ''' </summary>
        Public Sub SetCommandVisibility(command As ReportCommand, v As CommandVisibility)
            visibility(command) = v
        End Sub

        Public Sub SetCommandVisibility(commands As ReportCommand(), v As CommandVisibility)
            For Each c In commands
                visibility(c) = v
            Next
        End Sub



        ''' <summary>Offers a command to the added handlers, last added first.</summary>
        Public Sub ExecCommand(command As ReportCommand)
            ExecCommand(command, New Object() {})
        End Sub

        ''' <summary>
        ''' Apart from Close and SaveFile, a command does nothing here unless an added handler
        ''' handles it. DevExpress runs its built-in commands itself (Undo, Copy, alignment and the
        ''' rest). SaveFile saves only when FileName is set; for example, a report opened from an
        ''' XtraReport object has "" and is not saved.
        ''' </summary>
        Public Sub ExecCommand(command As ReportCommand, args As Object())
            For i = handlers.Count - 1 To 0 Step -1
                Dim useNext As Boolean
                If handlers(i).CanHandleCommand(command, useNext) Then
                    handlers(i).HandleCommand(command, args)
                    If Not useNext Then Return
                End If
            Next
            Select Case command
                Case ReportCommand.Close : CloseReport()
                Case ReportCommand.SaveFile : If FileName <> "" Then SaveReport(FileName)
            End Select
        End Sub

        Public Sub AddCommandHandler(handler As ICommandHandler)
            handlers.Add(handler)
        End Sub

        Public Sub RemoveCommandHandler(handler As ICommandHandler)
            handlers.Remove(handler)
        End Sub

        Public Sub AddService(serviceType As Type, service As Object)
            services.RemoveService(serviceType)
            services.AddService(serviceType, service)
        End Sub

        Friend Sub RemoveService(serviceType As Type)
            services.RemoveService(serviceType)
        End Sub

        Public Overloads Function GetService(serviceType As Type) As Object
            Return services.GetService(serviceType)
        End Function

        Friend Sub RaiseComponentChanged(component As Object)
            ReportState = ReportState.Changed
            RaiseEvent ComponentChanged(Me, New ComponentChangedEventArgs(component, Nothing, Nothing, Nothing))
            ShowStructure()
        End Sub
    End Class

    ''' <summary>Opens reports in design panels inside its form, one at a time, and hands out the active one.</summary>
    Public Class XRDesignMdiController
        Inherits Component
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Private ReadOnly services As New List(Of KeyValuePair(Of Type, Object))
        Private ReadOnly panels As New List(Of XRDesignPanel)

        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub

        Public Property Form As Form
        Public Property ContainerControl As Control
        Public Property ActiveDesignPanel As XRDesignPanel
        Public Property XtraTabbedMdiManager As New DevExpress.XtraBars.Docking2010.DocumentManager() With {.View = New DevExpress.XtraBars.Docking2010.Views.Tabbed.TabbedView()}
        Public ReadOnly Property DesignPanelListeners As New List(Of XRDesignPanelListener)

        Public Event DesignPanelLoaded As DesignerLoadedEventHandler
        Public Event AnyDocumentActivated As EventHandler(Of DevExpress.XtraBars.Docking2010.Views.DocumentEventArgs)


        Public Function OpenReport(report As XtraReport) As XRDesignPanel
            Dim p As New XRDesignPanel() With {.Dock = DockStyle.Fill}
            For Each s In services
                p.AddService(s.Key, s.Value)
            Next
            p.OpenReport(report)
            panels.Add(p)
            ActiveDesignPanel = p
            ' Each open report is a document of the manager's tabbed view; activating one makes its panel the active one.
            Dim tabs = TryCast(XtraTabbedMdiManager?.View, DevExpress.XtraBars.Docking2010.Views.Tabbed.TabbedView)
            If tabs IsNot Nothing Then
                If tabs.Documents.Count = 0 Then AddHandler tabs.DocumentActivated, AddressOf OnDocumentActivated
                tabs.Documents.Add(New DevExpress.XtraBars.Docking2010.Views.BaseDocument() With {.Control = p, .Caption = report.DisplayName})
                tabs.ActiveDocument = tabs.Documents.Last()
            End If
            Dim host = If(ContainerControl, Form)
            If host IsNot Nothing Then
                host.Controls.Add(p)
                p.BringToFront()
            End If
            RaiseEvent DesignPanelLoaded(p, New DesignerLoadedEventArgs(TryCast(p.GetService(GetType(IDesignerHost)), IDesignerHost)))
            Return p
        End Function


        Private Sub OnDocumentActivated(sender As Object, e As DevExpress.XtraBars.Docking2010.Views.DocumentEventArgs)
            ActiveDesignPanel = TryCast(e.Document.Control, XRDesignPanel)
            RaiseEvent AnyDocumentActivated(Me, e)
        End Sub

        Public Sub AddService(serviceType As Type, service As Object)
            services.Add(New KeyValuePair(Of Type, Object)(serviceType, service))
            For Each p In panels
                p.AddService(serviceType, service)
            Next
        End Sub

        Public Sub AddCommandHandler(handler As ICommandHandler)
            For Each p In panels
                p.AddCommandHandler(handler)
            Next
        End Sub

        Public Sub SetCommandVisibility(command As ReportCommand, v As CommandVisibility)
            For Each p In panels
                p.SetCommandVisibility(command, v)
            Next
        End Sub
    End Class

    Public Enum DesignDockPanelType
        FieldList
        PropertyGrid
        ReportExplorer
        ToolBox
        GroupAndSort
        ErrorList
        ReportGallery
    End Enum

    ''' <summary>Keeps the designer's dock panels; finds one by its kind among the root panels and their children.</summary>
    Public Class XRDesignDockManager
        Inherits DevExpress.XtraBars.Docking.DockManager

        Default Public ReadOnly Property Item(kind As DesignDockPanelType) As DesignDockPanel
            Get
                Dim roots As IEnumerable = Nothing
                Try
                    roots = TryCast(CObj(Me).RootPanels, IEnumerable)
                Catch ex As MissingMemberException
                End Try
                If roots Is Nothing Then Return Nothing
                For Each c In roots
                    Dim found = Find(TryCast(c, Control), kind)
                    If found IsNot Nothing Then Return found
                Next
                Return Nothing
            End Get
        End Property

        Private Shared Function Find(c As Control, kind As DesignDockPanelType) As DesignDockPanel
            If c Is Nothing Then Return Nothing
            Dim d = TryCast(c, DesignDockPanel)
            If d IsNot Nothing AndAlso d.Kind = kind Then Return d
            For Each child As Control In c.Controls
                Dim f = Find(child, kind)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
    End Class

    Public Class XRDesignPanelListener
        Public Property DesignControl As Object
    End Class

    Public Class DesignControlContainer
        Inherits Panel
    End Class

    Public MustInherit Class DesignDockPanel
        Inherits DevExpress.XtraBars.Docking.DockPanel
        Public Property XRDesignPanel As XRDesignPanel
        Public Property DesignControl As Object
        Public MustOverride ReadOnly Property Kind As DesignDockPanelType
    End Class

    Public Class FieldListDockPanel
        Inherits DesignDockPanel
        Public Overrides ReadOnly Property Kind As DesignDockPanelType = DesignDockPanelType.FieldList
        ''' <summary>
        ''' Empty here. The FieldListDockPanel in DevExpress refreshes its field list from the
        ''' host's data sources.
        ''' </summary>
        Public Sub UpdateDataSource(host As IDesignerHost)
        End Sub
    End Class
    Public Class ErrorListDockPanel
        Inherits DesignDockPanel
        Public Overrides ReadOnly Property Kind As DesignDockPanelType = DesignDockPanelType.ErrorList
    End Class
    Public Class GroupAndSortDockPanel
        Inherits DesignDockPanel
        Public Overrides ReadOnly Property Kind As DesignDockPanelType = DesignDockPanelType.GroupAndSort
    End Class
    Public Class PropertyGridDockPanel
        Inherits DesignDockPanel
        Public Overrides ReadOnly Property Kind As DesignDockPanelType = DesignDockPanelType.PropertyGrid
    End Class
    Public Class ReportExplorerDockPanel
        Inherits DesignDockPanel
        Public Overrides ReadOnly Property Kind As DesignDockPanelType = DesignDockPanelType.ReportExplorer
    End Class
    Public Class ReportGalleryDockPanel
        Inherits DesignDockPanel
        Public Overrides ReadOnly Property Kind As DesignDockPanelType = DesignDockPanelType.ReportGallery
    End Class
    Public Class ToolBoxDockPanel
        Inherits DesignDockPanel
        Public Overrides ReadOnly Property Kind As DesignDockPanelType = DesignDockPanelType.ToolBox
    End Class

    ''' <summary>Ties the designer to a ribbon and status bar.</summary>
    Public Class XRDesignRibbonController
        Inherits Component
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Property RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
        Public Property RibbonStatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar
        Public Property XRDesignDockManager As XRDesignDockManager
        Public Property XRDesignPanel As XRDesignPanel
    End Class

    ''' <summary>A ribbon item that runs a designer command.</summary>
    Public Class CommandBarItem
        Inherits DevExpress.XtraBars.BarButtonItem
        Public Property Command As ReportCommand
    End Class

    Public Class CommandBarCheckItem
        Inherits DevExpress.XtraBars.BarCheckItem
        Public Property Command As ReportCommand
    End Class

    Public Class CommandColorBarItem
        Inherits CommandBarItem
    End Class

    Public Class CommandBarEditItem
        Inherits DevExpress.XtraBars.BarEditItem
        Public Property Command As ReportCommand
    End Class

    Public Class CommandGalleryBarItem
        Inherits DevExpress.XtraBars.RibbonGalleryBarItem
        Public Property Command As ReportCommand
    End Class

    Public Class BarDockPanelsListItem
        Inherits DevExpress.XtraBars.BarLinkContainerItem
        Public Property DockManager As XRDesignDockManager
        Public Property ShowCustomizationItem As Boolean
        Public Property ShowDockPanels As Boolean = True
        Public Property ShowToolbars As Boolean
    End Class

    Public Class XRDesignBarButtonGroup
        Inherits DevExpress.XtraBars.BarButtonGroup
    End Class

    Public Class DesignRepositoryItemComboBox
        Inherits DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    End Class

    Public Class RecentlyUsedItemsComboBox
        Inherits DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    End Class

    Public Class XRDesignRibbonPageGroup
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup
        Public Property Kind As XRDesignRibbonPageGroupKind
    End Class

    Public Class XRDesignRibbonPage
        Inherits DevExpress.XtraBars.Ribbon.RibbonPage
    End Class
    Public Class XRHomeRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRLayoutRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRPageRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRViewRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRScriptsRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRToolboxRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRLabelRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRShapeRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRSparklineRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRGaugeRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRBarCodeRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRPivotGridRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRChartRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRTableRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRCharacterCombRibbonPageCategory
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
    End Class
    Public Class XRLabelTextContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRShapeDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRSparklineDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRGaugeDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRBarcodeDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRPivotGridDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRChartDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRTableDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
    Public Class XRCharacterCombDesignContextRibbonPage
        Inherits XRDesignRibbonPage
    End Class
End Namespace

Namespace DevExpress.XtraReports.Design.Commands
    Public Class CommandExecuteEventArgs
        Inherits EventArgs
        Public Sub New(args As Object())
            Me.Args = args
        End Sub
        Public ReadOnly Property Args As Object()
    End Class
End Namespace

Namespace DevExpress.XtraReports.Design
    ''' <summary>Edits a format string: a small window with a text box; EditValue holds the result.</summary>
    Public Class XRFormatStringEditorForm
        Inherits DevExpress.XtraEditors.XtraForm
        Private ReadOnly box As New TextBox() With {.Dock = DockStyle.Top}
        ''' <summary>
        ''' The provider and context are ignored, and the form offers only a free text box. The
        ''' DevExpress format string editor also lists standard formats with a preview.
        ''' </summary>
        Public Sub New(formatString As String, provider As IServiceProvider, context As Object)
            Text = "Format String"
            Width = 360 : Height = 120
            box.Text = formatString
            Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Controls.Add(ok) : Controls.Add(box)
            AcceptButton = ok
        End Sub
        Public Property EditValue As String
            Get
                Return box.Text
            End Get
            Set(value As String)
                box.Text = value
            End Set
        End Property
    End Class

    ''' <summary>Property grid editor for format strings: opens XRFormatStringEditorForm.</summary>
    Public Class FormatStringEditor
        Inherits System.Drawing.Design.UITypeEditor
        Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End Function
        Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
            Using f As New XRFormatStringEditorForm(Convert.ToString(value), provider, context)
                Return If(f.ShowDialog() = DialogResult.OK, f.EditValue, value)
            End Using
        End Function
    End Class
End Namespace
