' Checks the values DevExpress computes for group-running label summaries by recomputing them from
' a private copy of the bound DataTable. The constructor flags labels that use summary functions
' but have no running mode. It subscribes a SummaryCalculated handler to each page or group
' summary. That handler filters the copied rows by the detail filter and current group values,
' replaces each supported sum* aggregate with a computed constant, and compares the result with
' the rendered value into Evidence and Issues. CompleteCoverage must run before Dispose, because
' Dispose clears the handler list it reads. Option Compare Text makes every String = comparison
' here case-insensitive, while the StartsWith checks stay ordinal.
Option Compare Text
Imports System.ComponentModel
Imports System.Globalization
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraReports.UI

''' <summary>
''' Observes report-authored summaries through DevExpress runtime events and independently proves
''' their numeric values from report parameters, report data sources, calculated fields and filters.
''' The component is evaluation-only: it never edits a report.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerArithmetic
    Implements IDisposable

    ''' <summary>
    ''' Receives one anonymous record per check: a verified flag with expected, actual and row count
    ''' when a value was computed, or a reason when it was not.
    ''' </summary>
    Friend ReadOnly Evidence As New List(Of Object)()
    ''' <summary>
    ''' Holds readable problems: labels whose summary would render blank and summaries whose
    ''' rendered value differs from the recomputed one.
    ''' </summary>
    Friend ReadOnly Issues As New List(Of String)()
    ''' <summary>
    ''' Keeps each subscribed label with its exact delegate so Dispose can detach it and
    ''' CompleteCoverage can find labels that never raised the event.
    ''' </summary>
    Private ReadOnly handlers As New List(Of KeyValuePair(Of XRLabel, TextFormatEventHandler))()
    ''' <summary>
    ''' Caches one copied table per source table and data member; the Tuple key compares the
    ''' DataTable by reference, so summaries over the same table share one copy and the columns
    ''' materialized in it.
    ''' </summary>
    Private ReadOnly evaluationTables As New Dictionary(Of Tuple(Of DataTable, String), DataTable)()
    ''' <summary>
    ''' Filled by the handler on entry, before any check can fail, so a label that raised the event
    ''' is never reported as unobserved.
    ''' </summary>
    Private ReadOnly observed As New HashSet(Of XRLabel)()

    ''' <summary>
    ''' Attaches runtime summary observers to every page or group label summary bound to a Text
    ''' expression. Rendering must call <see cref="CompleteCoverage"/> after the final surface render.
    ''' </summary>
    Friend Sub New(report As XtraReport, Optional observeSummaries As Boolean = True)
        ' With observation off, nothing is subscribed and Evidence and Issues stay empty.
        If Not observeSummaries Then Return

        For Each label As XRLabel In FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRLabel)()
            ' Labels that call a sum* function but have no running mode are reported and not
            ' subscribed; a label with Running Report is skipped by the next test without an
            ' issue.
            If label.Summary.Running = SummaryRunning.None AndAlso UsesSummaryFunction(label) Then
                Issues.Add($"'{label.Name}' uses a summary function in its Text expression but its Summary.Running is None, so it renders blank. Add a set_summary operation for '{label.Name}' with Running Report, Group or Page.")
                Continue For
            End If

            If label.Summary.Running <> SummaryRunning.Page AndAlso label.Summary.Running <> SummaryRunning.Group Then Continue For
            ' Only a Text binding on BeforePrint is checked; a Text binding on another event is
            ' skipped here although UsesSummaryFunction still sees it.
            Dim expressionBinding As ExpressionBinding = label.ExpressionBindings.FirstOrDefault(Function(value) value.PropertyName = "Text" AndAlso value.EventName = "BeforePrint")
            If expressionBinding Is Nothing Then Continue For

            Dim expression As CriteriaOperator = CriteriaOperator.Parse(expressionBinding.Expression)
            Dim dataSource As Object = FinishedReportDesignerNativeBuilder.DataSourceFor(label, report)
            Dim dataMember As String = FinishedReportDesignerNativeBuilder.DataMemberFor(label, report)
            Dim table As DataTable = FinishedReportDesignerNativeBuilder.ResolveBoundTable(dataSource, dataMember)
            ' A dotted data member names a related collection, and a null table means the source
            ' did not resolve to a DataTable; both are recorded as unverified without subscribing.
            If table Is Nothing OrElse dataMember.Contains("."c) Then
                ' A related detail-row scope is outside this reusable report-agnostic harness. Record it
                ' as inspect coverage rather than claiming independent value evidence.
                Evidence.Add(New With {.component = label.Name, .verified = False, .reason = "Related detail-row scope requires separate arithmetic review."})
                Continue For
            End If

            ' The nearest enclosing DetailReportBand supplies the filter and current group values;
            ' a label outside any detail band uses the report itself.
            Dim detailReport As XtraReportBase = report
            Dim ancestor As XRControl = label.Parent
            Do While ancestor IsNot Nothing
                If TypeOf ancestor Is DetailReportBand Then
                    detailReport = CType(ancestor, DetailReportBand)
                    Exit Do
                End If
                ancestor = ancestor.Parent
            Loop

            Dim labelBand As Band = label.Band
            Dim isGroupSummary As Boolean = label.Summary.Running = SummaryRunning.Group
            ' The level of the label's own group band, or -1 for any other band, in which case no
            ' group fields are collected and a group summary later fails as unavailable.
            Dim pageSummaryBandLevel As Integer = If(TypeOf labelBand Is GroupFooterBand, CType(labelBand, GroupFooterBand).Level, If(TypeOf labelBand Is GroupHeaderBand, CType(labelBand, GroupHeaderBand).Level, -1))
            ' Collects fields from group headers at the label's level or above under the same
            ' parent: for a footer at level 1 with sibling headers at levels 0, 1 and 2, the
            ' fields of levels 1 and 2 define the scope.
            Dim groupFields As String() = FinishedReportDesignerNativeBuilder.AllBands(report).OfType(Of GroupHeaderBand)() _
                .Where(Function(header) pageSummaryBandLevel >= 0 AndAlso header.Level >= pageSummaryBandLevel AndAlso Object.ReferenceEquals(header.Parent, labelBand.Parent)) _
                .SelectMany(Function(header) header.GroupFields.Cast(Of GroupField)()) _
                .Select(Function(field) field.FieldName) _
                .Distinct() _
                .ToArray()

            ' Runs each time DevExpress finishes a summary value; args.Value is read only after
            ' the independent value is computed, and any exception from the check is caught and
            ' recorded instead of escaping into rendering.
            Dim handler As TextFormatEventHandler = Sub(sender, args)
                                                        observed.Add(label)
                                                        Dim textFilter As String
                                                        Dim effectiveCriteria As CriteriaOperator
                                                        Dim expressionFields As IEnumerable(Of String)
                                                        Dim evaluationTable As DataTable
                                                        Dim rows As List(Of DataRowView)
                                                        Dim matchedAggregateCount As Integer
                                                        Dim expectedValue As Object
                                                        Dim actualValue As Object
                                                        Dim isEquivalent As Boolean
                                                        Try
                                                            ' A group summary with no collected group fields has
                                                            ' no row scope to filter by, so it is not checked.
                                                            If isGroupSummary AndAlso groupFields.Length = 0 Then Throw New InvalidOperationException("The summary's group scope is unavailable.")
                                                            ' The rows placed on each rendered page are not known here, so a page summary
                                                            ' is reported rather than checked against every row.
                                                            If Not isGroupSummary Then Throw New InvalidOperationException("Page-running summary scope requires separate arithmetic review.")

                                                            textFilter = If(detailReport.FilterString, "")
                                                            ' The detail band's FilterString becomes an extra
                                                            ' row filter, with report parameter values bound by
                                                            ' ParseEvaluationCriterion.
                                                            effectiveCriteria = If(String.IsNullOrWhiteSpace(textFilter), Nothing, ParseEvaluationCriterion(report, textFilter))
                                                            ' Re-parsing the expression text binds its parameter
                                                            ' references to current report parameter values,
                                                            ' which the constructor's parse does not do.
                                                            Dim finalCriteria As CriteriaOperator = ParseEvaluationCriterion(report, expression.ToString())
                                                            ' Group fields and every property referenced by the
                                                            ' expression and filter are requested so
                                                            ' EvaluationRows adds any parameter or
                                                            ' calculated-field column they name before
                                                            ' evaluation.
                                                            expressionFields = groupFields.Concat(FinishedReportDesignerValidator.ReferencedProperties(finalCriteria, New HashSet(Of CriteriaOperator)()))
                                                            If effectiveCriteria IsNot Nothing Then
                                                                expressionFields = expressionFields.Concat(FinishedReportDesignerValidator.ReferencedProperties(effectiveCriteria, New HashSet(Of CriteriaOperator)()))
                                                            End If
                                                            evaluationTable = EvaluationRows(report, table, dataMember, expressionFields)
                                                            ' Rows come from the copy's DefaultView, so the
                                                            ' source view's RowFilter, RowStateFilter and Sort
                                                            ' carry over; deleted rows are dropped as well.
                                                            rows = evaluationTable.DefaultView.Cast(Of DataRowView)() _
                                                                .Where(Function(row) row.Row.RowState <> DataRowState.Deleted) _
                                                                .ToList()
                                                            If effectiveCriteria IsNot Nothing Then
                                                                ' One evaluator built from the first row's property
                                                                ' descriptors serves all rows, since every row of
                                                                ' one view exposes the same columns; an empty view
                                                                ' means rows is already empty.
                                                                Dim evaluatorRow As DataRowView = evaluationTable.DefaultView.Cast(Of DataRowView)().FirstOrDefault()
                                                                If evaluatorRow IsNot Nothing Then
                                                                    Dim filterEvaluator As New ExpressionEvaluator(TypeDescriptor.GetProperties(evaluatorRow), effectiveCriteria)
                                                                    ' Convert.ToBoolean turns a null filter result into
                                                                    ' False, excluding that row.
                                                                    rows = rows.Where(Function(row) Convert.ToBoolean(filterEvaluator.Evaluate(row), CultureInfo.InvariantCulture)).ToList()
                                                                End If
                                                            End If

                                                            If isGroupSummary Then
                                                                For Each groupFieldName As String In groupFields
                                                                    ' GetCurrentColumnValue gives the group field's
                                                                    ' value on the row being printed; each field narrows
                                                                    ' rows to those equal to it, with DBNull and null
                                                                    ' treated alike, and Equals on boxed values also
                                                                    ' needs matching runtime types.
                                                                    Dim groupValue As Object = detailReport.GetCurrentColumnValue(groupFieldName)
                                                                    rows = rows.Where(Function(row) Equals(If(row.Row.IsNull(groupFieldName), Nothing, row(groupFieldName)), If(Convert.IsDBNull(groupValue), Nothing, groupValue))).ToList()
                                                                Next
                                                            End If
                                                            ' An empty scope with a blank rendered value counts
                                                            ' as verified; an empty scope with a rendered value
                                                            ' goes on, where sumSum for example yields 0.
                                                            If rows.Count = 0 AndAlso (args.Value Is Nothing OrElse Convert.IsDBNull(args.Value)) Then
                                                                Evidence.Add(New With {.component = label.Name, .scope = label.Summary.Running.ToString(), .verified = True, .rowCount = 0, .expected = "<null>", .actual = "<null>", .coverage = "Empty assigned-row scope renders a blank native summary."})
                                                                Return
                                                            End If

                                                            matchedAggregateCount = 0
                                                            ' Each supported aggregate becomes a constant
                                                            ' computed over the scoped rows;
                                                            ' matchedAggregateCount counts them, so an
                                                            ' expression without one is recorded unverified
                                                            ' rather than compared.
                                                            Dim reduced As CriteriaOperator = ReduceAggregates(finalCriteria, rows, label.Summary.IgnoreNullValues, matchedAggregateCount)
                                                            If matchedAggregateCount = 0 Then Throw New InvalidOperationException("No independently supported aggregate was found in this expression.")

                                                            ' After reduction the tree holds only constants, so
                                                            ' it evaluates without any row.
                                                            expectedValue = EvaluateConstant(reduced)
                                                            actualValue = args.Value
                                                            isEquivalent = Equivalent(actualValue, expectedValue)
                                                            Evidence.Add(New With {.component = label.Name, .scope = label.Summary.Running.ToString(), .verified = isEquivalent, .rowCount = rows.Count, .expected = expectedValue, .actual = actualValue})
                                                            ' Evidence records both outcomes; only a mismatch
                                                            ' also adds an issue.
                                                            If Not isEquivalent Then Issues.Add($"Summary '{label.Name}' rendered {actualValue} but its independent expression calculation is {expectedValue} for {rows.Count} rows.")
                                                        Catch ex As Exception
                                                            ' Covers the deliberate scope exceptions above as
                                                            ' well as parse, conversion and evaluation failures;
                                                            ' the message becomes the recorded reason.
                                                            Evidence.Add(New With {.component = label.Name, .verified = False, .reason = ex.Message})
                                                        End Try
                                                    End Sub

            AddHandler label.SummaryCalculated, handler
            ' The delegate is stored with the label because RemoveHandler needs the same delegate
            ' instance.
            handlers.Add(New KeyValuePair(Of XRLabel, TextFormatEventHandler)(label, handler))
        Next
    End Sub

    Friend Shared Function ParseEvaluationCriterion(report As XtraReport, expression As String) As CriteriaOperator
        ' Parse fills this array with the parameter operands in the text; each OperandParameter
        ' then gets the Value of the report parameter with the same name, and a null array is
        ' treated as empty.
        Dim parameters As OperandValue() = Nothing
        Dim criterion As CriteriaOperator = CriteriaOperator.Parse(expression, parameters)
        For Each parameter As OperandParameter In If(parameters, Array.Empty(Of OperandValue)()).OfType(Of OperandParameter)()
            Dim reportParameter As DevExpress.XtraReports.Parameters.Parameter = report.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter)().FirstOrDefault(Function(item) item.Name = parameter.ParameterName)
            ' A referenced parameter missing from the report aborts the parse rather than
            ' evaluating as null.
            If reportParameter Is Nothing Then Throw New InvalidOperationException($"Report parameter '{parameter.ParameterName}' is unavailable for arithmetic review.")
            parameter.Value = reportParameter.Value
        Next
        Return criterion
    End Function

    Friend Sub CompleteCoverage()
        ' Reports each subscribed label that never raised SummaryCalculated; this must run before
        ' Dispose, which empties handlers.
        For Each pair As KeyValuePair(Of XRLabel, TextFormatEventHandler) In handlers.Where(Function(item) Not observed.Contains(item.Key))
            Evidence.Add(New With {.component = pair.Key.Name, .verified = False, .reason = "No SummaryCalculated event was observed in this render scope; the value has not been independently verified."})
        Next
    End Sub

    Friend Function EvaluationRows(report As XtraReport, table As DataTable, member As String, required As IEnumerable(Of String)) As DataTable
        Dim key = Tuple.Create(table, member)
        Dim evaluationTable As DataTable = Nothing
        If Not evaluationTables.TryGetValue(key, evaluationTable) Then
            ' The first request copies the table, so added evaluation columns go into the copy and
            ' not into the report's own data.
            evaluationTable = table.Copy()
            ' Copy brings schema and rows but a fresh DefaultView, so filter, state filter and
            ' sort are copied separately.
            evaluationTable.DefaultView.RowFilter = table.DefaultView.RowFilter
            evaluationTable.DefaultView.RowStateFilter = table.DefaultView.RowStateFilter
            evaluationTable.DefaultView.Sort = table.DefaultView.Sort
            evaluationTables.Add(key, evaluationTable)
        End If

        ' Names of calculated fields currently being materialized, used to detect a field that
        ' reaches itself through its dependencies.
        Dim resolving As New HashSet(Of String)(StringComparer.Ordinal)
        Dim materialize As Action(Of String) = Nothing
        materialize = Sub(name)
                          ' A name already present as a column, from the source data or from an
                          ' earlier call on this cached copy, needs no work; group fields normally
                          ' return here.
                          If evaluationTable.Columns.Contains(name) Then Return

                          ' A "Parameters.X" reference becomes an Object column holding the
                          ' parameter's current Value, or DBNull when it is null, for every row
                          ' visible in the view.
                          If name.StartsWith("Parameters.", StringComparison.Ordinal) Then
                              Dim parameter As DevExpress.XtraReports.Parameters.Parameter = report.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter)().FirstOrDefault(Function(item) item.Name = name.Substring("Parameters.".Length))
                              If parameter Is Nothing Then Throw New InvalidOperationException($"Report parameter '{name}' is unavailable for arithmetic review.")
                              evaluationTable.Columns.Add(name, GetType(Object))
                              For Each row As DataRowView In evaluationTable.DefaultView
                                  row(name) = If(parameter.Value, DBNull.Value)
                              Next
                              Return
                          End If

                          ' Otherwise the name must be a calculated field on this same data
                          ' member; one with its own data source is accepted only if that source
                          ' resolves to this same table.
                          Dim field As DevExpress.XtraReports.UI.CalculatedField = report.CalculatedFields.Cast(Of DevExpress.XtraReports.UI.CalculatedField)().FirstOrDefault(Function(item) item.Name = name AndAlso item.DataMember = member)
                          If field Is Nothing OrElse (field.DataSource IsNot Nothing AndAlso Not Object.ReferenceEquals(FinishedReportDesignerNativeBuilder.ResolveBoundTable(field.DataSource, member), table)) Then Throw New InvalidOperationException($"Field '{name}' cannot be independently evaluated in the assigned report scope.")
                          ' For A referencing B referencing A, materialize(A) marks A, recurses
                          ' into B, reaches A again, and this Add fails.
                          If Not resolving.Add(name) Then Throw New InvalidOperationException("Calculated fields contain a circular dependency during arithmetic review.")

                          Try
                              Dim expression As CriteriaOperator = ParseEvaluationCriterion(report, field.Expression)
                              ' Dependencies are materialized first so their columns exist when
                              ' the evaluator's property descriptors are taken.
                              For Each dependency In FinishedReportDesignerValidator.ReferencedProperties(expression, New HashSet(Of CriteriaOperator)())
                                  materialize(dependency)
                              Next
                              ' The column type comes from FieldType, so each evaluated value must
                              ' convert to it on assignment or the assignment throws.
                              evaluationTable.Columns.Add(name, EvaluationFieldType(field.FieldType))

                              Try
                                  If evaluationTable.DefaultView.Count > 0 Then
                                      Dim evaluator As New ExpressionEvaluator(TypeDescriptor.GetProperties(evaluationTable.DefaultView(0)), expression)
                                      For Each row As DataRowView In evaluationTable.DefaultView
                                          ' Null results are stored as DBNull.
                                          row(name) = If(evaluator.Evaluate(row), DBNull.Value)
                                      Next
                                  End If
                              Catch
                                  ' A failed evaluation removes the half-filled column so the
                                  ' cached copy does not keep it and a later request retries
                                  ' instead of returning early.
                                  evaluationTable.Columns.Remove(name)
                                  Throw
                              End Try
                          Finally
                              ' The in-progress mark is cleared on success and failure alike, so a
                              ' later sibling that reaches this field is not mistaken for a cycle.
                              resolving.Remove(name)
                          End Try
                      End Sub

        ' A name requested twice, such as a field in both the group list and the expression, is
        ' materialized once; the returned table is the cached copy shared with later calls.
        For Each name In required.Distinct(StringComparer.Ordinal)
            materialize(name)
        Next
        Return evaluationTable
    End Function

    Friend Shared Function UsesSummaryFunction(label As XRLabel) As Boolean
        ' Unlike the constructor, any Text binding counts regardless of its event.
        Dim expressionBinding As ExpressionBinding = label.ExpressionBindings.FirstOrDefault(Function(value) value.PropertyName = "Text")
        If expressionBinding Is Nothing OrElse String.IsNullOrWhiteSpace(expressionBinding.Expression) Then Return False
        ' An expression that fails to parse is treated as using no summary function, so it raises
        ' no blank-summary issue.
        Try
            Return ContainsSummaryFunction(CriteriaOperator.Parse(expressionBinding.Expression))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function ContainsSummaryFunction(node As CriteriaOperator) As Boolean
        Dim func As FunctionOperator = TryCast(node, FunctionOperator)
        If func IsNot Nothing Then
            ' Custom functions carry their name as the first operand; built-in functions yield
            ' Nothing here and are searched only through their operands.
            Dim functionName As String = If(func.OperatorType = FunctionOperatorType.Custom, TryCast(func.Operands.FirstOrDefault(), OperandValue)?.Value?.ToString(), Nothing)
            ' The name must be "sum" plus an uppercase letter: "sumAvg" matches, "summary" and
            ' "sum" do not, and the ordinal StartsWith also rejects "SumAvg".
            If functionName IsNot Nothing AndAlso functionName.StartsWith("sum", StringComparison.Ordinal) AndAlso functionName.Length > 3 AndAlso Char.IsUpper(functionName(3)) Then Return True
            Return func.Operands.Any(Function(operand) ContainsSummaryFunction(operand))
        End If
        Dim binary As BinaryOperator = TryCast(node, BinaryOperator)
        If binary IsNot Nothing Then Return ContainsSummaryFunction(binary.LeftOperand) OrElse ContainsSummaryFunction(binary.RightOperand)
        Dim unary As UnaryOperator = TryCast(node, UnaryOperator)
        If unary IsNot Nothing Then Return ContainsSummaryFunction(unary.Operand)
        Dim group As GroupOperator = TryCast(node, GroupOperator)
        If group IsNot Nothing Then Return group.Operands.Any(Function(operand) ContainsSummaryFunction(operand))
        ' Any other node kind, including properties and values, holds no summary call.
        Return False
    End Function

    ''' <summary>
    ''' The report-agnostic arithmetic core.  It supports representative DevExpress SummaryFunc
    ''' aggregate forms as data; specifically sum{Sum|Avg|Count|DCount|Min|Max} operands and scalar
    ''' formatting structure such as FormatString. A non-arithmetic row-level or related-member
    ''' expression is intentionally rejected instead of guessed.
    ''' </summary>
    Private Shared Function ReduceAggregates(node As CriteriaOperator, rows As List(Of DataRowView), ignoreNulls As Boolean, ByRef count As Integer) As CriteriaOperator
        Dim func As FunctionOperator = TryCast(node, FunctionOperator)
        If func IsNot Nothing Then
            ' Built-in functions get an empty name, which matches neither branch and falls through
            ' to rebuilding.
            Dim functionName As String = If(func.OperatorType = FunctionOperatorType.Custom, TryCast(func.Operands.FirstOrDefault(), OperandValue)?.Value?.ToString(), "")
            If functionName IsNot Nothing AndAlso functionName.StartsWith("sum", StringComparison.Ordinal) Then
                ' Exactly two operands means the name plus one argument expression; any other sum*
                ' name or arity aborts the whole check.
                If Not {"sumSum", "sumAvg", "sumCount", "sumDCount", "sumMin", "sumMax"}.Contains(functionName, StringComparer.Ordinal) OrElse func.Operands.Count <> 2 Then Throw New InvalidOperationException($"Aggregate '{functionName}' is not independently supported; separate arithmetic review is required.")
                count += 1

                ' The argument is evaluated per scoped row with a fresh evaluator, so a missing
                ' column or bad expression throws out to the handler.
                Dim expressionResults As List(Of Object) = rows.Select(Function(row) New ExpressionEvaluator(TypeDescriptor.GetProperties(row), CType(func.Operands(1), CriteriaOperator)).Evaluate(row)).ToList()
                Dim nonnullValues As List(Of Object) = expressionResults.Where(Function(value) value IsNot Nothing AndAlso Not Convert.IsDBNull(value)).ToList()
                Dim values As List(Of Decimal)

                Select Case functionName
                    Case "sumCount"
                        ' With four rows holding 10, 20, null and 30, the count is 4 when nulls
                        ' count and 3 when they are ignored.
                        Return New OperandValue(If(Not ignoreNulls, rows.Count, nonnullValues.Count))
                    Case "sumDCount"
                        ' Distinct non-null values, plus one for null when nulls count: values A,
                        ' A, B, null give 3, or 2 when ignored.
                        Dim extraNull As Integer = If(Not ignoreNulls AndAlso nonnullValues.Count < rows.Count, 1, 0)
                        Return New OperandValue(nonnullValues.Distinct().Count() + extraNull)
                    Case Else
                        ' Sum, Avg, Min and Max work in Decimal with invariant conversion; a
                        ' non-numeric value throws and the summary is recorded unverified.
                        values = nonnullValues.Select(Function(value) Convert.ToDecimal(value, CultureInfo.InvariantCulture)).ToList()
                        ' With no non-null values sumSum is 0 and the other three are null, which
                        ' Equivalent matches only with a blank rendered value.
                        If values.Count = 0 Then Return New OperandValue(If(functionName = "sumSum", CType(0D, Object), Nothing))
                End Select

                Select Case functionName
                    Case "sumSum"
                        Return New OperandValue(values.Sum())
                    Case "sumAvg"
                        ' With nulls counted, null rows enlarge the divisor but add nothing: 10,
                        ' 20, null, 30 averages 60/4 = 15, or 60/3 = 20 when ignored; values is
                        ' non-empty here, so the divisor is never zero.
                        Dim denominator As Integer = If(Not ignoreNulls, rows.Count, values.Count)
                        Return New OperandValue(values.Sum() / denominator)
                    Case "sumMin"
                        Return New OperandValue(values.Min())
                    Case "sumMax"
                        Return New OperandValue(values.Max())
                End Select
            ElseIf functionName = "FormatString" AndAlso func.Operands.Count >= 3 Then
                Dim formatArgs As New List(Of Object)()
                ' The format operand and each argument are reduced and collapsed to constants, so
                ' aggregates nested inside them are counted too.
                For Each argument In func.Operands.Skip(1)
                    formatArgs.Add(EvaluateConstant(ReduceAggregates(argument, rows, ignoreNulls, count)))
                Next
                ' formatArgs(0) is the format text and the rest are its arguments, formatted with
                ' the current culture; Equivalent then compares the resulting String exactly.
                Return New OperandValue(String.Format(CultureInfo.CurrentCulture, Convert.ToString(formatArgs(0), CultureInfo.CurrentCulture), formatArgs.Skip(1).ToArray()))
            End If

            ' Other functions, including custom ones whose names do not start with "sum", are
            ' rebuilt with each operand reduced; the name operand passes through as an
            ' OperandValue.
            Dim args As New List(Of CriteriaOperator)()
            For Each argument In func.Operands
                args.Add(ReduceAggregates(argument, rows, ignoreNulls, count))
            Next
            Return New FunctionOperator(func.OperatorType, args.ToArray())
        End If
        Dim binary As BinaryOperator = TryCast(node, BinaryOperator)
        If binary IsNot Nothing Then Return New BinaryOperator(ReduceAggregates(binary.LeftOperand, rows, ignoreNulls, count), ReduceAggregates(binary.RightOperand, rows, ignoreNulls, count), binary.OperatorType)
        Dim unary As UnaryOperator = TryCast(node, UnaryOperator)
        If unary IsNot Nothing Then Return New UnaryOperator(unary.OperatorType, ReduceAggregates(unary.Operand, rows, ignoreNulls, count))
        Dim group As GroupOperator = TryCast(node, GroupOperator)
        If group IsNot Nothing Then
            Dim groupItems As New List(Of CriteriaOperator)()
            For Each item In group.Operands
                groupItems.Add(ReduceAggregates(item, rows, ignoreNulls, count))
            Next
            Return New GroupOperator(group.OperatorType, groupItems.ToArray())
        End If
        ' Values, including parameters already bound by ParseEvaluationCriterion, stay as
        ' constants.
        If TypeOf node Is OperandValue Then Return node
        ' A bare property outside an aggregate, or any other operator kind, has no single value
        ' over the rows and aborts the check.
        Throw New InvalidOperationException("This expression includes row-level or related-row syntax outside supported aggregate operands; separate arithmetic review is required.")
    End Function

    Private Shared Function EvaluateConstant(expression As CriteriaOperator) As Object
        ' Evaluated against an empty property set and a dummy object, which works because
        ' reduction left only constants.
        Return New ExpressionEvaluator(New PropertyDescriptorCollection(Array.Empty(Of System.ComponentModel.PropertyDescriptor)()), expression).Evaluate(New Object())
    End Function

    Friend Shared Function Equivalent(actual As Object, expected As Object) As Boolean
        Dim actualIsEmpty As Boolean = actual Is Nothing OrElse Convert.IsDBNull(actual)
        Dim expectedIsEmpty As Boolean = expected Is Nothing OrElse Convert.IsDBNull(expected)
        ' Blank matches blank; blank against a value is a mismatch.
        If actualIsEmpty OrElse expectedIsEmpty Then Return actualIsEmpty = expectedIsEmpty
        ' Non-numeric expected types compare with Equals, so a formatted String must match
        ' character for character.
        If TypeOf expected Is String OrElse TypeOf expected Is Date OrElse TypeOf expected Is TimeSpan OrElse TypeOf expected Is Boolean Then Return Equals(actual, expected)
        Dim actualDecimal As Decimal = Convert.ToDecimal(actual, CultureInfo.InvariantCulture)
        Dim expectedDecimal As Decimal = Convert.ToDecimal(expected, CultureInfo.InvariantCulture)
        ' The tolerance is the larger of 0.000001 and a 1e-12 relative share: expected 10 accepts
        ' 10.0000005, and expected 1,000,000,000,000 accepts a difference up to 1; a non-numeric
        ' actual throws and is recorded unverified.
        Return Math.Abs(actualDecimal - expectedDecimal) <= Math.Max(0.000001D, Math.Abs(expectedDecimal) * 0.000000000001D)
    End Function

    Private Shared Function EvaluationFieldType(fieldType As FieldType) As Type
        Select Case fieldType
            Case FieldType.String : Return GetType(String)
            ' Date-only and offset field types also map to Date here.
            Case FieldType.Date, FieldType.DateTime, FieldType.TimeOffset : Return GetType(Date)
            Case FieldType.Time : Return GetType(TimeSpan)
            Case FieldType.Byte : Return GetType(Byte)
            Case FieldType.Int16 : Return GetType(Short)
            Case FieldType.Int32 : Return GetType(Integer)
            Case FieldType.Single : Return GetType(Single)
            Case FieldType.Double : Return GetType(Double)
            Case FieldType.Decimal : Return GetType(Decimal)
            Case FieldType.Boolean : Return GetType(Boolean)
            Case FieldType.Guid : Return GetType(Guid)
        End Select
        ' Object is deliberate for non-arithmetic/unmapped fields so unsupported calculations fail
        ' during expression evidence rather than being coerced to an unrelated type.
        Return GetType(Object)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each item In handlers
            ' Detaching uses the stored delegates; because the list is then cleared,
            ' CompleteCoverage has nothing to report afterward.
            RemoveHandler item.Key.SummaryCalculated, item.Value
        Next
        handlers.Clear()
        For Each item In evaluationTables.Values
            ' The cached copies belong to this object and are disposed with it; the report's own
            ' tables are not touched.
            item.Dispose()
        Next
        evaluationTables.Clear()
    End Sub
End Class
