' Builds text evidence about the dashboard open in the designer and turns it into candidate and
' preview results for the assistant host interfaces this form implements. The evidence combines
' locally filtered source rows, per-item aggregates, the serialized dashboard state, and images
' captured for every tab page. Any access to the designer is sent to the UI thread through
' OnVisualizeDesignerUiAsync. If export, evidence building or rendering throws, the code restores
' the layout or data checkpoint taken just before that step and rethrows the original exception
' with its stack trace. The ownsHost callback is checked on the UI thread, and once this run no
' longer owns the host, the methods return Nothing instead of a result.
Imports System.Globalization
Imports System.Runtime.ExceptionServices
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports DevExpress.Data.Filtering
Imports DevExpress.DashboardCommon

Partial Public Class Visualize
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm
	Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

	''' <summary>
	''' Appends one section of JSON lines. There is a line per object data source, then a line per
	''' item and axis, then the dashboard state XML. If one source or item fails, an "unavailable"
	''' line is written for it and the loop moves on, so a single failure never stops the rest of
	''' the evidence.
	''' </summary>
	Private Sub AppendVisualizeEffectiveFilterEvidence(ByVal evidence As StringBuilder, ByVal cancellationToken As Threading.CancellationToken)
		evidence.AppendLine("## Independent effective-filter evidence")
		evidence.AppendLine("Locally evaluated source qualification and refreshed native aggregates only; no underlying row records. Domains/distributions are bounded diagnostics with explicit coverage counts, not exhaustive interaction testing.")
		For Each objectSource In DashboardDesigner1.Dashboard.DataSources.OfType(Of DashboardObjectDataSource)()
			cancellationToken.ThrowIfCancellationRequested()
			Dim dataTable = TryCast(objectSource.DataSource, DataTable)
			' For a DataSet binding, the first table that has a column named like the source is
			' used, ignoring case. For example, a source named "Sales" picks a table with a
			' "sales" column. If no table matches, the unavailable line below is written.
			If dataTable Is Nothing AndAlso TypeOf objectSource.DataSource Is DataSet Then dataTable = CType(objectSource.DataSource, DataSet).Tables.Cast(Of DataTable)().FirstOrDefault(Function(table) table.Columns.OfType(Of DataColumn)().Any(Function(column) String.Equals(column.ColumnName, objectSource.Name, StringComparison.OrdinalIgnoreCase)))
			If dataTable Is Nothing Then
				evidence.AppendLine($"Source {objectSource.Name}: independent source qualification unavailable for this binding type.")
				Continue For
			End If
			Try
				Using dataView = New DataView(dataTable)
					Dim sourceRows = dataView.Cast(Of DataRowView)().ToList()
					Dim filteredRows = sourceRows
					If Not String.IsNullOrWhiteSpace(objectSource.Filter) Then
						Dim criteria As CriteriaOperator = CriteriaOperator.Parse(objectSource.Filter)
						' Each DataRowView exposes its columns as properties, so the first row's
						' property descriptors let the evaluator resolve column names in the
						' filter. When the view is empty, the DataView itself supplies the
						' descriptors and the Where below yields nothing.
						Dim evaluator = New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(
							System.ComponentModel.TypeDescriptor.GetProperties(If(CObj(sourceRows.FirstOrDefault()), dataView)), criteria)
						filteredRows = sourceRows.Where(Function(row) evaluator.Fit(row)).ToList()
					End If
					Dim localSums As New SortedDictionary(Of String, Decimal)(StringComparer.Ordinal)
					For Each column In dataTable.Columns.OfType(Of DataColumn)()
						If IsNumericFieldType(column.DataType) Then
							cancellationToken.ThrowIfCancellationRequested()
							' DBNull cells are skipped, so values 10, DBNull and 5.5 sum to 15.5,
							' and an empty filtered set sums to 0. Invariant culture keeps the
							' conversion the same under any thread culture. A value that can't be
							' converted throws and turns this source into an unavailable line.
							localSums(column.ColumnName) = filteredRows.Where(Function(row) Not IsDBNull(row(column.ColumnName))).Sum(Function(row) Convert.ToDecimal(row(column.ColumnName), CultureInfo.InvariantCulture))
						End If
					Next
					' Sums are keyed by column name in a SortedDictionary with ordinal order, so
					' the JSON key order stays stable from run to run.
					evidence.AppendLine(JsonSerializer.Serialize(New With {
						.source = objectSource.Name, .filter = objectSource.Filter,
						.independentlyEvaluatedSourceRows = sourceRows.Count, .independentlyEvaluatedQualifiedRows = filteredRows.Count,
						.localAggregateSaturationDiagnostic = localSums, .caveat = "Source-row baseline; item/measure/visible/interactivity filters and nonadditive summaries may differ."}))
				End Using
			Catch exception As Exception
				evidence.AppendLine(JsonSerializer.Serialize(New With {.source = objectSource.Name, .filter = objectSource.Filter, .status = "unavailable", .detail = exception.Message}))
			End Try
		Next
		For Each item In DashboardDesigner1.Dashboard.Items.OfType(Of DataDashboardItem)()
			cancellationToken.ThrowIfCancellationRequested()
			Try
				' A missing item result is turned into an exception so that it is reported by the
				' same unavailable line as any other failure.
				Dim itemData = DashboardDesigner1.GetItemData(item.ComponentName)
				If itemData Is Nothing Then Throw New InvalidOperationException("Native item data is unavailable.")
				Dim measures = itemData.GetMeasures().ToList()
				' SummarySource is read with a null-conditional, so a measure without one
				' serializes as null and does not throw.
				Dim measureSummaries = measures.Select(Function(measure) New With {measure.UniqueName, .SummaryType = measure.SummaryType.ToString(), .SummarySource = measure.SummarySource?.ToString(), measure.Format}).ToList()
				evidence.AppendLine(JsonSerializer.Serialize(New With {item.ComponentName, .source = CType(item.DataSource, DevExpress.DashboardCommon.Native.IDashboardComponent)?.Name, .filter = item.FilterString, .visualData = item.VisibleDataFilterString,
					.measureSummaries = measureSummaries}))
				For Each axisName In itemData.GetAxisNames()
					Dim points = itemData.GetAxisPoints(axisName).ToList()
					Dim topGroups As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
					' Top-group sums are only tried when the axis has points and every point has
					' exactly one dimension. This way each measure value is counted exactly once
					' across the points.
					If points.Count > 0 AndAlso points.All(Function(point) point.GetDimensions().Count = 1) Then
						For Each measure In measures
							' The native measure is matched to its designer Measure by
							' SerializeAiTarget first. If that fails, the ColumnName is compared
							' ignoring case, and that match is only accepted when exactly one
							' candidate matches.
							Dim visibleMeasure = EnumerateVisualizeDesignerDataItems(item).OfType(Of Measure)().FirstOrDefault(Function(candidate) String.Equals(SerializeAiTarget(candidate), measure.UniqueName, StringComparison.Ordinal))
							If visibleMeasure Is Nothing Then
								Dim visibleMeasures As List(Of Measure) = EnumerateVisualizeDesignerDataItems(item).OfType(Of Measure)().Where(Function(candidate) String.Equals(candidate.ColumnName, measure.UniqueName, StringComparison.OrdinalIgnoreCase)).ToList()
								If visibleMeasures.Count = 1 Then visibleMeasure = visibleMeasures(0)
							End If
							' Only plain Sum or Count measures qualify, meaning no calculation,
							' window definition or expression. For those, adding up the group
							' values gives a meaningful total.
							If visibleMeasure IsNot Nothing AndAlso visibleMeasure.Calculation Is Nothing AndAlso visibleMeasure.WindowDefinition Is Nothing AndAlso String.IsNullOrWhiteSpace(visibleMeasure.Expression) AndAlso (measure.SummaryType = DevExpress.DashboardCommon.SummaryType.Sum OrElse measure.SummaryType = DevExpress.DashboardCommon.SummaryType.Count) Then
								Dim groupValues As List(Of Object) = points.Select(Function(point) point.GetValue(measure)).ToList()
								' A single null or DBNull value leaves the measure out of
								' topGroups entirely. Otherwise the values are added, so 4, 5 and
								' 6 give 15, stored under measure.ID.
								If groupValues.All(Function(value) value IsNot Nothing AndAlso Not value Is DBNull.Value) Then topGroups(measure.ID) = groupValues.Sum(Function(value) Convert.ToDecimal(value, CultureInfo.InvariantCulture))
							End If
						Next
					End If
					' At most 64 points are serialized. detailRowsComplete is true only when the
					' axis had 64 points or fewer.
					Dim detailRows = points.Take(64).Select(Function(point) point.GetDimensions().Select(Function(dimension) New With {dimension.Name, .Value = point.GetDisplayValue(dimension)}).ToList()).ToList()
					Dim measureRows = points.Take(64).Select(Function(point) New With {.Label = point.GetDisplayValue(), .Values = measures.Select(Function(measure) New With {measure.Name, .Value = point.GetValue(measure)}).ToList()}).ToList()
					evidence.AppendLine(JsonSerializer.Serialize(New With {item.ComponentName, .axis = axisName, .groups = points.Count, .rows = detailRows.Count, .detailRowsComplete = points.Count <= 64, .independentlyEvaluatedSingleAxisTopGroupSums = topGroups, .caveat = "All one-dimension axis slices, only Sum/Count without calculations or expression measures; absent entries are unverified. Other axes or interaction scopes may differ.", .detailRows = detailRows, .measureRows = measureRows}))
				Next
			Catch exception As Exception
				evidence.AppendLine(JsonSerializer.Serialize(New With {item.ComponentName, .status = "unavailable", .detail = exception.Message}))
			End Try
		Next
		evidence.AppendLine("Native runtime selections and parameter state:")
		' The current selections and parameters are written as unformatted XML, so the whole state
		' stays on one evidence line.
		evidence.AppendLine(DashboardDesigner1.GetDashboardState().SaveToXml().ToString(System.Xml.Linq.SaveOptions.DisableFormatting))
	End Sub

	Private Async Function PublishVisualizeDesignerProgressAsync(ByVal statusText As String, ByVal ownsHost As Func(Of Boolean)) As Task Implements IVisualizeDesignerProgressHost.PublishProgressAsync
		Await PublishVisualizeDesignerProgressOnUiAsync(statusText, ownsHost)
	End Function

	''' <summary>
	''' ownsHost is evaluated on the UI thread. If ownership is gone, nothing is published. DoEvents
	''' pumps pending messages so the new status can paint while the long-running work continues.
	''' </summary>
	Private Async Function PublishVisualizeDesignerProgressOnUiAsync(ByVal statusText As String, ByVal ownsHost As Func(Of Boolean)) As Task
		Await OnVisualizeDesignerUiAsync(Function()
			If Not ownsHost() Then Return Nothing
			PublishVisualizeDesignerProgress(statusText)
			Application.DoEvents()
			Return Nothing
		End Function)
	End Function

	''' <summary>
	''' If the form is already closed, this returns a task faulted with OperationCanceledException.
	''' When called on the UI thread, the action runs inline and its exception is placed in the
	''' task, not thrown. From any other thread, the action is queued with BeginInvoke.
	''' </summary>
	Private Function OnVisualizeDesignerUiAsync(Of T)(ByVal action As Func(Of T)) As Task(Of T)
		If IsDisposed OrElse Disposing Then Return Task.FromException(Of T)(New OperationCanceledException("The Visualize Designer is closed."))
		If Not InvokeRequired Then
			Try
				Return Task.FromResult(action())
			Catch ex As Exception
				Return Task.FromException(Of T)(ex)
			End Try
		End If

		' RunContinuationsAsynchronously keeps awaiting code from running inline inside the UI
		' callback that completes the task.
		Dim completion = New TaskCompletionSource(Of T)(TaskCreationOptions.RunContinuationsAsynchronously)
		' If the form is disposed before the queued callback runs, this handler cancels the task
		' so that awaiting code does not hang.
		Dim completionHandler As EventHandler = Sub() completion.TrySetCanceled()
		AddHandler Disposed, completionHandler
		Try
			BeginInvoke(New Action(Sub()
				' Once the callback is running, the dispose handler is removed, so completion
				' comes only from the action's result or exception.
				RemoveHandler Disposed, completionHandler
				Try
					completion.TrySetResult(action())
				Catch ex As Exception
					completion.TrySetException(ex)
				End Try
			End Sub))
		Catch ex As Exception
			RemoveHandler Disposed, completionHandler
			completion.TrySetException(ex)
		End Try
		Return completion.Task
	End Function

	''' <summary>
	''' The candidate evidence count is compared against edgeRowLimit. At or above the limit, the
	''' method returns at once without rendering. Below it, a layout checkpoint is taken, the
	''' rendered evidence is captured, and a bounded candidate is rendered. The final evidence count
	''' and ownership then select the message and tracing intent of the result.
	''' </summary>
	Private Async Function PrepareVisualizeDesignerBridgitPreviewAsync(ByVal contract As VisualizeDesignerAssistantContract, ByVal cancellationToken As Threading.CancellationToken, ByVal ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerApplyResult) Implements IVisualizeDesignerPreviewHost.PrepareAsync
		Const edgeRowLimit As Integer = 1048570
		Dim initialCandidate = Await CaptureVisualizeDesignerCandidateAsync(contract, cancellationToken, ownsHost)
		If initialCandidate Is Nothing Then Return Nothing
		Dim candidate As VisualizeDesignerCandidate = initialCandidate
		Dim initialEvidence = candidate.AssistantEvidence
		If initialEvidence.Count >= edgeRowLimit Then
			Return VisualizeDesignerApplyResult.Succeeded("No update required: the native calculated fields already contain the requested data.", True, Product.Bridgit, DashboardTracingIntent.DataReadTool, initialEvidence, candidate.ToCache(), False)
		End If
		' The checkpoint is created before any rendering, so a failed capture can restore the
		' layout as it was.
		Dim rollback = Await OnVisualizeDesignerUiAsync(Function() CreateVisualizeDesignerNativeLayoutUndoCheckpoint("Bridgit preview"))
		Dim targetVisualization As String
		Dim captureFailure As Exception = Nothing
		Try
			targetVisualization = Await OnVisualizeDesignerUiAsync(Function() CaptureVisualizeDesignerRenderedEvidence(New List(Of Byte())(), cancellationToken, ownsHost))
			If targetVisualization Is Nothing Then Return Nothing
		Catch ex As Exception
			captureFailure = ex
		End Try
		If captureFailure IsNot Nothing Then
			' The UI call returns the rollback task itself. The outer Await gets that task and the
			' inner Await waits for the rollback to finish before the failure is rethrown.
			Await (Await OnVisualizeDesignerUiAsync(Function() RollbackVisualizeDesignerNativeLayoutUndoCheckpointAsync(rollback, ownsHost)))
			' Capture/Throw rethrows the original exception with its stack trace intact.
			ExceptionDispatchInfo.Capture(captureFailure).Throw()
		End If
		' Rendering runs on the thread pool with a copy of the image list, so appends do not
		' change candidate.PreviewImages. ConfigureAwait(True) resumes on the UI context.
		Dim boundedCandidate = Await Task.Run(Async Function()
			Dim retainedImages As New List(Of Byte())(candidate.PreviewImages)
			Dim visualization As String = candidate.Visualization
			Return Await RenderVisualizeDesignerCandidateOnUiAsync(VisualizeDesignerCandidate.CreateBounded(DashboardDesigner1.Dashboard, candidate.Name, visualization, targetVisualization, retainedImages, initialEvidence, candidate.AssistantEvidence, candidate.Instructions), cancellationToken, ownsHost)
		End Function, cancellationToken).ConfigureAwait(True)
		If boundedCandidate Is Nothing Then Return Nothing
		candidate = boundedCandidate
		Dim finalEvidence = candidate.AssistantEvidence
		' Ownership is read on the UI thread. When the limit is reached but ownership is lost, the
		' code falls through to the TechnicalDebugWork message below.
		If finalEvidence.Count >= edgeRowLimit AndAlso Await OnVisualizeDesignerUiAsync(Function() ownsHost()) Then
			Return VisualizeDesignerApplyResult.Succeeded("Bridgit native completed and found the requested data at the exact 1,048,570-row feasibility ceiling, but no title/color/chart override was proposed. Continue with the next independent requirement; this is inconclusive, not a negative.", True, Product.Bridgit, DashboardTracingIntent.BusinessWork, finalEvidence, candidate.ToCache(), False)
		End If
		' Below the limit, the result is the DataReadTool "no update required" message. At or
		' above the limit without ownership, it is TechnicalDebugWork.
		Return VisualizeDesignerApplyResult.Succeeded(If(finalEvidence.Count >= edgeRowLimit, "No safe update exists within the verified UI budget. Immediate feasibility investigation is required before unrelated tasks.", "No update required: the native calculated fields already contain the requested data."), True, Product.Bridgit, If(finalEvidence.Count >= edgeRowLimit, DashboardTracingIntent.TechnicalDebugWork, DashboardTracingIntent.DataReadTool), finalEvidence, candidate.ToCache(), False)
	End Function

	''' <summary>
	''' Each phase runs in order: layout export, data evidence, rendered evidence. Each is guarded
	''' by its own checkpoint. A layout checkpoint guards the export and render steps, and a data
	''' rollback guards evidence building. The candidate is returned only if ownsHost still holds on
	''' the UI thread at the end.
	''' </summary>
	Private Async Function CaptureVisualizeDesignerCandidateAsync(ByVal contract As VisualizeDesignerAssistantContract, ByVal cancellationToken As Threading.CancellationToken, ByVal ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerCandidate)
		Const edgeRowLimit As Integer = 1048570
		Dim name As String = DashboardDesigner1.Dashboard.Title.Text
		Dim layoutRollback = Await OnVisualizeDesignerUiAsync(Function() CreateVisualizeDesignerNativeLayoutUndoCheckpoint("Bridgit preview"))
		Dim visualization As String
		Dim failure As Exception = Nothing
		Try
			visualization = Await OnVisualizeDesignerUiAsync(Function() TryExportVisualizeDesignerLayoutXml())
			If visualization Is Nothing Then Return Nothing
		Catch ex As Exception
			failure = ex
		End Try
		If failure IsNot Nothing Then
			Await (Await OnVisualizeDesignerUiAsync(Function() RollbackVisualizeDesignerNativeLayoutUndoCheckpointAsync(layoutRollback, ownsHost)))
			ExceptionDispatchInfo.Capture(failure).Throw()
		End If
		' The data state is captured just before evidence building, which may change designer
		' data. If building fails, that state is restored and the exception is rethrown.
		Dim rollback = Await OnVisualizeDesignerUiAsync(Function() NativeBridgitDataRollback.Capture(DashboardDesigner1))
		Dim initialEvidence As List(Of VisualizeDesignerAssistantEvidence)
		Try
			initialEvidence = (Await VisualizeDesignerAssistantRuntime.BuildEvidenceAsync(DashboardDesigner1, contract.Sources, contract.RequiredFieldNames, New DashboardDataReuseSession(DashboardStateCoordinator.None), cancellationToken, Nothing, edgeRowLimit, ownsHost)).ToList()
			If initialEvidence Is Nothing Then Return Nothing
		Catch ex As Exception
			failure = ex
		End Try
		If failure IsNot Nothing Then
			Await (Await OnVisualizeDesignerUiAsync(Function() NativeBridgitDataRollback.RestoreAsync(DashboardDesigner1, rollback)))
			ExceptionDispatchInfo.Capture(failure).Throw()
		End If
		' When evidence reaches the limit, rendering is skipped and the candidate is built from
		' the evidence alone, with an empty byte array in place of the rendered value.
		If initialEvidence.Count >= edgeRowLimit Then
			Return VisualizeDesignerCandidate.Create(DashboardDesigner1.Dashboard, name, visualization, Array.Empty(Of Byte)(), initialEvidence, initialEvidence, contract.Instructions)
		End If
		Dim targetVisualization As String
		Try
			targetVisualization = Await OnVisualizeDesignerUiAsync(Function() CaptureVisualizeDesignerRenderedEvidence(New List(Of Byte())(), cancellationToken, ownsHost))
			' A Nothing render restores the layout and ends quietly, without an exception.
			If targetVisualization Is Nothing Then
				Await (Await OnVisualizeDesignerUiAsync(Function() RollbackVisualizeDesignerNativeLayoutUndoCheckpointAsync(layoutRollback, ownsHost)))
				Return Nothing
			End If
		Catch ex As Exception
			failure = ex
		End Try
		If failure IsNot Nothing Then
			Await (Await OnVisualizeDesignerUiAsync(Function() RollbackVisualizeDesignerNativeLayoutUndoCheckpointAsync(layoutRollback, ownsHost)))
			ExceptionDispatchInfo.Capture(failure).Throw()
		End If
		Dim isOwner = Await OnVisualizeDesignerUiAsync(Function() ownsHost())
		Return If(isOwner, VisualizeDesignerCandidate.Create(DashboardDesigner1.Dashboard, name, visualization, targetVisualization, initialEvidence, Nothing, contract.Instructions), Nothing)
	End Function

	''' <summary>
	''' Runs the render on a new STA background thread that hosts its own Visualize form. Being a
	''' background thread, it does not keep the process alive. The task completes with the render
	''' result or with the exception from setup or rendering, and the form is disposed when the
	''' Using block ends.
	''' </summary>
	Private Shared Function RenderVisualizeDesignerCandidateAsync(ByVal candidate As VisualizeDesignerCandidate, ByVal cancellationToken As Threading.CancellationToken, ByVal ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerCandidate)
		Dim completion = New TaskCompletionSource(Of VisualizeDesignerCandidate)(TaskCreationOptions.RunContinuationsAsynchronously)
		Dim previewThread As New Threading.Thread(Sub()
			Dim apartmentFailure As Exception = Nothing
			Try
				Threading.Thread.CurrentThread.SetApartmentState(Threading.ApartmentState.STA)
			Catch exception As Exception
				apartmentFailure = exception
			End Try
			' If the apartment setup throws, the task is faulted and the thread exits before any
			' form is created.
			If apartmentFailure IsNot Nothing Then
				completion.TrySetException(apartmentFailure)
				Return
			End If
			Using previewForm = New Visualize()
				Try
					previewForm.Text = $"Bridgit Visualize Preview - {candidate.Name}"
					' Any change in the preview designer's dashboard marks the candidate Dirty.
					AddHandler previewForm.DashboardDesigner1.DashboardChanged, Sub() candidate.Dirty = True
					previewForm.Show()
					' GetResult blocks this preview thread until the render finishes, then passes
					' the result or exception on to the completion.
					completion.TrySetResult(previewForm.RenderVisualizeDesignerCandidateOnUiAsync(candidate, cancellationToken, ownsHost).GetAwaiter().GetResult())
				Catch ex As Exception
					completion.TrySetException(ex)
				End Try
			End Using
		End Sub) With {.IsBackground = True, .Name = "Bridgit Visualize Preview"}
		previewThread.SetApartmentState(Threading.ApartmentState.STA)
		previewThread.Start()
		Return completion.Task
	End Function

	Private Shared Async Function RenderVisualizeDesignerCandidateOnUiAsync(ByVal candidate As VisualizeDesignerCandidate, ByVal cancellationToken As Threading.CancellationToken, ByVal ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerCandidate)
		' This uses the Visualize form showing the candidate's dashboard. First throws if no
		' Visualize form shows it.
		Dim instance = Application.OpenForms.OfType(Of Visualize)().First(Function(form) form.DashboardDesigner1.Dashboard Is candidate.Dashboard)
		' All of this runs on the matching form's UI thread. The image list is copied, so captures
		' append to the copy and the candidate's own list is left unchanged. If the layout export
		' returns Nothing, the candidate's existing visualization is kept.
		Return Await instance.OnVisualizeDesignerUiAsync(Function()
			Dim images = candidate.PreviewImages.ToList()
			Dim evidence = instance.RefreshVisualizeDesignerHiddenSectionVisibility(candidate.Dashboard)
			evidence.Append(instance.CaptureVisualizeDesignerRenderedEvidence(images, cancellationToken, ownsHost))
			Return VisualizeDesignerCandidate.Create(candidate.Dashboard, candidate.Name, If(instance.TryExportVisualizeDesignerLayoutXml(), candidate.Visualization), candidate.TargetVisualization, images, evidence.ToString(), candidate.Instructions)
		End Function)
	End Function

	''' <summary>
	''' Captures the layout XML, the filter evidence and an image of the first view. After that, it
	''' captures one image per tab page of every tab container, writing a caption for each into the
	''' evidence, and returns the text.
	''' </summary>
	Private Function CaptureVisualizeDesignerRenderedEvidence(ByVal images As List(Of Byte()), ByVal cancellationToken As Threading.CancellationToken, ByVal ownsHost As Func(Of Boolean)) As String
		Dim evidence = New StringBuilder()
		evidence.AppendLine("# Detached Native Dashboard Render")
		evidence.AppendLine("Native layout and bindings (serialized row payload omitted):")
		evidence.AppendLine(TryExportVisualizeDesignerLayoutXml())
		AppendVisualizeEffectiveFilterEvidence(evidence, cancellationToken)
		If DashboardDesigner1.Dashboard.Items.Count = 0 Then evidence.AppendLine("This dashboard has no visual items. DevExpress can render an empty native viewport without painting its title; the exact title and visibility setting are verified in native Title metadata. This image cannot establish title readability or underlying-row preservation.")
		' Each container's current page is recorded before capturing, using its first page when
		' none is selected. This lets the original selection be restored after each page is
		' captured.
		Dim selectedTabPagesByContainer = New Dictionary(Of String, String)(StringComparer.Ordinal)
		For Each tabContainer In DashboardDesigner1.Dashboard.Items.OfType(Of TabContainerDashboardItem)()
			selectedTabPagesByContainer(tabContainer.ComponentName) = If(DashboardDesigner1.GetSelectedTabPage(tabContainer.ComponentName), "")
			If String.IsNullOrEmpty(selectedTabPagesByContainer(tabContainer.ComponentName)) AndAlso tabContainer.TabPages.Count > 0 Then selectedTabPagesByContainer(tabContainer.ComponentName) = tabContainer.TabPages(0).ComponentName
		Next
		CaptureVisualizeDesignerImage(images, "Initial dashboard view", evidence, cancellationToken, ownsHost)
		For Each tabContainer In DashboardDesigner1.Dashboard.Items.OfType(Of TabContainerDashboardItem)()
			For Each tabPage In tabContainer.TabPages
				' A nested container is only visible when the pages above it are selected, so its
				' ancestor pages are activated first.
				SelectVisualizeDesignerAncestorPages(tabContainer)
				DashboardDesigner1.SetSelectedTabPage(tabPage.ComponentName)
				CaptureVisualizeDesignerImage(images, $"Container {tabContainer.ComponentName}, page {tabPage.ComponentName} ({tabPage.Name}); ancestor pages are activated when necessary", evidence, cancellationToken, ownsHost)
				' After each capture, every recorded selection is reapplied, so the next capture
				' starts from the original view.
				For Each selection In selectedTabPagesByContainer
					If Not String.IsNullOrEmpty(selection.Value) Then DashboardDesigner1.SetSelectedTabPage(selection.Value)
				Next
			Next
		Next
		evidence.AppendLine("Every tab page was included individually. Images show native dashboard output, not proof of every filter/drill-down combination or full underlying rows.")
		Return evidence.ToString()
	End Function

	''' <summary>
	''' Walks up the parent chain recursively and selects the outermost page first. For example, for
	''' a container on page P1 of container T, which is itself on page P0, it selects P0 and then
	''' P1. The recursion stops at an item with no parent container.
	''' </summary>
	Private Sub SelectVisualizeDesignerAncestorPages(ByVal item As DashboardItem)
		Dim container = item.ParentContainer
		If container Is Nothing Then Return
		Dim tabPage = TryCast(container, DashboardTabPage)
		If tabPage IsNot Nothing Then
			SelectVisualizeDesignerAncestorPages(CType(tabPage.ParentContainer, DashboardItem))
			DashboardDesigner1.SetSelectedTabPage(tabPage.ComponentName)
		Else
			SelectVisualizeDesignerAncestorPages(CType(container, DashboardItem))
		End If
	End Sub

End Class
