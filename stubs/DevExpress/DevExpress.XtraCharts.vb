' Stands in for DevExpress DevExpress.XtraCharts (+ Designer, Printing, Native): a chart that keeps its series, points and diagram, binds points from its data and shows them plainly.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace DevExpress.XtraCharts

    Public Enum ViewType
        Bar
        StackedBar
        FullStackedBar
        SideBySideStackedBar
        SideBySideFullStackedBar
        Pie
        Pie3D
        Doughnut
        Doughnut3D
        Funnel
        Funnel3D
        Point
        Bubble
        Line
        StackedLine
        FullStackedLine
        StepLine
        Spline
        ScatterLine
        SwiftPlot
        Area
        StepArea
        SplineArea
        StackedArea
        StackedSplineArea
        FullStackedArea
        FullStackedSplineArea
        RangeArea
        RangeBar
        SideBySideRangeBar
        Stock
        CandleStick
        RadarPoint
        RadarLine
        RadarArea
        PolarPoint
        PolarLine
        PolarArea
        Gantt
        SideBySideGantt
        Bar3D
        Line3D
        Area3D
        NestedDoughnut
        BoxPlot
        Waterfall
    End Enum

    Public Enum ScaleType
        Qualitative
        Numerical
        DateTime
        Auto
        TimeSpan
    End Enum

    Public Enum ScaleMode
        Automatic
        Manual
        Continuous
    End Enum

    Public Enum SortingMode
        None
        Ascending
        Descending
    End Enum

    Public Enum SeriesPointKey
        Argument
        Value_1
        Value_2
        Value_3
        Value_4
    End Enum

    Public Enum DateTimeMeasureUnit
        Millisecond
        Second
        Minute
        Hour
        Day
        Week
        Month
        Quarter
        Year
    End Enum

    Public Enum DateTimeGridAlignment
        Millisecond
        Second
        Minute
        Hour
        Day
        Week
        Month
        Quarter
        Year
    End Enum

    Public Enum DataFilterCondition
        Equal
        NotEqual
        GreaterThan
        GreaterThanOrEqual
        LessThan
        LessThanOrEqual
    End Enum


    Public Class SeriesPoint
        Public Sub New()
        End Sub
        Public Sub New(argument As Object, ParamArray values As Double())
            Me.Argument = Convert.ToString(argument, Globalization.CultureInfo.InvariantCulture)
            Me.ArgumentValue = argument
            Me.Values = values
        End Sub
        Public Sub New(argument As Object, values As Object())
            Me.New(argument, values.Select(Function(v) Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)).ToArray())
        End Sub
        Public Property Argument As String = ""
        Public Property ArgumentValue As Object
        Public Property Values As Double() = New Double() {}
        Public Property Tag As Object
        Public Property Color As Color = Color.Empty
        Public ReadOnly Property NumericalArgument As Double
            Get
                Dim d As Double
                Return If(Double.TryParse(Argument, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d), d, 0)
            End Get
        End Property
        Public ReadOnly Property DateTimeArgument As Date
            Get
                Return If(TypeOf ArgumentValue Is Date, CDate(ArgumentValue), Date.MinValue)
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Argument & ": " & String.Join(", ", Values)
        End Function
    End Class

    Public Class SeriesPointCollection
        Inherits List(Of SeriesPoint)
    End Class

    Public Class DataFilter
        Public Sub New()
        End Sub
        Public Sub New(columnName As String, dataType As String, condition As DataFilterCondition, value As Object)
            Me.ColumnName = columnName : Me.DataType = dataType : Me.Condition = condition : Me.Value = value
        End Sub
        Public Property ColumnName As String = ""
        Public Property DataType As String = ""
        Public Property Condition As DataFilterCondition
        Public Property Value As Object
        Public Overrides Function ToString() As String
            Return ColumnName & " " & Condition.ToString() & " " & Convert.ToString(Value)
        End Function
    End Class

    Public Class DataFilterCollection
        Inherits List(Of DataFilter)
    End Class

    Public Class SummaryOptionsBase
        Public Property SummaryFunction As String
    End Class

    Public Class DateTimeSummaryOptions
        Inherits SummaryOptionsBase
        Public Property MeasureUnit As DateTimeMeasureUnit = DateTimeMeasureUnit.Day
        Public Property UseAxisMeasureUnit As Boolean = True
        Public Property MeasureUnitMultiplier As Integer = 1
    End Class

    Public Class NumericSummaryOptions
        Inherits SummaryOptionsBase
        Public Property MeasureUnit As Double = 1
    End Class

    Public Class QualitativeSummaryOptions
        Inherits SummaryOptionsBase
    End Class

    Public Class TimeSpanSummaryOptions
        Inherits SummaryOptionsBase
    End Class

    Public Enum TopNMode
        Count
        ThresholdValue
        ThresholdPercent
    End Enum

    Public Class TopNOptions
        Public Property Mode As TopNMode = TopNMode.Count
        Public Property OthersArgument As String = "Others"
        Public Property ThresholdValue As Double
        Public Property ThresholdPercent As Double
        Public Property Enabled As Boolean
        Public Property Count As Integer = 5
        Public Property ShowOthers As Boolean
    End Class

    Public Class SeriesViewBase
        Public Property Color As Color = Color.Empty
        Public Overridable ReadOnly Property ViewType As ViewType = ViewType.Bar
    End Class

    Public Class Indicator
        Public Property Name As String = ""
        Public Property Color As Color = Color.Empty
        Public Property ShowInLegend As Boolean
        Public ReadOnly Property LineStyle As New LineStyle()
    End Class

    Public Class LineStyle
        Public Property Thickness As Integer = 1
        Public Property DashStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Solid
    End Class

    ''' <summary>
    ''' The indicator classes only hold settings in this stub. None of them computes or draws
    ''' anything, whereas DevExpress calculates moving averages and plots them over the series.
    ''' </summary>
    Public Class MovingAverage
        Inherits Indicator
        Public Property PointsCount As Integer = 10
    End Class

    Public Class SimpleMovingAverage
        Inherits MovingAverage
        Public Sub New()
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class WeightedMovingAverage
        Inherits SimpleMovingAverage
    End Class

    Public Class ExponentialMovingAverage
        Inherits SimpleMovingAverage
    End Class

    Public Class TriangularMovingAverage
        Inherits SimpleMovingAverage
    End Class

    Public Class XYDiagram2DSeriesViewBase
        Inherits SeriesViewBase
        Public ReadOnly Property Indicators As New List(Of Indicator)
    End Class

    Public Class PieSeriesViewBase
        Inherits SeriesViewBase
    End Class

    Public Class SeriesView
        Inherits XYDiagram2DSeriesViewBase
        Public Sub New(kind As ViewType)
            _kind = kind
        End Sub
        Private ReadOnly _kind As ViewType
        Public Overrides ReadOnly Property ViewType As ViewType
            Get
                Return _kind
            End Get
        End Property
    End Class

    Public Class Series
        Public Sub New()
        End Sub
        Public Sub New(name As String, view As ViewType)
            Me.Name = name
            Me.View = New SeriesView(view)
        End Sub
        Public Property Name As String = ""
        Public Property View As SeriesViewBase = New SeriesView(ViewType.Bar)
        Public Property DataSource As Object
        Public Property ArgumentDataMember As String = ""
        Public ReadOnly Property ValueDataMembers As New List(Of String)
        Public ReadOnly Property Points As New SeriesPointCollection()
        Public ReadOnly Property DataFilters As New DataFilterCollection()
        Public Property FilterString As String = ""
        Public Property ArgumentScaleType As ScaleType = ScaleType.Auto

        ''' <summary>Auto resolves from the points: dates, then numbers, else text.</summary>
        Public ReadOnly Property ActualArgumentScaleType As ScaleType
            Get
                If ArgumentScaleType <> ScaleType.Auto Then Return ArgumentScaleType
                If Points.Count > 0 AndAlso Points.All(Function(p) TypeOf p.ArgumentValue Is Date) Then Return ScaleType.DateTime
                Dim d As Double
                If Points.Count > 0 AndAlso Points.All(Function(p) Double.TryParse(p.Argument, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d)) Then Return ScaleType.Numerical
                Return ScaleType.Qualitative
            End Get
        End Property
        Public ReadOnly Property DateTimeSummaryOptions As New DateTimeSummaryOptions()
        Public ReadOnly Property NumericSummaryOptions As New NumericSummaryOptions()
        Public ReadOnly Property QualitativeSummaryOptions As New QualitativeSummaryOptions()
        Public ReadOnly Property TimeSpanSummaryOptions As New TimeSpanSummaryOptions()
        Public ReadOnly Property TopNOptions As New TopNOptions()
        Public Property SeriesPointsSorting As SortingMode = SortingMode.None
        Public Property SeriesPointsSortingKey As SeriesPointKey = SeriesPointKey.Argument
        Public Property LabelsVisibility As DevExpress.Utils.DefaultBoolean
        Public Property Visible As Boolean = True
        Public Property Tag As Object

        ''' <summary>Fills the points from a table: the argument column and the first value column, one point per row.</summary>
        Friend Sub Bind(t As DataTable)
            ' Binding here ignores DataFilters, FilterString, SeriesPointsSorting, TopNOptions and
            ' the summary options. DevExpress applies these to the points it binds, so charts that
            ' rely on them will show unfiltered, unsorted and unsummarised points here.
            If t Is Nothing OrElse String.IsNullOrEmpty(ArgumentDataMember) OrElse ValueDataMembers.Count = 0 Then Return
            For Each m In {ArgumentDataMember}.Concat(ValueDataMembers)
                If Not t.Columns.Contains(m) Then Throw New ArgumentException($"Column ""{m}"" not found in the data source.")
            Next
            Points.Clear()
            For Each r As DataRow In t.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                Dim vals = ValueDataMembers.Select(Function(m) If(IsDBNull(r(m)), 0.0, Convert.ToDouble(r(m), Globalization.CultureInfo.InvariantCulture))).ToArray()
                Points.Add(New SeriesPoint(r(ArgumentDataMember), vals))
            Next
        End Sub

        Friend Function ToXml() As XElement
            Return New XElement("Series", New XAttribute("Name", Name), New XAttribute("View", View.ViewType.ToString()),
                New XAttribute("ArgumentDataMember", ArgumentDataMember), New XAttribute("ValueDataMembers", String.Join(";", ValueDataMembers)),
                New XAttribute("ArgumentScaleType", ArgumentScaleType.ToString()), New XAttribute("FilterString", FilterString),
                Points.Select(Function(p) New XElement("Point", New XAttribute("Argument", p.Argument),
                    New XAttribute("Values", String.Join(";", p.Values.Select(Function(v) v.ToString(Globalization.CultureInfo.InvariantCulture)))))))
        End Function

        Friend Shared Function FromXml(e As XElement) As Series
            Dim s As New Series(CStr(e.Attribute("Name")), CType([Enum].Parse(GetType(ViewType), If(CStr(e.Attribute("View")), "Bar")), ViewType))
            s.ArgumentDataMember = If(CStr(e.Attribute("ArgumentDataMember")), "")
            s.ValueDataMembers.AddRange(If(CStr(e.Attribute("ValueDataMembers")), "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries))
            s.ArgumentScaleType = CType([Enum].Parse(GetType(ScaleType), If(CStr(e.Attribute("ArgumentScaleType")), "Auto")), ScaleType)
            s.FilterString = If(CStr(e.Attribute("FilterString")), "")
            For Each p In e.Elements("Point")
                s.Points.Add(New SeriesPoint(CStr(p.Attribute("Argument")), CStr(p.Attribute("Values")).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()))
            Next
            Return s
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class SeriesCollection
        Inherits System.Collections.ObjectModel.Collection(Of Series)
        Default Public Overloads ReadOnly Property Item(name As String) As Series
            Get
                Return Me.FirstOrDefault(Function(s) s.Name = name)
            End Get
        End Property
        Public Sub AddRange(items As IEnumerable(Of Series))
            For Each s In items
                Add(s)
            Next
        End Sub
    End Class

    Public Class CustomDrawSeriesPointEventArgs
        Inherits EventArgs
        Public Sub New(series As Series, point As SeriesPoint)
            Me.Series = series : Me.SeriesPoint = point
        End Sub
        Public ReadOnly Property Series As Series
        Public ReadOnly Property SeriesPoint As SeriesPoint
        Public Property LabelText As String = ""
    End Class

    Public Delegate Sub CustomDrawSeriesPointEventHandler(sender As Object, e As CustomDrawSeriesPointEventArgs)

    Public Class NumericScaleOptions
        Public Property ScaleMode As ScaleMode = ScaleMode.Automatic
    End Class

    Public Class DateTimeScaleOptions
        Public Property MeasureUnitMultiplier As Integer = 1
        Public Property ScaleMode As ScaleMode = ScaleMode.Automatic
        Public Property GridAlignment As DateTimeGridAlignment = DateTimeGridAlignment.Day
        Public Property MeasureUnit As DateTimeMeasureUnit = DateTimeMeasureUnit.Day
    End Class

    Public Class QualitativeScaleOptions
        Public Property AutoGrid As Boolean = True
    End Class

    Public Class AxisTitle
        Public Property Text As String = ""
        Public Property Visible As Boolean
        Public Property Visibility As DevExpress.Utils.DefaultBoolean
    End Class

    Public Class AxisLabel
        Public Property TextPattern As String = ""
        Public Property Angle As Integer
        Public Property Visible As Boolean = True
    End Class

    Public Class GridLines
        Public Property Visible As Boolean = True
    End Class

    Public Class WholeRange
        Public Property MinValue As Object
        Public Property MaxValue As Object
        Public Property Auto As Boolean = True
    End Class

    Public Class Axis
        Public ReadOnly Property Title As New AxisTitle()
        Public ReadOnly Property Label As New AxisLabel()
        Public ReadOnly Property GridLines As New GridLines()
        Public ReadOnly Property WholeRange As New WholeRange()
        Public ReadOnly Property DateTimeScaleOptions As New DateTimeScaleOptions()
        Public ReadOnly Property NumericScaleOptions As New NumericScaleOptions()
        Public ReadOnly Property QualitativeScaleOptions As New QualitativeScaleOptions()
        Public Property TitleVisible As Boolean
        Public Property Visible As Boolean = True
    End Class

    Public Class Diagram
    End Class

    Public Class XYDiagram
        Inherits Diagram
        Public ReadOnly Property AxisX As New Axis()
        Public ReadOnly Property AxisY As New Axis()
    End Class

    Public Class Legend
        Public Property Visible As Boolean = True
        Public Property Visibility As DevExpress.Utils.DefaultBoolean
    End Class

    Public Class ChartTitle
        Public Property Text As String = ""
    End Class

    Public Class PivotGridDataSourceOptions
        Public Property SelectionOnly As Boolean = True
        Public Property RetrieveDataByColumns As Boolean = True
    End Class

    Public Class ChartOptionsPrint
        Public Property SizeMode As DevExpress.XtraCharts.Printing.PrintSizeMode
    End Class

    ''' <summary>A chart window: keeps series, points and diagram; draws each series' points as a plain line of labels.</summary>
    Public Class ChartControl
        Inherits Control
        Implements ISupportInitialize, DevExpress.XtraPrinting.IPrintable

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw, True)
        End Sub

        Public ReadOnly Property Series As New SeriesCollection()
        Public Property Diagram As Diagram = New XYDiagram()
        Public ReadOnly Property Legend As New Legend()
        Public ReadOnly Property Titles As New List(Of ChartTitle)
        Public ReadOnly Property PivotGridDataSourceOptions As New PivotGridDataSourceOptions()
        Public ReadOnly Property OptionsPrint As New ChartOptionsPrint()
        Public Property SeriesDataMember As String = ""
        Public Property PaletteName As String = ""
        Public Event CustomDrawSeriesPoint As CustomDrawSeriesPointEventHandler

        Private _data As Object
        Public Property DataSource As Object
            Get
                Return _data
            End Get
            Set(value As Object)
                _data = value
                RefreshData()
            End Set
        End Property

        Public Property DataMember As String = ""

        ''' <summary>Rebinds every bound series from the data source.</summary>
        Public Sub RefreshData()
            ' SeriesDataMember plays no part here. Only series already in the collection are
            ' rebound, while DevExpress creates series automatically from the distinct values of
            ' that column.
            Dim t As DataTable = Nothing
            Dim ds = TryCast(_data, DataSet)
            If ds IsNot Nothing AndAlso DataMember <> "" AndAlso ds.Tables.Contains(DataMember) Then t = ds.Tables(DataMember)
            If t Is Nothing AndAlso _data IsNot Nothing Then t = DevExpress.XtraPrinting.ExportWriter.TableOf(_data)
            For Each s In Series
                s.Bind(If(s.DataSource Is Nothing, t, DevExpress.XtraPrinting.ExportWriter.TableOf(s.DataSource)))
            Next
            Invalidate()
        End Sub

        Friend Function PointsTable() As DataTable
            Dim t As New DataTable("Chart")
            t.Columns.Add("Series") : t.Columns.Add("Argument") : t.Columns.Add("Value")
            For Each s In Series
                For Each p In s.Points
                    t.Rows.Add(s.Name, p.Argument, String.Join("; ", p.Values))
                Next
            Next
            Return t
        End Function

        ''' <summary>
        ''' Each series is drawn as a single line of text giving its name, view type and point
        ''' values, whatever the view type. DevExpress renders the actual chart, with axes, legend
        ''' and titles.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim y = 4
            For Each s In Series
                e.Graphics.DrawString(s.Name & " (" & s.View.ViewType.ToString() & "): " & String.Join("  ", s.Points.Select(Function(p) p.ToString())), Font, Brushes.Black, 4, y)
                y += Font.Height + 2
            Next
        End Sub

        ''' <summary>
        ''' Only the data members, the palette name and each series' name, view, members, scale
        ''' type, filter string and points are written. The diagram, legend, titles and view
        ''' settings are not stored, whereas DevExpress saves the whole chart layout.
        ''' </summary>
        Public Sub SaveToStream(stream As Stream)
            Dim x = New XElement("Chart", New XAttribute("DataMember", DataMember), New XAttribute("SeriesDataMember", SeriesDataMember),
                                 New XAttribute("PaletteName", PaletteName), Series.Select(Function(s) s.ToXml()))
            Dim b = Encoding.UTF8.GetBytes(x.ToString())
            stream.Write(b, 0, b.Length)
        End Sub


        Public Sub LoadFromStream(stream As Stream)
            Dim x = XElement.Load(stream)
            DataMember = If(CStr(x.Attribute("DataMember")), "")
            SeriesDataMember = If(CStr(x.Attribute("SeriesDataMember")), "")
            PaletteName = If(CStr(x.Attribute("PaletteName")), "")
            Series.Clear()
            For Each e In x.Elements("Series")
                Series.Add(DevExpress.XtraCharts.Series.FromXml(e))
            Next
            Invalidate()
        End Sub


        ''' <summary>
        ''' The preview shows the table of points from PointsTable, not the drawn chart as
        ''' DevExpress does.
        ''' </summary>
        Public Sub ShowRibbonPrintPreview()
            Dim link As New DevExpress.XtraPrinting.PrintableComponentLink() With {.Component = PointsTable()}
            link.ShowRibbonPreviewDialog()
        End Sub

        ''' <summary>
        ''' These exports pass on the same series/argument/value table of points. DevExpress exports
        ''' the rendered chart itself.
        ''' </summary>
        Public Sub ExportToHtml(path As String)
            DevExpress.XtraPrinting.ExportWriter.Html(PointsTable(), path, Name)
        End Sub
        Public Sub ExportToPdf(path As String)
            DevExpress.XtraPrinting.PdfWriter.Write(PointsTable(), path, Name)
        End Sub
        Public Sub ExportToXlsx(path As String)
            DevExpress.XtraPrinting.ExportWriter.Xlsx(PointsTable(), path, Name)
        End Sub
        Public Sub ExportToXls(path As String)
            DevExpress.XtraPrinting.ExportWriter.Placeholder(PointsTable(), path, "XLS")
        End Sub
        Public Sub ExportToRtf(path As String)
            DevExpress.XtraPrinting.ExportWriter.Rtf(PointsTable(), path)
        End Sub
        ''' <summary>Draws the chart window into a bitmap file.</summary>
        Public Sub ExportToImage(path As String, format As Imaging.ImageFormat)
            Using b As New Bitmap(Math.Max(1, Width), Math.Max(1, Height))
                DrawToBitmap(b, New Rectangle(0, 0, b.Width, b.Height))
                b.Save(path, format)
            End Using
        End Sub
        Public Sub ExportToImage(stream As Stream, format As Imaging.ImageFormat)
            Using b As New Bitmap(Math.Max(1, Width), Math.Max(1, Height))
                DrawToBitmap(b, New Rectangle(0, 0, b.Width, b.Height))
                b.Save(stream, format)
            End Using
        End Sub

        ''' <summary>
        ''' Both init methods have empty bodies here, so property changes made between them take
        ''' effect at once. DevExpress defers chart updates until EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraCharts.Printing
    Public Enum PrintSizeMode
        None
        Stretch
        Zoom
    End Enum
End Namespace

Namespace DevExpress.XtraCharts.Designer
    ''' <summary>The chart designer: a window listing the chart's series, where the user adds one (view type, table, argument and value columns) or removes the selected one.</summary>
    Public Class ChartDesigner
        Private ReadOnly chart As Object
        Public Sub New(chart As Object)
            Me.chart = chart
        End Sub
        Public Property Caption As String = "Chart Designer"
        ''' <summary>
        ''' This designer is a small window that can only add a series with one argument and one
        ''' value column, or remove a series. The DevExpress designer edits the full chart layout.
        ''' </summary>
        Public Function ShowDialog() As DialogResult
            Dim c = TryCast(chart, ChartControl)
            If c Is Nothing Then Return DialogResult.Cancel
            Using f As New Form() With {.Text = Caption, .Width = 760, .Height = 360}
                Dim l As New ListBox() With {.Dock = DockStyle.Fill}
                Dim bar As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 64}
                Dim combo = Function(items As IEnumerable(Of Object)) As ComboBox
                                Dim cb As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}
                                cb.Items.AddRange(items.ToArray())
                                If cb.Items.Count > 0 Then cb.SelectedIndex = 0
                                bar.Controls.Add(cb)
                                Return cb
                            End Function
                Dim ds = TryCast(c.DataSource, DataSet)
                Dim tables = If(ds IsNot Nothing, ds.Tables.Cast(Of DataTable)(), {DevExpress.XtraPrinting.ExportWriter.TableOf(c.DataSource)}).ToList()
                Dim viewType = combo([Enum].GetValues(GetType(ViewType)).Cast(Of Object)())
                Dim table = combo(tables.Select(Function(t) CObj(t.TableName)))
                If tables.Any(Function(t) t.TableName = c.DataMember) Then table.SelectedItem = c.DataMember
                Dim argument = combo({}), value = combo({})
                Dim fill = Sub()
                               For Each cb In {argument, value}
                                   cb.Items.Clear()
                                   If table.SelectedIndex >= 0 Then cb.Items.AddRange(tables(table.SelectedIndex).Columns.Cast(Of DataColumn)().Select(Function(col) CObj(col.ColumnName)).ToArray())
                                   If cb.Items.Count > 0 Then cb.SelectedIndex = If(cb Is value, cb.Items.Count - 1, 0)
                               Next
                           End Sub
                fill()
                AddHandler table.SelectedIndexChanged, Sub() fill()
                Dim list = Sub()
                               l.Items.Clear()
                               For Each s In c.Series
                                   l.Items.Add(s)
                               Next
                           End Sub
                list()
                Dim add As New Button() With {.Text = "Add Series"}
                AddHandler add.Click, Sub()
                                          If argument.SelectedItem Is Nothing OrElse value.SelectedItem Is Nothing Then Return
                                          Dim s As New Series(CStr(value.SelectedItem), CType(viewType.SelectedItem, ViewType)) With {.ArgumentDataMember = CStr(argument.SelectedItem)}
                                          s.ValueDataMembers.Add(CStr(value.SelectedItem))
                                          If ds IsNot Nothing Then c.DataMember = CStr(table.SelectedItem)
                                          c.Series.Add(s)
                                          list()
                                      End Sub
                Dim remove As New Button() With {.Text = "Remove Series"}
                AddHandler remove.Click, Sub()
                                             If l.SelectedItem Is Nothing Then Return
                                             c.Series.Remove(CType(l.SelectedItem, Series))
                                             list()
                                         End Sub
                bar.Controls.AddRange({add, remove})
                f.Controls.Add(l)
                f.Controls.Add(bar)
                Return f.ShowDialog()
            End Using
        End Function
    End Class
End Namespace
