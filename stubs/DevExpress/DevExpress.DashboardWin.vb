' Stands in for DevExpress DashboardWin: the dashboard viewer and designer controls, which load item data from the data sources and draw a plain list of their items.
Imports System.IO
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.ViewerData

Namespace DevExpress.DashboardWin

    Public Class DashboardItemControlEventArgs
        Inherits EventArgs
        Public Sub New(itemName As String, control As Control)
            DashboardItemName = itemName
            PivotGridControl = TryCast(control, DevExpress.XtraPivotGrid.PivotGridControl)
        End Sub
        Public ReadOnly Property DashboardItemName As String
        Public ReadOnly Property PivotGridControl As DevExpress.XtraPivotGrid.PivotGridControl
    End Class

    Public Class DashboardLoadedEventArgs
        Inherits EventArgs
        Public Sub New(dashboard As Dashboard)
            Me.Dashboard = dashboard
        End Sub
        Public ReadOnly Property Dashboard As Dashboard
    End Class

    Public Class DashboardClosingEventArgs
        Inherits EventArgs
        Public Sub New(modified As Boolean)
            IsDashboardModified = modified
        End Sub
        Public Property IsDashboardModified As Boolean
    End Class

    Public Class DashboardItemSelectedEventArgs
        Inherits EventArgs
        Public Sub New(itemName As String)
            DashboardItemName = itemName
        End Sub
        Public ReadOnly Property DashboardItemName As String
    End Class

    Public Class SetInitialDashboardStateEventArgs
        Inherits EventArgs
        Public Sub New(dashboard As Dashboard)
            Me.Dashboard = dashboard
        End Sub
        Public ReadOnly Property Dashboard As Dashboard
        Public Property InitialState As DashboardState
    End Class

    Public Class DataLoadingError
        Public Sub New(dataSourceName As String, message As String)
            Me.DataSourceName = dataSourceName
            [Error] = message
        End Sub
        Public ReadOnly Property DataSourceName As String
        Public ReadOnly Property [Error] As String
    End Class

    Public Class DataLoadingErrorEventArgs
        Inherits EventArgs
        Public Sub New(errors As List(Of DataLoadingError))
            Me.Errors = errors
        End Sub
        Public ReadOnly Property Errors As List(Of DataLoadingError)
        Public Property Handled As Boolean
    End Class

    Public Class DataSourceOptionsContainer
        Public Property ObjectDataSourceLoadingBehavior As DevExpress.DataAccess.DocumentLoadingBehavior
    End Class

    ''' <summary>What the viewer and designer share: the dashboard, its loaded data, the state and the item events.</summary>
    Public MustInherit Class DashboardControlBase
        Inherits UserControl
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Private _dashboard As Dashboard
        Private ReadOnly loaded As New Dictionary(Of IDashboardDataSource, Object)
        Private state As New DashboardState
        Private ReadOnly selectedPages As New Dictionary(Of String, String)

        Public Event DataLoading As EventHandler(Of DataLoadingEventArgs)
        Public Event DataLoadingError As EventHandler(Of DataLoadingErrorEventArgs)
        Public Event DashboardLoaded As EventHandler(Of DashboardLoadedEventArgs)
        Public Event DashboardChanged As EventHandler
        Public Event DashboardStateChanged As EventHandler
        Public Event SetInitialDashboardState As EventHandler(Of SetInitialDashboardStateEventArgs)
        Public Event DashboardItemControlCreated As EventHandler(Of DashboardItemControlEventArgs)
        Public Event DashboardItemControlUpdated As EventHandler(Of DashboardItemControlEventArgs)

        Protected Sub New()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        ''' <summary>
        ''' AsyncMode is stored but never read, so data always loads synchronously here; in
        ''' DevExpress, setting it makes the control load data asynchronously.
        ''' </summary>
        Public Property AsyncMode As Boolean
        Public ReadOnly Property DataSourceOptions As New DataSourceOptionsContainer
        Public Property AllowPrintDashboardItems As Boolean = True
        Public Property AllowInspectRawData As Boolean = True
        Public Property AllowInspectAggregatedData As Boolean = True
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
        Protected MaximizedItem As String

        Public Property Dashboard As Dashboard
            Get
                Return _dashboard
            End Get
            Set(value As Dashboard)
                If _dashboard IsNot Nothing AndAlso value IsNot _dashboard Then OnDashboardClosing()
                _dashboard = value
                loaded.Clear()
                If value Is Nothing Then Return
                Dim e As New SetInitialDashboardStateEventArgs(value)
                RaiseEvent SetInitialDashboardState(Me, e)
                state = If(e.InitialState, New DashboardState)
                ReloadData()
                RaiseEvent DashboardLoaded(Me, New DashboardLoadedEventArgs(value))
                RaiseEvent DashboardChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Protected Overridable Sub OnDashboardClosing()
        End Sub

        ''' <summary>Loads each data source: the data a DataLoading handler gives, else the object the source holds.</summary>
        Public Sub ReloadData()
            loaded.Clear()
            If _dashboard Is Nothing Then Return
            Dim errors As New List(Of DataLoadingError)
            For Each ds In _dashboard.DataSources
                Try
                    Dim e As New DataLoadingEventArgs(ds.Name, ds.ComponentName)
                    RaiseEvent DataLoading(Me, e)
                    loaded(ds) = If(e.Data, TryCast(ds, DashboardObjectDataSource)?.DataSource)
                Catch ex As Exception
                    errors.Add(New DataLoadingError(ds.Name, ex.Message))
                End Try
            Next
            If errors.Count > 0 Then
                Dim ee As New DataLoadingErrorEventArgs(errors)
                RaiseEvent DataLoadingError(Me, ee)
                If Not ee.Handled Then Throw New InvalidOperationException(String.Join(Environment.NewLine, errors.Select(Function(x) x.Error)))
            End If
            For Each item In _dashboard.Items
                ' Both events pass no control, so a handler's PivotGridControl is always Nothing
                ' in this stub, whereas DevExpress passes the item's real control, such as its
                ' pivot grid.
                RaiseEvent DashboardItemControlCreated(Me, New DashboardItemControlEventArgs(item.ComponentName, Nothing))
                RaiseEvent DashboardItemControlUpdated(Me, New DashboardItemControlEventArgs(item.ComponentName, Nothing))
            Next
            Invalidate()
        End Sub

        ''' <summary>
        ''' Loading runs synchronously on the caller's thread, and the token is checked only once
        ''' before it starts; DevExpress loads in the background and returns a task that is still
        ''' running.
        ''' </summary>
        Public Function ReloadDataAsync(Optional token As Threading.CancellationToken = Nothing) As Threading.Tasks.Task
            token.ThrowIfCancellationRequested()
            ReloadData()
            Return Threading.Tasks.Task.CompletedTask
        End Function

        Public Function GetItemData(componentName As String) As MultiDimensionalData
            Dim item = TryCast(_dashboard?.Items(componentName), DataDashboardItem)
            If item Is Nothing Then Return Nothing
            Dim data As Object = Nothing
            If item.DataSource IsNot Nothing Then loaded.TryGetValue(item.DataSource, data)
            Return MultiDimensionalData.FromItem(item, data)
        End Function

        Public Function GetDashboardState() As DashboardState
            Dim copy As New DashboardState
            copy.LoadFromXml(state.SaveToXml())
            Return copy
        End Function

        Public Sub SetDashboardState(value As DashboardState)
            state = If(value, New DashboardState)
            ' Only tab page names from the state are acted on. Master filter, drill-down and
            ' parameter values are kept for GetDashboardState, but they never filter GetItemData,
            ' unlike DevExpress.
            For Each i In state.Items.Where(Function(x) x.TabPageName IsNot Nothing)
                selectedPages(i.ComponentName) = i.TabPageName
            Next
            RaiseEvent DashboardStateChanged(Me, EventArgs.Empty)
            Invalidate()
        End Sub

        ''' <summary>Selects a tab page, by the page's name or by its container's name and the page index.</summary>
        Public Sub SetSelectedTabPage(pageName As String)
            Dim page = _dashboard?.Items.OfType(Of TabContainerDashboardItem)().SelectMany(Function(t) t.TabPages).FirstOrDefault(Function(p) p.ComponentName = pageName)
            If page?.ParentContainer Is Nothing Then Return
            selectedPages(page.ParentContainer.ComponentName) = page.ComponentName
            Invalidate()
        End Sub

        Public Sub SetSelectedTabPage(containerName As String, pageIndex As Integer)
            Dim tc = TryCast(_dashboard?.Items(containerName), TabContainerDashboardItem)
            If tc Is Nothing OrElse pageIndex < 0 OrElse pageIndex >= tc.TabPages.Count Then Return
            SetSelectedTabPage(tc.TabPages(pageIndex).ComponentName)
        End Sub

        Public Function GetSelectedTabPage(containerName As String) As DashboardTabPage
            Dim tc = TryCast(_dashboard?.Items(containerName), TabContainerDashboardItem)
            If tc Is Nothing Then Return Nothing
            Dim name As String = Nothing
            If selectedPages.TryGetValue(containerName, name) Then Return tc.TabPages.FirstOrDefault(Function(p) p.ComponentName = name)
            Return tc.TabPages.FirstOrDefault()
        End Function

        Public Sub ExportToImage(stream As Stream, Optional options As DashboardImageExportOptions = Nothing)
            Using bmp As New Bitmap(Math.Max(1, Width), Math.Max(1, Height))
                Using g = Graphics.FromImage(bmp)
                    Render(g, New Rectangle(0, 0, bmp.Width, bmp.Height))
                End Using
                ' Of the options, only Format is read; resolution, scale and the other settings
                ' are ignored, while DevExpress applies them.
                Dim fmt = Imaging.ImageFormat.Png
                If options IsNot Nothing AndAlso options.Format = DashboardExportImageFormat.Jpeg Then fmt = Imaging.ImageFormat.Jpeg
                If options IsNot Nothing AndAlso options.Format = DashboardExportImageFormat.Gif Then fmt = Imaging.ImageFormat.Gif
                bmp.Save(stream, fmt)
            End Using
        End Sub

        Public Sub ExportToPdf(stream As Stream)
            ' Writes the title and a table of item measure values rather than the drawn layout of
            ' the dashboard that DevExpress exports.
            DevExpress.XtraPrinting.ExportWriter.ToStream(stream, Sub(p) DevExpress.XtraPrinting.PdfWriter.Write(ItemTable(), p, If(_dashboard?.Title.Text, "")))
        End Sub

        Public Sub ExportToExcel(stream As Stream)
            ' Writes the same flat value table to a single sheet instead of the per-item export
            ' that DevExpress produces.
            DevExpress.XtraPrinting.ExportWriter.ToStream(stream, Sub(p) DevExpress.XtraPrinting.ExportWriter.Xlsx(ItemTable(), p, "Dashboard"))
        End Sub

        ''' <summary>One row per measure value of each item's dimension combination.</summary>
        Private Function ItemTable() As DataTable
            Dim t As New DataTable("Dashboard")
            t.Columns.Add("Item") : t.Columns.Add("Point") : t.Columns.Add("Measure") : t.Columns.Add("Value")
            If _dashboard Is Nothing Then Return t
            For Each item In _dashboard.Items.OfType(Of DataDashboardItem)()
                Dim data = GetItemData(item.ComponentName)
                Dim points = data.GetAxisNames().SelectMany(Function(a) data.GetAxisPoints(a)).ToList()
                For Each m In data.GetMeasures()
                    t.Rows.Add(item.Name, "Total", m.Name, data.GetValue(m)?.DisplayText)
                    For Each p In points
                        t.Rows.Add(item.Name, String.Join(", ", p.GetDimensions().Select(Function(d) p.GetDisplayValue(d))), m.Name, data.GetSlice(p).GetValue(m)?.DisplayText)
                    Next
                Next
            Next
            Return t
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Render(e.Graphics, ClientRectangle)
        End Sub

        ''' <summary>The title and one line per visible item with its totals.</summary>
        Private Sub Render(g As Graphics, bounds As Rectangle)
            g.Clear(BackColor)
            If _dashboard Is Nothing Then Return
            Dim y = bounds.Top + 8
            Using titleFont As New Font(Font.FontFamily, Font.Size * 1.5F, FontStyle.Bold)
                If _dashboard.Title.Visible Then
                    g.DrawString(_dashboard.Title.Text, titleFont, Brushes.Black, bounds.Left + 8, y)
                    y += titleFont.Height + 8
                End If
            End Using
            For Each item In _dashboard.Items
                If MaximizedItem IsNot Nothing AndAlso item.ComponentName <> MaximizedItem Then Continue For
                Dim line = If(item.Name, item.ComponentName) & " (" & item.GetType().Name & ")"
                Dim di = TryCast(item, DataDashboardItem)
                If di IsNot Nothing Then
                    Dim data = GetItemData(item.ComponentName)
                    line &= ": " & String.Join(", ", data.GetMeasures().Select(Function(m) m.Name & " = " & data.GetValue(m)?.DisplayText))
                End If
                g.DrawString(line, Font, Brushes.Black, bounds.Left + 16, y)
                y += Font.Height + 4
            Next
        End Sub
    End Class

    Public Class DashboardViewer
        Inherits DashboardControlBase

        Public Sub New()
        End Sub

        Public Sub New(container As System.ComponentModel.IContainer)
            container?.Add(Me)
        End Sub

        Public Sub MaximizeDashboardItem(componentName As String)
            MaximizedItem = componentName
            Invalidate()
        End Sub

        Public Sub RestoreDashboardItem()
            MaximizedItem = Nothing
            Invalidate()
        End Sub
    End Class

    Public Class DashboardDesigner
        Inherits DashboardControlBase
        Implements IServiceProvider

        Private _selected As DashboardItem

        Public Event AsyncDataLoading As EventHandler(Of DataLoadingEventArgs)
        Public Event DashboardClosing As EventHandler(Of DashboardClosingEventArgs)
        Public Event DashboardItemSelected As EventHandler(Of DashboardItemSelectedEventArgs)

        Public Sub New()
            ' Every DataLoading is forwarded to AsyncDataLoading whatever AsyncMode is, so
            ' handlers of both events run for each load; DevExpress raises AsyncDataLoading only
            ' in asynchronous mode.
            AddHandler DataLoading, Sub(s, e) RaiseEvent AsyncDataLoading(Me, e)
        End Sub

        Public Property SelectedDashboardItem As DashboardItem
            Get
                Return _selected
            End Get
            Set(value As DashboardItem)
                _selected = value
                RaiseEvent DashboardItemSelected(Me, New DashboardItemSelectedEventArgs(value?.ComponentName))
            End Set
        End Property

        Protected Overrides Sub OnDashboardClosing()
            ' Always reports the dashboard as modified, whereas DevExpress reports whether it
            ' actually changed.
            RaiseEvent DashboardClosing(Me, New DashboardClosingEventArgs(True))
        End Sub

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            ' Returns only the designer itself, and only for a type it is an instance of, so
            ' designer services that DevExpress provides through this method give Nothing here.
            Return If(serviceType.IsInstanceOfType(Me), Me, Nothing)
        End Function
    End Class

    Public Class DashboardPopupMenu
        Inherits DevExpress.XtraBars.PopupMenu
    End Class

End Namespace

Namespace DevExpress.DashboardWin.Native
    Public Class DashboardBarAndDockingController
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(container As System.ComponentModel.IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)
    End Class
End Namespace
