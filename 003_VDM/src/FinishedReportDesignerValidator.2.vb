' Checks a finished report design in two phases, then renders it and gathers evidence for review.
' The first phase adds every structural, naming, bounds, data-field, expression and script problem
' to one issues list, and any entry there stops the method before rendering. The second phase
' clears and rebuilds the document with cancellation and chart-render hooks attached, then merges
' chart verification into the arithmetic results. Only after those pass are export evidence,
' rendered text and sampled page previews collected. Option Compare Text makes plain = string
' comparisons here case-insensitive, while the HashSet and Contains calls that pass
' StringComparer.Ordinal stay case-sensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Expressions
Imports DevExpress.XtraReports.Scripting
Imports DevExpress.XtraReports.UI

''' <summary>Provides an independent structural, expression, script, and rendering oracle.</summary>
Friend NotInheritable Class FinishedReportDesignerValidator
    ''' <summary>Reports the tested dimensions of verification without implying full source coverage.</summary>
    Friend Shared Function DescribeVerificationCoverage() As Object
        ' Only Calculations is computed, by the chart verification type; every other entry is
        ' fixed descriptive text.
        Return New With {
            .Calculations = FinishedReportDesignerChartVerification.DescribeCoverage(),
            .Data = "Per-component evidence checks supported expressions, aggregates and scopes against assigned rows. Read verified, coverage and reason for each entry; unsupported scopes or expressions are not arithmetic mismatches.",
            .Export = "Requested PDF/XLSX targets are inspected on intermediate stages and verify requests as well as final designs. XLSX repeat-export, row-organization and source-row checks have their own declared coverage. A supported format is not a guarantee that every calculation or data mapping can be checked.",
            .Visual = "Rendered images sample distinct first, middle and last physical pages and may show top/bottom excerpts of tall pages. Read PreviewCoverage; images and geometry support layout review, not proof of every page or record.",
            .Drafts = "Desktop Bridgit retains evidence-limited drafts separately from approved checkpoints. A draft can be inspected, revised or verified without applying it. Only successful validation and review authorize promotion/application; MCP review remains owned by the connected assistant."
        }
    End Function

    Friend Shared Function ValidateAndRender(ByVal report As XtraReport, ByVal cancellationToken As Threading.CancellationToken) As FinishedReportDesignerApplyResult
        ' Passes no brief, so export inspection near the end of rendering receives Nothing for it.
        Return ValidateAndRenderWithBrief(report, cancellationToken, Nothing)
    End Function

    ''' <summary>
    ''' Returns a failed result holding an ErrorMessage for design or render problems, and Success
    ''' only at the end. Cancellation always propagates as an exception, and any other exception
    ''' during rendering is turned into a diagnostics failure result.
    ''' </summary>
    Friend Shared Function ValidateAndRenderWithBrief(ByVal report As XtraReport, ByVal cancellationToken As Threading.CancellationToken, ByVal brief As FinishedReportDesignerBrief) As FinishedReportDesignerApplyResult
        Dim issues As New List(Of String)()
        Dim dataset = TryCast(report.DataSource, DataSet)
        ' The reference-equality visited set keeps subreport recursion from looping when a report
        ' is reachable more than once.
        Dim assignedSources = EnumerateAssignedSources(report, New HashSet(Of XtraReport)(ReferenceEqualityComparer.Instance)).ToList()
        ' AndAlso binds tighter than OrElse, so this accepts a DataSet with at least one table or
        ' any DataTable; an empty DataSet alone fails.
        If Not assignedSources.Any(Function(source) TypeOf source Is DataSet AndAlso CType(source, DataSet).Tables.Count > 0 OrElse TypeOf source Is DataTable) Then issues.Add("The current query dataset is unavailable.")
        ' With PageWidth 850 and 100 on each side, the printable width is 650; controls placed
        ' directly on bands are measured against this value.
        Dim printableWidth = report.PageWidth - report.Margins.Left - report.Margins.Right
        Dim printableHeight = report.PageHeight - report.Margins.Top - report.Margins.Bottom
        If printableWidth <= 0F OrElse printableHeight <= 0F Then issues.Add("Page margins leave no printable area.")
        ' Check turns the thrown exception into an issue, so later checks still run.
        If Not String.IsNullOrWhiteSpace(report.DataMember) Then Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireDataMember(report, report.DataMember, Nothing))

        ' One name set is shared by bands, calculated fields, formatting rules and controls, so a
        ' clash between any two of them is reported; with the ordinal comparer, "Total" and
        ' "total" do not clash.
        Dim names As New HashSet(Of String)(StringComparer.Ordinal)
        For Each band In FinishedReportDesignerNativeBuilder.AllBands(report)
            CheckName(band.Name, names, issues)
            ' A NaN height fails the < 0 test, so the finiteness check is needed as well.
            If Not Net48.IsFinite(band.HeightF) OrElse band.HeightF < 0F Then issues.Add($"Band '{band.Name}' has invalid height.")
            ' Detail report bands are exempt from the page-height limit.
            If band.HeightF > printableHeight AndAlso Not TypeOf band Is DetailReportBand Then issues.Add($"Band '{band.Name}' is taller than the printable page.")
            Dim group = TryCast(band, GroupHeaderBand)
            If group IsNot Nothing Then
                For Each groupField In group.GroupFields
                    ' Each group field must exist in the data member and source that apply to this
                    ' band.
                    Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireField(report, FinishedReportDesignerNativeBuilder.DataMemberFor(band, report), groupField.FieldName, FinishedReportDesignerNativeBuilder.DataSourceFor(band, report)))
                Next
            End If
        Next

        For Each field In report.CalculatedFields
            CheckName(field.Name, names, issues)
            ' If the field has no DataSource, ValidateExpression falls back to the report's own
            ' DataSource.
            ValidateExpression(report, field.DataMember, field.Expression, issues, field.Name, field.DataSource)
        Next
        For Each rule In report.FormattingRuleSheet
            CheckName(rule.Name, names, issues)
            ValidateExpression(report, rule.DataMember, rule.Condition, issues, rule.Name, rule.DataSource)
        Next
        ' Sort fields are checked against each detail band's own data member and source.
        For Each detail In FinishedReportDesignerNativeBuilder.AllBands(report).OfType(Of DetailBand)()
            For Each sortField In detail.SortFields
                Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireField(report, FinishedReportDesignerNativeBuilder.DataMemberFor(detail, report), sortField.FieldName, FinishedReportDesignerNativeBuilder.DataSourceFor(detail, report)))
            Next
        Next

        For Each control In FinishedReportDesignerNativeBuilder.AllControls(report)
            ' Cancellation is polled once per control, so a large report can stop partway through
            ' validation.
            cancellationToken.ThrowIfCancellationRequested()
            CheckName(control.Name, names, issues)
            ' Position may sit up to half a unit below zero, which tolerates rounding, but width
            ' and height must be strictly positive; LeftF -0.4 passes, while -0.6 or a zero width
            ' fails.
            If Not Net48.IsFinite(control.LeftF) OrElse Not Net48.IsFinite(control.TopF) OrElse Not Net48.IsFinite(control.WidthF) OrElse Not Net48.IsFinite(control.HeightF) OrElse control.LeftF < -0.5F OrElse control.TopF < -0.5F OrElse control.WidthF <= 0F OrElse control.HeightF <= 0F Then
                issues.Add($"Control '{control.Name}' has invalid bounds.")
            ElseIf Not TypeOf control Is XRTableRow AndAlso Not TypeOf control Is XRTableCell Then
                ' Table rows and cells are sized by their host table, so only the table itself is
                ' compared against its parent here.
                Dim parentWidth = If(TypeOf control.Parent Is Band, printableWidth, control.Parent.WidthF)
                ' One unit of overflow is tolerated: with parentWidth 650, LeftF 600 plus WidthF
                ' 51 passes, while WidthF 52 fails.
                If control.LeftF + control.WidthF > parentWidth + 1.0F Then issues.Add($"Control '{control.Name}' extends beyond its parent's printable width ({parentWidth}).")
                ' Controls whose parent is a detail report band skip the height check.
                If control.Parent IsNot Nothing AndAlso Not TypeOf control.Parent Is DetailReportBand AndAlso control.TopF + control.HeightF > control.Parent.HeightF + 1.0F Then
                    issues.Add($"Control '{control.Name}' extends beyond its parent height ({control.Parent.HeightF}).")
                End If
            End If
            For Each binding In control.ExpressionBindings
                ' Expression bindings resolve fields against the data member and source that apply
                ' to the control.
                ValidateExpression(report, FinishedReportDesignerNativeBuilder.DataMemberFor(control, report), binding.Expression, issues, control.Name, FinishedReportDesignerNativeBuilder.DataSourceFor(control, report))
            Next
            ' Only data bindings with a data source are examined; of those, only members shaped
            ' "Table.Field" whose table exists in the report's DataSet get a field check.
            For Each binding As XRBinding In control.DataBindings
                If binding.DataSource Is Nothing Then Continue For
                Dim member = If(binding.DataMember, "")
                Dim dot = member.IndexOf("."c)
                ' For "Orders.Total" the dot is at 6, so this requires field "Total" in table
                ' "Orders"; a leading dot (dot = 0) or an unknown table is skipped.
                If dot > 0 AndAlso dataset IsNot Nothing AndAlso dataset.Tables.Contains(member.Substring(0, dot)) Then Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireField(report, member.Substring(0, dot), member.Substring(dot + 1), Nothing))
            Next
        Next
        ' An empty report is rejected even when every check above passed.
        If Not FinishedReportDesignerNativeBuilder.AllControls(report).Any() Then issues.Add("The report contains no printable controls.")
        ' Only charts with a readable specification take part in render tracking and verification.
        Dim charts = FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRChart)().Where(Function(chart) FinishedReportDesignerChartPoints.ReadSpecification(chart) IsNot Nothing).ToList()
        ' Scripts are compiled when script source is present or script bindings exist.
        If Not String.IsNullOrWhiteSpace(report.ScriptsSource) OrElse FinishedReportDesignerScripts.Bindings(report).Count > 0 Then
            For Each scriptError In report.ValidateScripts()
                issues.Add($"The report script could not compile: {scriptError}")
            Next
            ' Binding symbols are checked only when nothing has failed so far, including compile
            ' errors.
            If issues.Count = 0 Then issues.AddRange(FinishedReportDesignerScriptSymbols.ValidateBindings(report))
        End If
        ' Repeated messages are collapsed before the messages are joined one per line.
        If issues.Count > 0 Then Return New FinishedReportDesignerApplyResult With {.ErrorMessage = String.Join(vbCrLf, issues.Distinct())}

        cancellationToken.ThrowIfCancellationRequested()
        ' Geometry is read before rendering and reported with a successful result.
        Dim geometry = FinishedReportDesignerContextService.DescribeLayoutGeometry(report)
        ' The original flag is kept so the Finally block can restore it on every exit path.
        Dim original = report.RequestParameters
        Using diagnostics As New FinishedReportDesignerRenderDiagnostics(report)
            Try
                ' Verification is built on the arithmetic instance; Using disposes them in reverse
                ' order, so verification is released first.
                Using observation As New FinishedReportDesignerScripts.Observation(report), arithmetic As New FinishedReportDesignerArithmetic(report, True), verification As New FinishedReportDesignerChartVerification(report, arithmetic)
                    ' This handler runs as the report and each band prints, so cancellation aborts
                    ' CreateDocument midway and is rethrown by the first Catch below.
                    Dim beforePrint As BeforePrintEventHandler = Sub(sender, args) cancellationToken.ThrowIfCancellationRequested()
                    ' The report itself is added after its bands, so it receives the cancellation
                    ' hook too; controls inside bands are not hooked.
                    Dim controls = FinishedReportDesignerNativeBuilder.AllBands(report).Cast(Of XRControl)().Append(CType(report, XRControl)).ToList()
                    For Each control In controls
                        AddHandler control.BeforePrint, beforePrint
                    Next
                    Dim chartRenders As New Dictionary(Of XRChart, Integer)()
                    ' Each chart's completed-render count must rise at every AfterPrint: after a
                    ' recorded 1, reading 1 again adds an issue, while reading 2 records 2. These
                    ' issues go into the same list tested after rendering.
                    Dim chartRendered As New EventHandler(
                        Sub(renderedChart, args)
                            Dim chart = CType(renderedChart, XRChart)
                            Dim completed = FinishedReportDesignerChartPoints.CompletedRenderCount(chart)
                            If completed <= chartRenders(chart) Then issues.Add($"Chart '{chart.Name}' did not successfully execute its generated script.")
                            chartRenders(chart) = completed
                        End Sub)
                    For Each chart In charts
                        ' Resetting the status lines the chart's count up with the zero recorded
                        ' in the dictionary.
                        FinishedReportDesignerChartPoints.ResetRenderStatus(chart)
                        chartRenders(chart) = 0
                        AddHandler chart.AfterPrint, chartRendered
                    Next
                    Try
                        ' Parameter values are not requested for this render; the saved setting is
                        ' restored in Finally.
                        report.RequestParameters = False
                        diagnostics.Mark("document.render", "report")
                        FinishedReportDesignerChartRenderScope.ForReport(report)
                        ' Clearing first means the page count and exports below reflect only this
                        ' render.
                        report.PrintingSystem.ClearContent()
                        report.CreateDocument(False)
                    Finally
                        report.RequestParameters = original
                        For Each control In controls
                            RemoveHandler control.BeforePrint, beforePrint
                        Next
                        For Each chart In charts
                            RemoveHandler chart.AfterPrint, chartRendered
                        Next
                    End Try
                    cancellationToken.ThrowIfCancellationRequested()
                    diagnostics.Mark("independent.verification", "report")
                    ' Both coverage passes complete before verification evidence and issues are
                    ' appended after the arithmetic ones.
                    verification.CompleteCoverage()
                    arithmetic.CompleteCoverage()
                    arithmetic.Evidence.AddRange(verification.Evidence)
                    arithmetic.Issues.AddRange(verification.Issues)
                    ' Chart script failures take precedence; an arithmetic failure still returns
                    ' its evidence for inspection.
                    If issues.Count > 0 Then Return New FinishedReportDesignerApplyResult With {.ErrorMessage = String.Join(vbCrLf, issues.Distinct())}
                    If arithmetic.Issues.Count > 0 Then Return New FinishedReportDesignerApplyResult With {.ErrorMessage = String.Join(vbCrLf, arithmetic.Issues), .ArithmeticEvidence = arithmetic.Evidence.ToList()}

                    Dim result As New FinishedReportDesignerApplyResult With {
                        .Success = True,
                        .PageCount = report.Pages.Count,
                        .ArithmeticEvidence = arithmetic.Evidence.ToList(),
                        .LayoutGeometry = geometry,
                        .RuntimeCompatibilityIssues = FinishedReportDesignerScripts.RuntimeCompatibilityIssues(report)
                    }
                    ' A zero-page render fails without the evidence gathered above.
                    If result.PageCount = 0 Then Return New FinishedReportDesignerApplyResult With {.ErrorMessage = "The report rendered no pages."}

                    diagnostics.Mark("export.inspection", "report")
                    result.ExportEvidence = FinishedReportDesignerExportReview.Inspect(report, brief, cancellationToken)
                    ' Script evidence is added only when script source text is present.
                    If Not String.IsNullOrWhiteSpace(report.ScriptsSource) Then result.ScriptEvidence.Add(observation.Evidence())
                    result.RenderedText = FinishedReportDesignerExportReview.RenderedDocumentText(report)
                    ' Samples the first, middle and last pages using integer division: 4 pages
                    ' give 1, 2, 4; 7 give 1, 4, 7; 1 page gives only 1 after Distinct.
                    For Each page In {1, Math.Max(1, (result.PageCount + 1) \ 2), result.PageCount}.Distinct()
                        diagnostics.Mark("export.preview.image", $"page{page}")
                        cancellationToken.ThrowIfCancellationRequested()
                        Using stream As New MemoryStream()
                            ' Each call exports one page as a 96-dpi PNG into a fresh stream.
                            report.ExportToImage(stream, New ImageExportOptions With {.Format = ImageFormat.Png, .PageRange = page.ToString(), .Resolution = 96, .ExportMode = ImageExportMode.SingleFilePageByPage})
                            AddReviewPreviews(result, stream, page)
                        End Using
                    Next
                    result.RenderDiagnostics = diagnostics.Evidence.ToList()
                    Return result
                End Using
            Catch Ex As OperationCanceledException
                Throw
            Catch Ex As Exception
                Return diagnostics.Failed(Ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Adds review images for one exported page, with each image no wider or taller than 1600
    ''' pixels. Pages taller than the visible window yield a top and a bottom excerpt. Each image
    ''' gets a matching PreviewCoverage line, so the two lists stay index-aligned.
    ''' </summary>
    Friend Shared Sub AddReviewPreviews(ByVal result As FinishedReportDesignerApplyResult, ByVal stream As Stream, ByVal page As Integer)
        ' The stream was just written and sits at its end, so it is rewound before decoding.
        stream.Position = 0
        Using image = System.Drawing.Image.FromStream(stream)
            ' For a 3200-pixel-wide page the scale is 0.5, and narrower pages keep scale 1; the
            ' visible source height is then at most 1600 / scale, so output stays within 1600.
            Dim scale = Math.Min(1.0R, 1600.0R / image.Width)
            Dim width = Math.Max(1I, CInt(image.Width * scale))
            Dim visibleHeight = Math.Min(image.Height, CInt(1600.0R / scale))
            ' An 800x2400 page gives visibleHeight 1600 and offsets 0 and 800, two overlapping
            ' excerpts; any page taller than twice the window loses its middle.
            Dim offsets = If(image.Height <= visibleHeight, {0}, {0, image.Height - visibleHeight})
            For Each offset In offsets
                Using bitmap As New Bitmap(width, Math.Max(1I, CInt(visibleHeight * scale)))
                    Using graphics = System.Drawing.Graphics.FromImage(bitmap)
                        ' Painting white first gives the preview an opaque background.
                        graphics.Clear(System.Drawing.Color.White)
                        graphics.DrawImage(image, New Rectangle(0, 0, bitmap.Width, bitmap.Height), New Rectangle(0, offset, image.Width, visibleHeight), GraphicsUnit.Pixel)
                    End Using
                    Using previewStream As New MemoryStream()
                        bitmap.Save(previewStream, ImageFormat.Png)
                        result.RenderedPages.Add(previewStream.ToArray())
                    End Using
                    result.PreviewCoverage.Add($"Page {page}: pixels {offset} through {offset + visibleHeight} of {image.Height}; {If(offsets.Length = 1, "full page", "top/bottom excerpt; middle not shown")}; output {bitmap.Width}x{bitmap.Height}.")
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A blank name is reported without being added to the set; a repeated name is reported on each
    ''' occurrence after the first.
    ''' </summary>
    Private Shared Sub CheckName(ByVal name As String, ByVal names As HashSet(Of String), ByVal issues As List(Of String))
        If String.IsNullOrWhiteSpace(name) OrElse Not names.Add(name) Then issues.Add($"Component name '{name}' is empty or duplicated.")
    End Sub

    ''' <summary>
    ''' Yields the DataSource property value of every bound source object, or Nothing where no such
    ''' property exists, then recurses into each subreport's report source. A null or
    ''' already-visited report ends that branch.
    ''' </summary>
    Private Shared Iterator Function EnumerateAssignedSources(ByVal report As XtraReport, ByVal visited As HashSet(Of XtraReport)) As IEnumerable(Of Object)
        If report Is Nothing OrElse Not visited.Add(report) Then Return
        For Each binding In FinishedReportDesignerBoundData.SourceObjects(report)
            Yield TypeDescriptor.GetProperties(binding.Value).Find("DataSource", False)?.GetValue(binding.Value)
        Next
        For Each subreport In FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRSubreport)()
            For Each source In EnumerateAssignedSources(subreport.ReportSource, visited)
                Yield source
            Next
        Next
    End Function

    ''' <summary>
    ''' Converting exceptions to issue messages lets validation collect every problem instead of
    ''' stopping at the first.
    ''' </summary>
    Private Shared Sub Check(ByVal issues As List(Of String), ByVal action As Action)
        Try
            action()
        Catch Ex As Exception
            issues.Add(Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the expression and sorts each referenced name by prefix: "Parameters." names must
    ''' match a report parameter, "DataSource." names must be one of three row variables, and all
    ''' others are treated as fields. A parse error or missing field becomes an issue through Check.
    ''' </summary>
    Private Shared Sub ValidateExpression(ByVal report As XtraReport, ByVal dataMember As String, ByVal expression As String, ByVal issues As List(Of String), ByVal componentName As String, Optional ByVal source As Object = Nothing)
        If String.IsNullOrWhiteSpace(expression) Then Return
        Check(issues, Sub()
                          Dim criteria = CriteriaOperator.Parse(expression)
                          For Each [property] In ReferencedProperties(criteria, New HashSet(Of CriteriaOperator)())
                              If [property].StartsWith("Parameters.", StringComparison.Ordinal) Then
                                  ' Substring(11) removes the 11-character "Parameters." prefix,
                                  ' and this = comparison is case-insensitive under Option Compare
                                  ' Text.
                                  If Not report.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter)().Any(Function(parameter) parameter.Name = [property].Substring(11)) Then Throw New InvalidOperationException($"Parameter '{[property]}' in '{componentName}' is unavailable.")
                              ElseIf [property].StartsWith("DataSource.", StringComparison.Ordinal) Then
                                  If Not {"DataSource.RowCount", "DataSource.CurrentRowIndex", "DataSource.CurrentRowHierarchyLevel"}.Contains([property], StringComparer.Ordinal) Then Throw New InvalidOperationException($"Report data variable '{[property]}' is unavailable.")
                              Else
                                  Dim assigned = If(source, report.DataSource)
                                  Dim dataset = TryCast(assigned, DataSet)
                                  Dim separator = [property].IndexOf("."c)
                                  ' "Orders.Total" with an Orders table in the DataSet requires
                                  ' field Total in Orders, ignoring the component's own data
                                  ' member.
                                  If separator > 0 AndAlso dataset IsNot Nothing AndAlso dataset.Tables.Contains([property].Substring(0, separator)) Then
                                      FinishedReportDesignerNativeBuilder.RequireField(report, [property].Substring(0, separator), [property].Substring(separator + 1), assigned)
                                  ElseIf dataset Is Nothing OrElse Not dataset.Tables.Contains([property]) Then
                                      FinishedReportDesignerNativeBuilder.RequireField(report, dataMember, [property], assigned)
                                  End If
                              End If
                          Next
                      End Sub)
    End Sub

    Friend Shared Function ReferencedProperties(ByVal node As CriteriaOperator, ByVal visited As HashSet(Of CriteriaOperator)) As IEnumerable(Of String)
        ' This overload reports parameters as well as properties.
        Return ReferencedProperties(node, visited, True)
    End Function

    ''' <summary>
    ''' Walks the operator tree by reflection, following every public readable property or field
    ''' that holds an operator or a collection of them. The visited set stops a node from being
    ''' entered twice.
    ''' </summary>
    Friend Shared Iterator Function ReferencedProperties(ByVal node As CriteriaOperator, ByVal visited As HashSet(Of CriteriaOperator), ByVal includeParameters As Boolean) As IEnumerable(Of String)
        If node Is Nothing OrElse Not visited.Add(node) Then Return
        Dim operand = TryCast(node, OperandProperty)
        If operand IsNot Nothing Then Yield operand.PropertyName
        Dim parameter = TryCast(node, OperandParameter)
        ' Parameter operands are given the "Parameters." form so ValidateExpression checks them
        ' like parameter references written in property form.
        If includeParameters AndAlso parameter IsNot Nothing Then Yield "Parameters." & parameter.ParameterName
        For Each [property] In node.GetType().GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            ' Indexers are skipped because GetValue would need index arguments, and write-only
            ' properties cannot be read.
            If [property].GetIndexParameters().Length > 0 OrElse Not [property].CanRead Then Continue For
            If GetType(CriteriaOperator).IsAssignableFrom([property].PropertyType) Then
                For Each name In ReferencedProperties(TryCast([property].GetValue(node), CriteriaOperator), visited, includeParameters)
                    Yield name
                Next
            ElseIf GetType(System.Collections.IEnumerable).IsAssignableFrom([property].PropertyType) AndAlso [property].PropertyType IsNot GetType(String) Then
                Dim values = TryCast([property].GetValue(node), System.Collections.IEnumerable)
                If values Is Nothing Then Continue For
                ' Items that are not operators become Nothing through TryCast and end at the null
                ' test on entry.
                For Each value In values
                    For Each name In ReferencedProperties(TryCast(value, CriteriaOperator), visited, includeParameters)
                        Yield name
                    Next
                Next
            End If
        Next
        ' Public fields are walked as well, so operands stored in fields rather than properties
        ' are also found.
        For Each field In node.GetType().GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            If GetType(CriteriaOperator).IsAssignableFrom(field.FieldType) Then
                For Each name In ReferencedProperties(TryCast(field.GetValue(node), CriteriaOperator), visited, includeParameters)
                    Yield name
                Next
            ElseIf GetType(System.Collections.IEnumerable).IsAssignableFrom(field.FieldType) AndAlso field.FieldType IsNot GetType(String) Then
                Dim values = TryCast(field.GetValue(node), System.Collections.IEnumerable)
                If values Is Nothing Then Continue For
                For Each value In values
                    For Each name In ReferencedProperties(TryCast(value, CriteriaOperator), visited, includeParameters)
                        Yield name
                    Next
                Next
            End If
        Next
    End Function
End Class
