' Stands in for DevExpress DashboardCommon.ViewerData: an item's data read back from its data source, grouped by its dimensions and summarized by its measures.
Imports System.ComponentModel

Namespace DevExpress.DashboardCommon.ViewerData

    Public Class DimensionDescriptor
        Friend Sub New(d As Dimension)
            ID = d.UniqueId
            DataMember = d.DataMember
            Name = If(d.Name, d.DataMember)
        End Sub
        Public ReadOnly Property ID As String
        Public ReadOnly Property DataMember As String
        Public ReadOnly Property Name As String
    End Class

    Public Class MeasureDescriptor
        Friend Sub New(m As Measure)
            ID = m.UniqueId
            DataMember = m.DataMember
            Name = If(m.Name, m.DataMember)
            SummaryType = m.SummaryType
            Format = m.NumericFormat.FormatType.ToString()
        End Sub
        Public ReadOnly Property ID As String
        Public ReadOnly Property DataMember As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property SummaryType As SummaryType
        Public ReadOnly Property Format As String
        Public ReadOnly Property UniqueName As String
            Get
                Return ID
            End Get
        End Property
        ''' <summary>The field the summary is taken over.</summary>
        Public ReadOnly Property SummarySource As String
            Get
                Return DataMember
            End Get
        End Property
    End Class

    Public Class DimensionValue
        Friend Sub New(value As Object)
            Me.Value = value
            DisplayText = If(value Is Nothing OrElse TypeOf value Is DBNull, "", Convert.ToString(value))
        End Sub
        Public ReadOnly Property Value As Object
        Public ReadOnly Property DisplayText As String
    End Class

    Public Class MeasureValue
        Friend Sub New(value As Object)
            Me.Value = value
            ' DisplayText is plain Convert.ToString of the summary, so the measure's numeric
            ' format is never applied, unlike the real dashboard data, where DisplayText follows
            ' the measure's format settings.
            DisplayText = If(value Is Nothing, "", Convert.ToString(value))
        End Sub
        Public ReadOnly Property Value As Object
        Public ReadOnly Property DisplayText As String
    End Class

    ''' <summary>One combination of dimension values on an axis.</summary>
    Public Class AxisPoint
        Private ReadOnly values As Dictionary(Of DimensionDescriptor, Object)
        Private ReadOnly owner As MultiDimensionalData

        Friend Sub New(owner As MultiDimensionalData, axisName As String, values As Dictionary(Of DimensionDescriptor, Object))
            Me.owner = owner
            Me.AxisName = axisName
            Me.values = values
        End Sub

        Public ReadOnly Property AxisName As String

        Public Function GetDimensions() As List(Of DimensionDescriptor)
            Return values.Keys.ToList()
        End Function

        Public Function GetDimensionValue(dimension As DimensionDescriptor) As DimensionValue
            Dim v As Object = Nothing
            Return If(values.TryGetValue(dimension, v), New DimensionValue(v), Nothing)
        End Function

        Public Function GetDisplayValue(dimension As DimensionDescriptor) As String
            Return GetDimensionValue(dimension)?.DisplayText
        End Function

        ''' <summary>The value and display text of the point's innermost dimension.</summary>
        Public ReadOnly Property Value As Object
            Get
                Return If(values.Count = 0, Nothing, values.Values.Last())
            End Get
        End Property

        Public Function GetDisplayValue() As String
            Return If(values.Count = 0, "", GetDisplayValue(values.Keys.Last()))
        End Function

        Public Function GetValue(measure As MeasureDescriptor) As Object
            Return owner.GetSlice(Me).GetValue(measure)?.Value
        End Function

        Friend Function Matches(row As IDictionary(Of String, Object)) As Boolean
            For Each p In values
                Dim v As Object = Nothing
                row.TryGetValue(p.Key.DataMember, v)
                If Not Object.Equals(MultiDimensionalData.Normalize(v), p.Value) Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class DataAxis
        Private ReadOnly points As List(Of AxisPoint)
        Friend Sub New(points As List(Of AxisPoint))
            Me.points = points
        End Sub
        Public Function GetPoints() As List(Of AxisPoint)
            Return points
        End Function
    End Class

    Public Class AxisPointTuple
        Friend ReadOnly Points As AxisPoint()
        Friend Sub New(points As AxisPoint())
            Me.Points = points
        End Sub
    End Class

    Public Class MultiDimensionalData
        Private ReadOnly rows As List(Of IDictionary(Of String, Object))
        Private ReadOnly axes As Dictionary(Of String, List(Of DimensionDescriptor))
        Private ReadOnly measures As List(Of MeasureDescriptor)

        Friend Sub New(rows As List(Of IDictionary(Of String, Object)), axes As Dictionary(Of String, List(Of DimensionDescriptor)), measures As List(Of MeasureDescriptor))
            Me.rows = rows
            Me.axes = axes
            Me.measures = measures
        End Sub

        ''' <summary>The item's data: the rows of its data source, its axes and measures.</summary>
        Friend Shared Function FromItem(item As DataDashboardItem, data As Object) As MultiDimensionalData
            Dim unused = item.DataItemRepository.DataItems
            Dim axes = item.Axes().ToDictionary(Function(a) a.Key, Function(a) a.Value.Select(Function(d) New DimensionDescriptor(d)).ToList())
            Dim ms = item.Measures().Where(Function(m) m IsNot Nothing).Select(Function(m) New MeasureDescriptor(m)).ToList()
            Return New MultiDimensionalData(ReadRows(data), axes, ms)
        End Function

        Friend Shared Function ReadRows(data As Object) As List(Of IDictionary(Of String, Object))
            Dim result As New List(Of IDictionary(Of String, Object))
            Dim table = TryCast(data, DataTable)
            If table Is Nothing AndAlso TypeOf data Is DataSet AndAlso DirectCast(data, DataSet).Tables.Count > 0 Then table = DirectCast(data, DataSet).Tables(0)
            If table Is Nothing AndAlso TypeOf data Is DataView Then table = DirectCast(data, DataView).ToTable()
            If table IsNot Nothing Then
                For Each r As DataRow In table.Rows
                    Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For Each c As DataColumn In table.Columns
                        d(c.ColumnName) = r(c)
                    Next
                    result.Add(d)
                Next
            ElseIf TypeOf data Is IEnumerable Then
                For Each o In DirectCast(data, IEnumerable)
                    Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For Each p As PropertyDescriptor In TypeDescriptor.GetProperties(o)
                        d(p.Name) = p.GetValue(o)
                    Next
                    result.Add(d)
                Next
            End If
            Return result
        End Function

        Friend Shared Function Normalize(v As Object) As Object
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Function

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return rows.Count = 0
            End Get
        End Property

        Public Function GetAxisNames() As List(Of String)
            Return axes.Keys.ToList()
        End Function

        Public Function GetMeasures() As List(Of MeasureDescriptor)
            Return measures
        End Function

        Public Function GetAxisPoints(axisName As String) As List(Of AxisPoint)
            Dim dims As List(Of DimensionDescriptor) = Nothing
            If Not axes.TryGetValue(axisName, dims) OrElse dims.Count = 0 Then Return New List(Of AxisPoint)
            Dim seen As New HashSet(Of String)
            Dim points As New List(Of AxisPoint)
            For Each r In rows
                Dim values = dims.ToDictionary(Function(d) d, Function(d)
                                                                 Dim v As Object = Nothing
                                                                 r.TryGetValue(d.DataMember, v)
                                                                 Return Normalize(v)
                                                             End Function)
                ' Points keep the order in which their value combinations first appear in the
                ' rows, whereas the real data orders axis points by each dimension's sort
                ' settings.
                If seen.Add(String.Join(ChrW(1), values.Values.Select(Function(v) If(v Is Nothing, "", v.ToString())))) Then points.Add(New AxisPoint(Me, axisName, values))
            Next
            Return points
        End Function

        Public Function GetAxis(axisName As String) As DataAxis
            Return New DataAxis(GetAxisPoints(axisName))
        End Function

        Public Function CreateTuple(ParamArray points As AxisPoint()) As AxisPointTuple
            Return New AxisPointTuple(points)
        End Function

        Public Function GetSlice(point As AxisPoint) As MultiDimensionalData
            Return New MultiDimensionalData(rows.Where(Function(r) point.Matches(r)).ToList(), axes, measures)
        End Function

        Public Function GetSlice(tuple As AxisPointTuple) As MultiDimensionalData
            Return New MultiDimensionalData(rows.Where(Function(r) tuple.Points.All(Function(p) p.Matches(r))).ToList(), axes, measures)
        End Function

        ''' <summary>The measure summarized over this slice's rows; Nothing when no row has a number and the summary needs one.</summary>
        Public Function GetValue(measure As MeasureDescriptor) As MeasureValue
            Dim raw = rows.Select(Function(r)
                                      Dim v As Object = Nothing
                                      r.TryGetValue(measure.DataMember, v)
                                      Return Normalize(v)
                                  End Function).Where(Function(v) v IsNot Nothing).ToList()
            Select Case measure.SummaryType
                Case SummaryType.Count
                    Return New MeasureValue(raw.Count)
                Case SummaryType.CountDistinct
                    Return New MeasureValue(raw.Distinct().Count())
            End Select
            Dim nums As New List(Of Double)
            For Each v In raw
                Dim d As Double
                If Double.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then nums.Add(d)
            Next
            If nums.Count = 0 Then Return New MeasureValue(Nothing)
            Select Case measure.SummaryType
                Case SummaryType.Min : Return New MeasureValue(nums.Min())
                Case SummaryType.Max : Return New MeasureValue(nums.Max())
                Case SummaryType.Average : Return New MeasureValue(nums.Average())
                ' Any other summary type, such as Median or StdDev, falls back to a plain sum
                ' here, while the real dashboard computes each summary type as named.
                Case Else : Return New MeasureValue(nums.Sum())
            End Select
        End Function
    End Class

End Namespace
