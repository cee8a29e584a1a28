' Loads the current view's saved dashboard into the designer when the form opens, restores earlier
' designer snapshots for undo, cleans up when the form closes, and drives a ribbon toggle for
' pivot auto-width. Loading writes the view's stored dashboard lines to a temp file, deserializes
' it inside DevExpress trusted deserialization, deletes the file, runs RefreshData with flags
' picked from the file extension, and then rebuilds the dashboard parameters from the view
' parameters. Undo peeks the newest snapshot, checks that it still matches the live dashboard and
' revision, restores it against a captured baseline, and pops it only after success. The pivot
' toggle keeps a cache of pivot controls by item name, so a change reaches the visible grid at
' once. Option Compare Text makes every = string comparison here case-insensitive, including those
' inside lambdas.
Option Compare Text

Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.IO
Imports DevExpress.AI
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.DashboardWin.ActionResults
Imports DevExpress.XtraBars
Imports Newtonsoft.Json

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost
    Implements IVisualizeDesignerRequestPublicationHost
    Implements IVisualizeDesignerProgressHost
    Implements IVisualizeDesignerBridgitHost
    Implements IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' A null snapshot does nothing. Otherwise the runtime state is applied first, then tab page
    ''' selections, then the selected item, and the designer is refreshed at the end.
    ''' </summary>
    Private Sub RestoreVisualizeDesignerSelection(snapshot As VisualizeDesignerDashboardSnapshot)
        If snapshot IsNot Nothing Then
            If snapshot.RuntimeState IsNot Nothing Then
                Dim state As New DashboardState
                ' RuntimeState holds the state as XML, so it is parsed into a DashboardState
                ' before it is applied to the designer.
                state.LoadFromXml(snapshot.RuntimeState)
                DashboardDesigner1.SetDashboardState(state)
            End If

            ' Each entry maps a tab container's component name to the component name of its
            ' selected page, and blank page names are skipped. Any exception for one container is
            ' swallowed, so the remaining containers are still restored.
            For Each selectedTabPage As KeyValuePair(Of String, String) In snapshot.SelectedTabPages
                If Not String.IsNullOrWhiteSpace(selectedTabPage.Value) Then
                    Try
                        Dim tabContainer As TabContainerDashboardItem = DashboardDesigner1.Dashboard.Items.Cast(Of DashboardItem)().OfType(Of TabContainerDashboardItem)().FirstOrDefault(Function(item) item.ComponentName = selectedTabPage.Key)
                        If tabContainer IsNot Nothing Then
                            ' SetSelectedTabPage takes an index, so the page name is turned into a
                            ' position. FindIndex returns -1 when no page matches, and the
                            ' selection is then left alone. For example, with pages [Page1, Page2]
                            ' and the value "page2", the index is 1 because comparison ignores
                            ' case.
                            Dim tabPageIndex As Integer = tabContainer.TabPages.Cast(Of DashboardTabPage)().ToList().FindIndex(Function(page) page.ComponentName = selectedTabPage.Value)
                            If tabPageIndex >= 0 Then
                                DashboardDesigner1.SetSelectedTabPage(tabContainer.ComponentName, tabPageIndex)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next

            If Not String.IsNullOrWhiteSpace(snapshot.SelectedItemName) Then
                ' An item name that no longer resolves leaves the current selection unchanged.
                Dim selectedItem As DashboardItem = FindVisualizeDesignerDashboardItem(DashboardDesigner1.Dashboard, snapshot.SelectedItemName)
                If selectedItem IsNot Nothing Then
                    DashboardDesigner1.SelectedDashboardItem = selectedItem
                End If
            End If

            DashboardDesigner1.Refresh()
            ' Pumps pending window messages so the refresh and the new selections are processed
            ' before the caller continues.
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Marks the host unusable for further assistant changes and keeps the reason for later
    ''' messages. A null reason is stored as an empty string, and the event is logged under the
    ''' designer chat id.
    ''' </summary>
    Private Sub SetVisualizeDesignerHostUnhealthy(reason As String)
        designerBridgitHostHealthy = False
        designerBridgitHostFailure = If(reason, "").Trim()
        BridgitChatLogger.LogEvent(designerChatId, "visualize_designer.host_unhealthy", New With {.reason = designerBridgitHostFailure}, "", BridgitChatType.VizDesigner.ToString())
    End Sub

    ''' <summary>
    ''' Returns True for any non-null operation and False only for Nothing, so every real operation
    ''' asks for a data reload.
    ''' </summary>
    Private Shared Function VisualizeDesignerOperationRequiresDataReload(operation As VisualizeDesignerOperation) As Boolean
        Return operation IsNot Nothing
    End Function

    ''' <summary>
    ''' Reattaches in-memory data objects to object data sources by name. Only
    ''' DashboardObjectDataSource entries are considered, and the first name match wins, ignoring
    ''' case. A null binding list counts as empty, bindings with no matching source are skipped, and
    ''' a null dashboard does nothing.
    ''' </summary>
    Private Shared Sub RestoreVisualizeDesignerDataSourceBindings(dashboard As Dashboard, bindings As IEnumerable(Of VisualizeDesignerDataSourceBinding))
        If dashboard IsNot Nothing Then
            For Each binding As VisualizeDesignerDataSourceBinding In If(bindings, Enumerable.Empty(Of VisualizeDesignerDataSourceBinding)())
                Dim dataSource As DashboardObjectDataSource = dashboard.DataSources.Cast(Of IDashboardDataSource)().OfType(Of DashboardObjectDataSource)().FirstOrDefault(Function(source) source.Name = binding.Name)
                If dataSource IsNot Nothing Then
                    dataSource.DataSource = binding.Value
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Undoes the last assistant build using the designerUndoSnapshots stack. The top snapshot is
    ''' popped only after it is restored and confirmed, so every early return leaves the stack
    ''' unchanged.
    ''' </summary>
    Private Function RestoreLastVisualizeDesignerSnapshot() As VisualizeDesignerApplyResult
        If designerUndoSnapshots.Count = 0 Then
            Return New VisualizeDesignerApplyResult With {.Success = False, .ErrorMessage = "there is no earlier Bridgit dashboard build to restore."}
        End If

        Dim currentDashboard As Dashboard = DashboardDesigner1?.Dashboard
        If currentDashboard Is Nothing Then
            Return New VisualizeDesignerApplyResult With {.Success = False, .ErrorMessage = "no dashboard is loaded in Visualize Designer."}
        End If

        Dim snapshot As VisualizeDesignerDashboardSnapshot = designerUndoSnapshots.Peek()
        ' The snapshot must belong to this exact Dashboard instance, and the recorded revision
        ' must equal the current one. Any later manual edit changes the revision, so the undo is
        ' refused as stale rather than overwriting that work.
        If Not ReferenceEquals(snapshot.DashboardReference, currentDashboard) OrElse snapshot.ExpectedContentRevision <> GetVisualizeDesignerStateRevision().Revision Then
            Return New VisualizeDesignerApplyResult With {.StaleState = True, .ErrorMessage = "The dashboard was edited after the last Bridgit change. Undo was not applied because it would overwrite later edits."}
        End If

        ' A cancellation raised here propagates before anything has been modified.
        EnsureVisualizeDesignerTransactionActive(currentDashboard)
        ' Captured so that a restore interrupted by cancellation can be rolled back to what the
        ' user saw before the undo.
        Dim baseline As VisualizeDesignerDashboardSnapshot = CaptureVisualizeDesignerSnapshot(currentDashboard)
        ' When the restore cannot be applied and verified, the host is reported unhealthy and the
        ' snapshot stays on the stack.
        If Not RestoreVisualizeDesignerSnapshot(currentDashboard, snapshot) Then
            Return New VisualizeDesignerApplyResult With {.Success = False, .HostHealthy = False, .StateRevision = GetVisualizeDesignerStateRevision().Revision, .ErrorMessage = "the previous dashboard state could not be restored and verified. Bridgit dashboard changes are disabled until Visualize Designer is reopened."}
        End If

        ' Checks again after restoring. On cancellation the baseline is put back and the exception
        ' is rethrown, so the caller sees a cancelled undo with an unchanged dashboard. If the
        ' baseline itself cannot be restored, an unhealthy result is returned instead of throwing.
        Try
            EnsureVisualizeDesignerTransactionActive(currentDashboard)
        Catch ex As OperationCanceledException
            If RestoreVisualizeDesignerSnapshot(currentDashboard, baseline) Then
                Throw
            End If
            Return New VisualizeDesignerApplyResult With {.HostHealthy = False, .ErrorMessage = "The interrupted undo could not restore its baseline. Reopen Visualize Designer before further Bridgit changes."}
        End Try

        ' The restore changed the revision, so the next snapshot's expected revision is
        ' re-stamped. Without this, the following undo would be rejected as stale.
        designerUndoSnapshots.Pop()
        If designerUndoSnapshots.Count > 0 Then
            designerUndoSnapshots.Peek().ExpectedContentRevision = GetVisualizeDesignerStateRevision().Revision
        End If
        ' The asterisk in the title marks the form as having unsaved changes.
        Text = "Visualize*"
        Return New VisualizeDesignerApplyResult With {.Success = True, .AppliedOperationCount = 1, .StateRevision = GetVisualizeDesignerStateRevision().Revision, .StatusMarkdown = "Restored the dashboard to its state before the last Bridgit build."}
    End Function

    ''' <summary>
    ''' Chooses the spoken reply. On success with no warning, or with the warning's speech
    ''' suppressed, it uses the contract's trimmed voiceCompletion and falls back to a default
    ''' sentence when that is blank. A non-blank warning that is not suppressed gives the warning
    ''' sentence instead. On failure, an unknown commit outcome or an unhealthy host gives the
    ''' cautionary reply; otherwise it gives the plain "stayed the same" reply.
    ''' </summary>
    Private Shared Function BuildVisualizeDesignerVoiceResultText(contract As VisualizeDesignerAssistantContract, result As VisualizeDesignerApplyResult) As String
        Dim resultText As String
        If result.Success Then
            resultText = If(String.IsNullOrWhiteSpace(result.PostCommitWarning) OrElse result.SuppressPostCommitWarningSpeech, If(contract?.voiceCompletion, "").Trim(), "The design was updated with a warning; check the Designer before continuing.")
            If String.IsNullOrWhiteSpace(resultText) Then
                resultText = "Done — the dashboard is updated."
            End If
        Else
            resultText = If(result.CommitOutcomeUnknown OrElse Not result.HostHealthy, "I couldn't confirm the final design state. Check the Designer before retrying; I haven't submitted another change.", "I couldn't make that change, so the dashboard stayed the same.")
        End If
        Return resultText
    End Function

    ''' <summary>
    ''' Cleanup runs only for a non-preview form. It removes this form from the voice queue and the
    ''' registry under its chat id, clears candidates, releases the dock, switches the main form's
    ''' navigation back to the view item, and disposes the designer.
    ''' </summary>
    Private Sub Visualize_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Not isBridgitPreview Then
            DesignerVoiceWorkflowQueue.RemoveOwner(designerChatId, Me)
            ClearVisualizeDesignerCandidates()
            VisualizeDesignerBridgitRegistry.Remove(designerChatId, Me)
            ReleaseStandaloneBridgitDockIfOpen()
            My.Forms.VDMMain.NavBarMain.SelectedItem = My.Forms.VDMMain.NavBarItemView
            DashboardDesigner1.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Preview forms skip all setup. Any exception in the block is logged and skips assigning the
    ''' dashboard, so the designer keeps whatever dashboard it already had.
    ''' </summary>
    Private Sub Visualize_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not isBridgitPreview Then
            Try
                SetupBridgitDesignerEntryPoint()
                Opened = False
                InitializePivotAutoWidthRibbonItem()

                GlobalVars.Usage.VisualizeDesigner += 1
                DashboardBarAndDockingController1.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Skin

                DashboardBarAndDockingController1.LookAndFeel.SkinName = DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel.ActiveSkinName
                DashboardDesigner1.LookAndFeel.SetSkinStyle(4)
                DashboardDesigner1.LookAndFeel.SkinName = DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel.ActiveSkinName
                DashboardDesigner1.AllowInspectAggregatedData = True
                DashboardDesigner1.AllowInspectRawData = True

                'refresh data will be done in the background as necessary
                DashboardDesigner1.AsyncMode = True

                Select Case System.Windows.Forms.Application.ProductName
                    Case "Ontario Reports™"
                        Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                    Case "Analytics"
                        Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                    Case Else
                        Me.Icon = AppResources.VDMv7
                End Select
                DashboardDesigner1.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadAsIs


                Dim _Dashboard As Dashboard
                _Dashboard = New Dashboard

                Dim aView As ViewInfo = GlobalVars.RunInfo.ReturnView
                Dim aStreamWriter As StreamWriter


                ' When the view carries saved dashboard lines, they are written one per line to
                ' AppData\TMP<ProcessID>.TXT so that LoadFromXml can read them from a path.
                If aView.Visualize.Count > 0 Then

                    'Write XML to a file
                    aStreamWriter = New StreamWriter(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")

                    For i As Integer = 0 To aView.Visualize.Count - 1
                        aStreamWriter.WriteLine(aView.Visualize(i))
                    Next

                    aStreamWriter.Close()

                    Try

                        'use start method which DevExpress mandates
                        DevExpress.Utils.DeserializationSettings.InvokeTrusted(
                        Sub()
                            ' A load failure is logged. VisualizeOpened stays False and the
                            ' code continues with the empty Dashboard.
                            _Dashboard.LoadFromXml(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
                        End Sub)
                        ' Reached only when LoadFromXml returns without throwing.
                        VisualizeOpened = True
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error opening Visualize. " & ex.Message, False, "", "Error",
                                            3316, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                    Finally
                        ' The temp file is deleted whether or not the load succeeded.
                        Kill(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
                    End Try


                    ' The open file's name takes precedence, and the view name is used only when
                    ' that name is empty.
                    Dim aViewName As String = GlobalVars.CQVFileName

                    If aViewName = "" Then
                        aViewName = aView.ViewName
                    End If

                    ' The extension chooses the RefreshData flags, ignoring case. .VDM gives
                    ' (False, False). .VDMV gives (True, True) when VoVOption is "BuildDataSet"
                    ' and (True, False) otherwise. Any other extension gives (False, False). For
                    ' example, "Sales.vdmv" with BuildDataSet calls RefreshData(True, True, ...).
                    If Path.GetExtension(aViewName).ToUpper = ".VDM" Then
                        _Dashboard = RefreshData(False, False, _Dashboard)
                    ElseIf Path.GetExtension(aViewName).ToUpper = ".VDMV" Then
                        If aView.VoVOption = "BuildDataSet" Then
                            _Dashboard = RefreshData(True, True, _Dashboard)
                        Else
                            _Dashboard = RefreshData(True, False, _Dashboard)
                        End If
                    Else
                        _Dashboard = RefreshData(False, False, _Dashboard)
                    End If

                Else

                    ' Uses the same mapping as above but always reads CQVFileName. An empty name
                    ' has an empty extension and falls through to RefreshData(False, False, ...).
                    If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                        _Dashboard = RefreshData(False, False, _Dashboard)
                    ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                        If aView.VoVOption = "BuildDataSet" Then
                            _Dashboard = RefreshData(True, True, _Dashboard)
                        Else
                            _Dashboard = RefreshData(True, False, _Dashboard)
                        End If
                    Else
                        _Dashboard = RefreshData(False, False, _Dashboard)
                    End If

                End If


                ' Walks backwards so that RemoveAt does not shift indexes that have not been
                ' visited yet. Any dashboard parameter whose name equals a normalized view
                ' parameter name is removed, so the loop below does not add duplicates. For
                ' example, "?Start Date (UTC)" normalizes to "Start_Date_UTC".
                For i As Integer = _Dashboard.Parameters.Count - 1 To 0 Step -1

                    For j As Integer = 0 To aView.Parameters.Count - 1
                        Dim aParam As String = aView.Parameters(j).Name.Replace("?", "")
                        aParam = aParam.Replace(" ", "_")
                        aParam = aParam.Replace("(", "")
                        aParam = aParam.Replace(")", "")
                        If _Dashboard.Parameters(i).Name = aParam Then
                            _Dashboard.Parameters.RemoveAt(i)
                            Exit For
                        End If
                    Next

                Next

                ' Each view parameter is appended as a new DashboardParameter under the same
                ' normalized name used for removal above.
                For i As Integer = 0 To aView.Parameters.Count - 1

                    Dim aParam As ViewParameter = aView.Parameters(i)

                    Dim dParam As New DashboardParameter
                    Dim aParam1 As String = aParam.Name.Replace("?", "")
                    aParam1 = aParam1.Replace(" ", "_")
                    aParam1 = aParam1.Replace("(", "")
                    aParam1 = aParam1.Replace(")", "")
                    dParam.Name = aParam1


                    ' A DataType not listed here still adds the parameter, but with only its name
                    ' set.
                    Select Case aParam.DataType
                        ' "None" and "String" both become string parameters with single quotes and
                        ' percent signs stripped, so "'%abc%'" becomes "abc".
                        Case "None"
                            dParam.Type = GetType(String)
                            dParam.Value = aParam.Value.Replace("'", "")
                            dParam.Value = dParam.Value.Replace("%", "")


                        Case "String"
                            dParam.Type = GetType(String)
                            dParam.Value = aParam.Value.Replace("'", "")
                            dParam.Value = dParam.Value.Replace("%", "")

                        Case "DateTime"
                            dParam.Type = GetType(Date)
                            Try
                                ' The implicit conversion from string to Date throws on text it
                                ' cannot parse. The failure is logged, and the parameter is still
                                ' added with type Date and no value.
                                Dim aValue As Date = aParam.Value.Replace("'", "")
                                dParam.Value = aValue
                            Catch ex As Exception
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error setting parameter value. " & ex.Message, False, "", "Error",
                                                    3315, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
                            End Try

                        ' For Decimal and Integer, the single-quote-stripped text is assigned as
                        ' the value.
                        Case "Decimal"
                            dParam.Type = GetType(Decimal)
                            dParam.Value = aParam.Value.Replace("'", "")

                        Case "Integer"
                            dParam.Type = GetType(Integer)
                            dParam.Value = aParam.Value.Replace("'", "")
                    End Select

                    _Dashboard.Parameters.Add(dParam)

                Next

                ' The designer receives the dashboard only after data refresh and parameter
                ' rebuilding have both completed.
                DashboardDesigner1.Dashboard = _Dashboard
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error opening Visualize. " & ex.Message, False, "", "Error",
                                                    3316, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs only once, because an existing item returns early. The new check item copies its image
    ''' from the grid auto-fit item and is added to the pivot layout group with a group separator;
    ''' its initial state is then synced to the current selection.
    ''' </summary>
    Private Sub InitializePivotAutoWidthRibbonItem()
        If pivotAutoWidthBarItem IsNot Nothing Then Return

        pivotAutoWidthBarItem = New BarCheckItem(RibbonControl1.Manager) With {
            .Caption = "AutoFit To Contents",
            .Name = "PivotAutoWidthBarItem",
            .Id = RibbonControl1.Manager.GetNewItemId(),
            .Hint = "Auto-size pivot columns to visible values",
            .RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        }
        pivotAutoWidthBarItem.ImageOptions.Assign(GridAutoFitToContentsColumnWidthModeBarItem1.ImageOptions)
        RibbonControl1.Items.Add(pivotAutoWidthBarItem)
        PivotLayoutRibbonPageGroup1.ItemLinks.Add(pivotAutoWidthBarItem, True)
        AddHandler pivotAutoWidthBarItem.CheckedChanged, AddressOf PivotAutoWidthBarItem_CheckedChanged
        SyncPivotAutoWidthRibbonItem()
    End Sub

    ''' <summary>
    ''' The guard ignores changes made by SyncPivotAutoWidthRibbonItem itself. When the selection is
    ''' not a pivot, the toggle is reset instead of stored. Otherwise the setting is saved on the
    ''' item and applied to its cached control, and the form is marked dirty only after opening and
    ''' outside preview.
    ''' </summary>
    Private Sub PivotAutoWidthBarItem_CheckedChanged(sender As Object, e As ItemClickEventArgs)
        If syncingPivotAutoWidthBarItem Then Return

        Dim pivotItem = TryCast(DashboardDesigner1.SelectedDashboardItem, PivotDashboardItem)
        If pivotItem Is Nothing Then
            SyncPivotAutoWidthRibbonItem()
            Return
        End If

        VisualizePivotAutoWidthService.SetAutoWidthEnabled(pivotItem, pivotAutoWidthBarItem.Checked)
        ApplyPivotAutoWidthToCachedControl(pivotItem.ComponentName)
        If Opened AndAlso Not isBridgitPreview Then
            Text = "Visualize*"
            GlobalVars.ChangesMade()
        End If
    End Sub

    ''' <summary>
    ''' The toggle is enabled only while a pivot item is selected, and its check state mirrors that
    ''' item's stored setting. The flag is cleared in Finally, so an exception cannot leave user
    ''' toggles ignored.
    ''' </summary>
    Private Sub SyncPivotAutoWidthRibbonItem()
        If pivotAutoWidthBarItem Is Nothing Then Return

        Dim pivotItem = TryCast(DashboardDesigner1.SelectedDashboardItem, PivotDashboardItem)
        syncingPivotAutoWidthBarItem = True
        Try
            pivotAutoWidthBarItem.Enabled = pivotItem IsNot Nothing
            pivotAutoWidthBarItem.Checked = pivotItem IsNot Nothing AndAlso VisualizePivotAutoWidthService.IsAutoWidthEnabled(pivotItem)
        Finally
            syncingPivotAutoWidthBarItem = False
        End Try
    End Sub

    ''' <summary>
    ''' Applies the setting only if a control for that item name is already cached; otherwise
    ''' nothing happens until the control is next reported.
    ''' </summary>
    Private Sub ApplyPivotAutoWidthToCachedControl(dashboardItemName As String)
        If String.IsNullOrWhiteSpace(dashboardItemName) Then Return

        Dim pivotControl As DevExpress.XtraPivotGrid.PivotGridControl = Nothing
        If pivotControlsByDashboardItem.TryGetValue(dashboardItemName, pivotControl) Then
            Dim dashboardItem = VisualizePivotAutoWidthService.FindDashboardItem(DashboardDesigner1.Dashboard, dashboardItemName)
            VisualizePivotAutoWidthService.ApplyFromDashboardItem(pivotControl, dashboardItem)
        End If
    End Sub

    ''' <summary>
    ''' Caches the pivot control under its item name, replacing any earlier entry, so later toggles
    ''' reach the live grid. Items without a pivot grid are ignored.
    ''' </summary>
    Private Sub ApplyPivotAutoWidthToDashboardItemControl(e As DevExpress.DashboardWin.DashboardItemControlEventArgs)
        If e Is Nothing OrElse e.PivotGridControl Is Nothing Then Return

        pivotControlsByDashboardItem(e.DashboardItemName) = e.PivotGridControl
        Dim dashboardItem = VisualizePivotAutoWidthService.FindDashboardItem(DashboardDesigner1.Dashboard, e.DashboardItemName)
        VisualizePivotAutoWidthService.ApplyFromDashboardItem(e.PivotGridControl, dashboardItem)
    End Sub

End Class
