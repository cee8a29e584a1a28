' Caches chart data preparation per report for the duration of a print run. ForReport attaches one
' scope to each report, and the report's print and dispose events reset or release its caches.
' Rows passes tables to a projection object built from the report, discarding all caches whenever
' calculated fields or parameters change, compared through a JSON signature, or a table's view
' filter, sort, row state filter or column schema changes. SelectRows caches filtered row lists
' per table and caller key, narrowing candidates through a per-column equality index before
' evaluating the full criteria. Counters record table copies and row visits between resets.
Option Compare Text

Imports System.ComponentModel
Imports System.Data
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI

Friend NotInheritable Class FinishedReportDesignerChartRenderScope

    ''' <summary>
    ''' ConditionalWeakTable does not keep a report alive, so the scope lives as long as its report.
    ''' </summary>
    Private Shared ReadOnly scopes As New ConditionalWeakTable(Of XtraReport, FinishedReportDesignerChartRenderScope)()
    Private projection As FinishedReportDesignerArithmetic
    Private signature As String = ""
    ''' <summary>
    ''' Keyed by table identity, so each table object counts once toward TableCopies per release
    ''' cycle.
    ''' </summary>
    Private ReadOnly copied As New HashSet(Of DataTable)(Collections.Generic.ReferenceEqualityComparer.Instance)
    ''' <summary>
    ''' Maps (table, column name) to an index from a normalized value key to the default-view rows
    ''' holding that value.
    ''' </summary>
    Private ReadOnly partitions As New Dictionary(Of Tuple(Of DataTable, String), Dictionary(Of String, List(Of DataRowView)))()
    ''' <summary>
    ''' Keyed by table and the caller's cache key only, so the key must identify the filter, which
    ''' is not compared on a hit.
    ''' </summary>
    Private ReadOnly selections As New Dictionary(Of Tuple(Of DataTable, String), List(Of DataRowView))()
    Private ReadOnly viewStates As New Dictionary(Of DataTable, String)(Collections.Generic.ReferenceEqualityComparer.Instance)

    Friend Property TableCopies As Integer
    Friend Property FilterRowVisits As Long
    Friend Property ProjectionRowVisits As Long

    Private Sub New(report As XtraReport)

        ' Reset zeroes the counters at print start, while Release on completion or disposal keeps
        ' them readable afterwards.
        AddHandler report.BeforePrint, Sub(sender, args) Reset()
        AddHandler report.AfterPrint, Sub(sender, args) Release()
        AddHandler report.Disposed, Sub(sender, args) Release()
    End Sub

    Friend Shared Function ForReport(report As XtraReport) As FinishedReportDesignerChartRenderScope
        Return scopes.GetValue(report, Function(owner) New FinishedReportDesignerChartRenderScope(owner))
    End Function

    ''' <summary>
    ''' Drops the projection and every cache but keeps the signature and counters, which only Reset
    ''' clears.
    ''' </summary>
    Private Sub Release()

        projection?.Dispose()
        projection = Nothing
        partitions.Clear()
        selections.Clear()
        viewStates.Clear()
        copied.Clear()
    End Sub

    Private Sub Reset()

        Release()
        signature = ""
        TableCopies = 0
        FilterRowVisits = 0
        ProjectionRowVisits = 0
    End Sub

    Friend Function Rows(report As XtraReport, table As DataTable, member As String, required As IEnumerable(Of String)) As DataTable

        ' The signature covers each calculated field's name, data member, expression and type and
        ' each parameter's name and value, so changing any of them discards the projection and
        ' caches.
        Dim runtimeFields = report.CalculatedFields.Cast(Of CalculatedField)().Select(Function(field) New With {field.Name, field.DataMember, field.Expression, field.FieldType}).ToArray()
        Dim parameters = report.Parameters.Cast(Of Parameter)().Select(Function(reportParameter) New With {reportParameter.Name, reportParameter.Value}).ToArray()
        Dim currentSignature = JsonSerializer.Serialize(New With {runtimeFields, parameters})
        If currentSignature <> signature Then
            Release()
            signature = currentSignature
        End If

        If projection Is Nothing Then projection = New FinishedReportDesignerArithmetic(report, False)
        ' Captures filter, sort, row state filter and each column as "name:type" to detect view or
        ' schema changes per table.
        Dim currentViewState = JsonSerializer.Serialize(New With {table.DefaultView.RowFilter, table.DefaultView.Sort, table.DefaultView.RowStateFilter, .Columns = table.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName & ":" & column.DataType.FullName).ToArray()})

        Dim previousViewState As String = Nothing
        ' Only a change from a state already seen for this table triggers a release; a first
        ' sighting is just recorded. Release also empties viewStates, so afterwards only this
        ' table's state remains.
        If viewStates.TryGetValue(table, previousViewState) AndAlso previousViewState <> currentViewState Then
            Release()
            projection = New FinishedReportDesignerArithmetic(report, False)
        End If
        viewStates(table) = currentViewState

        ' The table is marked before evaluation, but TableCopies grows only after EvaluationRows
        ' returns.
        Dim firstCopy = copied.Add(table)
        Dim result = projection.EvaluationRows(report, table, member, required)
        If firstCopy Then TableCopies += 1
        Return result
    End Function

    Friend Function SelectRows(table As DataTable, filter As CriteriaOperator, cacheKey As String) As IEnumerable(Of DataRowView)

        Dim selectionKey = Tuple.Create(table, cacheKey)
        Dim cachedSelection As List(Of DataRowView) = Nothing
        If selections.TryGetValue(selectionKey, cachedSelection) Then Return cachedSelection

        Dim offerings As IEnumerable(Of DataRowView) = table.DefaultView.Cast(Of DataRowView)()
        Dim candidateOperators As IEnumerable(Of CriteriaOperator) = {filter}
        Dim groupPredicate = TryCast(filter, GroupOperator)
        ' For a top-level AND each operand is a candidate for index narrowing; any other filter is
        ' tried as a whole.
        If groupPredicate IsNot Nothing AndAlso groupPredicate.OperatorType = GroupOperatorType.And Then candidateOperators = groupPredicate.Operands
        For Each candidate In candidateOperators

            Dim comparison = TryCast(candidate, BinaryOperator)
            ' Only "property = non-null constant" qualifies, where the column exists and the
            ' constant's runtime type equals the column type exactly.
            If comparison Is Nothing OrElse comparison.OperatorType <> BinaryOperatorType.Equal Then Continue For
            Dim [property] = TryCast(comparison.LeftOperand, OperandProperty)
            Dim constant = TryCast(comparison.RightOperand, OperandValue)
            If [property] Is Nothing OrElse constant Is Nothing OrElse constant.Value Is Nothing OrElse Equals(constant.Value, DBNull.Value) Then Continue For
            Dim column = table.Columns([property].PropertyName)
            If column Is Nothing OrElse column.DataType Is GetType(String) OrElse column.DataType Is GetType(Object) OrElse column.DataType Is GetType(Single) OrElse column.DataType Is GetType(Double) OrElse constant.Value.GetType() IsNot column.DataType Then Continue For
            ' Besides Date, only integral types and Decimal pass (TypeCode SByte through Decimal,
            ' with Single and Double excluded above); Boolean and Char fall outside the range.
            If column.DataType IsNot GetType(Date) AndAlso (Type.GetTypeCode(column.DataType) < TypeCode.SByte OrElse Type.GetTypeCode(column.DataType) > TypeCode.Decimal) Then Continue For

            Dim partitionKey = Tuple.Create(table, [property].PropertyName)
            Dim partitionIndex As Dictionary(Of String, List(Of DataRowView)) = Nothing
            ' Each index is built once per table and column by scanning the whole default view,
            ' skipping null cells and counting every scanned row.
            If Not partitions.TryGetValue(partitionKey, partitionIndex) Then
                partitionIndex = New Dictionary(Of String, List(Of DataRowView))(StringComparer.Ordinal)
                For Each row As DataRowView In table.DefaultView
                    ProjectionRowVisits += 1
                    If row.Row.IsNull(column) Then Continue For
                    Dim key = ValueKey(row(column.ColumnName))
                    Dim bucket As List(Of DataRowView) = Nothing
                    If Not partitionIndex.TryGetValue(key, bucket) Then
                        bucket = New List(Of DataRowView)()
                        partitionIndex.Add(key, bucket)
                    End If
                    bucket.Add(row)
                Next
                partitions.Add(partitionKey, partitionIndex)
            End If

            Dim matching As List(Of DataRowView) = Nothing
            ' A value absent from the index yields an empty candidate list and so an empty
            ' selection.
            If Not partitionIndex.TryGetValue(ValueKey(constant.Value), matching) Then matching = New List(Of DataRowView)()
            offerings = matching
            ' Only the first qualifying equality narrows the candidates.
            Exit For
        Next
        ' The full filter is still evaluated on the narrowed rows, so the index only prunes and
        ' the other AND operands are enforced here. Property descriptors come from the first view
        ' row, which needs a non-empty view.
        If filter IsNot Nothing AndAlso table.DefaultView.Count > 0 Then
            Dim evaluator = New ExpressionEvaluator(TypeDescriptor.GetProperties(table.DefaultView(0)), filter)
            ' The Where is lazy, so FilterRowVisits grows only as ToList below enumerates.
            offerings = offerings.Where(Function(row)
                                            FilterRowVisits += 1
                                            Return CBool(evaluator.Evaluate(row))
                                        End Function)
        End If
        ' The same list instance is cached and handed to every later caller with this key.
        Dim selected = offerings.ToList()
        selections.Add(selectionKey, selected)
        Return selected
    End Function

    ''' <summary>
    ''' Dates key by ticks and numbers by their Decimal "G29" text, which drops trailing zeros: 2.50
    ''' and 2.5 both give "n:2.5", and 7 gives "n:7".
    ''' </summary>
    Private Shared Function ValueKey(value As Object) As String

        If TypeOf value Is Date Then Return "d:" & CDate(value).Ticks.ToString(CultureInfo.InvariantCulture)
        Return "n:" & Convert.ToDecimal(value, CultureInfo.InvariantCulture).ToString("G29", CultureInfo.InvariantCulture)
    End Function
End Class
