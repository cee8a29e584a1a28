' Option Compare Text makes this file's plain = and <> string tests case-insensitive. The code
' lets the MCP server drive the desktop form: it opens ad-hoc SQL as an advanced-query view, opens
' a saved native view, and hands a reviewed master job to the scheduler. Each entry point first
' checks that the desktop is editable and idle, registers and opens every connection profile the
' work needs, and only then resets and refills RunInfo, the editors and the navigation. The
' master-job path rebuilds its queue from the scheduler files, checks them against the reviewed
' plan, and claims a receipt so that a repeated request gets the earlier receipt. The constructor
' wires up the form's panels, and OnFormClosed stops the MCP server with a bounded wait.
Option Compare Text

#Region "Imports"

Imports System.IO
Imports System.Threading
Imports DevExpress.AIIntegration
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg
Imports DevExpress.Utils.Win
Imports DevExpress.Utils.WebResources
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars.Ribbon.Helpers
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports System.Runtime.InteropServices
Imports System.Net.WebRequestMethods

#End Region

''' <summary>
''' Main Window, Shows the interface for a connection.
''' Also contains a lot of the subs and functions used in VDM
''' </summary>
''' <remarks></remarks>
Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Opens SQL sent over MCP as an unsaved or saved advanced-query view. It returns an anonymous
    ''' result object describing what was opened.
    ''' </summary>
    Friend Function OpenMcpQueryView(connectionId As String, sql As String, savedPath As String,
                                 Optional parameters As List(Of VdmMcpViewParameter) = Nothing) As Object

        ' The guard runs before anything is parsed or changed, so a rejected request leaves the
        ' current view untouched.
        RequireMcpDesktopOpen()

        ' Each parsed query carries its own ConnectionId, and Render joins them back into the
        ' single script that is placed in the editor.
        Dim queries As List(Of VdmMcpViewQuery) = VdmMcpViewQuery.Parse(connectionId, sql, Nothing)
        Dim renderedSql As String = VdmMcpViewQuery.Render(connectionId, queries)
        ' The comparison ignores case, so queries naming "Sales" and "SALES" open that profile
        ' only once.
        For Each profileName As String In queries.Select(Function(item) item.ConnectionId).
            Distinct(StringComparer.OrdinalIgnoreCase)
            EnsureMcpViewConnection(profileName)
        Next

        ' EnsureMcpViewConnection sets SelectedConnection each time it runs, so the requested
        ' connection is ensured last to leave it selected.
        Me.EnsureMcpViewConnection(connectionId)
        ' The reset happens only after every connection is ready, so a failed profile throws
        ' before the open view is cleared.
        ResetFormAll("mcp_open_query_view")
        RunInfo.View.MultiQuerySplitter = ";;"
        RunInfo.View.MultiQueryNameSplitter = "MQN_As"
        ' MultiQuery is set from the parsed count: two queries make it True, and one query leaves
        ' it False.
        RunInfo.MultiQuery = queries.Count > 1
        ViewParameterListbox.Items.Clear()
        For Each parameter As VdmMcpViewParameter In VdmMcpParameterService.ValidateDefinitions(parameters)
            ' The argument is the 1-based order the new parameter will take. The first parameter
            ' gets 1 and the second gets 2, because the Add below grows the count.
            Dim nativeFields As String() = parameter.NativeFields(RunInfo.View.Parameters.Count + 1)
            ' Only fields 0, 1, 3, 6, 7, 8 and 20 to 22 of the native record are copied. Dynamic,
            ' PromptPage and Enabled are fixed, and Required comes from the definition.
            Dim viewParameter As New ViewParameter With {.Name = nativeFields(0),
                                                     .Type = nativeFields(1),
                                                     .Dynamic = False,
                                                     .DefaultValue = nativeFields(3),
                                                     .DataType = nativeFields(6),
                                                     .ObjectIdentifier = nativeFields(7),
                                                     .Description = nativeFields(8),
                                                     .PromptPage = 1,
                                                     .Order = RunInfo.View.Parameters.Count + 1,
                                                     .Enabled = True,
                                                     .Required = parameter.Required,
                                                     .DateTimePickerType = nativeFields(20),
                                                     .DateFormat = nativeFields(21),
                                                     .TimeFormat = nativeFields(22)}
            RunInfo.View.Parameters.Add(viewParameter)
            ' The list box shows the definition's Name, while the ViewParameter takes its Name
            ' from native field 0.
            ViewParameterListbox.Items.Add(parameter.Name)
        Next

        RunInfo.View.UseAdvancedQuery = True
        RunInfo.View.AdvancedDetails = renderedSql
        chkUseAdvancedQuery.Checked = True
        ' The Try/Finally makes EndUpdate run even if Replace or InitializeRichedit throws, so the
        ' document's update batch is always closed.
        With txtSQLAdvancedDetails.Document
            .BeginUpdate()
            Try
                .Replace(.Range, renderedSql)
                InitializeRichedit()
            Finally
                .EndUpdate()
            End Try
        End With
        NavigationFrameMain.SelectedPage = NavPageAdvQuery
        lblSelectedPage.Text = "Advanced Query - SQL Script Editor"
        ' With no saved path, CQVFileName is "", OpenedVDMFile is False, ViewChangesMade is True
        ' and the title reads "(unsaved)". A saved path gives the opposite of each.
        CQVFileName = If(savedPath, "")
        RunInfo.View.ViewName = CQVFileName
        OpenedVDMFile = savedPath IsNot Nothing

        ChangesMade()
        ' This assignment comes after ChangesMade, so the final flag depends only on whether a
        ' saved path was given.
        ViewChangesMade = savedPath Is Nothing
        Text = If(savedPath Is Nothing, "VDM - MCP Query (unsaved)", Me.GetFormText(savedPath))
        ' hasRows is False because this method only opens the view and does not run it.
        Return New With {.connectionId = connectionId, .openedQuery = True, .saved = savedPath IsNot Nothing,
                     .savedPath = savedPath, .hasRows = False}
    End Function

    ''' <summary>
    ''' Throws an McpException with a user-facing message when the form cannot accept a new view.
    ''' The checks run in order: a read-only, encrypted or VoV view; unsaved changes; a running
    ''' search; then a visible report or visualization designer. An unsaved MCP query view sets
    ''' ViewChangesMade, so it blocks the next open until it is saved or closed in VDM.
    ''' </summary>
    Private Sub RequireMcpDesktopOpen()

        If ViewOnly OrElse EncryptedView OrElse RunInfo.IsVoV Then
            Throw New ModelContextProtocol.McpException("Return to an editable standard view before opening an MCP query view.")
        End If
        If ViewChangesMade Then
            Throw New ModelContextProtocol.McpException("The current view has unsaved changes. Save or close it in VDM before opening another view.")
        End If
        If AppConnections.SearchInProgress Then
            Throw New ModelContextProtocol.McpException("Wait for VDM's current query to finish before opening a view.")
        End If
        If Application.OpenForms.OfType(Of FinishedReporting).Any(Function(form) form.Visible) OrElse
        Application.OpenForms.OfType(Of Visualize).Any(Function(form) form.Visible) Then
            Throw New ModelContextProtocol.McpException("Close the report/visualization designer before opening an MCP query view.")
        End If
    End Sub

    ''' <summary>
    ''' Loads a native view from the lines already held in the MCP document and makes it the current
    ''' view. It returns the document's revision and sections.
    ''' </summary>
    Friend Function OpenMcpSavedView(connectionId As String, document As VdmMcpNativeViewDocument) As Object
        RequireMcpDesktopOpen()
        ' Every profile the document uses is opened first, and the requested connection comes last
        ' so that it ends up selected.
        For Each profileName As String In document.ConnectionIds
            EnsureMcpViewConnection(profileName)
        Next
        EnsureMcpViewConnection(connectionId)
        ResetFormAll("mcp_open_saved_view")
        HasSavedData = False
        ' The form has already been reset here, so if the load fails, the form is left cleared
        ' rather than showing the previous view.
        Dim view As ViewInfo = CustomView.LoadView(document.SavedPath, False, False, document.Lines)
        If Not view.ViewOpenend Then
            Throw New ModelContextProtocol.McpException("VDM could not load the complete native view. Check the desktop's native load error.")
        End If
        RunInfo.View = view
        SetAndCreateStatement()
        ' HasSavedData is cleared again after SetAndCreateStatement, so the opened view reports no
        ' saved data whatever loading or statement creation set.
        HasSavedData = False

        CQVFileName = document.SavedPath
        RunInfo.View.ViewName = CQVFileName
        OpenedVDMFile = True
        ' The page switches only for advanced-query views; other views stay on whatever page the
        ' reset left selected.
        If view.UseAdvancedQuery Then
            NavigationFrameMain.SelectedPage = NavPageAdvQuery
            lblSelectedPage.Text = "Advanced Query - SQL Script Editor"
        End If
        ViewChangesMade = False
        Text = GetFormText(CQVFileName)
        Me.RefreshBuilderChatForCurrentContext(True, "report_opened")
        ' revision and sections are returned from the MCP document itself, not read back from the
        ' loaded view.
        Return New With {.connectionId = connectionId, .openedView = True, .saved = True,
                     .savedPath = CQVFileName, .hasRows = False, .revision = document.Revision,
                     .sections = document.Sections, .unsavedChanges = False}
    End Function

    ''' <summary>
    ''' Makes a profile usable as the current connection. It registers the profile if it is not
    ''' registered, opens it if it is closed, selects it and refreshes the status display.
    ''' </summary>
    Private Sub EnsureMcpViewConnection(connectionId As String)
        ' These values are captured so that a failure can restore the earlier selection and any
        ' path can restore QuickLogon.
        Dim previousConnection As String = AppConnections.SelectedConnection
        Dim previousQuickLogon As Boolean = QuickLogon

        Try
            If Not AppConnections.Exists(connectionId) Then
                If Not AppConnections.ProfileExists(connectionId) Then
                    Throw New ModelContextProtocol.McpException("Open this connection profile in VDM first.")
                End If
                ' A profile that exists on disk but has no registered connection gets one, built
                ' from OpenProfileCon.
                AppConnections.AddConnection(New ConnectionSchema With {
                .ConnectionName = connectionId,
                .DConnection = AppConnections.OpenProfileCon(connectionId)
            })
            End If

            ' An already-open connection is reused; a closed one must open successfully, or the
            ' request fails.
            If AppConnections.Closed(connectionId) AndAlso Not AppConnections.OpenConnection(connectionId) Then
                Throw New ModelContextProtocol.McpException("VDM could not open the view's connection. Verify the profile in VDM.")
            End If
            AppConnections.SelectedConnection = connectionId
            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(connectionId), False)
        Catch
            ' The bare Throw rethrows the original exception with its stack after the earlier
            ' selection is put back.
            AppConnections.SelectedConnection = previousConnection
            Throw
        Finally
            ' QuickLogon is restored on success as well as failure, so whatever the opening steps
            ' did to it does not outlast this call.
            QuickLogon = previousQuickLogon
        End Try

    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Try
            ' The wait is capped at six seconds, and a timeout or any exception is only traced.
            ' This means base.OnFormClosed runs in every case.
            If Not mcpServer.StopAsync().Wait(TimeSpan.FromSeconds(6)) Then
                Trace.WriteLine("VDM MCP shutdown exceeded its time limit.")
            End If
        Catch ex As Exception
            ' Only the exception type name is traced, not its message.
            Trace.WriteLine("VDM MCP shutdown: " & ex.GetType().Name)
        End Try
        MyBase.OnFormClosed(e)
    End Sub

    Private ReadOnly mcpServer As New VdmMcpServer
    Private mcpStartupMessage As String = ""
    ''' <summary>
    ''' MCP settings live in an "MCP" folder under the VDM AppData settings path.
    ''' </summary>
    Private ReadOnly mcpSettingsDirectory As String = IO.Path.Combine(GlobalVars.VDMSettings.AppData, "MCP")
    ''' <summary>
    ''' The right-aligned status item is created hidden.
    ''' </summary>
    Private ReadOnly mcpRunningStatus As New BarStaticItem With {.Name = "McpRunningStatus",
                                                            .Caption = "MCP is Running  |",
                                                            .Alignment = BarItemLinkAlignment.Right,
                                                            .Visibility = BarItemVisibility.Never}
    ''' <summary>
    ''' Receipts are looked up by plan, so a repeated request for the same plan can be answered
    ''' without running again.
    ''' </summary>
    Private ReadOnly mcpMasterJobReceipts As New VdmMcpMasterJobDesktopReceipts

    ''' <summary>
    ''' Runs a reviewed master-job plan on the desktop thread and returns a receipt. Failures before
    ''' the receipt is claimed throw to the caller. After the claim, failures are recorded on the
    ''' receipt instead of thrown.
    ''' </summary>
    Friend Function StartMcpMasterJob(plan As VdmMcpMasterJobRunPlan,
                                      verify As Action) As Object
        ' The form's state is read and changed directly, so calls from another thread are refused
        ' instead of marshalled here.
        If InvokeRequired Then
            Throw New ModelContextProtocol.McpException("Master-job execution must be handed to VDM's desktop thread.")
        End If

        ' An earlier receipt is returned before any readiness check, so a repeat for a plan that
        ' already started gets the same receipt and does not start a second run.
        Dim existingReceipt As VdmMcpMasterJobDesktopReceipt = mcpMasterJobReceipts.Find(plan)
        If existingReceipt IsNot Nothing Then
            Return existingReceipt
        End If

        RequireMcpMasterJobDesktopReady()
        ' This flag makes RequireIdle treat the desktop as busy, so an overlapping attempt fails
        ' while this one is preparing. The Finally clears it on every path.
        mcpMasterJobPreparing = True
        Try
            ' The verify callback and the snapshot check run here and again just before the claim,
            ' so changes made while the queue is built are caught.
            verify.Invoke()
            VdmMcpMasterJobDesktopGuard.RequireSnapshots(plan)
            Dim queue As New ASQueue
            Dim emails As New List(Of MasterEmailFile)
            ' Profile names from the plan are matched without regard to case.
            Dim planProfiles As New HashSet(Of String)(plan.ConnectionIds, StringComparer.OrdinalIgnoreCase)
            For Each entry As KeyValuePair(Of String, String) In plan.Jobs
                ' Each job file is read twice: once as the reviewed document and once as the
                ' native SchedulerJob. RequireMcpHydratedJob then checks that the two agree.
                Dim jobDocument As VdmMcpSchedulerDocument = VdmMcpSchedulerDocument.Read(entry.Key)
                Dim job As New SchedulerJob
                job.Open(entry.Key)
                RequireMcpHydratedJob(jobDocument, job)
                If job.SendMasterEmail Then
                    ' A master email is named "!!MasterJobs!!" followed by the job's path.
                    emails.Add(New MasterEmailFile With {.AsJobName = "!!MasterJobs!!" & entry.Key,
                                                     .Email = job.Email, .EmailTo = job.EmailTo,
                                                     .EmailCC = job.EmailCC, .EmailSubject = job.MailSubject,
                                                     .EmailBody = job.MailBody,
                                                     .AnalysisBridgitSettings = job.AnalysisBridgitSettings,
                                                     .DoAnalysis = job.AIAnalysis})
                End If
                ' Executions count only when both their view and the execution are enabled.
                ' Disabled entries are skipped, not checked.
                For Each view As SchedulerView In job.Views
                    If view.Enabled Then
                        For Each execution As SchedulerExecution In view.Executions
                            If execution.Enabled Then
                                If Not planProfiles.Contains(execution.ConnectionProfileName) Then
                                    Throw New ModelContextProtocol.McpException("The native job selected a profile outside the approved execution plan.")
                                End If
                                ' A relative view path is rejected even if it would resolve to an
                                ' approved file. Rooted paths must equal a plan file key, ignoring
                                ' case.
                                If Not IO.Path.IsPathRooted(execution.View) OrElse
                               Not plan.Files.Keys.Any(Function(path) String.Equals(path, execution.View, StringComparison.OrdinalIgnoreCase)) Then
                                    Throw New ModelContextProtocol.McpException("The native job selected a source view outside the approved execution plan.")
                                End If
                                ' Each queued execution records the job file it came from.
                                execution.SSJobName = entry.Key
                                queue.Jobs.Add(New ASQueueJob With {.Job = execution})
                            End If
                        Next
                    End If
                Next
            Next
            ' The plan must match exactly. For example, a plan reviewed with three executions but
            ' native files holding two enabled ones is refused, and so is an empty queue.
            If queue.Jobs.Count = 0 OrElse queue.Jobs.Count <> plan.ExecutionCount Then
                Throw New ModelContextProtocol.McpException("The native enabled execution count differs from the reviewed plan. Prepare the master job again.")
            End If
            ' allowPreparing is True here because this call set mcpMasterJobPreparing itself.
            RequireMcpMasterJobDesktopReady(True)
            verify.Invoke()
            VdmMcpMasterJobDesktopGuard.RequireSnapshots(plan)
            ' The receipt is claimed with the job count and this process's ID before any run state
            ' is changed.
            Dim receipt As VdmMcpMasterJobDesktopReceipt = mcpMasterJobReceipts.Claim(plan, queue.Jobs.Count, ProcessID)
            Try
                SelectedMasterJob = plan.MasterPath
                RunInfo.SchedulerQueue = queue
                RunInfo.SchedulerJob = New ASQueueJob
                RunInfo.JobMasterEmails = emails
                RunInfo.LastJobRan = ""
                ' The status caption is copied before the run state is handed to ProcASJob.
                RunInfo.CalendarStatus = LblASInfo.Caption
                RunInfo.MasterJob = True
                Usage.MasterJobsRan += 1
                ' The observer follows this run's queue jobs as ProcASJob starts and finishes them.
                mcpJobRunObserver.Register(plan, queue.Jobs)
                ProcASJob(False)
                ' "invoked" only records that ProcASJob returned without throwing.
                receipt.status = "invoked"
            Catch ex As Exception
                ' Once the handoff has begun, an error may mean some work already started. So the
                ' run is marked uncertain and reported, not thrown.
                mcpJobRunObserver.Uncertain(plan.RunId)
                receipt.status = "outcome_unknown"
                receipt.message = "VDM's native handoff encountered an error. Work may have started; inspect VDM and its logs before taking further action. Do not retry automatically."
            End Try
            Return receipt
        Finally
            mcpMasterJobPreparing = False
        End Try

    End Function

    ''' <summary>
    ''' Fails unless the window is live, the view guard passes, nothing is running or queued, and no
    ''' edits or MCP preparation are pending.
    ''' </summary>
    Private Sub RequireMcpMasterJobDesktopReady(Optional allowPreparing As Boolean = False)

        If IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then
            Throw New ModelContextProtocol.McpException("VDM's desktop window is unavailable.")
        End If
        RequireMcpDesktopOpen()
        ' Any run-mode flag or a non-blank RunInfo.Type counts as a run already in progress.
        Dim legacyRunning As Boolean = RunInfo.Schedule OrElse RunInfo.MasterJob OrElse
                                       RunInfo.SS OrElse RunInfo.WebAPI OrElse
                                       RunInfo.WebExport OrElse RunInfo.ServiceProcess OrElse
                                       RunInfo.TaskProcess OrElse
                                       Not String.IsNullOrWhiteSpace(RunInfo.Type)
        ' Missing queues count as zero. For example, two scheduler jobs and one VoV job give an
        ' active count of 3.
        Dim activeJobCount As Integer = If(RunInfo.SchedulerQueue Is Nothing OrElse
                                           RunInfo.SchedulerQueue.Jobs Is Nothing, 0,
                                           RunInfo.SchedulerQueue.Jobs.Count)
        If RunInfo.VoVQ IsNot Nothing AndAlso RunInfo.VoVQ.Jobs IsNot Nothing Then
            activeJobCount += RunInfo.VoVQ.Jobs.Count
        End If
        ' The last argument reports preparation as busy unless the caller is the preparing call
        ' itself.
        VdmMcpMasterJobDesktopGuard.RequireIdle(ScheduleJobChanged, MasterJobEdited,
                                                legacyRunning, activeJobCount,
                                                mcpMasterJobPreparing AndAlso Not allowPreparing)
    End Sub

    ''' <summary>
    ''' Compares the reviewed scheduler document with the hydrated native job by position. Reordered
    ''' views or executions therefore count as different, not just changed ones.
    ''' </summary>
    Private Shared Sub RequireMcpHydratedJob(document As VdmMcpSchedulerDocument, job As SchedulerJob)

        If job.Views.Count <> document.Views.Count Then
            Throw New ModelContextProtocol.McpException("The native scheduler job could not be hydrated completely. Save it in VDM and prepare the master again.")
        End If
        For viewIndex As Integer = 0 To document.Views.Count - 1
            Dim reviewedView As VdmMcpSchedulerView = document.Views(viewIndex)
            Dim nativeView As SchedulerView = job.Views(viewIndex)
            ' View paths and profile names are compared ignoring case.
            If Not String.Equals(nativeView.View, VdmMcpSchedulerDocument.Value(reviewedView.Records, "View"), StringComparison.OrdinalIgnoreCase) OrElse
           nativeView.Enabled <> McpNativeEnabled(reviewedView.Records) OrElse
           nativeView.Executions.Count <> reviewedView.Executions.Count Then
                Throw New ModelContextProtocol.McpException("The native scheduler view differs from the reviewed job.")
            End If
            For executionIndex As Integer = 0 To reviewedView.Executions.Count - 1
                Dim reviewedExecution As List(Of String) = reviewedView.Executions(executionIndex).Records
                Dim nativeExecution As SchedulerExecution = nativeView.Executions(executionIndex)
                ' Job names must match exactly, including case.
                If Not String.Equals(nativeExecution.JobName, VdmMcpSchedulerDocument.Value(reviewedExecution, "JobName"), StringComparison.Ordinal) OrElse
               nativeExecution.Enabled <> McpNativeEnabled(reviewedExecution) OrElse
               Not String.Equals(nativeExecution.ConnectionProfileName,
                                     VdmMcpSchedulerDocument.Value(reviewedExecution,
                                                                   "ConnectionProfileName"), StringComparison.OrdinalIgnoreCase) Then
                    Throw New ModelContextProtocol.McpException("The native scheduler execution differs from the reviewed job.")
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Reads a record's Enabled value and requires an explicit Boolean; a missing or blank value is
    ''' never treated as False.
    ''' </summary>
    Private Shared Function McpNativeEnabled(records As List(Of String)) As Boolean

        Dim rawValue As String = VdmMcpSchedulerDocument.Value(records, "Enabled")
        ' Under VB string comparison, a Nothing result also equals "", so a missing key is
        ' rejected here too.
        If rawValue = "" Then
            Throw New ModelContextProtocol.McpException("This native job omits an enabled setting. Save it in the current VDM job editor before preparing desktop execution.")
        End If
        Dim enabled As Boolean
        ' Boolean.TryParse accepts "True" or "false" in any case with surrounding spaces, and
        ' rejects values such as "1" or "yes".
        If Not Boolean.TryParse(rawValue, enabled) Then
            Throw New ModelContextProtocol.McpException("The native enabled setting is invalid.")
        End If
        Return enabled

    End Function
    ''' <summary>
    ''' The timer is created in the constructor inside the components container, with its interval
    ''' taken from LinkingFieldFilterDelayMilliseconds.
    ''' </summary>
    Private WithEvents linkingFieldFilterDebounceTimer As System.Windows.Forms.Timer

#Region "Properties"

    ''' <summary>
    ''' InitializeComponent must run first, because every setup step below works on designer-created
    ''' controls.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        PropertyGridSettings.OptionsBehavior.PropertySort = DevExpress.XtraVerticalGrid.PropertySort.Categorized
        PropertyGridGlobalSettings.OptionsBehavior.PropertySort = DevExpress.XtraVerticalGrid.PropertySort.Categorized
        PropertyGridServiceSettings.OptionsBehavior.PropertySort = DevExpress.XtraVerticalGrid.PropertySort.Categorized
        SetupEmailProfileTransportEditor()
        ' Adding the timer to components ties its disposal to the form's own.
        linkingFieldFilterDebounceTimer = New System.Windows.Forms.Timer(components) With {.Interval = LinkingFieldFilterDelayMilliseconds}
        InitializeAdvancedQueryFilesMirror()
        SetupAdvancedQueryWordWrapButton()
        SetupAutoDetectAceDataTypesOption()
        SetupParameterPagesHeaderLayout()
        SetupParameterLibraryLayout()
        SetupVariableFilterLibraryLayout()
        SetupTablesFieldsDocking()
        SetupWorkspaceSplitterRatioTracking()
        SetupTablesFieldsAutoHideClickFilter()
        SetupAdvancedQueryLayout()
        SetupKnowledgeEditing()
        SetupMcpSection()
        SetupBuilderChatEntryPoint()
        ' The autocomplete controller is created last, after all editor and layout setup has run.
        advancedQueryAutocompleteController = New AdvancedQueryAutocompleteController(Me)
    End Sub

    ''' <summary>
    ''' A fresh GUID in "N" format (32 hex digits, no hyphens) identifies this form instance.
    ''' </summary>
    Private ReadOnly builderChatOwnerId As String = Guid.NewGuid().ToString("N")

    Private ReadOnly _appointmentDisplayCache As New Dictionary(Of String, AppointmentDisplayState)
    Private defaultSelectedPageLocation As New Point(12, 9)
    Private suppressAdvancedQueryRibbonSelection As Boolean = False
#End Region

#Region "Other Procedures (Loading, AdvQuery, Appointments)"

    Friend ReadOnly tvAdvQueryFiles As New TreeList()
    Private ReadOnly tvAdvQueryFilesColumn As New TreeListColumn()
    Private builderChatHostedInStandalone As Boolean = False
    Private builderChatOpenedFromVdmMainThisSession As Boolean = False
    Private bridgitDockPrehostStarted As Boolean = False
    Private suppressBuilderChatFocusUntilDockShown As Boolean = False
    Private builderChatLastVisibleWorkflowStatusSignature As String = ""
    Private builderChatAutoRunEnabled As Boolean = False
    Private builderChatPreviewChangesEnabled As Boolean = False
    ''' <summary>
    ''' These pending fields hold an advanced-query preview until it is applied, along with the
    ''' actions to take after applying it.
    ''' </summary>
    Private pendingAdvancedQueryPreviewCurrentSql As String = ""
    Private pendingAdvancedQueryPreviewSql As String = ""
    Private pendingAdvancedQueryPreviewValidateAfterApply As Boolean = False
    Private pendingAdvancedQueryPreviewRunAfterApply As Boolean = False
    Private pendingAdvancedQueryPreviewNavigateAfterApply As Boolean = False
    Private builderChatSeededChatId As String = ""
    Private builderChatSeededPrompt As String = ""
    ''' <summary>
    ''' The counters track validation rounds for the builder chat, so that each round is reported
    ''' only once.
    ''' </summary>
    Private builderChatValidationGeneration As Integer = 0
    Private builderChatLastValidationGenerationNotified As Integer = 0
    Private builderChatAutoRunValidationGeneration As Integer = 0
    Private builderChatAutoRunChatId As String = ""
    Private builderChatAutoRunConnectionName As String = ""
    Private builderChatAutoRunSql As String = ""
    Private builderChatAutoRunRunId As String = ""
    Private builderChatAutoRunConversationInstanceId As String = ""

#End Region

End Class
