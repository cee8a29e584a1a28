' Handles part of the main ribbon form's work on searching views and navigating between pages.
' RefreshVDMView clears old results and builds the SQL criteria. It then picks a search path by
' view type (async, sync or interactive with a parameter wizard) before calling SearchVDMView,
' using ValidateVDMSearch to find out whether any enabled parameters exist. ProcessJobPostAction
' sends emails and runs post-commands once a scheduled job ends, and CheckAndLoadAnimations reads
' a comma-separated script into the current view's expression settings. ReturnToLastFrame runs the
' reset menu item according to the selected navigation page, offering to save first. Option
' Compare Text makes the = and Select Case string tests case-insensitive.
Option Compare Text

Imports DevExpress.XtraRichEdit.Layout.Engine
Imports DevExpress.XtraRichEdit.Fields
Imports DevExpress.XtraEditors
Imports System.IO
Imports DevExpress.LookAndFeel
Imports VDM.VDMLicensingService
Imports NAudio.Wave


Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Cube designer controls; ResetCubeTL empties all five of them together.
    ''' </summary>
    Friend WithEvents PivotCubePreview As DevExpress.XtraPivotGrid.PivotGridControl
    Friend WithEvents TLMeasures As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLColumnGroups As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLRowGroups As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLCubeFilter As DevExpress.XtraTreeList.TreeList
    ''' <summary>
    ''' Scheduler SQL connection options, cleared with the other scheduler SQL fields when the reset
    ''' item is used on the profiles page.
    ''' </summary>
    Friend WithEvents ChkTrustServerCertificateScheduler As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkSQLEncryptConnectionScheduler As DevExpress.XtraEditors.CheckEdit

    ''' <summary>
    ''' For a non-web export, sends attachments and then a summary email carrying the job's error
    ''' state and list. Post-command and PowerShell steps run only when the job had no errors. A web
    ''' export sends only the WR email.
    ''' </summary>
    Private Sub ProcessJobPostAction()
        If Not CurrentView.WebExport Then
            CurrentView.SchedulerJob.Job.SendEmailAttachments()

            Dim sSubject As String = ""
            ' Subject choice: a master job uses the job file name without its extension plus the
            ' resource suffix, so "C:\Jobs\Daily.job" gives "Daily" followed by that text. A job
            ' without a schedule uses the bare name, and otherwise the schedule's own subject is
            ' used.
            If CurrentView.MasterJob Then
                sSubject = IO.Path.GetFileNameWithoutExtension(CurrentView.SchedulerJob.Job.SSJobName) & ResManager.GetString("JobFinished")
            Else
                If CurrentView.SchedulerJob.Schedule Is Nothing Then
                    sSubject = IO.Path.GetFileNameWithoutExtension(CurrentView.SchedulerJob.Job.SSJobName)
                Else
                    sSubject = CurrentView.SchedulerJob.Schedule.Subject
                End If
            End If
            CurrentView.SchedulerJob.Job.SendEmail(sSubject, CurrentView.SchedulerJob.Job.View, CurrentView.SchedulerJob.HadErrors, CurrentView.SchedulerJob.ErrorList)

            If CurrentView.SchedulerJob.HadErrors = False Then
                CurrentView.SchedulerJob.Job.PostCommandProcessing()
                CurrentView.SchedulerJob.Job.PostPowerShellProcessing()
            End If
        Else
            CurrentView.SchedulerJob.Job.SendWREmail()
        End If
    End Sub

    ''' <summary>
    ''' Sets CreateingAnimation before anything else, so the flag is true even when the path turns
    ''' out empty and nothing is read.
    ''' </summary>
    Private Sub CheckAndLoadAnimations(ScriptFile As String)
        CreateingAnimation = True

        ' EndsWith here is a .NET call and stays case-sensitive. Replace removes every occurrence
        ' of the text, so "C:\a\report.qrda" becomes "C:\a\report.", and that resulting path is
        ' the file that gets read.
        If ScriptFile.EndsWith("qrda") Then
            ScriptFile = ScriptFile.Replace("qrda", "")
        ElseIf ScriptFile.EndsWith("qvdma") Then
            ScriptFile = ScriptFile.Replace("qvdma", "")
        End If
        Try
            If Not ScriptFile = "" Then
                AnimationScriptFile = ScriptFile

                Dim TimeLine As String = ""
                Dim Clicks As Integer = 0
                Dim InAnimation As Integer = 0
                Dim AnimationLine As Integer = 0

                ' All lines are copied into an ArrayList and walked by index, one line per pass of
                ' the While loop.
                Dim Lines() As String = System.IO.File.ReadAllLines(ScriptFile)
                Dim LineArray As New ArrayList
                Dim AllLines As Integer = Lines.Length
                Dim AnimationFound As Boolean = False
                For Each LineToAdd As String In Lines
                    LineArray.Add(LineToAdd)
                Next
                While AnimationLine < AllLines
                    ' Field 1 is the command code. Lines with two or fewer fields are skipped, and
                    ' codes other than EE, EEAlways and AAC are ignored.
                    Dim CommandArray() As String = Split(LineArray(AnimationLine), ",", -1, CompareMethod.Text)
                    If CommandArray.Count > 2 Then
                        Select Case CommandArray(1)
                            Case = "EE"
                                ' Drops the command code and rejoins the rest, so
                                ' "Total,EE,True,False,[A]+[B],Decimal" becomes
                                ' "Total,True,False,[A]+[B],Decimal". That gives name, detail
                                ' flag, summary flag, expression and data type. An expression that
                                ' itself contains commas is cut at the first one. A line with too
                                ' few fields, or flags CBool cannot convert, throws into the outer
                                ' Catch, and the remaining lines are not processed.
                                Dim LineCommand As String = CommandArray(0) & "," & String.Join(",", CommandArray, 2, CommandArray.Length - 2)
                                Dim CommandLine() As String = Split(LineCommand, ",", -1, CompareMethod.Text)
                                Dim Expression As New VDMExpression With {.Name = CommandLine(0), .DetailExpression = CBool(CommandLine(1)), .SummaryExpression = CBool(CommandLine(2)), .Expression = CommandLine(3), .DataType = CommandLine(4)}
                                CurrentView.View.EmbededExpressions.Add(Expression)
                            Case = "EEAlways"
                                ' "T" (any case, under Option Compare Text) turns embedding on and
                                ' any other value turns it off. Lines are read in order, so this
                                ' only affects AAC lines that come after it.
                                If CommandArray(2) = "T" Then
                                    CurrentView.View.EmbedExpressions = True
                                Else
                                    CurrentView.View.EmbedExpressions = False
                                End If
                            ' Only values starting with "System." are handled. When embedding is
                            ' on, the part after the first ";" is looked up in the view. Otherwise
                            ' an XML path is built as formulas directory + database + "." + name +
                            ' ".xml", so "System.Margin" gives "<dir><db>.Margin.xml". A failure
                            ' here is reported to the animator, and the loop carries on with the
                            ' next line.
                            Case "AAC"
                                If CommandArray(2).StartsWith("System.") Then
                                    Try
                                        Dim Formula As VDMExpression
                                        If CurrentView.View.EmbedExpressions Then
                                            Dim FormulaLine() As String = Split(CommandArray(2), ";", -1, CompareMethod.Text)
                                            Formula = ReturnFormula(CurrentView.View, FormulaLine(1))
                                        Else
                                            Formula = CreateExpression(AppSettings.DefaultFormulasDirectory & TDataGeneral.ReturnDatabase(ReturnFormulaLocation(CurrentView.View, CommandArray(2))) & "." & CommandArray(2).ToString.Replace("System.", "") & ".xml", CommandArray(2).ToString.Replace("System.", ""))
                                        End If
                                    Catch ex As Exception
                                        WriteToAnimator(CDesigner, CurrentView.View.ViewName, (ResManager.GetString("AF") & CommandArray(2)), False, ResManager.GetString("RedRounded"), ResManager.GetString("FailedExpression"), 200, TDataGeneral.ReturnConnection(TDataGeneral.SelectedConnection))
                                    End Try
                                End If
                        End Select
                    End If

                    AnimationLine += 1
                End While
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Marks a search as in progress and reports it before any clearing. The grids and pivot keep
    ''' their old contents while the auto scheduler checkbox is ticked.
    ''' </summary>
    Public Sub RefreshVDMView()
        TDataGeneral.SearchInProgress = True
        WriteToAnimator(CDesigner, CurrentView.ReturnView.ViewName, ResManager.GetString("SearchingView"), False, ResManager.GetString("GreenArrow"), ResManager.GetString("GreenArrow"), 1000, TDataGeneral.ReturnConnection(TDataGeneral.SelectedConnection))

        If dvgReportResults.MainView.DataRowCount > 0 And chkAutoSchedulerEnable.Checked = False Then
            ClearReportResults()
        End If

        If dvgSummary.MainView.DataRowCount > 0 And chkAutoSchedulerEnable.Checked = False Then
            ClearSummaryResults()
        End If

        If Not pvtDetails.DataSource Is Nothing And chkAutoSchedulerEnable.Checked = False Then
            ClearPivotDetails()
        End If

        ' Criteria and CASE WHEN text are built before validation, so every search path below uses
        ' them.
        BuildSQLCriteria()
        BuildCaseWhen()

        ' True means at least one parameter is enabled. WebAPI views, and views with no enabled
        ' parameters, skip to the direct search in the Else branch.
        If ValidateVDMSearch() = True AndAlso Not CurrentView.WebAPI Then
            If CurrentView.Type = ResManager.GetString("Async") Then
                CurrentView.View.Parameters = CurrentView.SchedulerJob.Job.Parameters
                SearchVDMView()
            Else
                If CurrentView.Type = ResManager.GetString("Sync") Then
                    ' Scheduled or master sync jobs take the job's parameters for both the view
                    ' and the VoV. Otherwise each view parameter is replaced by the first VoV
                    ' parameter with the same name, compared case-insensitively. With view
                    ' parameters A and B and VoV parameter b, only B is replaced.
                    If CurrentView.Schedule = True Or CurrentView.MasterJob = True Then
                        CurrentView.View.Parameters = CurrentView.SchedulerJob.Job.Parameters
                        CurrentView.VoV.Parameters = CurrentView.SchedulerJob.Job.Parameters
                    Else
                        For i As Integer = 0 To CurrentView.View.Parameters.Count - 1
                            For q As Integer = 0 To CurrentView.VoV.Parameters.Count - 1
                                If CurrentView.View.Parameters(i).Name = CurrentView.VoV.Parameters(q).Name Then
                                    CurrentView.View.Parameters(i) = CurrentView.VoV.Parameters(q)
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                    SearchVDMView()
                Else
                    ' Interactive path: refreshes DBF-backed tables if needed, then asks for
                    ' parameters through the wizard.
                    If Not AutomaticMode = True Then
                        Dim CurrentConnection As ConnectionSchema = TDataGeneral.ReturnConnection(TDataGeneral.SelectedConnection)
                        If Not CurrentConnection Is Nothing Then
                            ' For each report table on the DBF connection, usage is counted and
                            ' the connection's file info is set. When that table refreshes on
                            ' search and an SQL database is configured, the CSV is imported,
                            ' templates are queued, the file is imported, and the report is
                            ' pointed at the imported table.
                            If CurrentConnection.ConnectionName = ResManager.GetString("DBFTable") Then
                                Dim CheckView As ViewInfo = CurrentView.View
                                For i As Integer = 0 To CheckView.ReportTables.Count - 1
                                    If CheckView.ReportTables(i).Connection = ResManager.GetString("DBFTable") Then
                                        UsageDetails.DBFUsed += 1
                                        Dim CheckTable As FileTable = GetFileTable(CheckView.ReportTables(i).TableName)
                                        CurrentConnection.DataFileInfo = CheckTable
                                        If CheckTable.RefreshOnViewSearch Then

                                            If Not AppSettings.SQLDatabase = "" Then
                                                WriteToAnimator(CDesigner, "", ResManager.GetString("ConvertFoxVDP") & CheckView.ReportTables(i).TableName & ResManager.GetString("IfFileExistsUpdate"), False, "", ResManager.GetString("GreenArrow"), 50116, CurrentConnection)
                                                ImportCSVToSQLServer(CurrentConnection.DConnection.Connection, CheckView.ReportTables(i).TableName)

                                                If Not CheckTable.Templates = "" Then
                                                    UpdateTable.Add(CheckTable.Templates)
                                                End If

                                                CheckTable.ImportFileToTable()
                                                UpdateReportToUseImportedTables(CheckTable.Name, CheckTable, CurrentConnection.DConnection.Connection)
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                        End If
                        ' If the wizard closes with no parameters, the search runs here, with a
                        ' wait form in scheduler mode. Otherwise the wizard is shown modally and
                        ' this method does not call SearchVDMView itself.
                        Dim GetParameters As New ParameterWizard
                        GetParameters.CurrentReport = CurrentView.ReturnView
                        GetParameters.InitializeWizard()

                        If GetParameters.ClosedNoParameters = True Then
                            GetParameters = Nothing
                            If SchedulerMode = True Then
                                SplashScreenManager1.ShowWaitForm()
                                SplashScreenManager1.SetWaitFormCaption(ResManager.GetString("SearchingView"))
                                SplashScreenManager1.SetWaitFormDescription("")
                            End If
                            SearchVDMView()
                        Else
                            Dim Result As DialogResult = GetParameters.ShowDialog()
                        End If
                    Else
                        SearchVDMView()
                    End If

                End If
            End If
        Else
            ' The wait form is shown only in scheduler mode when no master job id is set.
            If SchedulerMode = True And MasterJobId = "" Then
                SplashScreenManager1.ShowWaitForm()
                SplashScreenManager1.SetWaitFormCaption(ResManager.GetString("SearchingView"))
                SplashScreenManager1.SetWaitFormDescription("")
            End If

            SearchVDMView()
        End If

    End Sub

    ''' <summary>
    ''' Returns True as soon as any parameter is enabled, without resetting anything. Only when none
    ''' are enabled, and the view is neither WebAPI nor Async, are parameters flagged ResetOnSearch
    ''' cleared (value, IN list, previous item) before returning False.
    ''' </summary>
    Private Function ValidateVDMSearch() As Boolean
        Dim ViewInfo As ViewInfo = CurrentView.ReturnView
        For Each Parameter As ViewParameter In ViewInfo.Parameters
            If Parameter.Enabled = True Then
                Return True
            End If
        Next

        If Not CurrentView.WebAPI Then
            If Not CurrentView.Type = ResManager.GetString("Async") Then
                For Each Parameter As ViewParameter In ViewInfo.Parameters
                    If Parameter.ResetOnSearch = True Then
                        Parameter.Value = ""
                        Parameter.INTempList = New List(Of String)
                        Parameter.PreviousVariableItem = ""
                    End If

                Next
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Resets whichever page is selected in the main navigation frame.
    ''' </summary>
    Private Sub ReturnToLastFrame(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetToolStripMenuItem.ItemClick
        If NavigationFrameMain.SelectedPage Is NavPageFormulas Then
            ReturnToFormulaFrame()
        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then
            ' When the view needs saving, the user picks Yes, No or Cancel. Yes saves through the
            ' save button and only leaves the page when HadDirtyModelBeenBuiltAlready is False. No
            ' leaves without saving, and Cancel stays put.
            If DoSaveCurrentView Then
                Dim Save As New VDMYesNoCancel
                If CurrentReportPath = "" Then
                    Save.LabelControl1.Text = ResManager.GetString("SaveCurrentView")
                Else
                    Save.LabelControl1.Text = ResManager.GetString("ViewNoChanges") & System.IO.Path.GetFileName(CurrentReportPath) & ResManager.GetString("SaveViewChanges")
                End If
                Save.YesNoType = ResManager.GetString("ViewSave")
                Dim Result = Save.ShowDialog
                Select Case Save.Response
                    Case ResManager.GetString("Yes")
                        iSave.PerformClick()
                        If HadDirtyModelBeenBuiltAlready = False Then
                            VoVColumns.Clear()
                            ReturnToLastViewFrame()
                        End If
                    Case ResManager.GetString("No")
                        VoVColumns.Clear()
                        ReturnToLastViewFrame()
                    Case ResManager.GetString("Cancel")
                End Select
            Else
                VoVColumns.Clear()
                ReturnToLastViewFrame()
            End If
            Exit Sub
        ElseIf NavigationFrameMain.SelectedPage Is NavPageAutoScheduler Then
            ' The auto scheduler page has nothing to reset.
            Exit Sub
        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob Then
            ReturnToVOVFrame()
        ElseIf NavigationFrameMain.SelectedPage Is NavPageProfiles Then
            ' On the profiles page, the email sub-page has its own reset; any other sub-page
            ' clears the scheduler SQL connection fields and options.
            If NavFrameProfiles.SelectedPage Is NavPageEmail Then
                ResetEmailClick()
            Else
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
            ' For any other page, a visible FinishedReporting form blocks the reset, and only a
            ' warning is shown.
            If My.Forms.FinishedReporting.Visible Then
                Dim ContinueReset = XtraMessageBox.Show(ResManager.GetString("VDMManualWarning"))
            Else
                If DoSaveCurrentView Then
                    Dim Save As New VDMYesNoCancel
                    If CurrentReportPath = "" Then
                        Save.LabelControl1.Text = ResManager.GetString("SaveCurrentView")
                    Else
                        Save.LabelControl1.Text = ResManager.GetString("ViewNoChanges") & System.IO.Path.GetFileName(CurrentReportPath) & ResManager.GetString("SaveViewChanges")
                    End If
                    Save.YesNoType = ResManager.GetString("ViewSave")
                    Dim Result = Save.ShowDialog
                    Select Case Save.Response

                        Case ResManager.GetString("Yes")
                            iSave.PerformClick()
                            If HadDirtyModelBeenBuiltAlready = False Then
                                ReturnToLastView()
                            End If
                        Case ResManager.GetString("No")
                            ReturnToLastView()
                        Case ResManager.GetString("Cancel")

                    End Select
                Else
                    ReturnToLastView()
                End If
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties the measure, row, column and filter trees and detaches the pivot preview's data and
    ''' fields, so the cube designer starts blank.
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
End Namespace
