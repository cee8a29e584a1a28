' Validates a report design and, if it passes, renders it and gathers evidence for review.
' ValidateAndRenderWithBrief first runs static checks: data availability, printable area, unique
' component names, control bounds, field and parameter references in expressions, and script
' compilation. Any issue returns an error result before rendering starts. Otherwise it creates the
' document with cancellation hooks and chart render tracking. It then merges arithmetic and chart
' evidence, inspects exports and samples page previews through AddReviewPreviews.
' ReferencedProperties walks parsed criteria trees by reflection and supplies the field and
' parameter names that ValidateExpression resolves.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports DevExpress.Data.Filtering
Imports DevExpress.Drawing
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI

''' <summary>
''' Has only shared members. Every check appends plain messages to a shared issue list, so the
''' caller receives one combined error text instead of the first failure.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerValidator

    ''' <summary>
    ''' Returns an anonymous object with one coverage note per verification area. The chart entry
    ''' comes from the chart verifier, and the other areas are fixed text.
    ''' </summary>
    Friend Shared Function DescribeVerificationCoverage() As Object
        Return New With {
            .charts = FinishedReportDesignerChartVerification.DescribeCoverage(),
            .arithmetic = "Per-component evidence checks supported expressions, aggregates and scopes against assigned rows. Read verified, coverage and reason for each entry; unsupported scopes or expressions are not arithmetic mismatches.",
            .exports = "Requested PDF/XLSX targets are inspected on intermediate stages and verify requests as well as final designs. XLSX repeat-export, row-organization and source-row checks have their own declared coverage. A supported format is not a guarantee that every calculation or data mapping can be checked.",
            .visual = "Rendered images sample distinct first, middle and last physical pages and may show top/bottom excerpts of tall pages. Read PreviewCoverage; images and geometry support layout review, not proof of every page or record.",
            .recovery = "Desktop Bridgit retains evidence-limited drafts separately from approved checkpoints. A draft can be inspected, revised or verified without applying it. Only successful validation and review authorize promotion/application; MCP review remains owned by the connected assistant."
        }
    End Function

    Friend Shared Function ValidateAndRender(report As XtraReport, cancellationToken As CancellationToken) As FinishedReportDesignerApplyResult
        Return ValidateAndRenderWithBrief(report, cancellationToken, Nothing)
    End Function

    ''' <summary>
    ''' The brief may be Nothing and is only passed on to export inspection. Cancellation is
    ''' rethrown, while any other failure during rendering becomes a diagnostics failure result.
    ''' </summary>
    Friend Shared Function ValidateAndRenderWithBrief(report As XtraReport, cancellationToken As CancellationToken, brief As FinishedReportDesignerBrief) As FinishedReportDesignerApplyResult
        Dim issues As New List(Of String)()
        Dim reportDataSet As DataSet = TryCast(report.DataSource, DataSet)
        ' The reference-equality set stops the recursion when a report is reached again through
        ' nested subreports.
        Dim sources As List(Of Object) = EnumerateAssignedSources(report, New HashSet(Of XtraReport)(ReferenceEqualityComparer.Instance)).ToList()
        ' At least one assigned source must be a DataSet holding a table, or a DataTable. Sources
        ' that are Nothing or of other types do not satisfy this.
        If Not sources.Any(Function(source) (TypeOf source Is DataSet AndAlso DirectCast(source, DataSet).Tables.Count > 0) OrElse TypeOf source Is DataTable) Then
            issues.Add("The current query dataset is unavailable.")
        End If

        ' Page size minus margins. This width and height are also the limits for band heights and
        ' top-level control widths below.
        Dim printableWidth As Single = report.PageWidth - report.Margins.Left - report.Margins.Right
        Dim printableHeight As Single = report.PageHeight - report.Margins.Top - report.Margins.Bottom
        If printableWidth <= 0.0F OrElse printableHeight <= 0.0F Then
            issues.Add("Page margins leave no printable area.")
        End If
        If Not String.IsNullOrWhiteSpace(report.DataMember) Then
            Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireDataMember(report, report.DataMember, Nothing))
        End If

        ' One ordinal, case-sensitive set spans bands, calculated fields, formatting rules and
        ' controls, so a control cannot reuse a band's name.
        Dim names As New HashSet(Of String)(StringComparer.Ordinal)
        For Each reportBand As Band In FinishedReportDesignerNativeBuilder.AllBands(report)
            CheckName(reportBand.Name, names, issues)
            ' Rejects NaN, infinite and negative heights before the height comparison, which NaN
            ' would otherwise slip past.
            If Not Net48.IsFinite(reportBand.HeightF) OrElse reportBand.HeightF < 0.0F Then
                issues.Add(String.Format("Band '{0}' has invalid height.", reportBand.Name))
            End If
            ' Detail report bands are exempt, since they are containers rather than single
            ' printable strips.
            If reportBand.HeightF > printableHeight AndAlso Not TypeOf reportBand Is DetailReportBand Then
                issues.Add(String.Format("Band '{0}' is taller than the printable page.", reportBand.Name))
            End If
            Dim groupHeader As GroupHeaderBand = TryCast(reportBand, GroupHeaderBand)
            If groupHeader IsNot Nothing Then
                For Each groupField As GroupField In groupHeader.GroupFields
                    ' Group fields are resolved against the band's own data member and source
                    ' rather than the report's, so nested detail reports check their own tables.
                    Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireField(report, FinishedReportDesignerNativeBuilder.DataMemberFor(reportBand, report), groupField.FieldName, FinishedReportDesignerNativeBuilder.DataSourceFor(reportBand, report)))
                Next
            End If
        Next

        For Each calculatedField As CalculatedField In report.CalculatedFields
            CheckName(calculatedField.Name, names, issues)
            ValidateExpression(report, calculatedField.DataMember, calculatedField.Expression, issues, calculatedField.Name, calculatedField.DataSource)
        Next

        For Each rule As FormattingRule In report.FormattingRuleSheet
            CheckName(rule.Name, names, issues)
            ValidateExpression(report, rule.DataMember, rule.Condition, issues, rule.Name, rule.DataSource)
        Next

        ' Sort fields on every detail band, including nested ones, must name a field that exists
        ' in the band's data.
        For Each detail As DetailBand In FinishedReportDesignerNativeBuilder.AllBands(report).OfType(Of DetailBand)()
            For Each sortField As GroupField In detail.SortFields
                Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireField(report, FinishedReportDesignerNativeBuilder.DataMemberFor(detail, report), sortField.FieldName, FinishedReportDesignerNativeBuilder.DataSourceFor(detail, report)))
            Next
        Next

        For Each reportControl As XRControl In FinishedReportDesignerNativeBuilder.AllControls(report)
            ' Checked once per control, so a long control list can be abandoned part-way.
            cancellationToken.ThrowIfCancellationRequested()
            CheckName(reportControl.Name, names, issues)
            ' A small negative tolerance of -0.5 allows rounding noise in positions. Width and
            ' height must be strictly positive.
            If Not Net48.IsFinite(reportControl.LeftF) OrElse Not Net48.IsFinite(reportControl.TopF) OrElse Not Net48.IsFinite(reportControl.WidthF) OrElse Not Net48.IsFinite(reportControl.HeightF) OrElse reportControl.LeftF < -0.5F OrElse reportControl.TopF < -0.5F OrElse reportControl.WidthF <= 0.0F OrElse reportControl.HeightF <= 0.0F Then
                issues.Add(String.Format("Control '{0}' has invalid bounds.", reportControl.Name))
            ElseIf Not TypeOf reportControl Is XRTableRow AndAlso Not TypeOf reportControl Is XRTableCell Then
                ' Controls placed directly on a band are measured against the printable width, and
                ' nested controls against their container's width. For example, with a printable
                ' width of 650, a control at left 600 and width 52 reaches 652, which exceeds 651
                ' and is reported.
                Dim parentWidth As Single = If(TypeOf reportControl.Parent Is Band, printableWidth, reportControl.Parent.WidthF)
                If reportControl.LeftF + reportControl.WidthF > parentWidth + 1.0F Then
                    issues.Add(String.Format("Control '{0}' extends beyond its parent's printable width ({1}).", reportControl.Name, parentWidth))
                End If
                ' Height overflow allows one unit of tolerance. It is not checked for controls
                ' inside a detail report band.
                If reportControl.Parent IsNot Nothing AndAlso Not TypeOf reportControl.Parent Is DetailReportBand AndAlso reportControl.TopF + reportControl.HeightF > reportControl.Parent.HeightF + 1.0F Then
                    issues.Add(String.Format("Control '{0}' extends beyond its parent height ({1}).", reportControl.Name, reportControl.Parent.HeightF))
                End If
            End If
            For Each binding As ExpressionBinding In reportControl.ExpressionBindings
                ValidateExpression(report, FinishedReportDesignerNativeBuilder.DataMemberFor(reportControl, report), binding.Expression, issues, reportControl.Name, FinishedReportDesignerNativeBuilder.DataSourceFor(reportControl, report))
            Next
            ' Legacy bindings are checked only when the binding has its own source and a dotted
            ' member whose prefix names a table in the report's DataSet. For example,
            ' "Orders.Total" becomes table "Orders" and field "Total".
            For Each dataBinding As XRBinding In reportControl.DataBindings
                Dim member As String
                Dim dotIndex As Integer
                If dataBinding.DataSource IsNot Nothing Then
                    member = If(dataBinding.DataMember, "")
                    dotIndex = member.IndexOf("."c)
                    If dotIndex > 0 AndAlso reportDataSet IsNot Nothing AndAlso reportDataSet.Tables.Contains(member.Substring(0, dotIndex)) Then
                        Check(issues, Sub() FinishedReportDesignerNativeBuilder.RequireField(report, member.Substring(0, dotIndex), member.Substring(dotIndex + 1), Nothing))
                    End If
                End If
            Next
        Next

        If Not FinishedReportDesignerNativeBuilder.AllControls(report).Any() Then
            issues.Add("The report contains no printable controls.")
        End If
        ' Only charts that carry a readable specification are tracked for render success and
        ' verification.
        Dim charts As List(Of XRChart) = FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRChart)().Where(Function(chart) FinishedReportDesignerChartPoints.ReadSpecification(chart) IsNot Nothing).ToList()

        ' Scripts are compiled when there is script source or when script bindings exist, even
        ' without source.
        If Not String.IsNullOrWhiteSpace(report.ScriptsSource) OrElse FinishedReportDesignerScripts.Bindings(report).Count > 0 Then
            For Each scriptError As Object In report.ValidateScripts()
                issues.Add("The report script could not compile: " & scriptError.ToString())
            Next
            ' Binding symbols are resolved only when nothing has failed so far, including compile
            ' errors, which avoids follow-on messages.
            If issues.Count = 0 Then
                issues.AddRange(FinishedReportDesignerScriptSymbols.ValidateBindings(report))
            End If
        End If

        ' All static problems are reported together, with duplicates removed and one message per
        ' line. Rendering never starts while any issue exists.
        If issues.Count > 0 Then
            Return New FinishedReportDesignerApplyResult With {.ErrorMessage = String.Join(vbCrLf, issues.Distinct())}
        End If

        cancellationToken.ThrowIfCancellationRequested()
        Dim layoutGeometry As String = FinishedReportDesignerContextService.DescribeLayoutGeometry(report)
        ' The original setting is kept so that the finally block can restore it after rendering
        ' with prompts disabled.
        Dim requestParameters As Boolean = report.RequestParameters
        Using diagnostics As New FinishedReportDesignerRenderDiagnostics(report)
            Try
                Using observation As New FinishedReportDesignerScripts.Observation(report)
                    ' The nesting order matters because chart verification is built on the
                    ' arithmetic checker and disposes before it.
                    Using arithmetic As New FinishedReportDesignerArithmetic(report, True)
                        Using chartVerification As New FinishedReportDesignerChartVerification(report, arithmetic)
                            ' Hooked to BeforePrint on every band and the report itself, so a
                            ' cancellation request aborts CreateDocument from inside rendering.
                            ' The resulting OperationCanceledException is rethrown further down
                            ' rather than turned into a failure result.
                            Dim cancelHandler As New BeforePrintEventHandler(Sub(sender As Object, args As CancelEventArgs) cancellationToken.ThrowIfCancellationRequested())
                            Dim printedControls As List(Of XRControl) = FinishedReportDesignerNativeBuilder.AllBands(report).Cast(Of XRControl)().Append(report).ToList()
                            For Each printedControl As XRControl In printedControls
                                AddHandler printedControl.BeforePrint, cancelHandler
                            Next
                            Dim renderCounts As New Dictionary(Of XRChart, Integer)()
                            ' A chart's completed render count must increase on each print. If it
                            ' does not, the chart's generated script did not finish, and the
                            ' chart's name is added to the same issue list.
                            Dim chartPrinted As New EventHandler(
                                Sub(sender As Object, args As EventArgs)
                                    Dim printedChart As XRChart = DirectCast(sender, XRChart)
                                    Dim completed As Integer = FinishedReportDesignerChartPoints.CompletedRenderCount(printedChart)
                                    If completed <= renderCounts(printedChart) Then
                                        issues.Add(String.Format("Chart '{0}' did not successfully execute its generated script.", printedChart.Name))
                                    End If
                                    renderCounts(printedChart) = completed
                                End Sub)
                            Dim result As FinishedReportDesignerApplyResult
                            ' The render status and the baseline count are both reset before
                            ' rendering, so the first print must raise the count above zero.
                            For Each chart As XRChart In charts
                                FinishedReportDesignerChartPoints.ResetRenderStatus(chart)
                                renderCounts(chart) = 0
                                AddHandler chart.AfterPrint, chartPrinted
                            Next
                            Try
                                ' Turning off parameter requests keeps CreateDocument from
                                ' prompting for values. The finally block restores the setting and
                                ' detaches every handler, even if rendering throws.
                                report.RequestParameters = False
                                diagnostics.Mark("document.render", "report")
                                FinishedReportDesignerChartRenderScope.ForReport(report)
                                ' Clears previous content so that page counts and exports reflect
                                ' only this render.
                                report.PrintingSystem.ClearContent()
                                report.CreateDocument(False)
                            Finally
                                report.RequestParameters = requestParameters
                                For Each printedControl As XRControl In printedControls
                                    RemoveHandler printedControl.BeforePrint, cancelHandler
                                Next
                                For Each chart As XRChart In charts
                                    RemoveHandler chart.AfterPrint, chartPrinted
                                Next
                            End Try
                            cancellationToken.ThrowIfCancellationRequested()
                            diagnostics.Mark("independent.verification", "report")
                            ' Both checkers close their coverage before the chart results are
                            ' merged into the arithmetic lists. After this, arithmetic.Evidence
                            ' and Issues hold the combined results.
                            chartVerification.CompleteCoverage()
                            arithmetic.CompleteCoverage()
                            arithmetic.Evidence.AddRange(chartVerification.Evidence)
                            arithmetic.Issues.AddRange(chartVerification.Issues)
                            ' Chart script failures recorded during rendering take precedence over
                            ' arithmetic mismatches.
                            If issues.Count > 0 Then
                                Return New FinishedReportDesignerApplyResult With {.ErrorMessage = String.Join(vbCrLf, issues.Distinct())}
                            End If
                            If arithmetic.Issues.Count > 0 Then
                                ' The arithmetic failure still returns its evidence, so the
                                ' mismatches can be reviewed.
                                Return New FinishedReportDesignerApplyResult With {.ErrorMessage = String.Join(vbCrLf, arithmetic.Issues), .ArithmeticEvidence = arithmetic.Evidence.ToList()}
                            End If
                            result = New FinishedReportDesignerApplyResult With {.Success = True, .PageCount = report.Pages.Count, .ArithmeticEvidence = arithmetic.Evidence.ToList(), .LayoutGeometry = layoutGeometry, .RuntimeCompatibilityIssues = FinishedReportDesignerScripts.RuntimeCompatibilityIssues(report)}
                            ' A zero-page render is a failure, and its result carries none of the
                            ' evidence gathered so far.
                            If result.PageCount = 0 Then
                                Return New FinishedReportDesignerApplyResult With {.ErrorMessage = "The report rendered no pages."}
                            End If
                            diagnostics.Mark("export.inspection", "report")
                            result.ExportEvidence = FinishedReportDesignerExportReview.Inspect(report, brief, cancellationToken)
                            ' Script observations are attached only when the report has script
                            ' source, not just bindings.
                            If Not String.IsNullOrWhiteSpace(report.ScriptsSource) Then
                                result.ScriptEvidence.Add(observation.Evidence())
                            End If
                            result.RenderedText = FinishedReportDesignerExportReview.RenderedDocumentText(report)
                            ' Samples the first, middle and last pages, with duplicates removed.
                            ' For example, 5 pages give 1, 3 and 5, 2 pages give 1 and 2, and 1
                            ' page gives only 1.
                            For Each pageNumber As Integer In (New Integer() {1, Math.Max(1, (result.PageCount + 1) \ 2), result.PageCount}).Distinct()
                                diagnostics.Mark("export.preview.image", "page" & pageNumber.ToString())
                                cancellationToken.ThrowIfCancellationRequested()
                                Using previewStream As New MemoryStream()
                                    ' Each sampled page is exported alone as PNG at 96 DPI, and
                                    ' AddReviewPreviews then slices that image.
                                    report.ExportToImage(previewStream, New ImageExportOptions With {.Format = CType(ImageFormat.Png, DXImageFormat), .PageRange = pageNumber.ToString(), .Resolution = 96, .ExportMode = ImageExportMode.SingleFilePageByPage})
                                    AddReviewPreviews(result, previewStream, pageNumber)
                                End Using
                            Next
                            result.RenderDiagnostics = diagnostics.Evidence.ToList()
                            Return result
                        End Using
                    End Using
                End Using
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' Any other failure, including a failed export, is returned as a failed result
                ' built by the diagnostics.
                Return diagnostics.Failed(ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Rewinds the stream first because the export leaves it positioned at its end. Adds one or two
    ''' PNG previews per page, each with a coverage line stating which pixel rows it shows.
    ''' </summary>
    Friend Shared Sub AddReviewPreviews(result As FinishedReportDesignerApplyResult, stream As Stream, page As Integer)
        stream.Position = 0
        Using pageImage As Image = Image.FromStream(stream)
            ' Scales only downward so the output is at most 1600 pixels wide. The slice height in
            ' source pixels is chosen so that the scaled slice is at most about 1600 pixels tall.
            Dim scale As Double = Math.Min(1.0, 1600.0 / pageImage.Width)
            Dim outputWidth As Integer = Math.Max(1, CInt(pageImage.Width * scale))
            Dim sliceHeight As Integer = Math.Min(pageImage.Height, CInt(1600.0 / scale))
            ' A page taller than one slice gets a top and a bottom excerpt, and the middle is left
            ' out. For example, an 800 by 5000 image has scale 1 and slice 1600, so the offsets
            ' are 0 and 3400.
            Dim offsets As Integer() = If(pageImage.Height <= sliceHeight, New Integer(0) {}, New Integer() {0, pageImage.Height - sliceHeight})
            For Each offset As Integer In offsets
                Using preview As New Bitmap(outputWidth, Math.Max(1, CInt(sliceHeight * scale)))
                    Using canvas As Graphics = Graphics.FromImage(preview)
                        canvas.Clear(Color.White)
                        ' Copies the source band starting at the offset into the whole preview
                        ' bitmap, scaling it down in the same step. The white background fills any
                        ' transparent areas.
                        canvas.DrawImage(pageImage, New Rectangle(0, 0, preview.Width, preview.Height), New Rectangle(0, offset, pageImage.Width, sliceHeight), GraphicsUnit.Pixel)
                    End Using
                    Using pngStream As New MemoryStream()
                        preview.Save(pngStream, ImageFormat.Png)
                        result.RenderedPages.Add(pngStream.ToArray())
                    End Using
                    result.PreviewCoverage.Add(String.Format("Page {0}: pixels {1} through {2} of {3}; {4}; output {5}x{6}.", page, offset, offset + sliceHeight, pageImage.Height, If(offsets.Length = 1, "full page", "top/bottom excerpt; middle not shown"), preview.Width, preview.Height))
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Reports blank names, and repeats of any name already added to the shared set. The same
    ''' message covers both cases.
    ''' </summary>
    Private Shared Sub CheckName(name As String, names As HashSet(Of String), issues As List(Of String))
        If String.IsNullOrWhiteSpace(name) OrElse Not names.Add(name) Then
            issues.Add(String.Format("Component name '{0}' is empty or duplicated.", name))
        End If
    End Sub

    ''' <summary>
    ''' Converts an exception into its message, so one failing check does not stop the checks after
    ''' it.
    ''' </summary>
    Private Shared Sub Check(issues As List(Of String), action As Action)
        Try
            action.Invoke()
        Catch ex As Exception
            issues.Add(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Blank expressions are skipped. Parse errors and unresolved names become issue messages
    ''' through Check.
    ''' </summary>
    Private Shared Sub ValidateExpression(report As XtraReport, dataMember As String, expression As String, issues As List(Of String), componentName As String, Optional source As Object = Nothing)
        If Not String.IsNullOrWhiteSpace(expression) Then
            Check(issues,
                Sub()
                    Dim criteria As CriteriaOperator = CriteriaOperator.Parse(expression)
                    ' Names inside a collection aggregate's condition and aggregated expression
                    ' belong to the related child rows, so those inner expressions are not
                    ' resolved against this data member.
                    Dim allNodes As New HashSet(Of CriteriaOperator)(ReferenceEqualityComparer.Instance)
                    ' Count forces the lazy walk so that allNodes collects every node in the tree.
                    ReferencedProperties(criteria, allNodes).Count()
                    Dim visited As New HashSet(Of CriteriaOperator)(ReferenceEqualityComparer.Instance)
                    ' Pre-seeding the visited set with the inner condition and aggregated
                    ' expression of non-top-level aggregates makes the second walk skip those
                    ' subtrees.
                    visited.UnionWith(allNodes.OfType(Of AggregateOperand)().Where(Function(operand) Not operand.IsTopLevel).SelectMany(Function(operand) New CriteriaOperator() {operand.Condition, operand.AggregatedExpression}).Where(Function(inner) inner IsNot Nothing))
                    For Each referenced As String In ReferencedProperties(criteria, visited)
                        If referenced.StartsWith("Parameters.", StringComparison.Ordinal) Then
                            ' The 11 characters removed are the "Parameters." prefix. With Option
                            ' Compare Text, the name comparison is case-insensitive.
                            If Not report.Parameters.Cast(Of Parameter)().Any(Function(parameter) parameter.Name = referenced.Substring(11)) Then
                                Throw New InvalidOperationException(String.Format("Parameter '{0}' in '{1}' is unavailable.", referenced, componentName))
                            End If
                        ElseIf referenced.StartsWith("DataSource.", StringComparison.Ordinal) Then
                            ' Only these three data variables are accepted after the "DataSource."
                            ' prefix. Any other variable is an error.
                            If Not (New String() {"DataSource.RowCount", "DataSource.CurrentRowIndex", "DataSource.CurrentRowHierarchyLevel"}).Contains(referenced, StringComparer.Ordinal) Then
                                Throw New InvalidOperationException(String.Format("Report data variable '{0}' is unavailable.", referenced))
                            End If
                        Else
                            Dim dataSource As Object = If(source, report.DataSource)
                            Dim sourceSet As DataSet = TryCast(dataSource, DataSet)
                            Dim dotIndex As Integer = referenced.IndexOf("."c)
                            ' A dotted name whose prefix is a table in the source's DataSet is
                            ' checked against that table. A bare name that equals a table name is
                            ' skipped. Every other name is resolved against the component's data
                            ' member.
                            If dotIndex > 0 AndAlso sourceSet IsNot Nothing AndAlso sourceSet.Tables.Contains(referenced.Substring(0, dotIndex)) Then
                                FinishedReportDesignerNativeBuilder.RequireField(report, referenced.Substring(0, dotIndex), referenced.Substring(dotIndex + 1), dataSource)
                            ElseIf sourceSet Is Nothing OrElse Not sourceSet.Tables.Contains(referenced) Then
                                FinishedReportDesignerNativeBuilder.RequireField(report, dataMember, referenced, dataSource)
                            End If
                        End If
                    Next
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Parameters are included, as the "Parameters." names that ValidateExpression expects.
    ''' </summary>
    Friend Shared Function ReferencedProperties(node As CriteriaOperator, visited As HashSet(Of CriteriaOperator)) As IEnumerable(Of String)
        Return ReferencedProperties(node, visited, True)
    End Function

    ''' <summary>
    ''' Walks the criteria tree by reflection and yields names as they are found. The visited set
    ''' stops repeats and cycles, and it lets callers exclude subtrees in advance.
    ''' </summary>
    Friend Shared Iterator Function ReferencedProperties(node As CriteriaOperator, visited As HashSet(Of CriteriaOperator), includeParameters As Boolean) As IEnumerable(Of String)
        If node Is Nothing OrElse Not visited.Add(node) Then
            Return
        End If
        Dim propertyOperand As OperandProperty = TryCast(node, OperandProperty)
        If propertyOperand IsNot Nothing Then
            Yield propertyOperand.PropertyName
        End If
        Dim parameterOperand As OperandParameter = TryCast(node, OperandParameter)
        If includeParameters AndAlso parameterOperand IsNot Nothing Then
            Yield "Parameters." & parameterOperand.ParameterName
        End If
        ' Every public readable, non-indexed property that holds a criteria node, or a collection
        ' of them, is followed. Strings are excluded even though they are enumerable.
        For Each member As PropertyInfo In node.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            If member.GetIndexParameters().Length > 0 OrElse Not member.CanRead Then
                Continue For
            End If
            If GetType(CriteriaOperator).IsAssignableFrom(member.PropertyType) Then
                For Each name As String In ReferencedProperties(TryCast(member.GetValue(node), CriteriaOperator), visited, includeParameters)
                    Yield name
                Next
            ElseIf GetType(IEnumerable).IsAssignableFrom(member.PropertyType) AndAlso member.PropertyType IsNot GetType(String) Then
                Dim items As IEnumerable = TryCast(member.GetValue(node), IEnumerable)
                If items IsNot Nothing Then
                    ' Collection items that are not criteria nodes become Nothing and are ignored
                    ' by the guard at the top.
                    For Each item As Object In items
                        For Each name As String In ReferencedProperties(TryCast(item, CriteriaOperator), visited, includeParameters)
                            Yield name
                        Next
                    Next
                End If
            End If
        Next
        ' Public fields are walked too. A node reached both through a property and through a field
        ' is visited only once.
        For Each field As FieldInfo In node.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public)
            If GetType(CriteriaOperator).IsAssignableFrom(field.FieldType) Then
                For Each name As String In ReferencedProperties(TryCast(field.GetValue(node), CriteriaOperator), visited, includeParameters)
                    Yield name
                Next
            ElseIf GetType(IEnumerable).IsAssignableFrom(field.FieldType) AndAlso field.FieldType IsNot GetType(String) Then
                Dim items As IEnumerable = TryCast(field.GetValue(node), IEnumerable)
                If items IsNot Nothing Then
                    For Each item As Object In items
                        For Each name As String In ReferencedProperties(TryCast(item, CriteriaOperator), visited, includeParameters)
                            Yield name
                        Next
                    Next
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Yields the DataSource property of each bound source object, or Nothing when there is no such
    ''' property. It then descends into each subreport's report source.
    ''' </summary>
    Private Shared Iterator Function EnumerateAssignedSources(report As XtraReport, visited As HashSet(Of XtraReport)) As IEnumerable(Of Object)
        If report Is Nothing OrElse Not visited.Add(report) Then
            Return
        End If
        For Each pair As KeyValuePair(Of String, Object) In FinishedReportDesignerBoundData.SourceObjects(report)
            Yield TypeDescriptor.GetProperties(pair.Value).Find("DataSource", False)?.GetValue(pair.Value)
        Next
        For Each subreport As XRSubreport In FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRSubreport)()
            For Each source As Object In EnumerateAssignedSources(subreport.ReportSource, visited)
                Yield source
            Next
        Next
    End Function

End Class
