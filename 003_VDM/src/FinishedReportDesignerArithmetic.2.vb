' Recomputes the values that DevExpress page-running and group-running summary labels render and
' compares each result with the rendered value. The constructor attaches a SummaryCalculated
' handler to each eligible label. Each time the handler fires, it gets a cached copy of the bound
' DataTable from EvaluationRows and keeps the rows that pass the scope filter and match the
' current group values. ReduceAggregates turns every aggregate in the expression into a constant,
' EvaluateConstant evaluates the result, and Equivalent compares it with the rendered value. After
' rendering, callers should run CompleteCoverage, then Dispose to detach the handlers and release
' the copies. Option Compare Text makes string `=` and Select Case comparisons case-insensitive.
Option Compare Text

Imports DevExpress.Data.Filtering
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.Expressions
Imports DevExpress.XtraReports.UI
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Validates arithmetic against native rendered DevExpress summary events.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerArithmetic
    Implements IDisposable

    ''' <summary>
    ''' Holds one anonymous record for each check attempt: the control name and the Independent
    ''' flag, plus either issue text or the row count with the native and calculated values.
    ''' </summary>
    Friend ReadOnly Evidence As New List(Of Object)()
    ''' <summary>
    ''' Receives messages only for value mismatches; exceptions and unsupported cases are recorded
    ''' in Evidence instead.
    ''' </summary>
    Friend ReadOnly Issues As New List(Of String)()

    ''' <summary>
    ''' Stores every attached label and delegate pair so that Dispose removes exactly those
    ''' delegates and CompleteCoverage can find the labels that never fired.
    ''' </summary>
    Private ReadOnly handlers As New List(Of KeyValuePair(Of XRLabel, TextFormatEventHandler))()
    ''' <summary>
    ''' Keyed by source table and data member. The copies persist across events, so parameter and
    ''' calculated columns added to them are reused. This instance owns the copies and disposes
    ''' them.
    ''' </summary>
    Private ReadOnly evaluationTables As New Dictionary(Of Tuple(Of DataTable, String), DataTable)()
    ''' <summary>
    ''' A label is added as soon as its handler starts, so a check that later fails still counts as
    ''' observed.
    ''' </summary>
    Private ReadOnly observed As New HashSet(Of XRLabel)()

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FinishedReportDesignerArithmetic"/> class.
    ''' </summary>
    ''' <param name="report">The report context containing the summary labels.</param>
    ''' <param name="observeSummaries">True to attach summary-calculation event handlers.</param>
    Friend Sub New(report As XtraReport, Optional observeSummaries As Boolean = True)
        ' When this is False, no handler is attached, but the shared helpers and EvaluationRows
        ' still work.
        If observeSummaries Then
            For Each label In FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRLabel)()
                ' Report-running summaries and unsummarised labels are skipped.
                If label.Summary.Running = SummaryRunning.Page OrElse label.Summary.Running = SummaryRunning.Group Then
                    ' Only a Text binding evaluated at BeforePrint is considered, and each binding
                    ' is cast to BasicExpressionBinding for the test.
                    Dim binding = label.ExpressionBindings.FirstOrDefault(
                        Function(value) CType(value, BasicExpressionBinding).PropertyName = "Text" AndAlso
                                        value.EventName = "BeforePrint")
                    If binding IsNot Nothing Then
                        ' Parsed once here. The handler re-parses the string form on every event
                        ' so that current parameter values are bound each time.
                        Dim criterion = CriteriaOperator.Parse(CType(binding, BasicExpressionBinding).Expression)
                        Dim dataSource As Object = FinishedReportDesignerNativeBuilder.DataSourceFor(label, report)
                        Dim member = FinishedReportDesignerNativeBuilder.DataMemberFor(label, report)
                        Dim table = FinishedReportDesignerNativeBuilder.ResolveBoundTable(dataSource, member)
                        ' A dotted member such as "Orders.Items" names a related path. Such
                        ' labels, and labels whose table is unresolved, get a non-independent
                        ' record and no handler, so CompleteCoverage never lists them.
                        If table Is Nothing OrElse member.Contains("."c) Then
                            Evidence.Add(New With {.Control = label.Name, .Independent = False, .Issue = "Related detail-row scope requires separate arithmetic review."})
                        Else
                            ' The nearest enclosing DetailReportBand, or the report itself,
                            ' supplies the filter string and the current column values used below.
                            Dim scope As XtraReportBase = report
                            Dim parent As XRControl = label.Parent
                            While parent IsNot Nothing
                                If TypeOf parent Is DetailReportBand Then
                                    scope = CType(parent, DetailReportBand)
                                    Exit While
                                End If
                                parent = parent.Parent
                            End While

                            Dim hostedBand As Band = label.Band
                            Dim cumulative = label.Summary.Running = SummaryRunning.Group
                            ' A label outside a group header or footer gets level -1. That empties
                            ' groupScope, so a group-running summary there fails in the handler.
                            Dim groupLevel As Integer = If(TypeOf hostedBand Is GroupFooterBand, CType(hostedBand, GroupFooterBand).Level,
                                                           If(TypeOf hostedBand Is GroupHeaderBand, CType(hostedBand, GroupHeaderBand).Level, -1))
                            ' Collects group fields from headers at the label band's level or
                            ' higher that share its parent. For example, a footer at level 1
                            ' beside headers at levels 0, 1 and 2 yields the fields of levels 1
                            ' and 2, with duplicates removed.
                            Dim groupScope = FinishedReportDesignerNativeBuilder.AllBands(report).OfType(Of GroupHeaderBand)().
                                Where(Function(header) groupLevel >= 0 AndAlso header.Level >= groupLevel AndAlso header.Parent Is hostedBand.Parent).
                                SelectMany(Function(header) header.GroupFields.Cast(Of GroupField)()).
                                Select(Function(field As GroupField) field.FieldName).Distinct().ToArray()

                            Dim handler As New TextFormatEventHandler(
                                Sub(sender, args)
                                    ' Marking the label before the Try ensures that a failed check
                                    ' is still not reported as unobserved.
                                    observed.Add(label)
                                    Try
                                        ' A group-running summary with no group fields has no way
                                        ' to narrow the rows to its group.
                                        If cumulative AndAlso groupScope.Length = 0 Then Throw New InvalidOperationException("The summary's group scope is unavailable.")
                                        ' The rows placed on each rendered page are not known here, so a
                                        ' page-running summary is reported rather than checked against
                                        ' every row.
                                        If Not cumulative Then Throw New InvalidOperationException("Page-running summary scope requires separate arithmetic review.")
                                        ' A null filter becomes empty, and a blank filter means no
                                        ' row filtering.
                                        Dim filter = If(scope.FilterString, "")
                                        Dim filterCriterion = If(String.IsNullOrWhiteSpace(filter), Nothing, ParseEvaluationCriterion(report, filter))
                                        Dim summaryCriterion = ParseEvaluationCriterion(report, criterion.ToString())
                                        ' Gathers every column that grouping, the summary and the
                                        ' filter need, so that EvaluationRows materialises any
                                        ' parameter or calculated columns among them.
                                        Dim rowProperties = groupScope.Concat(FinishedReportDesignerValidator.ReferencedProperties(summaryCriterion, New HashSet(Of CriteriaOperator)()))
                                        If filterCriterion IsNot Nothing Then rowProperties = rowProperties.Concat(FinishedReportDesignerValidator.ReferencedProperties(filterCriterion, New HashSet(Of CriteriaOperator)()))
                                        Dim totalRows = EvaluationRows(report, table, member, rowProperties)

                                        ' The copied view keeps the source RowFilter,
                                        ' RowStateFilter and Sort, and deleted rows are excluded
                                        ' explicitly.
                                        Dim rows = totalRows.DefaultView.Cast(Of DataRowView)().
                                            Where(Function(row) Not row.Row.RowState = DataRowState.Deleted).ToList()
                                        If filterCriterion IsNot Nothing Then
                                            ' The property descriptors of the first view row are
                                            ' used for every row, so one evaluator serves the
                                            ' whole filter pass.
                                            Dim firstRow = totalRows.DefaultView.Cast(Of DataRowView)().FirstOrDefault()
                                            If firstRow IsNot Nothing Then
                                                With New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(TypeDescriptor.GetProperties(firstRow), filterCriterion)
                                                    ' A filter result that Convert.ToBoolean treats as
                                                    ' False drops the row.
                                                    rows = rows.Where(Function(row) Convert.ToBoolean(.Evaluate(row), CultureInfo.InvariantCulture)).ToList()
                                                End With
                                            End If
                                        End If
                                        If cumulative Then
                                            For Each propertyName In groupScope
                                                ' GetCurrentColumnValue reads the scope's current
                                                ' row when the event fires. DBNull is normalised to
                                                ' Nothing on both sides so that null groups match.
                                                ' With groupScope {"City"} and a current value of
                                                ' "Oslo", only Oslo rows remain.
                                                Dim currentValue As Object = scope.GetCurrentColumnValue(propertyName)
                                                rows = rows.Where(Function(row) Object.Equals(If(row.Row.IsNull(propertyName), Nothing, row(propertyName)),
                                                    If(Convert.IsDBNull(currentValue), Nothing, currentValue))).ToList()
                                            Next
                                        End If
                                        ' An empty scope whose rendered value is also blank is
                                        ' accepted without calculation. If the rendered value is
                                        ' not blank, the code goes on to aggregate over zero rows.
                                        If rows.Count = 0 Then
                                            If args.Value Is Nothing OrElse Convert.IsDBNull(args.Value) Then
                                                Evidence.Add(New With {.Control = label.Name, .Type = label.Summary.Running.ToString(), .Independent = True, .Rows = 0, .Native = "<null>", .Calculated = "<null>", .Issue = "Empty assigned-row scope renders a blank native summary."})
                                                Exit Sub
                                            End If
                                        End If

                                        Dim count = 0
                                        ' count rises once for each supported aggregate, so zero
                                        ' means the expression contained no aggregate at all.
                                        Dim reduced = ReduceAggregates(summaryCriterion, rows, label.Summary.IgnoreNullValues, count)
                                        If count = 0 Then
                                            Throw New InvalidOperationException("No independently supported aggregate was found in this expression.")
                                        End If

                                        Dim expected = EvaluateConstant(reduced)
                                        Dim native = args.Value
                                        ' Equivalent applies a relative numeric tolerance, so
                                        ' small decimal and double differences still pass.
                                        Dim passed = Equivalent(native, expected)
                                        Evidence.Add(New With {.Control = label.Name, .Type = label.Summary.Running.ToString(), .Independent = passed, .Rows = rows.Count, .Calculated = expected, .Native = native})
                                        If Not passed Then
                                            Issues.Add($"Summary '{label.Name}' rendered {native} but its independent expression calculation is {expected} for {rows.Count} rows.")
                                        End If
                                    Catch ex As Exception
                                        ' Every failure, including unsupported syntax and
                                        ' conversion errors, becomes a non-independent record, and
                                        ' rendering continues.
                                        Evidence.Add(New With {.Control = label.Name, .Independent = False, .Issue = ex.Message})
                                    End Try
                                End Sub)
                            AddHandler label.SummaryCalculated, handler
                            ' The pair is recorded so that Dispose can detach this exact delegate
                            ' instance.
                            handlers.Add(New KeyValuePair(Of XRLabel, TextFormatEventHandler)(label, handler))
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Parses an evaluation criterion and binds report parameter values to its operand parameters.
    ''' </summary>
    ''' <param name="report">The report containing parameter values.</param>
    ''' <param name="expression">The expression to parse.</param>
    ''' <returns>The parsed criterion operator.</returns>
    Friend Shared Function ParseEvaluationCriterion(report As XtraReport, expression As String) As CriteriaOperator
        ' The Parse overload fills this array with every OperandValue in the expression, including
        ' parameter operands.
        Dim operands As OperandValue() = Nothing
        Dim criterion = CriteriaOperator.Parse(expression, operands)
        ' Parameters are matched by name, and the comparison is case-insensitive under Option
        ' Compare Text. Assigning Value changes the operand inside the returned tree, so later
        ' evaluation sees the report parameter's current value.
        For Each parameterOperand In (If(operands, Array.Empty(Of OperandValue)())).OfType(Of OperandParameter)()
            Dim reportParameter = report.Parameters.Cast(Of Parameters.Parameter)().
                FirstOrDefault(Function(item) item.Name = parameterOperand.ParameterName)
            ' A reference to a parameter that does not exist stops the check rather than
            ' evaluating as null.
            If reportParameter Is Nothing Then Throw New InvalidOperationException($"Report parameter '{parameterOperand.ParameterName}' is unavailable for arithmetic review.")
            DirectCast(parameterOperand, OperandValue).Value = reportParameter.Value
        Next

        Return criterion
    End Function

    ''' <summary>
    ''' Reports summaries whose calculation event was not observed once rendering has completed.
    ''' </summary>
    Friend Sub CompleteCoverage()
        ' Lists each label whose handler was attached but never ran. Calling this before rendering
        ' finishes would flag labels that have yet to fire.
        For Each pending In handlers.Where(Function(item) Not observed.Contains(item.Key))
            Evidence.Add(New With {.Control = pending.Key.Name, .Independent = False, .Issue = "No SummaryCalculated event was observed in this render scope; the value has not been independently verified."})
        Next
    End Sub

    Friend Function EvaluationRows(report As XtraReport, table As DataTable, member As String, [required] As IEnumerable(Of String)) As DataTable
        ' The same table under a different member gets its own copy, because calculated fields are
        ' matched by member.
        Dim key = Tuple.Create(table, member)
        Dim target As DataTable = Nothing
        If Not evaluationTables.TryGetValue(key, target) Then
            ' A copy is used so that added columns and values never touch the report's live data.
            ' The view settings are copied by hand so that row visibility matches the source.
            target = table.Copy()
            target.DefaultView.RowFilter = table.DefaultView.RowFilter
            target.DefaultView.RowStateFilter = table.DefaultView.RowStateFilter
            target.DefaultView.Sort = table.DefaultView.Sort
            evaluationTables.Add(key, target)
        End If

        ' Tracks the fields currently being materialised in this call. Seeing the same name again
        ' while it is still in progress means a cycle.
        Dim materialized As New HashSet(Of String)(StringComparer.Ordinal)
        Dim ensureColumn As Action(Of String) = Nothing
        ' Recursive and depth-first: dependencies are added before the field itself, so the
        ' evaluator's property descriptors include them. For A = [B] * 2 with B = [Price] + 1, the
        ' order is Price (already present), then B, then A.
        ensureColumn = Sub(name)
                           If target.Columns.Contains(name) Then Return
                           ' A "Parameters.X" reference becomes a column filled with the
                           ' parameter's value, or with DBNull when that value is Nothing.
                           If name.StartsWith("Parameters.", StringComparison.Ordinal) Then
                               Dim reportParameter = report.Parameters.Cast(Of Parameters.Parameter)().
                                   FirstOrDefault(Function(item) item.Name = name.Substring("Parameters.".Length))
                               If reportParameter Is Nothing Then Throw New InvalidOperationException($"Report parameter '{name}' is unavailable for arithmetic review.")
                               target.Columns.Add(name, GetType(Object))
                               ' Only rows visible in the view are filled. Other rows keep the
                               ' column default.
                               For Each row As DataRowView In target.DefaultView
                                   row(name) = If(reportParameter.Value, DBNull.Value)
                               Next
                               Return
                           End If

                           ' A calculated field must match both the name and the data member being
                           ' evaluated.
                           Dim field = report.CalculatedFields.Cast(Of CalculatedField)().
                               FirstOrDefault(Function(item) item.Name = name AndAlso
                                              item.DataMember = member)
                           ' A field bound to a different data source is accepted only if that
                           ' source resolves to this same table.
                           If field Is Nothing OrElse (field.DataSource IsNot Nothing AndAlso
                                                       Not Object.ReferenceEquals(FinishedReportDesignerNativeBuilder.ResolveBoundTable(field.DataSource, member), table)) Then
                               Throw New InvalidOperationException($"Field '{name}' cannot be independently evaluated in the assigned report scope.")
                           End If
                           ' For A = [B] and B = [A], A is added here, then B, then A again fails
                           ' to add, which raises the circular-dependency error.
                           If Not materialized.Add(name) Then
                               Throw New InvalidOperationException("Calculated fields contain a circular dependency during arithmetic review.")
                           End If
                           Try
                               Dim criterion = ParseEvaluationCriterion(report, field.Expression)
                               For Each propertyName In FinishedReportDesignerValidator.ReferencedProperties(criterion, New HashSet(Of CriteriaOperator)())
                                   ensureColumn.Invoke(propertyName)
                               Next
                               ' The column type follows the field's declared FieldType, so
                               ' evaluated values are converted when they are stored.
                               target.Columns.Add(name, EvaluationFieldType(field.FieldType))
                               Try
                                   If target.DefaultView.Count > 0 Then
                                       ' The descriptors are taken after the new column is added,
                                       ' from the first visible row, and are shared by all rows.
                                       With New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(TypeDescriptor.GetProperties(CType(target.DefaultView(0), Object)), criterion)
                                           For Each row As DataRowView In target.DefaultView
                                               row(name) = If(.Evaluate(row), DBNull.Value)
                                           Next
                                       End With
                                   End If
                               Catch
                                   ' A failed evaluation removes the half-filled column so that
                                   ' the cached copy is not left with partial values for later
                                   ' events.
                                   target.Columns.Remove(name)
                                   Throw
                               End Try
                           Finally
                               ' The name is removed even on success, because a finished field
                               ' already exists as a column and returns early.
                               materialized.Remove(name)
                           End Try
                       End Sub

        ' Duplicate names are skipped with ordinal comparison before materialisation.
        For Each name In [required].Distinct(StringComparer.Ordinal)
            ensureColumn.Invoke(name)
        Next
        Return target
    End Function

    ''' <summary>
    ''' Rebuilds the expression tree with every aggregate call replaced by its computed constant and
    ''' every other operator copied with reduced operands.
    ''' </summary>
    Private Shared Function ReduceAggregates(node As CriteriaOperator, rows As List(Of DataRowView), ignoreNulls As Boolean, ByRef count As Integer) As CriteriaOperator
        Dim func = TryCast(node, FunctionOperator)
        If func IsNot Nothing Then
            ' Only custom functions have a name; it comes from the first operand. Built-in
            ' functions get an empty name, and a custom function whose first operand is not a
            ' value gets Nothing.
            Dim name = If(func.OperatorType <> FunctionOperatorType.Custom, "",
                          TryCast(func.Operands.FirstOrDefault(), OperandValue)?.Value?.ToString())
            If name IsNot Nothing AndAlso name.StartsWith("sum", StringComparison.Ordinal) Then
                ' Any name starting with "sum" must be one of the six listed aggregates and carry
                ' exactly two operands: the name and the argument expression.
                If Not {"sumSum", "sumAvg", "sumCount", "sumDCount", "sumMin", "sumMax"}.Contains(name, StringComparer.Ordinal) OrElse func.Operands.Count <> 2 Then
                    Throw New InvalidOperationException($"Aggregate '{name}' is not independently supported; separate arithmetic review is required.")
                End If

                count += 1
                ' The aggregate's argument is evaluated once per row with its own evaluator.
                Dim values = rows.Select(Function(row) New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(TypeDescriptor.GetProperties(row), func.Operands(1)).Evaluate(row)).ToList()
                Dim non_null = values.Where(Function(value) value IsNot Nothing AndAlso Not Convert.IsDBNull(value)).ToList()
                Select Case name
                    Case "sumCount"
                        ' With IgnoreNullValues False every row counts, otherwise only non-null
                        ' values count.
                        Return New OperandValue(If(Not ignoreNulls, rows.Count, non_null.Count))
                    Case "sumDCount"
                        ' Counts distinct non-null values and adds one for null when nulls are not
                        ' ignored and at least one occurs. For 3, 3, null, 5 the result is 3, or 2
                        ' when nulls are ignored.
                        Return New OperandValue(non_null.Distinct().Count() + If(Not ignoreNulls AndAlso non_null.Count < rows.Count, 1, 0))
                    Case Else
                        Dim decimalValues = non_null.Select(Function(value) Convert.ToDecimal(value, CultureInfo.InvariantCulture)).ToList()
                        ' With no non-null values, sumSum yields 0 and the other aggregates yield
                        ' null.
                        If decimalValues.Count = 0 Then Return New OperandValue(If(name = "sumSum", CObj(0D), Nothing))
                        Select Case name
                            Case "sumSum"
                                Return New OperandValue(decimalValues.Sum())
                            Case "sumAvg"
                                ' For 10, 20 and null, the result is 30 / 3 = 10 when nulls are
                                ' not ignored and 30 / 2 = 15 when they are.
                                Return New OperandValue(decimalValues.Sum() / If(Not ignoreNulls, rows.Count, decimalValues.Count))
                            Case "sumMin"
                                Return New OperandValue(decimalValues.Min())
                            Case "sumMax"
                                Return New OperandValue(decimalValues.Max())
                        End Select
                End Select
            End If

            ' FormatString needs at least its name, a format and one argument. Each operand after
            ' the name is reduced and evaluated, so aggregates inside the arguments are computed
            ' first.
            If name = "FormatString" AndAlso func.Operands.Count >= 3 Then
                Dim formatArguments As New List(Of Object)()
                For Each argument In func.Operands.Skip(1)
                    formatArguments.Add(EvaluateConstant(ReduceAggregates(argument, rows, ignoreNulls, count)))
                Next

                ' The first argument is the format text, and formatting uses the current culture,
                ' matching how the label displays text.
                Dim formattedText = Convert.ToString(formatArguments(0), CultureInfo.CurrentCulture)
                Return New OperandValue(String.Format(CultureInfo.CurrentCulture, formattedText, formatArguments.Skip(1).ToArray()))
            End If
            Dim reduced = New List(Of CriteriaOperator)()
            ' The name operand is an OperandValue and passes through unchanged, so the rebuilt
            ' function keeps its identity.
            For Each operand In func.Operands
                reduced.Add(ReduceAggregates(operand, rows, ignoreNulls, count))
            Next

            Return New FunctionOperator(func.OperatorType, reduced.ToArray())
        End If

        Dim binary = TryCast(node, BinaryOperator)
        If binary IsNot Nothing Then Return New BinaryOperator(ReduceAggregates(binary.LeftOperand, rows, ignoreNulls, count), ReduceAggregates(binary.RightOperand, rows, ignoreNulls, count), binary.OperatorType)
        Dim unary = TryCast(node, UnaryOperator)
        If unary IsNot Nothing Then Return New UnaryOperator(unary.OperatorType, ReduceAggregates(unary.Operand, rows, ignoreNulls, count))
        Dim grouped = TryCast(node, GroupOperator)
        If grouped IsNot Nothing Then
            Dim operands = New List(Of CriteriaOperator)()
            For Each operand In grouped.Operands
                operands.Add(ReduceAggregates(operand, rows, ignoreNulls, count))
            Next
            Return New GroupOperator(grouped.OperatorType, operands.ToArray())
        End If
        ' Constants pass through, including those produced by earlier reductions.
        If TypeOf node Is OperandValue Then Return node
        ' A bare field reference outside an aggregate, such as [Amount] in "[Amount] +
        ' sumSum([Tax])", has no single value for the scope and ends here.
        Throw New InvalidOperationException("This expression includes row-level or related-row syntax outside supported aggregate operands; separate arithmetic review is required.")
    End Function

    Private Shared Function EvaluateConstant(expression As CriteriaOperator) As Object
        ' After reduction the tree holds no property references, so an empty descriptor collection
        ' and a placeholder object are enough to evaluate it.
        Dim evaluator As New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(New PropertyDescriptorCollection(Array.Empty(Of PropertyDescriptor)()), expression)
        Return evaluator.Evaluate(New Object())
    End Function

    ''' <summary>
    ''' Determines whether an actual value matches an expected value.
    ''' </summary>
    ''' <param name="actual">The actual value.</param>
    ''' <param name="expected">The expected value.</param>
    ''' <returns>True if the values are equivalent; otherwise, False.</returns>
    Friend Shared Function Equivalent(actual As Object, expected As Object) As Boolean
        ' Nothing and DBNull count as the same blank, so two blanks match and a blank never
        ' matches a value.
        Dim actualNull = actual Is Nothing OrElse Convert.IsDBNull(actual)
        Dim expectedNull = expected Is Nothing OrElse Convert.IsDBNull(expected)
        If actualNull OrElse expectedNull Then
            Return actualNull = expectedNull
        End If

        ' Strings, dates, time spans and booleans must match exactly, with no tolerance.
        If TypeOf expected Is String OrElse TypeOf expected Is Date OrElse TypeOf expected Is TimeSpan OrElse TypeOf expected Is Boolean Then
            Return Object.Equals(actual, expected)
        End If

        ' Other values are compared as decimals. A value that cannot convert throws, and the
        ' handler records that as non-independent.
        Dim decimalActual = Convert.ToDecimal(actual, CultureInfo.InvariantCulture)
        Dim decimalExpected = Convert.ToDecimal(expected, CultureInfo.InvariantCulture)
        ' The tolerance is the larger of 0.000001 and a 1e-12 share of the expected value. For an
        ' expected 12.5, an actual 12.5000004 passes. For an expected 1e9, differences up to 0.001
        ' pass.
        Return Math.Abs(decimalActual - decimalExpected) <= Math.Max(0.000001D, Math.Abs(decimalExpected) * 0.000000000001D)
    End Function

    Private Shared Function EvaluationFieldType(fieldType As FieldType) As Type
        Select Case fieldType
            Case FieldType.String
                Return GetType(String)
            ' Date-only and offset types are both stored as Date in the evaluation copy.
            Case FieldType.DateTime, FieldType.DateOnly, FieldType.DateTimeOffset
                Return GetType(Date)
            Case FieldType.TimeSpan
                Return GetType(TimeSpan)
            Case FieldType.Byte
                Return GetType(Byte)
            Case FieldType.Int16
                Return GetType(Short)
            Case FieldType.Int32
                Return GetType(Integer)
            Case FieldType.Float
                Return GetType(Single)
            Case FieldType.Double
                Return GetType(Double)
            Case FieldType.Decimal
                Return GetType(Decimal)
            Case FieldType.Boolean
                Return GetType(Boolean)
            Case FieldType.Guid
                Return GetType(Guid)
            ' FieldType.None and any other unlisted type fall back to Object, so stored values
            ' keep their evaluated runtime type.
            Case Else
                Return GetType(Object)
        End Select
    End Function

    ''' <summary>
    ''' Releases summary-calculation event handlers and dataset resources.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Detaches the exact delegates recorded at construction, so the labels stop reporting into
        ' this instance.
        For Each item In handlers
            RemoveHandler item.Key.SummaryCalculated, item.Value
        Next
        handlers.Clear()
        ' Disposes the cached copies. Evidence and Issues remain readable after disposal.
        For Each value In evaluationTables.Values
            value.Dispose()
        Next
        evaluationTables.Clear()
    End Sub
End Class
