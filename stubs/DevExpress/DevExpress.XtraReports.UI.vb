' Stands in for DevExpress DevExpress.XtraReports.UI: reports, bands and report controls that keep what they are given; layouts saved and loaded as XML (CodeDOM layouts read plainly).
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters

Namespace DevExpress.XtraReports.UI

    Public Delegate Sub BeforePrintEventHandler(sender As Object, e As CancelEventArgs)

    Public Enum BandKind
        None
        TopMargin
        ReportHeader
        PageHeader
        GroupHeader
        Detail
        DetailReport
        GroupFooter
        ReportFooter
        PageFooter
        BottomMargin
        SubBand
    End Enum

    Public Enum XRColumnSortOrder
        None
        Ascending
        Descending
    End Enum

    Public Enum SummaryFunc
        Sum
        Avg
        Count
        Min
        Max
        Median
        Var
        VarP
        StdDev
        StdDevP
        DCount
        RunningSum
        Percentage
        Custom
        RecordNumber
    End Enum

    Public Enum SummaryRunning
        None
        Group
        Page
        Report
    End Enum

    Public Enum FieldType
        None
        [String]
        [DateTime]
        [Date]
        Time
        TimeOffset
        DateTimeOffset
        DateOnly
        [Single]
        [TimeSpan]
        [Byte]
        Int16
        Int32
        Int64
        Float
        [Double]
        [Decimal]
        [Boolean]
        Guid
        [Object]
    End Enum

    Public Enum ReportUnit
        HundredthsOfAnInch
        TenthsOfAMillimeter
        Pixels
    End Enum

    Public Enum LineDirection
        Horizontal
        Vertical
        Slant
        BackSlant
    End Enum

    Public Enum RestrictionLevel
        UnrestrictedLoading
        RestrictedLoading
    End Enum

    Public Enum DefaultCrossTabControl
        XRCrossTab
        XRPivotGrid
        CrossTabControl = XRCrossTab
        PivotGridControl = XRPivotGrid
    End Enum

    Public Class DataSourceRowEventArgs
        Inherits EventArgs
        Public Sub New(currentRow As Integer, rowCount As Integer)
            Me.CurrentRow = currentRow : Me.RowCount = rowCount
        End Sub
        Public ReadOnly Property CurrentRow As Integer
        Public ReadOnly Property RowCount As Integer
    End Class

    Public Delegate Sub DataSourceRowEventHandler(sender As Object, e As DataSourceRowEventArgs)

    Public Enum ScriptLanguage
        CSharp
        VisualBasic
        JScript
    End Enum

    Public Enum PageBreak
        None
        BeforeBand
        AfterBand
        BeforeBandExceptFirstEntry
        AfterBandExceptLastEntry
    End Enum

    ''' <summary>Holds the controls or bands of a band or container; sets each one's Parent.</summary>
    Public Class OwnedCollection(Of T As XRControl)
        Inherits System.Collections.ObjectModel.Collection(Of T)
        Private ReadOnly owner As XRControl
        Public Sub New(owner As XRControl)
            Me.owner = owner
        End Sub
        Public Sub AddRange(items As IEnumerable(Of T))
            For Each c In items
                Add(c)
            Next
        End Sub
        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Return Me.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            If item IsNot Nothing Then item.SetParent(owner)
            MyBase.InsertItem(index, item)
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As T)
            If item IsNot Nothing Then item.SetParent(owner)
            MyBase.SetItem(index, item)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).SetParent(Nothing)
            MyBase.RemoveItem(index)
        End Sub
    End Class

    Public Class XRControlCollection
        Inherits OwnedCollection(Of XRControl)
        Public Sub New(owner As XRControl)
            MyBase.New(owner)
        End Sub
    End Class

    ''' <summary>A report's bands read through its Controls; the bands keep their parent.</summary>
    Friend Class BandsAsControls
        Inherits XRControlCollection
        Public Sub New(bands As BandCollection)
            MyBase.New(Nothing)
            For Each b In bands
                Items.Add(b)
            Next
        End Sub
    End Class

    Public Class BandCollection
        Inherits OwnedCollection(Of Band)
        Public Sub New(owner As XRControl)
            MyBase.New(owner)
        End Sub
        Default Public Overloads ReadOnly Property Item(kind As BandKind) As Band
            Get
                Return Me.FirstOrDefault(Function(b) b.BandKind = kind)
            End Get
        End Property
    End Class

    Public Class StylePriority
        Public Property UseFont As Boolean = True
        Public Property UseForeColor As Boolean = True
        Public Property UseBackColor As Boolean = True
        Public Property UseBorderColor As Boolean = True
    End Class

    ''' <summary>A report element: position, text, style and child controls.</summary>
    Public Class XRControl
        Inherits Component

        Private _controls As XRControlCollection
        Private _parent As XRControl

        Public Sub New()
            _controls = New XRControlCollection(Me)
        End Sub

        Public Property Name As String
        Public Overridable Property Text As String = ""
        Public Property Tag As Object
        Public Property Visible As Boolean = True
        Public Property LeftF As Single
        Public Property TopF As Single
        Public Property WidthF As Single = 100
        Public Property HeightF As Single = 25
        Public Property Dpi As Single = 100
        Public Property CanGrow As Boolean = True
        Public Property CanShrink As Boolean
        Public Property KeepTogether As Boolean
        Public Property BackColor As Color = Color.Empty
        Public Property ForeColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Empty
        Public Property BorderWidth As Single = 1
        Public Property Borders As BorderSide = BorderSide.None
        Public Property Font As Font
        Public Property Padding As New PaddingInfo()
        Public Property TextAlignment As TextAlignment = TextAlignment.TopLeft
        Public Property TextFormatString As String = ""
        Public Property NavigateUrl As String = ""
        Public Property StyleName As String = ""
        Public Property EvenStyleName As String = ""
        Public Property OddStyleName As String = ""
        Public Property WordWrap As Boolean = True
        Public ReadOnly Property StylePriority As New StylePriority()
        Public ReadOnly Property DataBindings As New XRBindingCollection()
        Public ReadOnly Property ExpressionBindings As New ExpressionBindingCollection()
        Public ReadOnly Property FormattingRules As New FormattingRuleCollection()
        Public ReadOnly Property Scripts As New XRControlScripts()

        Public Event BeforePrint As BeforePrintEventHandler
        Public Event AfterPrint As EventHandler

        Public Overridable ReadOnly Property Controls As XRControlCollection
            Get
                Return _controls
            End Get
        End Property

        Public ReadOnly Property Parent As XRControl
            Get
                Return _parent
            End Get
        End Property

        Friend Sub SetParent(p As XRControl)
            _parent = p
        End Sub

        Public Property LocationF As PointF
            Get
                Return New PointF(LeftF, TopF)
            End Get
            Set(value As PointF)
                LeftF = value.X : TopF = value.Y
            End Set
        End Property

        Public Property SizeF As SizeF
            Get
                Return New SizeF(WidthF, HeightF)
            End Get
            Set(value As SizeF)
                WidthF = value.Width : HeightF = value.Height
            End Set
        End Property

        Public Property BoundsF As RectangleF
            Get
                Return New RectangleF(LeftF, TopF, WidthF, HeightF)
            End Get
            Set(value As RectangleF)
                LocationF = value.Location : SizeF = value.Size
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return CInt(HeightF)
            End Get
            Set(value As Integer)
                HeightF = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return CInt(WidthF)
            End Get
            Set(value As Integer)
                WidthF = value
            End Set
        End Property

        Public ReadOnly Property Band As Band
            Get
                Dim p = _parent
                While p IsNot Nothing AndAlso Not TypeOf p Is Band
                    p = p.Parent
                End While
                Return CType(p, Band)
            End Get
        End Property

        Public Overridable ReadOnly Property Report As XtraReportBase
            Get
                Dim p = _parent
                While p IsNot Nothing AndAlso Not TypeOf p Is XtraReportBase
                    p = p.Parent
                End While
                Return CType(p, XtraReportBase)
            End Get
        End Property

        Friend ReadOnly Property RootReport As XtraReport
            Get
                Dim p As XRControl = Me
                While p.Parent IsNot Nothing
                    p = p.Parent
                End While
                Return TryCast(p, XtraReport)
            End Get
        End Property

        Public Function GetEffectiveStyle() As XRControlStyle
            Dim r = RootReport
            Dim s As XRControlStyle = Nothing
            If r IsNot Nothing AndAlso StyleName <> "" Then s = r.StyleSheet(StyleName)
            Return New XRControlStyle() With {.Name = StyleName,
                .Font = If(Font, s?.Font), .ForeColor = If(ForeColor.IsEmpty AndAlso s IsNot Nothing, s.ForeColor, ForeColor),
                .BackColor = If(BackColor.IsEmpty AndAlso s IsNot Nothing, s.BackColor, BackColor),
                .Borders = Borders, .BorderColor = BorderColor, .Padding = Padding, .TextAlignment = TextAlignment}
        End Function

        Public Function FindControl(name As String, ignoreCase As Boolean) As XRControl
            Dim cmp = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            For Each c In AllChildren()
                If String.Equals(c.Name, name, cmp) Then Return c
            Next
            Return Nothing
        End Function

        ''' <summary>Every control below this one, depth first.</summary>
        Friend Overridable Iterator Function AllChildren() As IEnumerable(Of XRControl)
            For Each c In Controls.ToList()
                Yield c
                For Each d In c.AllChildren()
                    Yield d
                Next
            Next
        End Function

        Public Function AllControls(Of T As XRControl)() As IEnumerable(Of T)
            Return AllChildren().OfType(Of T)().ToList()
        End Function

        Public Sub BeginInit()
        End Sub
        Public Sub EndInit()
        End Sub

        ''' <summary>The plain render pass: raises BeforePrint, then the children's, then AfterPrint.</summary>
        Friend Overridable Sub RenderPass()
            ' In this stub BeforePrint and AfterPrint fire once per control for each
            ' CreateDocument call, and expression bindings, formatting rules and scripts are never
            ' evaluated. DevExpress, by contrast, raises these events for every printed instance
            ' of a control (for example, once per data row of a detail band) and applies bindings
            ' and rules before printing.
            Dim e As New CancelEventArgs()
            RaiseEvent BeforePrint(Me, e)
            If e.Cancel OrElse Not Visible Then Return
            For Each c In Controls.ToList()
                c.RenderPass()
            Next
            RaiseEvent AfterPrint(Me, EventArgs.Empty)
        End Sub

        Public Overrides Function ToString() As String
            Return If(Name, MyBase.ToString())
        End Function
    End Class

    Public Class XRControlScripts
        Public Property OnBeforePrint As String = ""
        Public Property OnAfterPrint As String = ""
    End Class

    Public Class XRControlStyle
        Inherits Component
        Public Property Name As String = ""
        Public Property Font As Font
        Public Property ForeColor As Color = Color.Empty
        Public Property BackColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Empty
        Public Property Borders As BorderSide
        Public Property BorderWidth As Single = 1
        Public Property Padding As PaddingInfo
        Public Property TextAlignment As TextAlignment
    End Class

    Public Class XRControlStyleSheet
        Inherits System.Collections.ObjectModel.Collection(Of XRControlStyle)
        Default Public Overloads ReadOnly Property Item(name As String) As XRControlStyle
            Get
                Return Me.FirstOrDefault(Function(s) s.Name = name)
            End Get
        End Property
        Public Sub AddRange(items As IEnumerable(Of XRControlStyle))
            For Each s In items
                Add(s)
            Next
        End Sub
    End Class

    Public Class XRBinding
        Public Sub New()
        End Sub
        Public Sub New(propertyName As String, dataSource As Object, dataMember As String)
            Me.New(propertyName, dataSource, dataMember, "")
        End Sub
        Public Sub New(propertyName As String, dataSource As Object, dataMember As String, formatString As String)
            Me.PropertyName = propertyName : Me.DataSource = dataSource : Me.DataMember = dataMember : Me.FormatString = formatString
        End Sub
        Public Sub New(parameter As Parameter, propertyName As String, formatString As String)
            Me.New(propertyName, parameter, "", formatString)
        End Sub
        Public Property PropertyName As String
        Public Property DataSource As Object
        Public Property DataMember As String
        Public Property FormatString As String
    End Class

    Public Class XRBindingCollection
        Inherits System.Collections.ObjectModel.Collection(Of XRBinding)
        Public Overloads Sub Add(propertyName As String, dataSource As Object, dataMember As String)
            Add(New XRBinding(propertyName, dataSource, dataMember))
        End Sub
        Public Overloads Sub Add(propertyName As String, dataSource As Object, dataMember As String, formatString As String)
            Add(New XRBinding(propertyName, dataSource, dataMember, formatString))
        End Sub
        Default Public Overloads ReadOnly Property Item(propertyName As String) As XRBinding
            Get
                Return Me.FirstOrDefault(Function(b) b.PropertyName = propertyName)
            End Get
        End Property
        Public Sub AddRange(items As IEnumerable(Of XRBinding))
            For Each b In items
                Add(b)
            Next
        End Sub
    End Class

    Public Class BasicExpressionBinding
        Public Property PropertyName As String
        Public Property Expression As String
    End Class

    Public Class ExpressionBinding
        Inherits BasicExpressionBinding
        Public Sub New()
        End Sub
        Public Sub New(propertyName As String, expression As String)
            Me.New("BeforePrint", propertyName, expression)
        End Sub
        Public Sub New(eventName As String, propertyName As String, expression As String)
            Me.EventName = eventName : Me.PropertyName = propertyName : Me.Expression = expression
        End Sub
        Public Property EventName As String = "BeforePrint"
    End Class

    Public Class ExpressionBindingCollection
        Inherits System.Collections.ObjectModel.Collection(Of ExpressionBinding)
        Public Sub AddRange(items As IEnumerable(Of ExpressionBinding))
            For Each b In items
                Add(b)
            Next
        End Sub
    End Class

    Public Class FormattingRule
        Inherits Component
        Public Property Name As String = ""
        Public Property Condition As String = ""
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public ReadOnly Property Formatting As New XRControlStyle()
    End Class

    Public Class FormattingRuleCollection
        Inherits System.Collections.ObjectModel.Collection(Of FormattingRule)
        Public Sub AddRange(items As IEnumerable(Of FormattingRule))
            For Each b In items
                Add(b)
            Next
        End Sub
    End Class

    Public Class CalculatedField
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(dataSource As Object, dataMember As String)
            Me.DataSource = dataSource : Me.DataMember = dataMember
        End Sub
        Public Property Name As String = ""
        Public Property DisplayName As String = ""
        Public Property Expression As String = ""
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property FieldType As FieldType = FieldType.None
    End Class

    Public Class CalculatedFieldCollection
        Inherits System.Collections.ObjectModel.Collection(Of CalculatedField)
        Default Public Overloads ReadOnly Property Item(name As String) As CalculatedField
            Get
                Return Me.FirstOrDefault(Function(c) c.Name = name)
            End Get
        End Property
        Public Sub AddRange(items As IEnumerable(Of CalculatedField))
            For Each c In items
                Add(c)
            Next
        End Sub
    End Class

    Public Class XRSummary
        Public Property Func As SummaryFunc = SummaryFunc.Sum
        Public Property Running As SummaryRunning = SummaryRunning.None
        Public Property FormatString As String = ""
        Public Property IgnoreNullValues As Boolean
    End Class

    Public Class Band
        Inherits XRControl
        Public Overridable ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.None
            End Get
        End Property
        Public Property PageBreak As PageBreak = PageBreak.None
        Public Property RepeatEveryPage As Boolean
        Public ReadOnly Property SubBands As New OwnedCollection(Of SubBand)(Me)

        Friend Overrides Iterator Function AllChildren() As IEnumerable(Of XRControl)
            For Each c In MyBase.AllChildren()
                Yield c
            Next
            For Each s In SubBands.ToList()
                Yield s
                For Each d In s.AllChildren()
                    Yield d
                Next
            Next
        End Function
    End Class

    Public Class SubBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.SubBand
            End Get
        End Property
    End Class

    Public Class GroupField
        Public Sub New()
        End Sub
        Public Sub New(fieldName As String)
            Me.FieldName = fieldName
        End Sub
        Public Sub New(fieldName As String, sortOrder As XRColumnSortOrder)
            Me.FieldName = fieldName : Me.SortOrder = sortOrder
        End Sub
        Public Property FieldName As String = ""
        Public Property SortOrder As XRColumnSortOrder = XRColumnSortOrder.Ascending
    End Class

    Public Class GroupFieldCollection
        Inherits System.Collections.ObjectModel.Collection(Of GroupField)
        Public Sub AddRange(items As IEnumerable(Of GroupField))
            For Each g In items
                Add(g)
            Next
        End Sub
    End Class

    Public Class DetailBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.Detail
            End Get
        End Property
        Public ReadOnly Property SortFields As New GroupFieldCollection()
    End Class


    Public Class GroupHeaderBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.GroupHeader
            End Get
        End Property
        Public ReadOnly Property GroupFields As New GroupFieldCollection()
        Public Property Level As Integer
        Public Property GroupUnion As Integer
    End Class

    Public Class GroupFooterBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.GroupFooter
            End Get
        End Property
        Public Property Level As Integer
    End Class

    Public Class ReportHeaderBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.ReportHeader
            End Get
        End Property
    End Class

    Public Class ReportFooterBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.ReportFooter
            End Get
        End Property
    End Class

    Public Class PageHeaderBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.PageHeader
            End Get
        End Property
    End Class

    Public Class PageFooterBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.PageFooter
            End Get
        End Property
    End Class

    Public Class TopMarginBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.TopMargin
            End Get
        End Property
    End Class

    Public Class BottomMarginBand
        Inherits Band
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.BottomMargin
            End Get
        End Property
    End Class

    ''' <summary>A report or detail report: bands, data source and data member.</summary>
    Public Class XtraReportBase
        Inherits Band

        Private ReadOnly _bands As BandCollection

        Public Sub New()
            _bands = New BandCollection(Me)
        End Sub

        Public ReadOnly Property Bands As BandCollection
            Get
                Return _bands
            End Get
        End Property
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property FilterString As String = ""

        ''' <summary>As in DevExpress, the controls of a report or detail report are its bands.</summary>
        Public Overrides ReadOnly Property Controls As XRControlCollection
            Get
                ' Each read returns a fresh wrapper, so Add, Remove or Clear called through a
                ' report's Controls leaves Bands unchanged in this stub. In DevExpress, Controls
                ' and Bands are the same collection, so adding a band through Controls adds it to
                ' the report.
                Return New BandsAsControls(Bands)
            End Get
        End Property

        ''' <summary>The value of a column in the data member's first row (the stand-in has no row cursor).</summary>
        Public Function GetCurrentColumnValue(columnName As String) As Object
            Dim t = CurrentTable()
            If t Is Nothing OrElse t.Rows.Count = 0 OrElse Not t.Columns.Contains(columnName) Then Return Nothing
            Return t.Rows(0)(columnName)
        End Function

        Public Function GetCurrentColumnValue(Of T)(columnName As String) As T
            Dim v = GetCurrentColumnValue(columnName)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            Return CType(v, T)
        End Function

        Friend Function CurrentTable() As DataTable
            Dim ds = TryCast(DataSource, DataSet)
            If ds IsNot Nothing Then
                If Not String.IsNullOrEmpty(DataMember) AndAlso ds.Tables.Contains(DataMember) Then Return ds.Tables(DataMember)
                Return If(ds.Tables.Count > 0, ds.Tables(0), Nothing)
            End If
            Dim dt = TryCast(DataSource, DataTable)
            If dt IsNot Nothing Then Return dt
            Dim dv = TryCast(DataSource, DataView)
            If dv IsNot Nothing Then Return dv.ToTable()
            Return Nothing
        End Function
    End Class

    Public Class DetailReportBand
        Inherits XtraReportBase
        Public Overrides ReadOnly Property BandKind As BandKind
            Get
                Return BandKind.DetailReport
            End Get
        End Property
        Public Property Level As Integer
    End Class

    Public Class XRLabel
        Inherits XRControl
        Public Property Summary As New XRSummary()
        Public Property Multiline As Boolean
        Public Property AutoWidth As Boolean
        Public Property Angle As Single
        ''' <summary>
        ''' Nothing in this stub raises SummaryCalculated. DevExpress raises it after a label's
        ''' summary value is computed, so handlers that format summary text never run here.
        ''' </summary>
        Public Event SummaryCalculated As TextFormatEventHandler
    End Class

    Public Class TextFormatEventArgs
        Inherits EventArgs
        Public Sub New(format As String, value As Object)
            Me.Format = format : Me.Value = value
        End Sub
        Public Property Format As String
        Public Property Value As Object
        Public Property Text As String
    End Class

    Public Delegate Sub TextFormatEventHandler(sender As Object, e As TextFormatEventArgs)

    Public Class XRControlParameter
        Public Sub New()
        End Sub
        Public Sub New(name As String, parameter As Parameter)
            Me.Name = name : Me.Parameter = parameter
        End Sub
        ''' <summary>Bound to a report parameter or, when that is Nothing, to a data member.</summary>
        Public Sub New(name As String, parameter As Parameter, dataMember As String)
            Me.Name = name : Me.Parameter = parameter : Me.DataMember = If(dataMember, "")
        End Sub
        Public Property Name As String = ""
        Public Property Parameter As Parameter
        Public Property DataMember As String = ""
        Public Property Value As Object
    End Class

    Public Class SubreportBase
        Inherits XRControl
        Public Property ReportSource As XtraReport
    End Class

    Public Class XRRichText
        Inherits XRLabel
        Public Property Rtf As String = ""
    End Class

    Public Class XRCheckBox
        Inherits XRControl
        Public Property Checked As Boolean
    End Class

    Public Class XRPanel
        Inherits XRControl
    End Class

    Public Class XRLine
        Inherits XRControl
        Public Property LineDirection As LineDirection = LineDirection.Horizontal
        Public Property LineWidth As Single = 1
        Public Property LineStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Solid
    End Class

    Public Class XRPageInfo
        Inherits XRControl
        Public Property PageInfo As PageInfo = PageInfo.Number
    End Class

    Public Class XRPictureBox
        Inherits XRControl
        Public Property ImageSource As DevExpress.XtraPrinting.Drawing.ImageSource
        Public Property ImageUrl As String = ""
        Public Property Sizing As ImageSizeMode = ImageSizeMode.Normal
    End Class

    Public Class XRPageBreak
        Inherits XRControl
    End Class

    ''' <summary>A line or box drawn from one band to another.</summary>
    Public Class XRCrossBandControl
        Inherits XRControl
        Public Property EndBand As Band
        Public Property StartPointF As PointF
        Public Property EndPointF As PointF
    End Class

    Public Class XRCrossBandLine
        Inherits XRCrossBandControl
        Public Property LineStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Solid
    End Class

    Public Class XRCrossBandBox
        Inherits XRCrossBandControl
    End Class

    Public Class XRBarCode
        Inherits XRControl
    End Class

    Public Class XRShape
        Inherits XRControl
        Public Property Stretch As Boolean
    End Class

    Public Class XRTableCell
        Inherits XRLabel
        Public Property Weight As Double = 1
    End Class

    ''' <summary>A typed view of a control's children (a table's rows, a row's cells).</summary>
    Public Class TypedControls(Of T As XRControl)
        Implements IEnumerable(Of T)
        Private ReadOnly inner As XRControlCollection
        Public Sub New(inner As XRControlCollection)
            Me.inner = inner
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return CType(inner(index), T)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As T
            Get
                Return CType(inner(name), T)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return inner.Count
            End Get
        End Property
        Public Sub Add(item As T)
            inner.Add(item)
        End Sub
        Public Sub AddRange(items As IEnumerable(Of T))
            For Each i In items
                inner.Add(i)
            Next
        End Sub
        Public Sub Insert(index As Integer, item As T)
            inner.Insert(index, item)
        End Sub
        Public Sub Remove(item As T)
            inner.Remove(item)
        End Sub
        Public Function IndexOf(item As T) As Integer
            Return inner.IndexOf(item)
        End Function
        Public Sub Clear()
            inner.Clear()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return inner.Cast(Of T)().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class XRTableRow
        Inherits XRControl
        Public ReadOnly Property Cells As TypedControls(Of XRTableCell)
            Get
                Return New TypedControls(Of XRTableCell)(Controls)
            End Get
        End Property
        Public Property Weight As Double = 1
    End Class

    Public Class XRTable
        Inherits XRControl
        Public ReadOnly Property Rows As TypedControls(Of XRTableRow)
            Get
                Return New TypedControls(Of XRTableRow)(Controls)
            End Get
        End Property
    End Class

    Public Class XRSubreport
        Inherits SubreportBase
        Public Property ReportSourceUrl As String = ""
        Friend Overrides Sub RenderPass()
            MyBase.RenderPass()
            If ReportSource IsNot Nothing Then ReportSource.RenderPass()
        End Sub
    End Class

    Public Class XRCrossTab
        Inherits XRControl
        Public Property DataSource As Object
        Public Property DataMember As String = ""
    End Class


    Public Class XRPivotGrid
        Inherits XRControl
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public ReadOnly Property Fields As New List(Of Object)
    End Class

    Public Class XRSparkline
        Inherits XRControl
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property ValueMember As String = ""
    End Class

    Public Class XRGauge
        Inherits XRControl
        Public Property ActualValue As Object
        Public Property Minimum As Object
        Public Property Maximum As Object
    End Class

    Public Class XRCharacterComb
        Inherits XRLabel
    End Class

    Public Class XRChart
        Inherits XRControl
        Implements ISupportInitialize

        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property SeriesDataMember As String = ""
        Public Property PaletteName As String = ""
        Public ReadOnly Property Series As New DevExpress.XtraCharts.SeriesCollection()
        Public Property Diagram As DevExpress.XtraCharts.Diagram = New DevExpress.XtraCharts.XYDiagram()
        Public ReadOnly Property Parameters As New List(Of XRControlParameter)
        Public ReadOnly Property Legend As New DevExpress.XtraCharts.Legend()
        Public ReadOnly Property Titles As New List(Of DevExpress.XtraCharts.ChartTitle)
        Public Event CustomDrawSeriesPoint As DevExpress.XtraCharts.CustomDrawSeriesPointEventHandler

        Private Sub BeginInitI() Implements ISupportInitialize.BeginInit
        End Sub
        Private Sub EndInitI() Implements ISupportInitialize.EndInit
        End Sub

        Friend Overrides Sub RenderPass()
            MyBase.RenderPass()
        End Sub

        ''' <summary>Raises CustomDrawSeriesPoint for each point the chart holds.</summary>
        Friend Sub DrawPoints()
            For Each s As DevExpress.XtraCharts.Series In Series
                For Each p As DevExpress.XtraCharts.SeriesPoint In s.Points
                    RaiseEvent CustomDrawSeriesPoint(Me, New DevExpress.XtraCharts.CustomDrawSeriesPointEventArgs(s, p))
                Next
            Next
        End Sub

        Public Sub SaveToStream(stream As Stream)
            ' Only the palette name, data member and series are written, so a diagram, legend,
            ' titles or parameters set on the chart do not survive SaveToStream and LoadFromStream
            ' in this stub. DevExpress saves the chart's whole layout.
            Dim x = New XElement("Chart", New XAttribute("PaletteName", PaletteName), New XAttribute("DataMember", DataMember),
                Series.Cast(Of DevExpress.XtraCharts.Series)().Select(Function(s) s.ToXml()))
            Dim b = Encoding.UTF8.GetBytes(x.ToString())
            stream.Write(b, 0, b.Length)
        End Sub

        Public Sub LoadFromStream(stream As Stream)
            Dim x = XElement.Load(stream)
            PaletteName = CStr(x.Attribute("PaletteName"))
            DataMember = CStr(x.Attribute("DataMember"))
            Series.Clear()
            For Each e In x.Elements("Series")
                Series.Add(DevExpress.XtraCharts.Series.FromXml(e))
            Next
        End Sub
    End Class

    Public Enum PageInfo
        None
        Number
        NumberOfTotal
        RomNumber
        RomLowNumber
        DateTime
        UserName
        Total
    End Enum

    Public Enum ImageSizeMode
        Normal
        StretchImage
        AutoSize
        ZoomImage
        Squeeze
        Cover
        Tile
    End Enum

    Public Class XRPage
        Public Property Index As Integer
    End Class

    ''' <summary>A report: bands, parameters, data source, styles, scripts; its layout round-trips through XML.</summary>
    Public Class XtraReport
        Inherits XtraReportBase
        Implements IDisposable

        Public Sub New()
            Margins = New System.Drawing.Printing.Margins(100, 100, 100, 100)
        End Sub

        Public ReadOnly Property Parameters As New ParameterCollection()
        Public ReadOnly Property CalculatedFields As New CalculatedFieldCollection()
        Public ReadOnly Property FormattingRuleSheet As New FormattingRuleCollection()
        Public ReadOnly Property StyleSheet As New XRControlStyleSheet()
        Public ReadOnly Property ComponentStorage As New List(Of IComponent)
        Public ReadOnly Property ExportOptions As New ExportOptions()
        Public Property Margins As System.Drawing.Printing.Margins
        Public Property PageWidth As Integer = 850
        Public Property PageHeight As Integer = 1100
        Public Property Landscape As Boolean
        Public Property PaperKind As System.Drawing.Printing.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Public Property ReportUnit As ReportUnit = ReportUnit.HundredthsOfAnInch
        Public Property DisplayName As String = ""
        Public Property ScriptsSource As String = ""
        Public Property ScriptLanguage As ScriptLanguage = ScriptLanguage.CSharp
        Public Property RequestParameters As Boolean = True
        Public Property DrawGrid As Boolean = True
        Public Property SnapToGrid As Boolean = True
        Public Property Version As String = ""
        Public Property Bookmark As String = ""

        ''' <summary>
        ''' Nothing in this stub raises DataSourceRowChanged. DevExpress raises it as document
        ''' creation moves from one data row to the next.
        ''' </summary>
        Public Event DataSourceRowChanged As DataSourceRowEventHandler
        Public Shadows Event Disposed As EventHandler

        Private _ps As PrintingSystem
        Public ReadOnly Property PrintingSystem As PrintingSystem
            Get
                If _ps Is Nothing Then _ps = New PrintingSystem()
                Return _ps
            End Get
        End Property

        Public ReadOnly Property Pages As PageList
            Get
                Return PrintingSystem.Pages
            End Get
        End Property

        Public Overrides ReadOnly Property Report As XtraReportBase
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The plain render: runs the print events and makes one page per data row block.</summary>
        Public Sub CreateDocument()
            CreateDocument(False)
        End Sub

        Public Sub CreateDocument(buildPagesInBackground As Boolean)
            ' The buildPagesInBackground argument is ignored, and pages are always built before
            ' the call returns. DevExpress can return early and finish the pages in the background
            ' when it is True.
            RenderPass()
            For Each c In AllChildren().OfType(Of XRChart)().ToList()
                c.DrawPoints()
            Next
            PrintingSystem.Source = ExportTable()
            PrintingSystem.BuildPages()
        End Sub

        Public Function CreateDocumentAsync() As Threading.Tasks.Task
            Return Threading.Tasks.Task.Run(Sub() CreateDocument(False))
        End Function

        Public Function CreateDocumentAsync(token As Threading.CancellationToken) As Threading.Tasks.Task
            ' The token reaches only Task.Run, so it can stop the task from starting but not a
            ' CreateDocument that is already running. DevExpress checks for cancellation while it
            ' builds the document.
            Return Threading.Tasks.Task.Run(Sub() CreateDocument(False), token)
        End Function

        Public Sub Print()
            ' Print here only builds the document and sends nothing to a printer. DevExpress
            ' prints it on the default printer.
            CreateDocument()
        End Sub

        Public Sub Print(printerName As String)
            ' The printer name is ignored and nothing is printed. DevExpress sends the document to
            ' the named printer.
            CreateDocument()
        End Sub

        Public Function ValidateScripts() As String()
            ' An empty array is always returned, so every script looks valid in this stub.
            ' DevExpress compiles the report's scripts and returns their errors.
            Return New String() {}
        End Function

        Public Shared Function FromFile(path As String) As XtraReport
            Return FromFile(path, True)
        End Function

        Public Shared Function FromFile(path As String, loadState As Boolean) As XtraReport
            Dim r As New XtraReport()
            r.LoadLayout(path)
            Return r
        End Function


        Public Shared Function FromStream(stream As Stream) As XtraReport
            Dim r As New XtraReport()
            r.LoadLayout(stream)
            Return r
        End Function

        ' ---- layout ----

        Public Sub SaveLayoutToXml(stream As Stream)
            ReportLayout.Save(Me, stream)
        End Sub

        Public Sub SaveLayoutToXml(path As String)
            Using fs = File.Create(path)
                SaveLayoutToXml(fs)
            End Using
        End Sub

        Public Sub SaveLayout(stream As Stream)
            SaveLayoutToXml(stream)
        End Sub

        Public Sub SaveLayout(path As String)
            SaveLayoutToXml(path)
        End Sub

        Public Sub LoadLayout(stream As Stream)
            ReportLayout.Load(Me, stream)
        End Sub

        Public Sub LoadLayout(path As String)
            Using fs = File.OpenRead(path)
                LoadLayout(fs)
            End Using
        End Sub

        Public Sub LoadLayoutFromXml(stream As Stream)
            LoadLayout(stream)
        End Sub

        Public Sub LoadLayoutFromXml(stream As Stream, loadState As Boolean)
            LoadLayout(stream)
        End Sub

        Public Sub LoadLayoutFromXml(path As String)
            LoadLayout(path)
        End Sub

        ' ---- exports: what the report holds (its data rows, else its controls' texts) ----

        Friend Function ExportTable() As DataTable
            Dim t = CurrentTable()
            If t IsNot Nothing Then Return t
            For Each d In AllChildren().OfType(Of DetailReportBand)()
                t = d.CurrentTable()
                If t IsNot Nothing Then Return t
            Next
            Dim texts As New DataTable("Report")
            texts.Columns.Add("Control") : texts.Columns.Add("Text")
            For Each c In AllChildren()
                If Not TypeOf c Is Band AndAlso Not String.IsNullOrEmpty(c.Text) Then texts.Rows.Add(c.Name, c.Text)
            Next
            Return texts
        End Function

        Public Sub ExportToCsv(path As String)
            ExportWriter.Csv(ExportTable(), path, Nothing)
        End Sub
        Public Sub ExportToCsv(path As String, options As CsvExportOptions)
            ExportWriter.Csv(ExportTable(), path, options)
        End Sub
        Public Sub ExportToCsv(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToCsv(p))
        End Sub
        Public Sub ExportToCsv(stream As Stream, options As CsvExportOptions)
            ExportWriter.ToStream(stream, Sub(p) ExportToCsv(p, options))
        End Sub
        Public Sub ExportToText(path As String)
            ExportWriter.Text(ExportTable(), path, Nothing)
        End Sub
        Public Sub ExportToText(path As String, options As TextExportOptions)
            ExportWriter.Text(ExportTable(), path, options)
        End Sub
        Public Sub ExportToText(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToText(p))
        End Sub
        Public Sub ExportToText(stream As Stream, options As TextExportOptions)
            ExportWriter.ToStream(stream, Sub(p) ExportToText(p, options))
        End Sub
        Public Sub ExportToHtml(path As String)
            ExportWriter.Html(ExportTable(), path, DisplayName)
        End Sub
        Public Sub ExportToHtml(path As String, options As HtmlExportOptions)
            ' The options argument is ignored here, and the same goes for the options overloads of
            ' every export below except CSV and text. DevExpress applies the given export options.
            ExportToHtml(path)
        End Sub
        Public Sub ExportToHtml(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToHtml(p))
        End Sub
        Public Sub ExportToHtml(stream As Stream, options As HtmlExportOptions)
            ExportToHtml(stream)
        End Sub
        Public Sub ExportToMht(path As String)
            ' An MHT export here is produced by the same Html call as ExportToHtml. DevExpress
            ' writes a single-file MIME web archive.
            ExportWriter.Html(ExportTable(), path, DisplayName)
        End Sub
        Public Sub ExportToMht(path As String, options As MhtExportOptions)
            ExportToMht(path)
        End Sub
        Public Sub ExportToMht(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToMht(p))
        End Sub
        Public Sub ExportToMht(stream As Stream, options As MhtExportOptions)
            ExportToMht(stream)
        End Sub
        Public Sub ExportToXlsx(path As String)
            ExportWriter.Xlsx(ExportTable(), path, ExportOptions.Xlsx.SheetName)
        End Sub
        Public Sub ExportToXlsx(path As String, options As XlsxExportOptions)
            ' The sheet name comes from the report's own ExportOptions.Xlsx rather than from the
            ' options passed in. DevExpress uses the options argument for that export.
            ExportToXlsx(path)
        End Sub
        Public Sub ExportToXlsx(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToXlsx(p))
        End Sub
        Public Sub ExportToXlsx(stream As Stream, options As XlsxExportOptions)
            ExportToXlsx(stream)
        End Sub
        Public Sub ExportToXls(path As String)
            ExportWriter.Placeholder(ExportTable(), path, "XLS")
        End Sub
        Public Sub ExportToXls(path As String, options As XlsExportOptions)
            ExportToXls(path)
        End Sub
        Public Sub ExportToXls(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToXls(p))
        End Sub
        Public Sub ExportToXls(stream As Stream, options As XlsExportOptions)
            ExportToXls(stream)
        End Sub
        Public Sub ExportToPdf(path As String)
            PdfWriter.Write(ExportTable(), path, DisplayName)
        End Sub
        Public Sub ExportToPdf(path As String, options As PdfExportOptions)
            ExportToPdf(path)
        End Sub
        Public Sub ExportToPdf(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToPdf(p))
        End Sub
        Public Sub ExportToPdf(stream As Stream, options As PdfExportOptions)
            ExportToPdf(stream)
        End Sub
        Public Sub ExportToRtf(path As String)
            ExportWriter.Rtf(ExportTable(), path)
        End Sub
        Public Sub ExportToRtf(path As String, options As RtfExportOptions)
            ExportToRtf(path)
        End Sub
        Public Sub ExportToRtf(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToRtf(p))
        End Sub
        Public Sub ExportToRtf(stream As Stream, options As RtfExportOptions)
            ExportToRtf(stream)
        End Sub
        Public Sub ExportToDocx(path As String)
            ExportWriter.Placeholder(ExportTable(), path, "DOCX")
        End Sub
        Public Sub ExportToDocx(path As String, options As DocxExportOptions)
            ExportToDocx(path)
        End Sub
        Public Sub ExportToDocx(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToDocx(p))
        End Sub
        Public Sub ExportToDocx(stream As Stream, options As DocxExportOptions)
            ExportToDocx(stream)
        End Sub
        Public Sub ExportToImage(path As String)
            ExportWriter.Image(ExportTable(), path, Nothing)
        End Sub
        Public Sub ExportToImage(path As String, options As ImageExportOptions)
            ExportToImage(path)
        End Sub
        Public Sub ExportToImage(stream As Stream)
            ExportWriter.ToStream(stream, Sub(p) ExportToImage(p))
        End Sub
        Public Sub ExportToImage(stream As Stream, options As ImageExportOptions)
            ExportToImage(stream)
        End Sub
        Public Function ExportToMail(from As String, [to] As String, subject As String) As System.Net.Mail.MailMessage
            Dim m As New System.Net.Mail.MailMessage(from, [to]) With {.Subject = subject, .IsBodyHtml = True}
            Dim tmp = Path.GetTempFileName()
            ExportToHtml(tmp)
            m.Body = File.ReadAllText(tmp)
            File.Delete(tmp)
            Return m
        End Function
        Public Function ExportToMail(options As MailMessageExportOptions, from As String, [to] As String, subject As String) As System.Net.Mail.MailMessage
            Return ExportToMail(from, [to], subject)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            RaiseEvent Disposed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Writes a report's structure as an XtraReportsLayoutSerializer XML document and reads it back; reads CodeDOM layouts plainly.</summary>
    Friend Module ReportLayout

        Private ReadOnly SimpleTypes As Type() = {GetType(String), GetType(Boolean), GetType(Integer), GetType(Single), GetType(Double), GetType(Decimal), GetType(Long)}

        Private Function Writable(t As Type) As IEnumerable(Of PropertyInfo)
            Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
                Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso
                    (SimpleTypes.Contains(p.PropertyType) OrElse p.PropertyType.IsEnum OrElse p.PropertyType Is GetType(Color) OrElse
                     p.PropertyType Is GetType(Object) OrElse p.PropertyType Is GetType(Type) OrElse p.PropertyType Is GetType(Font)))
        End Function

        Private Function ToText(v As Object) As String
            If TypeOf v Is Color Then Return ColorTranslator.ToHtml(CType(v, Color))
            If TypeOf v Is Type Then Return CType(v, Type).FullName
            ' A font by the name it was asked for, which stays where this machine lacks it and draws another.
            Dim f = TryCast(v, Font)
            If f IsNot Nothing Then Return $"{If(f.OriginalFontName, f.Name)}, {f.Size.ToString(Globalization.CultureInfo.InvariantCulture)}pt, style={f.Style}"
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function FromText(text As String, t As Type) As Object
            If t.IsEnum Then Return [Enum].Parse(t, text.Split("."c).Last(), True)
            If t Is GetType(Color) Then Return If(text = "", Color.Empty, ColorTranslator.FromHtml(text))
            If t Is GetType(Type) Then Return If(Type.GetType(text, False), GetType(String))
            If t Is GetType(Font) Then Return TypeDescriptor.GetConverter(t).ConvertFromInvariantString(text)
            If t Is GetType(SizeF) OrElse t Is GetType(PointF) OrElse t Is GetType(System.Drawing.Printing.Margins) Then
                Dim n = text.Split(","c).Select(Function(x) Single.Parse(x.Trim(), Globalization.CultureInfo.InvariantCulture)).ToArray()
                If t Is GetType(SizeF) Then Return New SizeF(n(0), n(1))
                If t Is GetType(PointF) Then Return New PointF(n(0), n(1))
                Return New System.Drawing.Printing.Margins(CInt(n(0)), CInt(n(1)), CInt(n(2)), CInt(n(3)))
            End If
            Return Convert.ChangeType(text, t, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private ReadOnly Defaults As New Dictionary(Of Type, Object)

        ''' <summary>One element per object: its type and the simple properties that differ from a new one.</summary>
        Private Function Element(tag As String, c As Object, extraChildren As Func(Of Object, IEnumerable(Of XElement))) As XElement
            Dim e As New XElement(tag)
            If tag <> "Scripts" Then e.SetAttributeValue(If(TypeOf c Is XRControl, "ControlType", "ObjectType"), c.GetType().FullName)
            Dim d As Object = Nothing
            If Not Defaults.TryGetValue(c.GetType(), d) Then
                d = Activator.CreateInstance(c.GetType())
                Defaults(c.GetType()) = d
            End If
            For Each p In Writable(c.GetType())
                If p.Name = "Height" OrElse p.Name = "Width" Then Continue For
                Dim v = p.GetValue(c)
                If v Is Nothing Then Continue For
                If p.PropertyType Is GetType(Object) AndAlso Not (SimpleTypes.Contains(v.GetType()) OrElse TypeOf v Is Date) Then Continue For
                Dim s = ToText(v)
                Dim dv = p.GetValue(d)
                If dv IsNot Nothing AndAlso ToText(dv) = s Then Continue For
                e.SetAttributeValue(p.Name, s)
            Next
            If extraChildren IsNot Nothing Then e.Add(extraChildren(c))
            Return e
        End Function

        Private Function Items(tag As String, list As IEnumerable, childrenOf As Func(Of Object, IEnumerable(Of XElement))) As XElement
            Dim e As New XElement(tag)
            Dim i = 1
            For Each o In list
                e.Add(Element("Item" & i, o, childrenOf))
                i += 1
            Next
            Return If(e.HasElements, e, Nothing)
        End Function

        Private Function ControlChildren(o As Object) As IEnumerable(Of XElement)
            Dim r As New List(Of XElement)
            Dim c = TryCast(o, XRControl)
            If c Is Nothing Then Return r
            Dim rb = TryCast(c, XtraReportBase)
            If rb IsNot Nothing Then r.Add(Items("Bands", rb.Bands, AddressOf ControlChildren)) Else r.Add(Items("Controls", c.Controls, AddressOf ControlChildren))
            Dim b = TryCast(c, Band)
            If b IsNot Nothing Then r.Add(Items("SubBands", b.SubBands, AddressOf ControlChildren))
            Dim gh = TryCast(c, GroupHeaderBand)
            If gh IsNot Nothing Then r.Add(Items("GroupFields", gh.GroupFields, Nothing))
            Dim db = TryCast(c, DetailBand)
            If db IsNot Nothing Then r.Add(Items("SortFields", db.SortFields, Nothing))
            r.Add(Items("DataBindings", c.DataBindings, Nothing))
            r.Add(Items("ExpressionBindings", c.ExpressionBindings, Nothing))
            Dim sub1 = TryCast(c, XRSubreport)
            If sub1 IsNot Nothing AndAlso sub1.ReportSource IsNot Nothing Then
                r.Add(New XElement("ReportSource", Element("Report", sub1.ReportSource, AddressOf ControlChildren)))
            End If
            Dim ch = TryCast(c, XRChart)
            If ch IsNot Nothing Then r.Add(New XElement("SeriesSerializable", ch.Series.Cast(Of DevExpress.XtraCharts.Series)().Select(Function(s) s.ToXml())))
            Dim rep = TryCast(c, XtraReport)
            If rep IsNot Nothing Then
                r.Add(Items("Parameters", rep.Parameters, Nothing))
                r.Add(Items("CalculatedFields", rep.CalculatedFields, Nothing))
                r.Add(Items("StyleSheet", rep.StyleSheet, Nothing))
                r.Add(Items("FormattingRuleSheet", rep.FormattingRuleSheet, Nothing))
                r.Add(New XElement("Margins", New XAttribute("Left", rep.Margins.Left), New XAttribute("Right", rep.Margins.Right),
                                   New XAttribute("Top", rep.Margins.Top), New XAttribute("Bottom", rep.Margins.Bottom)))
            End If
            Dim sc = Element("Scripts", c.Scripts, Nothing)
            If sc.HasAttributes Then r.Add(sc)
            Return r.Where(Function(x) x IsNot Nothing)
        End Function

        Public Sub Save(report As XtraReport, stream As Stream)
            Dim root = Element("XtraReportsLayoutSerializer", report, AddressOf ControlChildren)
            root.SetAttributeValue("SerializerVersion", "23.2.5.0")
            Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing), root)
            Using w As New StreamWriter(stream, New UTF8Encoding(False), 4096, True)
                doc.Save(w)
            End Using
        End Sub

        Public Sub Load(report As XtraReport, stream As Stream)
            Dim text As String
            Using r As New StreamReader(stream, Encoding.UTF8, True, 4096, True)
                text = r.ReadToEnd()
            End Using
            Dim t = text.TrimStart(ChrW(&HFEFF), " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
            If t.StartsWith("<") AndAlso Not t.StartsWith("<XRTypeInfo>") Then
                Dim doc = XDocument.Parse(t)
                Clear(report)
                Apply(report, doc.Root)
            Else
                If Not DevExpress.XtraReports.Configuration.Settings.Default.AllowCodeDomLayoutDeserialization Then
                    Throw New InvalidOperationException("CodeDOM report layout deserialization is not allowed: set Settings.Default.AllowCodeDomLayoutDeserialization.")
                End If
                Clear(report)
                ' Only the statement forms matched by CodeDomLayout's patterns are read, and any
                ' other code in InitializeComponent is skipped without notice. DevExpress
                ' deserializes the full CodeDOM layout.
                CodeDomLayout.Read(report, text)
            End If
        End Sub

        Private Sub Clear(report As XtraReport)
            report.Bands.Clear()
            report.Controls.Clear()
            report.Parameters.Clear()
            report.CalculatedFields.Clear()
            report.StyleSheet.Clear()
            report.FormattingRuleSheet.Clear()
        End Sub

        Friend Sub SetProperties(o As Object, e As XElement)
            For Each a In e.Attributes()
                ' Saved names of the same values: LocationFloat is LocationF, ValueInfo a parameter's Value.
                Dim name = a.Name.LocalName
                If name = "LocationFloat" Then name = "LocationF"
                If name = "ValueInfo" Then name = "Value"
                Dim p = o.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance)
                If p Is Nothing OrElse Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then Continue For
                Try
                    If p.PropertyType Is GetType(Object) Then
                        p.SetValue(o, a.Value)
                    Else
                        p.SetValue(o, FromText(a.Value, p.PropertyType))
                    End If
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException
                End Try
            Next
        End Sub

        Friend Function Create(typeName As String, fallback As Type) As Object
            Dim name = typeName.Split(","c)(0).Trim()
            Dim t = GetType(XRControl).Assembly.GetType(name, False)
            If t Is Nothing Then t = GetType(XRControl).Assembly.GetType("DevExpress.XtraReports.UI." & name.Split("."c).Last(), False)
            If t Is Nothing OrElse t.IsAbstract OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then t = fallback
            Return Activator.CreateInstance(t)
        End Function

        Private Iterator Function Children(e As XElement, tag As String) As IEnumerable(Of XElement)
            Dim c = e.Element(tag)
            If c Is Nothing Then Return
            For Each i In c.Elements()
                Yield i
            Next
        End Function

        ''' <summary>A parameter's value read as text takes the parameter's type.</summary>
        Friend Sub TypeValue(p As Parameter)
            If TypeOf p.Value Is String AndAlso p.Type IsNot Nothing AndAlso p.Type IsNot GetType(String) Then
                Try
                    p.Value = Convert.ChangeType(p.Value, p.Type, Globalization.CultureInfo.InvariantCulture)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                End Try
            End If
        End Sub

        Private Sub Apply(c As XRControl, e As XElement)
            SetProperties(c, e)
            Dim rb = TryCast(c, XtraReportBase)
            For Each i In Children(e, "Bands")
                Dim b = TryCast(Create(CStr(i.Attribute("ControlType")), GetType(DetailBand)), Band)
                If b Is Nothing Then Continue For
                Apply(b, i)
                If rb IsNot Nothing Then rb.Bands.Add(b) Else c.Controls.Add(b)
            Next
            For Each i In Children(e, "Controls").Concat(Children(e, "Rows")).Concat(Children(e, "Cells"))
                Dim x = CType(Create(CStr(If(i.Attribute("ControlType"), New XAttribute("x", "XRLabel"))), GetType(XRLabel)), XRControl)
                Apply(x, i)
                c.Controls.Add(x)
            Next
            Dim b0 = TryCast(c, Band)
            If b0 IsNot Nothing Then
                For Each i In Children(e, "SubBands")
                    Dim s As New SubBand()
                    Apply(s, i)
                    b0.SubBands.Add(s)
                Next
            End If
            Dim gh = TryCast(c, GroupHeaderBand)
            If gh IsNot Nothing Then
                For Each i In Children(e, "GroupFields")
                    Dim g As New GroupField() : SetProperties(g, i) : gh.GroupFields.Add(g)
                Next
            End If
            Dim db = TryCast(c, DetailBand)
            If db IsNot Nothing Then
                For Each i In Children(e, "SortFields")
                    Dim g As New GroupField() : SetProperties(g, i) : db.SortFields.Add(g)
                Next
            End If
            For Each i In Children(e, "DataBindings")
                Dim x As New XRBinding() : SetProperties(x, i) : c.DataBindings.Add(x)
            Next
            For Each i In Children(e, "ExpressionBindings")
                Dim x As New ExpressionBinding() : SetProperties(x, i) : c.ExpressionBindings.Add(x)
            Next
            If e.Element("Scripts") IsNot Nothing Then SetProperties(c.Scripts, e.Element("Scripts"))
            Dim sub1 = TryCast(c, XRSubreport)
            If sub1 IsNot Nothing AndAlso e.Element("ReportSource")?.Element("Report") IsNot Nothing Then
                Dim r As New XtraReport()
                Apply(r, e.Element("ReportSource").Element("Report"))
                sub1.ReportSource = r
            End If
            Dim ch = TryCast(c, XRChart)
            If ch IsNot Nothing Then
                For Each s In Children(e, "SeriesSerializable")
                    ch.Series.Add(DevExpress.XtraCharts.Series.FromXml(s))
                Next
            End If
            Dim rep = TryCast(c, XtraReport)
            If rep IsNot Nothing Then
                For Each i In Children(e, "Parameters")
                    Dim p As New Parameter() : SetProperties(p, i)
                    TypeValue(p)
                    rep.Parameters.Add(p)
                Next
                For Each i In Children(e, "CalculatedFields")
                    Dim p As New CalculatedField() : SetProperties(p, i) : rep.CalculatedFields.Add(p)
                Next
                For Each i In Children(e, "StyleSheet")
                    Dim p As New XRControlStyle() : SetProperties(p, i) : rep.StyleSheet.Add(p)
                Next
                For Each i In Children(e, "FormattingRuleSheet")
                    Dim p As New FormattingRule() : SetProperties(p, i) : rep.FormattingRuleSheet.Add(p)
                Next
                Dim m = e.Element("Margins")
                If m IsNot Nothing Then rep.Margins = New System.Drawing.Printing.Margins(CInt(m.Attribute("Left")), CInt(m.Attribute("Right")), CInt(m.Attribute("Top")), CInt(m.Attribute("Bottom")))
            End If
        End Sub
    End Module

    ''' <summary>
    ''' Reads an old CodeDOM layout (a C# class whose InitializeComponent builds the report) plainly:
    ''' "this.x = new T();" makes a control, "this.x.P = value;" sets a property,
    ''' "this.x.Controls.AddRange(...)" / "this.Bands.AddRange(...)" / "this.Parameters.AddRange(...)" / "this.StyleSheet.AddRange(...)" place them;
    ''' group and sort fields, data bindings, scripts and fonts have their own forms. Text with no report class is no layout.
    ''' </summary>
    Friend Module CodeDomLayout

        Private ReadOnly NewRx As New Regex("this\.(\w+)\s*=\s*new\s+([\w\.]+)\s*\(\s*\)\s*;")
        Private ReadOnly SetRx As New Regex("this(?:\.(\w+))?\.(\w+)\s*=\s*(""(?:[^""\\]|\\.)*""|-?[\d\.]+[FfDdMm]?|true|false|typeof\([\w\.]+\)|[\w\.]+|new\s+[\w\.]+\s*\(([^()]*)\))\s*;")
        Private ReadOnly AddRx As New Regex("this(?:\.(\w+))?\.(Controls|Bands|Parameters|SubBands|Rows|Cells|CalculatedFields|StyleSheet)\.AddRange\(\s*new\s+[\w\.]+\s*\[\]\s*\{([^}]*)\}\s*\)\s*;")
        Private ReadOnly ClassRx As New Regex("class\s+(\w+)\s*:")
        Private ReadOnly BindingRx As New Regex("this\.(\w+)\.DataBindings\.(?:Add|AddRange)\(([^;]*)\)\s*;")
        Private ReadOnly NewBindingRx As New Regex("new\s+[\w\.]*XRBinding\(\s*""([^""]*)""\s*,\s*(?:null|this\.\w+)\s*,\s*""([^""]*)""(?:\s*,\s*""([^""]*)"")?\s*\)")
        Private ReadOnly GroupRx As New Regex("this\.(\w+)\.(GroupFields|SortFields)\.AddRange\(([^;]*)\)\s*;")
        Private ReadOnly NewGroupRx As New Regex("new\s+[\w\.]*GroupField\(\s*""([^""]*)""(?:\s*,\s*[\w\.]*\.(\w+))?\s*\)")
        Private ReadOnly ScriptRx As New Regex("this(?:\.(\w+))?\.Scripts\.(\w+)\s*=\s*(""(?:[^""\\]|\\.)*"")\s*;")
        Private ReadOnly FontRx As New Regex("this(?:\.(\w+))?\.Font\s*=\s*new\s+[\w\.]+\(\s*""([^""]*)""\s*,\s*([\d\.]+)[Ff]?([^;]*)\)\s*;")
        Private ReadOnly CSharpTypes As New Dictionary(Of String, Type) From {{"int", GetType(Integer)}, {"string", GetType(String)}, {"bool", GetType(Boolean)}, {"decimal", GetType(Decimal)},
            {"double", GetType(Double)}, {"float", GetType(Single)}, {"long", GetType(Long)}, {"short", GetType(Short)}, {"byte", GetType(Byte)}, {"DateTime", GetType(Date)}}

        ''' <summary>The object "this.x" names, or the report for "this".</summary>
        Private Function Target(objects As Dictionary(Of String, Object), g As Group, report As XtraReport) As Object
            Return If(g.Success, If(objects.ContainsKey(g.Value), objects(g.Value), Nothing), report)
        End Function

        Public Sub Read(report As XtraReport, code As String)
            Dim objects As New Dictionary(Of String, Object)(StringComparer.Ordinal)
            For Each m As Match In NewRx.Matches(code)
                Dim typeName = m.Groups(2).Value
                Dim o As Object
                Select Case typeName.Split("."c).Last()
                    Case "Parameter" : o = New Parameter()
                    Case "CalculatedField" : o = New CalculatedField()
                    Case "XRControlStyle" : o = New XRControlStyle()
                    Case "FormattingRule" : o = New FormattingRule()
                    Case Else
                        o = If(GetType(XRControl).Assembly.GetType("DevExpress.XtraReports.UI." & typeName.Split("."c).Last(), False) Is Nothing,
                               Nothing, ReportLayout.Create(typeName, GetType(XRControl)))
                End Select
                If o Is Nothing Then Continue For
                objects(m.Groups(1).Value) = o
                Dim p = o.GetType().GetProperty("Name")
                If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(o, m.Groups(1).Value)
            Next
            Dim cm = ClassRx.Match(code)
            If Not cm.Success Then Throw New FormatException("The text is no report layout: it declares no report class.")
            report.Name = cm.Groups(1).Value

            For Each m As Match In SetRx.Matches(code)
                Dim target = CodeDomLayout.Target(objects, m.Groups(1), report)
                If target Is Nothing Then Continue For
                ' Saved names of the same values: LocationFloat, a parameter's ValueInfo, a page info's Format.
                Dim name = m.Groups(2).Value
                name = If(name = "LocationFloat", "LocationF", If(name = "ValueInfo", "Value", If(name = "Format" AndAlso TypeOf target Is XRPageInfo, "TextFormatString", name)))
                Dim p = target.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance)
                If p Is Nothing OrElse Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then Continue For
                Dim raw = m.Groups(3).Value
                Try
                    If raw.StartsWith("typeof(") Then
                        Dim t = raw.Substring(7, raw.Length - 8)
                        p.SetValue(target, If(CSharpTypes.ContainsKey(t), CSharpTypes(t), If(Type.GetType(t, False), GetType(String))))
                    ElseIf raw.StartsWith("""") Then
                        If p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Object) Then p.SetValue(target, Regex.Unescape(raw.Substring(1, raw.Length - 2)))
                    ElseIf raw.StartsWith("new ") Then
                        Dim args = m.Groups(4).Value.Split(","c).Select(Function(a) a.Trim().TrimEnd("F"c, "f"c)).ToArray()
                        Dim nums = args.Select(Function(a) Single.Parse(a, Globalization.CultureInfo.InvariantCulture)).ToArray()
                        If p.PropertyType Is GetType(SizeF) AndAlso nums.Length = 2 Then p.SetValue(target, New SizeF(nums(0), nums(1)))
                        If p.PropertyType Is GetType(PointF) AndAlso nums.Length = 2 Then p.SetValue(target, New PointF(nums(0), nums(1)))
                        If p.PropertyType Is GetType(System.Drawing.Printing.Margins) AndAlso nums.Length = 4 Then p.SetValue(target, New System.Drawing.Printing.Margins(CInt(nums(0)), CInt(nums(1)), CInt(nums(2)), CInt(nums(3))))
                    ElseIf p.PropertyType Is GetType(Object) Then
                        p.SetValue(target, raw)
                    ElseIf p.PropertyType Is GetType(Color) Then
                        p.SetValue(target, Color.FromName(raw.Split("."c).Last()))
                    Else
                        p.SetValue(target, Convert.ChangeType(If(p.PropertyType.IsEnum, [Enum].Parse(p.PropertyType, raw.Split("."c).Last()), raw.TrimEnd("F"c, "f"c, "D"c, "d"c, "M"c, "m"c)), p.PropertyType, Globalization.CultureInfo.InvariantCulture))
                    End If
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                End Try
            Next

            For Each m As Match In AddRx.Matches(code)
                Dim owner = Target(objects, m.Groups(1), report)
                If owner Is Nothing Then Continue For
                Dim members = m.Groups(3).Value.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s.StartsWith("this.")).
                    Select(Function(s) s.Substring(5)).Where(Function(s) objects.ContainsKey(s)).Select(Function(s) objects(s))
                Dim listName = If(m.Groups(2).Value = "Rows" OrElse m.Groups(2).Value = "Cells", "Controls", m.Groups(2).Value)
                Dim listProp = owner.GetType().GetProperty(listName, BindingFlags.Public Or BindingFlags.Instance)
                Dim list = TryCast(listProp?.GetValue(owner), IList)
                If list Is Nothing Then Continue For
                For Each o In members
                    Try
                        list.Add(o)
                    Catch ex As ArgumentException
                    End Try
                Next
            Next

            For Each m As Match In BindingRx.Matches(code)
                Dim c = TryCast(If(objects.ContainsKey(m.Groups(1).Value), objects(m.Groups(1).Value), Nothing), XRControl)
                If c Is Nothing Then Continue For
                For Each b As Match In NewBindingRx.Matches(m.Groups(2).Value)
                    c.DataBindings.Add(New XRBinding(b.Groups(1).Value, Nothing, b.Groups(2).Value, b.Groups(3).Value))
                Next
            Next

            For Each m As Match In GroupRx.Matches(code)
                Dim owner = Target(objects, m.Groups(1), report)
                Dim list = TryCast(owner?.GetType().GetProperty(m.Groups(2).Value)?.GetValue(owner), GroupFieldCollection)
                If list Is Nothing Then Continue For
                For Each g As Match In NewGroupRx.Matches(m.Groups(3).Value)
                    list.Add(New GroupField(g.Groups(1).Value, If(g.Groups(2).Success, CType([Enum].Parse(GetType(XRColumnSortOrder), g.Groups(2).Value), XRColumnSortOrder), XRColumnSortOrder.Ascending)))
                Next
            Next

            For Each m As Match In ScriptRx.Matches(code)
                Dim c = TryCast(Target(objects, m.Groups(1), report), XRControl)
                Dim p = GetType(XRControlScripts).GetProperty(m.Groups(2).Value)
                If c IsNot Nothing AndAlso p IsNot Nothing Then p.SetValue(c.Scripts, Regex.Unescape(m.Groups(3).Value.Substring(1, m.Groups(3).Value.Length - 2)))
            Next

            For Each m As Match In FontRx.Matches(code)
                Dim o = Target(objects, m.Groups(1), report)
                Dim style = FontStyle.Regular
                For Each f As Match In Regex.Matches(m.Groups(4).Value, "FontStyle\.(\w+)")
                    style = style Or CType([Enum].Parse(GetType(FontStyle), f.Groups(1).Value), FontStyle)
                Next
                o?.GetType().GetProperty("Font")?.SetValue(o, New Font(m.Groups(2).Value, Single.Parse(m.Groups(3).Value, Globalization.CultureInfo.InvariantCulture), style))
            Next

            For Each p In report.Parameters
                ReportLayout.TypeValue(p)
            Next
        End Sub
    End Module
End Namespace
