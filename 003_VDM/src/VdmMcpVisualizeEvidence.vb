' Captures a bounded snapshot of a dashboard item's native multidimensional data: the item's
' identity and filters, its measures and their totals, the size of each axis, and measure values
' for each combination of axis points. Capture visits the axis-point combinations like an odometer
' and reads every kept measure from each slice, stopping at CellLimit cells. ReadMeasure and
' Scalar turn each raw value into a status-tagged scalar. Completeness flags on the result record
' which limit, if any, cut the capture short. Option Compare Text makes the status string
' comparisons case-insensitive.
Option Compare Text
Option Strict On
Option Explicit On

Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.Native
Imports DevExpress.DashboardCommon.ViewerData
Imports System.Globalization

Friend NotInheritable Class VdmMcpVisualizeEvidence

    ''' <summary>
    ''' DimensionLimit caps the coordinates of one cell, counted across all axes together, and
    ''' TextLimit caps the characters kept from a string.
    ''' </summary>
    Friend Const CellLimit As Integer = 128
    Friend Const MeasureLimit As Integer = 16
    Friend Const DimensionLimit As Integer = 16
    Friend Const TextLimit As Integer = 512

    Friend Shared Function Capture(data As MultiDimensionalData, item As DataDashboardItem, image As Integer) As VdmMcpVisualizeItemEvidence
        Dim ev As New VdmMcpVisualizeItemEvidence() With {
            .image = image,
            .item = DirectCast(item, DashboardItem).ComponentName,
            .item_type = item.GetType().Name,
            .source = CType(item.DataSource, IDashboardComponent)?.Name,
            .source_filter = TryCast(item.DataSource, DashboardObjectDataSource)?.Filter,
            .item_filter = item.FilterString,
            .visible_data_filter = item.VisibleDataFilterString
        }
        ' A failure anywhere below marks the evidence unavailable, but the identity and filter
        ' fields set above are kept.
        Try
            Dim measures = data.GetMeasures().ToArray()
            Dim bounded = measures.Take(MeasureLimit).ToArray()
            ev.measure_count = measures.Length
            ' With 20 measures, measure_count is 20, only 16 are captured, and this flag is False.
            ev.measures_complete = measures.Length <= MeasureLimit
            ev.measures = bounded.Select(Function(m) New VdmMcpVisualizeMeasureEvidence() With {
                                             .id = m.ID, .field = m.DataMember,
                                             .name = m.Name, .summary = m.SummaryType.ToString()
                                         }).ToList()
            ' Totals are read from the unsliced data, so they hold item-level values.
            ev.native_totals = bounded.Select(Function(m) ReadMeasure(data, m)).ToList()

            Dim axes As New List(Of AxisPoint())()
            For Each axisName In data.GetAxisNames()
                ' Points without dimensions are dropped. An axis left empty is still reported with
                ' point_count 0 but takes no part in the enumeration.
                Dim points = data.GetAxis(axisName).GetPoints().Where(Function(p) p.GetDimensions().Any()).ToArray()
                ev.axes.Add(New VdmMcpVisualizeAxisEvidence() With {.name = axisName, .point_count = points.Length})
                If points.Length > 0 Then axes.Add(points)
            Next

            Dim count As Long = 1
            For Each axis In axes
                ' This guards against overflow: if the next multiplication would pass
                ' Long.MaxValue, the count becomes Nothing. For axes of 1000 and 500 points the
                ' count is 500000.
                If count > Long.MaxValue \ axis.Length Then
                    ev.coordinate_count = Nothing
                    Exit For
                End If
                count *= axis.Length
                ev.coordinate_count = count
            Next
            ' With no dimensional axes, the whole data is one cell, or none when it is empty.
            If axes.Count = 0 Then ev.coordinate_count = If(data.IsEmpty, 0, 1)

            ' There is one counter per enumerated axis. With zero axes the array is empty.
            Dim counters(axes.Count - 1) As Integer
            Dim exhausted = data.IsEmpty
            Do While Not exhausted AndAlso ev.native_cells.Count < CellLimit
                Dim indexes = axes.Select(Function(values, i) values(counters(i))).ToArray()
                Dim coordinates As New List(Of VdmMcpVisualizeCoordinateEvidence)()
                For Each point In indexes
                    For Each descriptor In point.GetDimensions()
                        ' Exit For leaves only the inner loop. The next axis point hits this check
                        ' at once, so nothing more is added.
                        If coordinates.Count >= DimensionLimit Then
                            ev.dimensions_complete = False
                            Exit For
                        End If
                        Dim captured = Scalar(point.GetDimensionValue(descriptor)?.Value)
                        coordinates.Add(New VdmMcpVisualizeCoordinateEvidence() With {
                            .axis = point.AxisName,
                            .id = descriptor.ID,
                            .field = descriptor.DataMember,
                            .value = captured.value,
                            .value_type = captured.value_type,
                            .status = captured.status
                        })
                    Next
                Next
                ' With no axes, the measures are read from the whole data.
                Dim slice = If(indexes.Length = 0, data, data.GetSlice(data.CreateTuple(indexes)))
                ev.native_cells.Add(New VdmMcpVisualizeCellEvidence() With {
                    .coordinates = coordinates,
                    .values = bounded.Select(Function(m) ReadMeasure(slice, m)).ToList()
                })
                ' The last axis advances fastest. For axes of 2 and 3 points the order is (0,0),
                ' (0,1), (0,2), (1,0) and so on. After (1,2) the position falls below 0 and
                ' enumeration ends. With zero axes it is -1 at once, so exactly one cell is
                ' produced.
                Dim position As Integer = counters.Length - 1
                Do While position >= 0
                    counters(position) += 1
                    If counters(position) < axes(position).Length Then Exit Do
                    counters(position) = 0
                    position -= 1
                Loop
                exhausted = (position < 0)
            Loop
            ' False when CellLimit stopped the loop before every combination was visited.
            ev.coordinates_complete = exhausted
            ev.values_complete = ev.native_cells.All(Function(cell)
                                                         ' Truncated or unavailable coordinates and values
                                                         ' make this False. native_totals are not checked.
                                                         Return cell.coordinates.All(Function(v) v.status = "value" OrElse v.status = "null") AndAlso
                                                                cell.values.All(Function(v) v.status = "value" OrElse v.status = "null")
                                                     End Function)
            ev.complete = exhausted AndAlso ev.measures_complete AndAlso ev.dimensions_complete AndAlso ev.values_complete
            ' "partial" means every cell and measure was captured but some value was not plain.
            ' "bounded" means a limit cut the capture short.
            ev.status = If(ev.complete, "complete", If(exhausted AndAlso ev.measures_complete AndAlso ev.dimensions_complete, "partial", "bounded"))
        Catch ex As Exception
            ev.status = "unavailable"
            ev.complete = False
            ev.reason = $"Native item data projection failed ({ex.GetType().Name})."
        End Try
        Return ev
    End Function

    ''' <summary>
    ''' Each measure fails on its own: a missing value or an exception yields "unavailable" instead
    ''' of aborting Capture.
    ''' </summary>
    Private Shared Function ReadMeasure(data As MultiDimensionalData, measure As MeasureDescriptor) As VdmMcpVisualizeValueEvidence
        Try
            Dim value = data.GetValue(measure)
            Dim captured = If(value Is Nothing, New VdmMcpVisualizeValueEvidence() With {.status = "unavailable"}, Scalar(value.Value))
            captured.id = measure.ID
            Return captured
        Catch ex As Exception
            Return New VdmMcpVisualizeValueEvidence() With {.id = measure.ID, .status = "unavailable"}
        End Try
    End Function

    Private Shared Function Scalar(value As Object) As VdmMcpVisualizeValueEvidence
        Dim ev As New VdmMcpVisualizeValueEvidence() With {.status = "value"}
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            ev.status = "null"
            Return ev
        End If

        ev.value_type = value.GetType().Name
        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.String, TypeCode.Char
                Dim text = Convert.ToString(value, CultureInfo.InvariantCulture)
                ' A 600-character string keeps its first 512 characters and is marked truncated.
                ev.value = text.Substring(0, Math.Min(text.Length, TextLimit))
                If text.Length > TextLimit Then ev.status = "truncated"
            Case TypeCode.Boolean, TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Decimal, TypeCode.DateTime
                ev.value = value
            Case TypeCode.Single
                ' A non-finite number keeps its value_type but gets no value.
                If Net48.IsFinite(CSng(value)) Then ev.value = value Else ev.status = "unavailable"
            Case TypeCode.Double
                If Net48.IsFinite(CDbl(value)) Then ev.value = value Else ev.status = "unavailable"
            Case Else
                ' Any type not listed above is reported unavailable, with only its type name.
                ev.status = "unavailable"
        End Select
        Return ev
    End Function
End Class
