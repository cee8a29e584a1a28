' Refreshes a report view and resets the designer pages. Before each search, RefreshVDMView saves
' the current grid, pivot and chart layouts. It then settles parameter values according to the run
' type (scheduler, view of views, or interactive), may re-import database-file tables, and finally
' calls SearchVDMView, either directly or after the parameter wizard. The reset handler chooses
' what to clear from the selected navigation page. All of this works through the shared state in
' GlobalVars.RunInfo. Option Compare Text makes "=" and Select Case string comparisons
' case-insensitive, so a run type of "scheduler" matches "Scheduler".
Option Compare Text

Imports System.IO
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraTreeList
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.DependencyInjection

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Const LinkingFieldFilterDelayMilliseconds As Integer = 200

    ''' <summary>
    ''' The pivot preview and these four tree lists form the cube designer that ResetCubeTL empties
    ''' together.
    ''' </summary>
    Friend WithEvents PivotCubePreview As DevExpress.XtraPivotGrid.PivotGridControl
    Friend WithEvents TLMeasures As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLColumnGroups As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLRowGroups As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLCubeFilter As DevExpress.XtraTreeList.TreeList

    ''' <summary>
    ''' Reads a view file line by line and loads the expression settings it declares into
    ''' GlobalVars.RunInfo.View. Each line is split on "!!" and the piece after the first separator
    ''' selects the action. Any exception, including a missing file, is caught and the method
    ''' returns with the view only partly filled.
    ''' </summary>
    Private Sub GetFormulaAndExpressionParametersForVoV(ViewName As String)
        ' The flag is set before the file is read, so it stays True even when reading fails.
        GlobalVars.VoVParametersProcessed = True
        ' A details or summary name is reduced to its base path, so "C:\V\Sales_Details" and
        ' "C:\V\Sales_Summary" both read "C:\V\Sales".
        If (ViewName.EndsWith("_Details")) Then
            ViewName = ViewName.Substring(0, ViewName.Length - "_Details".Length)
        ElseIf (ViewName.EndsWith("_Summary")) Then
            ViewName = ViewName.Substring(0, ViewName.Length - "_Summary".Length)
        End If
        Try
            ' Only a name that is exactly one space skips the read.
            If ViewName <> " " Then
                GlobalVars.LoadedView = ViewName
                Dim index As Integer = 0
                Dim fileread() As String = System.IO.File.ReadAllLines(ViewName)
                Dim alFileText As New ArrayList
                Dim stCount As Integer = fileread.Length
                For Each s As String In fileread
                    alFileText.Add(s)
                Next
                While index < stCount
                    Dim strArr() As String = Split(alFileText(index), "!!")
                    ' Lines with fewer than two "!!" separators yield at most two pieces and are
                    ' ignored.
                    If strArr.Count > 2 Then
                        Select Case strArr(1)
                            Case "Expression"
                                ' The line "!!Expression!!Margin!!D!!S!!E!!Decimal" becomes
                                ' "Margin!!D!!S!!E!!Decimal" after the tag is removed, giving
                                ' name, detail, summary, expression and data type at indexes 0 to
                                ' 4.
                                Dim strArr2() As String = Split(alFileText(index).ToString.Replace("!!Expression!!", ""), "!!")
                                Dim Exp As New VDMExpression
                                Exp.Name = strArr2(0)
                                Exp.DetailExpression = strArr2(1)
                                Exp.SummaryExpression = strArr2(2)
                                Exp.Expression = strArr2(3)
                                Exp.DataType = strArr2(4)
                                GlobalVars.RunInfo.View.EmbededExpressions.Add(Exp)
                            Case "EmbedExpressions"
                                ' Any value other than "True" (matched case-insensitively) turns
                                ' embedding off.
                                If strArr(2) = "True" Then
                                    GlobalVars.RunInfo.View.EmbedExpressions = True
                                Else
                                    GlobalVars.RunInfo.View.EmbedExpressions = False
                                End If
                            Case "ReportFields"
                                ' The EmbedExpressions flag is read at the moment each
                                ' ReportFields line is met. The EmbedExpressions line must
                                ' therefore come earlier in the file to affect where these
                                ' expressions are loaded from.
                                If strArr(2).StartsWith("@VDMEX.") Then
                                    Try
                                        If GlobalVars.RunInfo.View.EmbedExpressions Then
                                            Dim expressionSplit As String()
                                            ' "@VDMEX.Margin" splits into "@VDMEX" and "Margin",
                                            ' and the name at index 1 is looked up in the view. A
                                            ' name containing another dot is cut at that dot.
                                            expressionSplit = Split(strArr(2), ".", , CompareMethod.Text)
                                            GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, expressionSplit(1))
                                        Else
                                            ' The file path is the formulas directory, then the
                                            ' database of the expressions connection, then "\",
                                            ' then the bare name with ".vdmex" appended, so
                                            ' "@VDMEX.Margin" resolves to
                                            ' <dir><database>\Margin.vdmex.
                                            GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, strArr(2))) & "\" & strArr(2).ToString.Replace("@VDMEX.", "") & ".vdmex", strArr(2).ToString.Replace("@VDMEX.", ""))
                                        End If
                                    Catch ex As Exception
                                        ' A missing expression is logged only as a warning, and
                                        ' the loop goes on with the next line.
                                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Could not find expression: " & strArr(2), False, "GetFormulaAndExpressionParametersForVoV - VDMMain", "Warning", 200, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                                    End Try
                                End If
                            Case Else
                                'Do Nothing
                        End Select
                    End If
                    index = index + 1
                End While
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs one search. It marks the search as in progress, saves layouts, resolves parameters, and
    ''' then calls SearchVDMView, except when the parameter wizard is shown as a dialog.
    ''' </summary>
    Public Sub RefreshVDMView()
        GlobalVars.AppConnections.SearchInProgress = True
        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.ReturnView.ViewName, "Search Initiated.", False, "RefreshVDMView", "Info", 1000, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        ' Layouts are saved only when there is data to save and the auto scheduler is off. "And"
        ' evaluates both operands.
        If dvgReportResults.MainView.DataRowCount > 0 And chkAutoSchedulerEnable.Checked = False Then
            SaveDetailsDvgStream()
        End If
        If dvgSummary.MainView.DataRowCount > 0 And chkAutoSchedulerEnable.Checked = False Then
            SaveSummaryDvgStream()
        End If
        If pvtDetails.DataSource IsNot Nothing And chkAutoSchedulerEnable.Checked = False Then
            SavePivotStream()
        End If
        ' The chart layout is saved on every refresh, with no data or scheduler check.
        SaveChartStream()
        ViewReview()
        ' ParametersUsed is always evaluated first. When it finds no enabled parameter, it also
        ' clears the parameters marked ResetOnSearch.
        If ParametersUsed() AndAlso (GlobalVars.RunInfo.WebAPI = False) Then
            If GlobalVars.RunInfo.Type = "Scheduler" Then
                ' Scheduled runs take the parameters stored with the job and skip the wizard.
                GlobalVars.RunInfo.View.Parameters = GlobalVars.RunInfo.SchedulerJob.Job.Parameters
                SearchVDMView()
            ElseIf GlobalVars.RunInfo.Type = "VoV" Then
                If GlobalVars.RunInfo.Schedule Or GlobalVars.RunInfo.MasterJob Then
                    GlobalVars.RunInfo.View.Parameters = GlobalVars.RunInfo.SchedulerJob.Job.Parameters
                    GlobalVars.RunInfo.VoV.Parameters = GlobalVars.RunInfo.SchedulerJob.Job.Parameters
                Else
                    ' Each view parameter is replaced by the first view-of-views parameter with
                    ' the same name. View parameters without a match keep their own values. For
                    ' example, view [Region, Year] with VoV [Year] replaces only Year.
                    For index = 0 To GlobalVars.RunInfo.View.Parameters.Count - 1
                        For index2 = 0 To GlobalVars.RunInfo.VoV.Parameters.Count - 1
                            If GlobalVars.RunInfo.View.Parameters.Item(index).Name = GlobalVars.RunInfo.VoV.Parameters.Item(index2).Name Then
                                GlobalVars.RunInfo.View.Parameters.Item(index) = GlobalVars.RunInfo.VoV.Parameters.Item(index2)
                                Exit For
                            End If
                        Next
                    Next
                End If
                SearchVDMView()
            ElseIf GlobalVars.HasSavedData = False Then
                Dim conDataFiles As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
                ' The re-import applies only when the selected connection is the one named
                ' "Database Files".
                If conDataFiles IsNot Nothing AndAlso conDataFiles.ConnectionName = "Database Files" Then
                    Dim currentView As ViewInfo = GlobalVars.RunInfo.View
                    For index = 0 To currentView.ReportTables.Count - 1
                        If currentView.ReportTables(index).Connection = "Database Files" Then
                            Dim currentDataFile As FileTable = GetFileTable(currentView.ReportTables(index).TableName)
                            conDataFiles.DataFileInfo = currentDataFile
                            ' A table is refreshed only when its file asks for it and a SQL
                            ' database is configured.
                            If currentDataFile.RefreshOnViewSearch AndAlso GlobalVars.VDMSettings.SQLDatabase <> "" Then
                                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Refresh On View search is enabled for:" & currentView.ReportTables(index).TableName & ". Refreshing table.", False, "", "Info", 50116, conDataFiles, Nothing)
                                If currentDataFile.Templates <> "" Then
                                    GlobalVars.TemplatesRun.Add(currentDataFile.Templates)    'add the template to the templates run, so we can add the unmapped columns decoded etc during template
                                End If
                                ' Structured-import validation applies only to files that are
                                ' neither JSON nor templates. A failure is logged and thrown,
                                ' which ends the whole refresh before any table is cleared.
                                If Not currentDataFile.JSONFile AndAlso Not currentDataFile.Template AndAlso Not currentDataFile.ValidateStructuredImport() Then
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Critical database file validation failure during Refresh On View Search for '" & currentView.ReportTables(index).TableName & "'. " & GlobalVars.DataFileToTableError, False, "RefreshDatabaseFileOnViewSearch", "Error", 51923, conDataFiles, Nothing)
                                    Throw New InvalidDataException(GlobalVars.DataFileToTableError)
                                End If
                                ' The shared error text is cleared first, so an older message
                                ' cannot make the check after the import fail.
                                GlobalVars.DataFileToTableError = ""
                                currentDataFile.ImportFileToTable()
                                If GlobalVars.DataFileToTableError <> "" Then
                                    Throw New InvalidDataException(GlobalVars.DataFileToTableError)
                                End If

                                ' The table is cleared only after the import succeeded, so a
                                ' failed import leaves the existing rows in place; the clearing
                                ' is committed only with a successful insert.
                                Using tran As SqlTransaction = CType(conDataFiles.DConnection.Connection, SqlConnection).BeginTransaction()
                                    GlobalVars.ClearDBFileTable(CType(conDataFiles.DConnection.Connection, SqlConnection), currentView.ReportTables.Item(index).TableName, tran)

                                    ' When InsertRecords returns False, the transaction is
                                    ' disposed without a commit, so SqlClient rolls back the clear
                                    ' along with it.
                                    If InsertRecords(currentDataFile.Name, currentDataFile, CType(conDataFiles.DConnection.Connection, SqlConnection), tran) Then tran.Commit()
                                End Using
                            End If
                        End If
                    Next
                End If
                ' InitializeWizard decides whether there is anything to ask. If not, the search
                ' runs here; otherwise the dialog is shown and this method does not call
                ' SearchVDMView.
                Dim Wizard As New ParameterWizard
                Wizard.CurrentReport = GlobalVars.RunInfo.ReturnView
                Wizard.InitializeWizard()
                If Wizard.ClosedNoParameters Then
                    Wizard.Dispose()
                    Wizard = Nothing
                    ' The wait form is shown only for API runs, because an interactive user has
                    ' already answered the wizard.
                    If GlobalVars.RunningAPI Then
                        SplashScreenManager1.ShowWaitForm()
                        SplashScreenManager1.SetWaitFormCaption("Retrieving Data")
                        SplashScreenManager1.SetWaitFormDescription("")
                    End If
                    SearchVDMView()
                Else
                    Wizard.ShowDialog()
                    Wizard.Dispose()
                End If
            Else
                SearchVDMView()
            End If
        Else
            ' With no parameters, the wait form appears only for API runs that have no web session
            ' ID.
            If GlobalVars.RunningAPI And GlobalVars.WebAPISessionID = "" Then
                SplashScreenManager1.ShowWaitForm()
                SplashScreenManager1.SetWaitFormCaption("Retrieving Data")
                SplashScreenManager1.SetWaitFormDescription("")
            End If
            SearchVDMView()
        End If
    End Sub
    ''' <summary>
    ''' Returns True at the first enabled parameter of the current view. Otherwise it returns the
    ''' default False, after clearing value, IN list and previous item on each ResetOnSearch
    ''' parameter, except in web API and scheduler runs.
    ''' </summary>
    Private Function ParametersUsed() As Boolean
        Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView()
        For index = 0 To CurrentView.Parameters.Count - 1
            If CurrentView.Parameters(index).Enabled Then
                Return True
            End If
        Next
        If GlobalVars.RunInfo.WebAPI = False AndAlso GlobalVars.RunInfo.Type <> "Scheduler" Then
            For Each prm As ViewParameter In CurrentView.Parameters
                If prm.ResetOnSearch Then
                    prm.Value = ""
                    prm.INTempList = New List(Of String)
                    prm.PreviousVariableItem = ""
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Resets whatever the selected navigation page edits. It first logs a new-report event when
    ''' the builder chat carries an ID.
    ''' </summary>
    Private Sub ResetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetToolStripMenuItem.ItemClick

        ' A missing chat control, or a Tag that is not a string, gives an empty ID, so nothing is
        ' logged.
        Dim bridgitChatId As String = If(TryCast(builderAiChat?.Tag, String), "")
        If Not String.IsNullOrWhiteSpace(bridgitChatId) Then
            BridgitChatLogger.LogEvent(bridgitChatId, "reportbuilder.new_report_requested", New With {.home_new = TryCast(NavigationFrameMain.SelectedPage, Control)?.Name}, "", BridgitChatType.ReportBuilder.ToString())
        End If

        If NavigationFrameMain.SelectedPage Is NavPageFormulas Then
            ResetFormFormulas()
        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then
            ' With unsaved changes, Yes saves and resets only if the save dialog was not canceled,
            ' and No resets without saving. Any other answer leaves the page unchanged.
            If GlobalVars.ViewChangesMade = True Then
                Dim Result As System.Windows.Forms.DialogResult
                Result = ShowSaveChangesPrompt(True)
                If Result = DialogResult.Yes Then
                    iSave.PerformClick()
                    If GlobalVars.SaveFileDialogCanceled = False Then
                        GlobalVars.GroupTotalsInfo.Clear()
                        ResetFormVoVBuilder()
                    End If
                ElseIf Result = DialogResult.No Then
                    GlobalVars.GroupTotalsInfo.Clear()
                    ResetFormVoVBuilder()
                End If
            Else
                GlobalVars.GroupTotalsInfo.Clear()
                ResetFormVoVBuilder()
            End If

        ElseIf NavigationFrameMain.SelectedPage Is NavPageAutoScheduler Then
            'Do nothing
        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob Then
            ResetFormMasterJob()
        ElseIf NavigationFrameMain.SelectedPage Is NavPageProfiles Then
            If NavFrameProfiles.SelectedPage Is NavPageEmail Then
                ResetEmailForm()
            Else
                ' Profile pages other than email clear the scheduler's SQL connection fields.
                txtPortSQLScheduler.Text = ""
                txtServerSQLScheduler.Text = ""
                txtDatabaseSQLScheduler.Text = ""
                txtUsernameSQLScheduler.Text = ""
                txtPasswordSQLScheduler.Text = ""
                chkTrustedScheduler.Checked = False
                ChkSQLEncryptConnectionScheduler.Checked = False
                ChkTrustServerCertificateScheduler.Checked = False
            End If
        Else
            ' Resetting is refused while Finished Reports is open, so its unsaved edits are not
            ' lost.
            If FinishedReporting.Visible Then
                XtraMessageBox.Show("Please save your changes in Finished Reports and close Finished Reports before resetting this view.")
            Else
                If GlobalVars.ViewChangesMade = True Then
                    Dim Result As System.Windows.Forms.DialogResult
                    Result = ShowSaveChangesPrompt(False)
                    If Result = DialogResult.Yes Then
                        iSave.PerformClick()
                        If GlobalVars.SaveFileDialogCanceled = False Then
                            ResetFormAll("new_report_requested")
                        End If
                    ElseIf Result = DialogResult.No Then 'reset anyway
                        ResetFormAll("new_report_requested")
                    End If ' cancel do nothing
                Else
                    ResetFormAll("new_report_requested")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Empties the cube designer. The pivot's data source is detached before its fields are
    ''' cleared.
    ''' </summary>
    Public Sub ResetCubeTL()
        TLMeasures.Nodes.Clear()
        TLRowGroups.Nodes.Clear()
        TLColumnGroups.Nodes.Clear()
        TLCubeFilter.Nodes.Clear()
        PivotCubePreview.DataSource = Nothing
        PivotCubePreview.Fields.Clear()
    End Sub

End Class
