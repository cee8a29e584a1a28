' Persists the application's settings to plain-text options files and decides whether the current
' process may write them at all. WriteOptions serializes GlobalVars.VDMSettings into OPTIONS under
' the per-user AppData folder, WriteGlobalOptions serializes GlobalVars.GlobalVDMSettings into
' OPTIONS under ProgramData, and WriteServiceOptions serializes GlobalVars.ServiceVDMSettings into
' SERVICEOPTIONS in that same ProgramData folder. Each writer proceeds only when
' GlobalVars.WebAPISessionID is empty and CanWriteOptions returns True. CanWriteOptions consults
' the two private launch detectors in a fixed order before it reads the raw argument list. Every
' file has the same layout, an [Options] header followed by one !!Key!!value line per setting, and
' each write or failure is logged through GlobalVars.WriteLog. Option Compare Text makes every =
' and <> string comparison and every Select Case match in this module ignore case.
Option Compare Text

Imports System.IO

Imports DevExpress.LookAndFeel

#Disable Warning IDE1006 ' Naming Styles
''' <summary>
''' The module keeps no state of its own. Every value it reads or writes lives in GlobalVars, so a
''' written file reflects whatever the settings objects hold at the moment of the call, and callers
''' must fill those objects before asking for a write.
''' </summary>
Module UpdateOptionsFile
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Returns True only when the second and third command-line entries are AS and SERVICE,
    ''' compared ordinally and without regard to case. The first entry is never inspected. For
    ''' example, {x, "as", "Service"} gives True, {x, "AS", "OTHER"} gives False, and {x, "AS"}
    ''' gives False because fewer than three entries exist. CanWriteOptions runs this check first,
    ''' so a service launch is refused even though a bare AS argument would otherwise be allowed.
    ''' </summary>
    Private Function IsAutoSchedulerServiceLaunch() As Boolean

        ' Any exception while reading the arguments is swallowed and treated as "not a service
        ' launch", so this helper never throws to CanWriteOptions.
        Try
            ' The count guard comes before any indexing, so positions 1 and 2 can always be read
            ' without going out of range. OrElse stops evaluation before Count is read on a
            ' Nothing collection.
            If GlobalVars.CommandLineArgs Is Nothing OrElse
           GlobalVars.CommandLineArgs.Count < 3 Then
                Return False
            End If

            ' The explicit OrdinalIgnoreCase comparison does not depend on Option Compare Text.
            ' Any entries after the third are ignored, so {x, AS, SERVICE, extra} still counts as
            ' a service launch.
            If String.Equals(GlobalVars.CommandLineArgs(1), "AS", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(GlobalVars.CommandLineArgs(2), "SERVICE", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Detects a launch in which the whole argument text names one existing file with a .vdm or
    ''' .vdmv extension. It returns True only when the extension matches and the file exists on
    ''' disk. CanWriteOptions accepts such launches before it looks at the parsed argument list, so
    ''' they may write options whatever the first parsed argument is.
    ''' </summary>
    Private Function IsAssociatedVdmViewLaunch() As Boolean

        Try
            ' Command() returns the argument text after the program name as a single string. Every
            ' double quote in it is removed, not just the enclosing pair, and surrounding
            ' whitespace is trimmed. For example, "C:\Views\Sales.vdm" typed with its quotes
            ' becomes C:\Views\Sales.vdm. Because the whole string is treated as one path, a file
            ' path followed by a second argument forms a path that normally does not exist, and
            ' the check fails.
            Dim Launched As String = Command().Replace("""", "").Trim
            ' An empty or whitespace-only argument string means no file was passed, so the method
            ' returns before touching the file system.
            If String.IsNullOrWhiteSpace(Launched) Then
                Return False
            End If

            ' GetExtension returns the text from the last dot onward, including the dot, or an
            ' empty string when there is no extension. A path without an extension therefore never
            ' matches either accepted value.
            Dim ext As String = Path.GetExtension(Launched)
            ' Both extensions are accepted without regard to case, so Sales.VDMV counts just like
            ' Sales.vdm. The match is exact, so an extension such as .vdmx or .vdm.bak is
            ' rejected.
            Dim IsAssociated As Boolean = String.Equals(ext, ".vdm", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ext, ".vdmv", StringComparison.OrdinalIgnoreCase)

            ' File.Exists returns False instead of throwing for missing files, malformed paths or
            ' denied access. A correctly named argument that points at nothing therefore still
            ' yields False, and both conditions must hold for True.
            If File.Exists(Launched) AndAlso IsAssociated Then
                Return True
            Else
                Return False
            End If
        Catch
            ' Exceptions from Command() or from path parsing become False, so CanWriteOptions then
            ' falls through to its argument-list checks.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the per-user options from GlobalVars.VDMSettings to OPTIONS in the AppData folder,
    ''' creating that folder first if it is missing. It is the only writer here that creates its
    ''' target directory. It is also the only one in which the written skin always matches
    ''' GlobalVars.CurrentPallette, ignoring case. Failures in any step are logged as errors and
    ''' never reach the caller.
    ''' </summary>
    Public Sub WriteOptions()

        ' The Try covers folder creation, file creation and writing, so any I/O or permission
        ' failure in these steps goes to the catch below.
        Try
            ' And evaluates both operands, unlike AndAlso, so CanWriteOptions runs even when a web
            ' API session ID is present. The write happens only when the session ID is empty and
            ' CanWriteOptions agrees. Under VB string equality, a Nothing session ID also compares
            ' equal to the empty string, so a Nothing ID counts as "no session".
            If GlobalVars.WebAPISessionID = "" And CanWriteOptions() Then
                ' CreateDirectory also builds any missing parent folders and does nothing when the
                ' folder already exists, so the Exists test only skips a call that would have no
                ' effect.
                If Not (Directory.Exists(GlobalVars.VDMSettings.AppData)) Then
                    Directory.CreateDirectory(GlobalVars.VDMSettings.AppData)
                End If
                Dim CurrentSkin As String = ""
                ' The active palette name is read from the DevExpress default look-and-feel and is
                ' then kept only if it matches the stored palette below.
                CurrentSkin = UserLookAndFeel.Default.ActiveSvgPaletteName
                ' Because of Option Compare Text this comparison ignores case. An active name of
                ' blue against a stored Blue counts as equal, and the active spelling is kept. Any
                ' other difference, including an empty active name, is replaced by
                ' GlobalVars.CurrentPallette, so the written value is always the stored palette up
                ' to letter case.
                If CurrentSkin <> GlobalVars.CurrentPallette Then
                    CurrentSkin = GlobalVars.CurrentPallette
                End If
                ' A StreamWriter built from a path alone overwrites any existing file and writes
                ' UTF-8. Each call replaces the whole file and does not merge with its earlier
                ' contents.
                Dim MyFile As New StreamWriter(GlobalVars.VDMSettings.AppData & "\OPTIONS")
                ' The entire file is built as one string: an [Options] header, then one line per
                ' setting in the form !!Key!!value, with each value converted by plain string
                ' concatenation. A value containing a line break would spill onto the next line.
                ' BWDashBoards is read straight from GlobalVars, not from the settings object. The
                ' key text does not always match the property name (ClientSideGrouping holds CSG,
                ' Site holds IsSiteLicense, SchedulerSQLDatabase holds SchedulerConnection), so
                ' renaming a property must leave the key string unchanged.
                MyFile.WriteLine("[Options]" & vbCrLf &
                                   "!!ImpliedAND!!" & GlobalVars.VDMSettings.ImpliedandOption & vbCrLf &
                                   "!!ManageMedOption!!" & GlobalVars.VDMSettings.ManageMedOption & vbCrLf &
                                   "!!BWDashBoards!!" & GlobalVars.BWDashBoards & vbCrLf &
                                   "!!NLSDates!!" & GlobalVars.VDMSettings.NLSDates & vbCrLf &
                                   "!!ClientSideGrouping!!" & GlobalVars.VDMSettings.CSG & vbCrLf &
                                   "!!CompanyID!!" & GlobalVars.VDMSettings.CompanyID & vbCrLf &
                                   "!!SCS!!" & GlobalVars.VDMSettings.SpecialCharacterSupport & vbCrLf &
                                   "!!DefaultVDMViewDirectory!!" & GlobalVars.VDMSettings.DefaultViewDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMDashboardDirectory!!" & GlobalVars.VDMSettings.DefaultDashboardDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMFormulasDirectory!!" & GlobalVars.VDMSettings.DefaultFormulasDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMParametersDirectory!!" & GlobalVars.VDMSettings.DefaultParametersDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMVariableFiltersDirectory!!" & GlobalVars.VDMSettings.DefaultVariableFiltersDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMFormatsDirectory!!" & GlobalVars.VDMSettings.DefaultFormatDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMAutoSchedulerDirectory!!" & GlobalVars.VDMSettings.AutoSchedulerDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMLinkingDirectory!!" & GlobalVars.VDMSettings.LinkingDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMListsDirectory!!" & GlobalVars.VDMSettings.ListsDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMProfilesDirectory!!" & GlobalVars.VDMSettings.ProfilesDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMKnowledgeDirectory!!" & GlobalVars.VDMSettings.KnowledgeDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMLogsDirectory!!" & GlobalVars.VDMSettings.LogsDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMMapsDirectory!!" & GlobalVars.VDMSettings.MapsDirectoryRaw & vbCrLf &
                                   "!!DefaultUpdatesDirectory!!" & GlobalVars.VDMSettings.UpdatesDirectoryRaw & vbCrLf &
                                   "!!DefaultFavoriteTablesDirectory!!" & GlobalVars.VDMSettings.FavoriteTablesDirectoryRaw & vbCrLf &
                                   "!!TemplatesDirectory!!" & GlobalVars.VDMSettings.TemplatesDirectoryRaw & vbCrLf &
                                   "!!CommandTablesDirectory!!" & GlobalVars.VDMSettings.CommandTablesDirectoryRaw & vbCrLf &
                                   "!!InsightsDirectory!!" & GlobalVars.VDMSettings.InsightsDirectoryRaw & vbCrLf &
                                   "!!LoadInsights!!" & GlobalVars.VDMSettings.LoadInsights & vbCrLf &
                                   "!!InsightsLayoutDirectory!!" & GlobalVars.VDMSettings.InsightsLayoutDirectoryRaw & vbCrLf &
                                   "!!DefaultInsightsLayoutFile!!" & GlobalVars.VDMSettings.DefaultInsightsLayoutFileRaw & vbCrLf &
                                   "!!BridgitChatHistoryDirectory!!" & GlobalVars.VDMSettings.BridgitChatHistoryDirectoryRaw & vbCrLf &
                                   "!!Bridgit_APIKey!!" & AES.AES_Encrypt(GlobalVars.VDMSettings.Bridgit_APIKey, Environment.MachineName & "-XrO0VtQa*$2") & vbCrLf &
                                   "!!Bridgit_ApiBaseUrl!!" & GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & vbCrLf &
                                   "!!Bridgit_frequency_penalty!!" & GlobalVars.VDMSettings.Bridgit_frequency_penalty & vbCrLf &
                                   "!!Bridgit_logit_bias!!" & GlobalVars.VDMSettings.Bridgit_logit_bias & vbCrLf &
                                   "!!Bridgit_max_tokens!!" & GlobalVars.VDMSettings.Bridgit_max_tokens & vbCrLf &
                                   "!!Bridgit_model!!" & GlobalVars.VDMSettings.Bridgit_model & vbCrLf &
                                   "!!Bridgit_ChatModel!!" & GlobalVars.VDMSettings.Bridgit_ChatModel & vbCrLf &
                                   "!!Bridgit_AnalysisModel!!" & GlobalVars.VDMSettings.Bridgit_AnalysisModel & vbCrLf &
                                   "!!Bridgit_QueryModel!!" & GlobalVars.VDMSettings.Bridgit_QueryModel & vbCrLf &
                                   "!!Bridgit_FinishedReportsDesignerModel!!" & GlobalVars.VDMSettings.Bridgit_FinishedReportsDesignerModel & vbCrLf &
                                   "!!Bridgit_VisualizeDesignerModel!!" & GlobalVars.VDMSettings.Bridgit_VisualizeDesignerModel & vbCrLf &
                                   "!!Bridgit_ReasoningEffort!!" & GlobalVars.VDMSettings.Bridgit_ReasoningEffort & vbCrLf &
                                   "!!Bridgit_ChatReasoningEffort!!" & GlobalVars.VDMSettings.Bridgit_ChatReasoningEffort & vbCrLf &
                                   "!!Bridgit_AnalysisReasoningEffort!!" & GlobalVars.VDMSettings.Bridgit_AnalysisReasoningEffort & vbCrLf &
                                   "!!Bridgit_QueryReasoningEffort!!" & GlobalVars.VDMSettings.Bridgit_QueryReasoningEffort & vbCrLf &
                                   "!!Bridgit_FinishedReportsDesignerReasoningEffort!!" & GlobalVars.VDMSettings.Bridgit_FinishedReportsDesignerReasoningEffort & vbCrLf &
                                   "!!Bridgit_VisualizeDesignerReasoningEffort!!" & GlobalVars.VDMSettings.Bridgit_VisualizeDesignerReasoningEffort & vbCrLf &
                                   "!!Bridgit_EmbeddingModel!!" & GlobalVars.VDMSettings.Bridgit_EmbeddingModel & vbCrLf &
                                   "!!Bridgit_RealtimeModel!!" & GlobalVars.VDMSettings.Bridgit_RealtimeModel & vbCrLf &
                                   "!!Bridgit_RealtimeVoice!!" & GlobalVars.VDMSettings.Bridgit_RealtimeVoice & vbCrLf &
                                   "!!Bridgit_VoiceResponseStyle!!" & GlobalVars.VDMSettings.Bridgit_VoiceResponseStyle & vbCrLf &
                                   "!!Bridgit_VoiceTurnEagerness!!" & GlobalVars.VDMSettings.Bridgit_VoiceTurnEagerness & vbCrLf &
                                   "!!Bridgit_VoiceActivityDetection!!" & GlobalVars.VDMSettings.Bridgit_VoiceActivityDetection & vbCrLf &
                                   "!!Bridgit_MicSensitivity!!" & GlobalVars.VDMSettings.Bridgit_MicSensitivity & vbCrLf &
                                   "!!Bridgit_ResultObservationEnabled!!" & GlobalVars.VDMSettings.Bridgit_ResultObservationEnabled & vbCrLf &
                                   "!!Bridgit_ResultCardinalityEnabled!!" & GlobalVars.VDMSettings.Bridgit_ResultCardinalityEnabled & vbCrLf &
                                   "!!Bridgit_ResultProfileMaxRows!!" & GlobalVars.VDMSettings.Bridgit_ResultProfileMaxRows & vbCrLf &
                                   "!!Bridgit_n!!" & GlobalVars.VDMSettings.Bridgit_n & vbCrLf &
                                   "!!Bridgit_presence_penalty!!" & GlobalVars.VDMSettings.Bridgit_presence_penalty & vbCrLf &
                                   "!!Bridgit_stop!!" & GlobalVars.VDMSettings.Bridgit_stop & vbCrLf &
                                   "!!Bridgit_temperature!!" & GlobalVars.VDMSettings.Bridgit_temperature & vbCrLf &
                                   "!!Bridgit_top_p!!" & GlobalVars.VDMSettings.Bridgit_top_p & vbCrLf &
                                   "!!Bridgit_user!!" & GlobalVars.VDMSettings.Bridgit_user & vbCrLf &
                                   "!!Bridgit_MaxMessages!!" & GlobalVars.VDMSettings.Bridgit_MaxMessages & vbCrLf &
                                   "!!Bridgit_Streaming!!" & GlobalVars.VDMSettings.Bridgit_Streaming & vbCrLf &
                                   "!!Bridgit_DockInVdmMain!!" & GlobalVars.VDMSettings.Bridgit_DockInVdmMain & vbCrLf &
                                   "!!Bridgit_DockInFinishedReportsViewer!!" & GlobalVars.VDMSettings.Bridgit_DockInFinishedReportsViewer & vbCrLf &
                                   "!!Bridgit_DockInVisualizeViewer!!" & GlobalVars.VDMSettings.Bridgit_DockInVisualizeViewer & vbCrLf &
                                   "!!Bridgit_DockInFinishedReportsDesigner!!" & GlobalVars.VDMSettings.Bridgit_DockInFinishedReportsDesigner & vbCrLf &
                                   "!!Bridgit_DockInVisualizeDesigner!!" & GlobalVars.VDMSettings.Bridgit_DockInVisualizeDesigner & vbCrLf &
                                   "!!Bridgit_EnableChatLogging!!" & GlobalVars.VDMSettings.Bridgit_EnableChatLogging & vbCrLf &
                                   "!!Bridgit_CompactionThresholdTokens!!" & GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens & vbCrLf &
                                   "!!Bridgit_Content!!" & GlobalVars.VDMSettings.Bridgit_Content & vbCrLf &
                                   "!!SmartFiltering!!" & GlobalVars.VDMSettings.SmartFiltering & vbCrLf &
                                   "!!PersistentConnection!!" & GlobalVars.VDMSettings.PersistentConnection & vbCrLf &
                                   "!!MaxListSize!!" & GlobalVars.VDMSettings.MaxListSize & vbCrLf &
                                   "!!ClientSideSorting!!" & GlobalVars.VDMSettings.CSS & vbCrLf &
                                   "!!Site!!" & GlobalVars.VDMSettings.IsSiteLicense & vbCrLf &
                                   "!!FormSkin!!" & CurrentSkin & vbCrLf &
                                   "!!VerboseLogging!!" & GlobalVars.VDMSettings.VerboseLogging & vbCrLf &
                                   "!!SCSBrackets!!" & GlobalVars.VDMSettings.SCSBrackets & vbCrLf &
                                   "!!AvailableUpdate!!" & GlobalVars.VDMSettings.UpdateAvailable & vbCrLf &
                                   "!!AutoComplete!!" & GlobalVars.VDMSettings.AutoComplete & vbCrLf &
                                   "!!AutoCompleteFilter!!" & GlobalVars.VDMSettings.AdvQueryFilterType & vbCrLf &
                                   "!!InstallerID!!" & VDMMain.EncodeItem(GlobalVars.VDMSettings.InstallerID, "BridgeInstallerID") & vbCrLf &
                                   "!!SQLQueryDelay!!" & GlobalVars.VDMSettings.QueryDelay & vbCrLf &
                                   "!!UseFRChartWizard!!" & GlobalVars.VDMSettings.UseChartWizard & vbCrLf &
                                   "!!IdleTimeoutLength!!" & GlobalVars.VDMSettings.IdleTimeOut & vbCrLf &
                                   "!!WriteLogsToEvents!!" & GlobalVars.VDMSettings.WriteLogsToEvents & vbCrLf &
                                   "!!MDSSQLDatabase!!" & GlobalVars.VDMSettings.SQLDatabase & vbCrLf &
                                   "!!LoadAllConnections!!" & GlobalVars.VDMSettings.LoadAllConnections & vbCrLf &
                                   "!!CalendarLocation!!" & GlobalVars.VDMSettings.CalendarLocationRaw & vbCrLf &
                                   "!!DefaultConnection!!" & GlobalVars.VDMSettings.DefaultConnection & vbCrLf &
                                   "!!WriteHeartBeat!!" & GlobalVars.VDMSettings.WriteHeartBeat & vbCrLf &
                                   "!!ConnectionAttemptLimit!!" & GlobalVars.VDMSettings.ConnectionAttemptLimit & vbCrLf &
                                   "!!HeartbeatDuration!!" & GlobalVars.VDMSettings.HeartbeatDuration & vbCrLf &
                                   "!!DisplayCommunity!!" & GlobalVars.VDMSettings.DisplayCommunity & vbCrLf &
                                   "!!Promotion!!" & GlobalVars.VDMSettings.Promotion & vbCrLf &
                                   "!!BestFitAllOnSearch!!" & GlobalVars.VDMSettings.BestFitAllOnSearch & vbCrLf &
                                   "!!ShowServiceCommands!!" & GlobalVars.VDMSettings.ShowServiceCommands & vbCrLf &
                                   "!!InsightPages!!" & GlobalVars.VDMSettings.InsightPages & vbCrLf &
                                   "!!SchedulerUseSQL!!" & GlobalVars.VDMSettings.SchedulerUseSQL & vbCrLf &
                                   "!!SchedulerSQLDatabase!!" & GlobalVars.VDMSettings.SchedulerConnection & vbCrLf &
                                   "!!SchedulerHistoricalDataRetention!!" & GlobalVars.VDMSettings.SchedulerHistoricalDataRetention & vbCrLf &
                                   "!!EmbeddedCommandTables!!" & GlobalVars.VDMSettings.EmbeddedCommandTables & vbCrLf &
                                   "!!FinishedReportingPivotOrCrossTab!!" & GlobalVars.VDMSettings.FinishedReportingPivotOrCrossTab & vbCrLf &
                                   "!!AllowFinishedReportingNoData!!" & GlobalVars.VDMSettings.AllowFinishedReportingNoData)
                ' Close flushes the buffered text to disk and releases the file handle. Until this
                ' call, the file on disk may be empty or incomplete.
                MyFile.Close()
                ' The success entry is logged only after Close returns, so it marks a fully
                ' written file. The current view name and selected connection are read from
                ' GlobalVars as context for the log entry.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "User OPTIONS updated", False, "", "Info", 3813, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            End If
        Catch ex As Exception
            ' Every failure is logged with its exception message under the error number shared by
            ' all three writers, and the writer does not rethrow. An exception raised while
            ' building this log call, for example while reading the view name, is not caught here
            ' and goes to the caller.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error writing options file: " & ex.Message, False, "", "Error", 3311, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Writes the machine-wide options from GlobalVars.GlobalVDMSettings to OPTIONS in the
    ''' ProgramData folder, using the same key layout as WriteOptions. The method does not create
    ''' the ProgramData folder. That folder must already exist, or the StreamWriter constructor
    ''' throws and the error is logged.
    ''' </summary>
    Public Sub WriteGlobalOptions()

        Try
            ' Here the active DevExpress palette wins, and GlobalVars.CurrentPallette is used only
            ' as a fallback, which is the reverse of the priority in WriteOptions. The skin is
            ' read before the permission check, so it is evaluated even when nothing ends up being
            ' written.
            Dim CurrentSkin As String = UserLookAndFeel.Default.ActiveSvgPaletteName
            ' Under VB string equality a Nothing palette name also equals the empty string, so
            ' both Nothing and an empty name fall back to the stored palette. Any non-empty active
            ' name is written as it stands.
            If CurrentSkin = "" Then
                CurrentSkin = GlobalVars.CurrentPallette
            End If
            ' This uses the same gate as WriteOptions: an empty web session ID and a True result
            ' from CanWriteOptions. Because of And, both sides are always evaluated.
            If GlobalVars.WebAPISessionID = "" And CanWriteOptions() Then
                ' This file has the same name, OPTIONS, as the per-user file, so the two are told
                ' apart only by the folder that holds them.
                Dim MyFile As New StreamWriter(GlobalVars.VDMSettings.ProgramData & "\OPTIONS")
                ' Keys and their order match WriteOptions line for line, but every value here
                ' comes from GlobalVars.GlobalVDMSettings; only BWDashBoards and the skin come
                ' from other sources. InstallerID is passed through VDMMain.EncodeItem with the
                ' fixed label BridgeInstallerID, and the API key through AES.AES_Encrypt with a
                ' key string built from Environment.MachineName and a fixed suffix. Those two
                ' entries are therefore not the plain property values, and the key string changes
                ' if the machine is renamed.
                MyFile.WriteLine("[Options]" & vbCrLf &
                                   "!!ImpliedAND!!" & GlobalVars.GlobalVDMSettings.ImpliedandOption & vbCrLf &
                                   "!!ManageMedOption!!" & GlobalVars.GlobalVDMSettings.ManageMedOption & vbCrLf &
                                   "!!BWDashBoards!!" & GlobalVars.BWDashBoards & vbCrLf &
                                   "!!NLSDates!!" & GlobalVars.GlobalVDMSettings.NLSDates & vbCrLf &
                                   "!!ClientSideGrouping!!" & GlobalVars.GlobalVDMSettings.CSG & vbCrLf &
                                   "!!CompanyID!!" & GlobalVars.GlobalVDMSettings.CompanyID & vbCrLf &
                                   "!!SCS!!" & GlobalVars.GlobalVDMSettings.SpecialCharacterSupport & vbCrLf &
                                   "!!DefaultVDMViewDirectory!!" & GlobalVars.GlobalVDMSettings.DefaultViewDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMDashboardDirectory!!" & GlobalVars.GlobalVDMSettings.DefaultDashboardDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMFormulasDirectory!!" & GlobalVars.GlobalVDMSettings.DefaultFormulasDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMParametersDirectory!!" & GlobalVars.GlobalVDMSettings.DefaultParametersDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMVariableFiltersDirectory!!" & GlobalVars.GlobalVDMSettings.DefaultVariableFiltersDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMFormatsDirectory!!" & GlobalVars.GlobalVDMSettings.DefaultFormatDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMAutoSchedulerDirectory!!" & GlobalVars.GlobalVDMSettings.AutoSchedulerDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMLinkingDirectory!!" & GlobalVars.GlobalVDMSettings.LinkingDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMListsDirectory!!" & GlobalVars.GlobalVDMSettings.ListsDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMProfilesDirectory!!" & GlobalVars.GlobalVDMSettings.ProfilesDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMKnowledgeDirectory!!" & GlobalVars.GlobalVDMSettings.KnowledgeDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMLogsDirectory!!" & GlobalVars.GlobalVDMSettings.LogsDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMMapsDirectory!!" & GlobalVars.GlobalVDMSettings.MapsDirectoryRaw & vbCrLf &
                                   "!!DefaultUpdatesDirectory!!" & GlobalVars.GlobalVDMSettings.UpdatesDirectoryRaw & vbCrLf &
                                   "!!DefaultFavoriteTablesDirectory!!" & GlobalVars.GlobalVDMSettings.FavoriteTablesDirectoryRaw & vbCrLf &
                                   "!!TemplatesDirectory!!" & GlobalVars.GlobalVDMSettings.TemplatesDirectoryRaw & vbCrLf &
                                   "!!CommandTablesDirectory!!" & GlobalVars.GlobalVDMSettings.CommandTablesDirectoryRaw & vbCrLf &
                                   "!!InsightsDirectory!!" & GlobalVars.GlobalVDMSettings.InsightsDirectoryRaw & vbCrLf &
                                   "!!LoadInsights!!" & GlobalVars.GlobalVDMSettings.LoadInsights & vbCrLf &
                                   "!!InsightsLayoutDirectory!!" & GlobalVars.GlobalVDMSettings.InsightsLayoutDirectoryRaw & vbCrLf &
                                   "!!DefaultInsightsLayoutFile!!" & GlobalVars.GlobalVDMSettings.DefaultInsightsLayoutFileRaw & vbCrLf &
                                   "!!BridgitChatHistoryDirectory!!" & GlobalVars.GlobalVDMSettings.BridgitChatHistoryDirectoryRaw & vbCrLf &
                                   "!!Bridgit_APIKey!!" & AES.AES_Encrypt(GlobalVars.GlobalVDMSettings.Bridgit_APIKey, Environment.MachineName & "-XrO0VtQa*$2") & vbCrLf &
                                   "!!Bridgit_ApiBaseUrl!!" & GlobalVars.GlobalVDMSettings.Bridgit_ApiBaseUrl & vbCrLf &
                                   "!!Bridgit_frequency_penalty!!" & GlobalVars.GlobalVDMSettings.Bridgit_frequency_penalty & vbCrLf &
                                   "!!Bridgit_logit_bias!!" & GlobalVars.GlobalVDMSettings.Bridgit_logit_bias & vbCrLf &
                                   "!!Bridgit_max_tokens!!" & GlobalVars.GlobalVDMSettings.Bridgit_max_tokens & vbCrLf &
                                   "!!Bridgit_model!!" & GlobalVars.GlobalVDMSettings.Bridgit_model & vbCrLf &
                                   "!!Bridgit_ChatModel!!" & GlobalVars.GlobalVDMSettings.Bridgit_ChatModel & vbCrLf &
                                   "!!Bridgit_AnalysisModel!!" & GlobalVars.GlobalVDMSettings.Bridgit_AnalysisModel & vbCrLf &
                                   "!!Bridgit_QueryModel!!" & GlobalVars.GlobalVDMSettings.Bridgit_QueryModel & vbCrLf &
                                   "!!Bridgit_FinishedReportsDesignerModel!!" & GlobalVars.GlobalVDMSettings.Bridgit_FinishedReportsDesignerModel & vbCrLf &
                                   "!!Bridgit_VisualizeDesignerModel!!" & GlobalVars.GlobalVDMSettings.Bridgit_VisualizeDesignerModel & vbCrLf &
                                   "!!Bridgit_ReasoningEffort!!" & GlobalVars.GlobalVDMSettings.Bridgit_ReasoningEffort & vbCrLf &
                                   "!!Bridgit_ChatReasoningEffort!!" & GlobalVars.GlobalVDMSettings.Bridgit_ChatReasoningEffort & vbCrLf &
                                   "!!Bridgit_AnalysisReasoningEffort!!" & GlobalVars.GlobalVDMSettings.Bridgit_AnalysisReasoningEffort & vbCrLf &
                                   "!!Bridgit_QueryReasoningEffort!!" & GlobalVars.GlobalVDMSettings.Bridgit_QueryReasoningEffort & vbCrLf &
                                   "!!Bridgit_FinishedReportsDesignerReasoningEffort!!" & GlobalVars.GlobalVDMSettings.Bridgit_FinishedReportsDesignerReasoningEffort & vbCrLf &
                                   "!!Bridgit_VisualizeDesignerReasoningEffort!!" & GlobalVars.GlobalVDMSettings.Bridgit_VisualizeDesignerReasoningEffort & vbCrLf &
                                   "!!Bridgit_EmbeddingModel!!" & GlobalVars.GlobalVDMSettings.Bridgit_EmbeddingModel & vbCrLf &
                                   "!!Bridgit_RealtimeModel!!" & GlobalVars.GlobalVDMSettings.Bridgit_RealtimeModel & vbCrLf &
                                   "!!Bridgit_RealtimeVoice!!" & GlobalVars.GlobalVDMSettings.Bridgit_RealtimeVoice & vbCrLf &
                                   "!!Bridgit_VoiceResponseStyle!!" & GlobalVars.GlobalVDMSettings.Bridgit_VoiceResponseStyle & vbCrLf &
                                   "!!Bridgit_VoiceTurnEagerness!!" & GlobalVars.GlobalVDMSettings.Bridgit_VoiceTurnEagerness & vbCrLf &
                                   "!!Bridgit_VoiceActivityDetection!!" & GlobalVars.GlobalVDMSettings.Bridgit_VoiceActivityDetection & vbCrLf &
                                   "!!Bridgit_MicSensitivity!!" & GlobalVars.GlobalVDMSettings.Bridgit_MicSensitivity & vbCrLf &
                                   "!!Bridgit_ResultObservationEnabled!!" & GlobalVars.GlobalVDMSettings.Bridgit_ResultObservationEnabled & vbCrLf &
                                   "!!Bridgit_ResultCardinalityEnabled!!" & GlobalVars.GlobalVDMSettings.Bridgit_ResultCardinalityEnabled & vbCrLf &
                                   "!!Bridgit_ResultProfileMaxRows!!" & GlobalVars.GlobalVDMSettings.Bridgit_ResultProfileMaxRows & vbCrLf &
                                   "!!Bridgit_n!!" & GlobalVars.GlobalVDMSettings.Bridgit_n & vbCrLf &
                                   "!!Bridgit_presence_penalty!!" & GlobalVars.GlobalVDMSettings.Bridgit_presence_penalty & vbCrLf &
                                   "!!Bridgit_stop!!" & GlobalVars.GlobalVDMSettings.Bridgit_stop & vbCrLf &
                                   "!!Bridgit_temperature!!" & GlobalVars.GlobalVDMSettings.Bridgit_temperature & vbCrLf &
                                   "!!Bridgit_top_p!!" & GlobalVars.GlobalVDMSettings.Bridgit_top_p & vbCrLf &
                                   "!!Bridgit_user!!" & GlobalVars.GlobalVDMSettings.Bridgit_user & vbCrLf &
                                   "!!Bridgit_MaxMessages!!" & GlobalVars.GlobalVDMSettings.Bridgit_MaxMessages & vbCrLf &
                                   "!!Bridgit_Streaming!!" & GlobalVars.GlobalVDMSettings.Bridgit_Streaming & vbCrLf &
                                   "!!Bridgit_DockInVdmMain!!" & GlobalVars.GlobalVDMSettings.Bridgit_DockInVdmMain & vbCrLf &
                                   "!!Bridgit_DockInFinishedReportsViewer!!" & GlobalVars.GlobalVDMSettings.Bridgit_DockInFinishedReportsViewer & vbCrLf &
                                   "!!Bridgit_DockInVisualizeViewer!!" & GlobalVars.GlobalVDMSettings.Bridgit_DockInVisualizeViewer & vbCrLf &
                                   "!!Bridgit_DockInFinishedReportsDesigner!!" & GlobalVars.GlobalVDMSettings.Bridgit_DockInFinishedReportsDesigner & vbCrLf &
                                   "!!Bridgit_DockInVisualizeDesigner!!" & GlobalVars.GlobalVDMSettings.Bridgit_DockInVisualizeDesigner & vbCrLf &
                                   "!!Bridgit_EnableChatLogging!!" & GlobalVars.GlobalVDMSettings.Bridgit_EnableChatLogging & vbCrLf &
                                   "!!Bridgit_CompactionThresholdTokens!!" & GlobalVars.GlobalVDMSettings.Bridgit_CompactionThresholdTokens & vbCrLf &
                                   "!!Bridgit_Content!!" & GlobalVars.GlobalVDMSettings.Bridgit_Content & vbCrLf &
                                   "!!SmartFiltering!!" & GlobalVars.GlobalVDMSettings.SmartFiltering & vbCrLf &
                                   "!!PersistentConnection!!" & GlobalVars.GlobalVDMSettings.PersistentConnection & vbCrLf &
                                   "!!MaxListSize!!" & GlobalVars.GlobalVDMSettings.MaxListSize & vbCrLf &
                                   "!!ClientSideSorting!!" & GlobalVars.GlobalVDMSettings.CSS & vbCrLf &
                                   "!!Site!!" & GlobalVars.GlobalVDMSettings.IsSiteLicense & vbCrLf &
                                   "!!FormSkin!!" & CurrentSkin & vbCrLf &
                                   "!!VerboseLogging!!" & GlobalVars.GlobalVDMSettings.VerboseLogging & vbCrLf &
                                   "!!SCSBrackets!!" & GlobalVars.GlobalVDMSettings.SCSBrackets & vbCrLf &
                                   "!!AvailableUpdate!!" & GlobalVars.GlobalVDMSettings.UpdateAvailable & vbCrLf &
                                   "!!AutoComplete!!" & GlobalVars.GlobalVDMSettings.AutoComplete & vbCrLf &
                                   "!!AutoCompleteFilter!!" & GlobalVars.GlobalVDMSettings.AdvQueryFilterType & vbCrLf &
                                   "!!InstallerID!!" & VDMMain.EncodeItem(GlobalVars.GlobalVDMSettings.InstallerID, "BridgeInstallerID") & vbCrLf &
                                   "!!SQLQueryDelay!!" & GlobalVars.GlobalVDMSettings.QueryDelay & vbCrLf &
                                   "!!UseFRChartWizard!!" & GlobalVars.GlobalVDMSettings.UseChartWizard & vbCrLf &
                                   "!!IdleTimeoutLength!!" & GlobalVars.GlobalVDMSettings.IdleTimeOut & vbCrLf &
                                   "!!WriteLogsToEvents!!" & GlobalVars.GlobalVDMSettings.WriteLogsToEvents & vbCrLf &
                                   "!!MDSSQLDatabase!!" & GlobalVars.GlobalVDMSettings.SQLDatabase & vbCrLf &
                                   "!!LoadAllConnections!!" & GlobalVars.GlobalVDMSettings.LoadAllConnections & vbCrLf &
                                   "!!CalendarLocation!!" & GlobalVars.GlobalVDMSettings.CalendarLocationRaw & vbCrLf &
                                   "!!DefaultConnection!!" & GlobalVars.GlobalVDMSettings.DefaultConnection & vbCrLf &
                                   "!!WriteHeartBeat!!" & GlobalVars.GlobalVDMSettings.WriteHeartBeat & vbCrLf &
                                   "!!ConnectionAttemptLimit!!" & GlobalVars.GlobalVDMSettings.ConnectionAttemptLimit & vbCrLf &
                                   "!!HeartbeatDuration!!" & GlobalVars.GlobalVDMSettings.HeartbeatDuration & vbCrLf &
                                   "!!DisplayCommunity!!" & GlobalVars.GlobalVDMSettings.DisplayCommunity & vbCrLf &
                                   "!!Promotion!!" & GlobalVars.GlobalVDMSettings.Promotion & vbCrLf &
                                   "!!BestFitAllOnSearch!!" & GlobalVars.GlobalVDMSettings.BestFitAllOnSearch & vbCrLf &
                                   "!!ShowServiceCommands!!" & GlobalVars.GlobalVDMSettings.ShowServiceCommands & vbCrLf &
                                   "!!InsightPages!!" & GlobalVars.GlobalVDMSettings.InsightPages & vbCrLf &
                                   "!!SchedulerUseSQL!!" & GlobalVars.GlobalVDMSettings.SchedulerUseSQL & vbCrLf &
                                   "!!SchedulerSQLDatabase!!" & GlobalVars.GlobalVDMSettings.SchedulerConnection & vbCrLf &
                                   "!!SchedulerHistoricalDataRetention!!" & GlobalVars.GlobalVDMSettings.SchedulerHistoricalDataRetention & vbCrLf &
                                   "!!EmbeddedCommandTables!!" & GlobalVars.GlobalVDMSettings.EmbeddedCommandTables & vbCrLf &
                                   "!!FinishedReportingPivotOrCrossTab!!" & GlobalVars.GlobalVDMSettings.FinishedReportingPivotOrCrossTab & vbCrLf &
                                   "!!AllowFinishedReportingNoData!!" & GlobalVars.GlobalVDMSettings.AllowFinishedReportingNoData)
                ' Close flushes and releases the file. The success log below runs only once this
                ' has returned.
                MyFile.Close()
                ' The event number logged here differs from the ones used by the per-user and
                ' service writers, so the log shows which file was updated.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Global OPTIONS updated", False, "", "Info", 3811, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            End If
        Catch ex As Exception
            ' The error number and message prefix are the same as in the other writers, so only
            ' the exception message and the method's own context separate these failures in the
            ' log.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error writing options file: " & ex.Message, False, "", "Error", 3311, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Writes the service settings from GlobalVars.ServiceVDMSettings to SERVICEOPTIONS in
    ''' ProgramData. It shares its skin priority, gating and folder precondition with
    ''' WriteGlobalOptions. Because it is gated by CanWriteOptions, which returns False for an AS
    ''' SERVICE launch, a process started in that mode does not rewrite this file itself.
    ''' </summary>
    Public Sub WriteServiceOptions()

        Try
            ' The active palette comes first, and the stored palette is used for an empty or
            ' Nothing name, as in WriteGlobalOptions.
            Dim CurrentSkin As String = UserLookAndFeel.Default.ActiveSvgPaletteName
            If CurrentSkin = "" Then
                CurrentSkin = GlobalVars.CurrentPallette
            End If
            ' This gate is the same as in the other writers. A web API session or a refusing
            ' command line leaves the existing SERVICEOPTIONS file untouched.
            If GlobalVars.WebAPISessionID = "" And CanWriteOptions() Then
                ' SERVICEOPTIONS is a separate file from OPTIONS in the same folder, so service
                ' settings and machine-wide settings never overwrite each other.
                Dim MyFile As New StreamWriter(GlobalVars.VDMSettings.ProgramData & "\SERVICEOPTIONS")
                ' This list has four entries the other writers lack. ServiceDefaultConnection sits
                ' between SchedulerSQLDatabase and SchedulerHistoricalDataRetention, and
                ' EnableServiceTimerLogging, AppointmentDiagnosticLogging and
                ' ServiceCalendarLocation come at the end. ServiceCalendarLocation takes
                ' ServiceCalendarlocationRaw while CalendarLocation takes CalendarLocationRaw, so
                ' the file can hold two different calendar paths. As in the other writers, the
                ' last value has no vbCrLf of its own; WriteLine adds the final line break.
                MyFile.WriteLine("[Options]" & vbCrLf &
                                   "!!ImpliedAND!!" & GlobalVars.ServiceVDMSettings.ImpliedandOption & vbCrLf &
                                   "!!ManageMedOption!!" & GlobalVars.ServiceVDMSettings.ManageMedOption & vbCrLf &
                                   "!!BWDashBoards!!" & GlobalVars.BWDashBoards & vbCrLf &
                                   "!!NLSDates!!" & GlobalVars.ServiceVDMSettings.NLSDates & vbCrLf &
                                   "!!ClientSideGrouping!!" & GlobalVars.ServiceVDMSettings.CSG & vbCrLf &
                                   "!!CompanyID!!" & GlobalVars.ServiceVDMSettings.CompanyID & vbCrLf &
                                   "!!SCS!!" & GlobalVars.ServiceVDMSettings.SpecialCharacterSupport & vbCrLf &
                                   "!!DefaultVDMViewDirectory!!" & GlobalVars.ServiceVDMSettings.DefaultViewDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMDashboardDirectory!!" & GlobalVars.ServiceVDMSettings.DefaultDashboardDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMFormulasDirectory!!" & GlobalVars.ServiceVDMSettings.DefaultFormulasDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMParametersDirectory!!" & GlobalVars.ServiceVDMSettings.DefaultParametersDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMVariableFiltersDirectory!!" & GlobalVars.ServiceVDMSettings.DefaultVariableFiltersDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMFormatsDirectory!!" & GlobalVars.ServiceVDMSettings.DefaultFormatDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMAutoSchedulerDirectory!!" & GlobalVars.ServiceVDMSettings.AutoSchedulerDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMLinkingDirectory!!" & GlobalVars.ServiceVDMSettings.LinkingDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMListsDirectory!!" & GlobalVars.ServiceVDMSettings.ListsDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMProfilesDirectory!!" & GlobalVars.ServiceVDMSettings.ProfilesDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMKnowledgeDirectory!!" & GlobalVars.ServiceVDMSettings.KnowledgeDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMLogsDirectory!!" & GlobalVars.ServiceVDMSettings.LogsDirectoryRaw & vbCrLf &
                                   "!!DefaultVDMMapsDirectory!!" & GlobalVars.ServiceVDMSettings.MapsDirectoryRaw & vbCrLf &
                                   "!!DefaultUpdatesDirectory!!" & GlobalVars.ServiceVDMSettings.UpdatesDirectoryRaw & vbCrLf &
                                   "!!DefaultFavoriteTablesDirectory!!" & GlobalVars.ServiceVDMSettings.FavoriteTablesDirectoryRaw & vbCrLf &
                                   "!!TemplatesDirectory!!" & GlobalVars.ServiceVDMSettings.TemplatesDirectoryRaw & vbCrLf &
                                   "!!CommandTablesDirectory!!" & GlobalVars.ServiceVDMSettings.CommandTablesDirectoryRaw & vbCrLf &
                                   "!!InsightsDirectory!!" & GlobalVars.ServiceVDMSettings.InsightsDirectoryRaw & vbCrLf &
                                   "!!LoadInsights!!" & GlobalVars.ServiceVDMSettings.LoadInsights & vbCrLf &
                                   "!!InsightsLayoutDirectory!!" & GlobalVars.ServiceVDMSettings.InsightsLayoutDirectoryRaw & vbCrLf &
                                   "!!DefaultInsightsLayoutFile!!" & GlobalVars.ServiceVDMSettings.DefaultInsightsLayoutFileRaw & vbCrLf &
                                   "!!BridgitChatHistoryDirectory!!" & GlobalVars.ServiceVDMSettings.BridgitChatHistoryDirectoryRaw & vbCrLf &
                                   "!!Bridgit_APIKey!!" & AES.AES_Encrypt(GlobalVars.ServiceVDMSettings.Bridgit_APIKey, Environment.MachineName & "-XrO0VtQa*$2") & vbCrLf &
                                   "!!Bridgit_ApiBaseUrl!!" & GlobalVars.ServiceVDMSettings.Bridgit_ApiBaseUrl & vbCrLf &
                                   "!!Bridgit_frequency_penalty!!" & GlobalVars.ServiceVDMSettings.Bridgit_frequency_penalty & vbCrLf &
                                   "!!Bridgit_logit_bias!!" & GlobalVars.ServiceVDMSettings.Bridgit_logit_bias & vbCrLf &
                                   "!!Bridgit_max_tokens!!" & GlobalVars.ServiceVDMSettings.Bridgit_max_tokens & vbCrLf &
                                   "!!Bridgit_model!!" & GlobalVars.ServiceVDMSettings.Bridgit_model & vbCrLf &
                                   "!!Bridgit_ChatModel!!" & GlobalVars.ServiceVDMSettings.Bridgit_ChatModel & vbCrLf &
                                   "!!Bridgit_AnalysisModel!!" & GlobalVars.ServiceVDMSettings.Bridgit_AnalysisModel & vbCrLf &
                                   "!!Bridgit_QueryModel!!" & GlobalVars.ServiceVDMSettings.Bridgit_QueryModel & vbCrLf &
                                   "!!Bridgit_FinishedReportsDesignerModel!!" & GlobalVars.ServiceVDMSettings.Bridgit_FinishedReportsDesignerModel & vbCrLf &
                                   "!!Bridgit_VisualizeDesignerModel!!" & GlobalVars.ServiceVDMSettings.Bridgit_VisualizeDesignerModel & vbCrLf &
                                   "!!Bridgit_ReasoningEffort!!" & GlobalVars.ServiceVDMSettings.Bridgit_ReasoningEffort & vbCrLf &
                                   "!!Bridgit_ChatReasoningEffort!!" & GlobalVars.ServiceVDMSettings.Bridgit_ChatReasoningEffort & vbCrLf &
                                   "!!Bridgit_AnalysisReasoningEffort!!" & GlobalVars.ServiceVDMSettings.Bridgit_AnalysisReasoningEffort & vbCrLf &
                                   "!!Bridgit_QueryReasoningEffort!!" & GlobalVars.ServiceVDMSettings.Bridgit_QueryReasoningEffort & vbCrLf &
                                   "!!Bridgit_FinishedReportsDesignerReasoningEffort!!" & GlobalVars.ServiceVDMSettings.Bridgit_FinishedReportsDesignerReasoningEffort & vbCrLf &
                                   "!!Bridgit_VisualizeDesignerReasoningEffort!!" & GlobalVars.ServiceVDMSettings.Bridgit_VisualizeDesignerReasoningEffort & vbCrLf &
                                   "!!Bridgit_EmbeddingModel!!" & GlobalVars.ServiceVDMSettings.Bridgit_EmbeddingModel & vbCrLf &
                                   "!!Bridgit_RealtimeModel!!" & GlobalVars.ServiceVDMSettings.Bridgit_RealtimeModel & vbCrLf &
                                   "!!Bridgit_RealtimeVoice!!" & GlobalVars.ServiceVDMSettings.Bridgit_RealtimeVoice & vbCrLf &
                                   "!!Bridgit_VoiceResponseStyle!!" & GlobalVars.ServiceVDMSettings.Bridgit_VoiceResponseStyle & vbCrLf &
                                   "!!Bridgit_VoiceTurnEagerness!!" & GlobalVars.ServiceVDMSettings.Bridgit_VoiceTurnEagerness & vbCrLf &
                                   "!!Bridgit_VoiceActivityDetection!!" & GlobalVars.ServiceVDMSettings.Bridgit_VoiceActivityDetection & vbCrLf &
                                   "!!Bridgit_MicSensitivity!!" & GlobalVars.ServiceVDMSettings.Bridgit_MicSensitivity & vbCrLf &
                                   "!!Bridgit_ResultObservationEnabled!!" & GlobalVars.ServiceVDMSettings.Bridgit_ResultObservationEnabled & vbCrLf &
                                   "!!Bridgit_ResultCardinalityEnabled!!" & GlobalVars.ServiceVDMSettings.Bridgit_ResultCardinalityEnabled & vbCrLf &
                                   "!!Bridgit_ResultProfileMaxRows!!" & GlobalVars.ServiceVDMSettings.Bridgit_ResultProfileMaxRows & vbCrLf &
                                   "!!Bridgit_n!!" & GlobalVars.ServiceVDMSettings.Bridgit_n & vbCrLf &
                                   "!!Bridgit_presence_penalty!!" & GlobalVars.ServiceVDMSettings.Bridgit_presence_penalty & vbCrLf &
                                   "!!Bridgit_stop!!" & GlobalVars.ServiceVDMSettings.Bridgit_stop & vbCrLf &
                                   "!!Bridgit_temperature!!" & GlobalVars.ServiceVDMSettings.Bridgit_temperature & vbCrLf &
                                   "!!Bridgit_top_p!!" & GlobalVars.ServiceVDMSettings.Bridgit_top_p & vbCrLf &
                                   "!!Bridgit_user!!" & GlobalVars.ServiceVDMSettings.Bridgit_user & vbCrLf &
                                   "!!Bridgit_MaxMessages!!" & GlobalVars.ServiceVDMSettings.Bridgit_MaxMessages & vbCrLf &
                                   "!!Bridgit_Streaming!!" & GlobalVars.ServiceVDMSettings.Bridgit_Streaming & vbCrLf &
                                   "!!Bridgit_DockInVdmMain!!" & GlobalVars.ServiceVDMSettings.Bridgit_DockInVdmMain & vbCrLf &
                                   "!!Bridgit_DockInFinishedReportsViewer!!" & GlobalVars.ServiceVDMSettings.Bridgit_DockInFinishedReportsViewer & vbCrLf &
                                   "!!Bridgit_DockInVisualizeViewer!!" & GlobalVars.ServiceVDMSettings.Bridgit_DockInVisualizeViewer & vbCrLf &
                                   "!!Bridgit_DockInFinishedReportsDesigner!!" & GlobalVars.ServiceVDMSettings.Bridgit_DockInFinishedReportsDesigner & vbCrLf &
                                   "!!Bridgit_DockInVisualizeDesigner!!" & GlobalVars.ServiceVDMSettings.Bridgit_DockInVisualizeDesigner & vbCrLf &
                                   "!!Bridgit_EnableChatLogging!!" & GlobalVars.ServiceVDMSettings.Bridgit_EnableChatLogging & vbCrLf &
                                   "!!Bridgit_CompactionThresholdTokens!!" & GlobalVars.ServiceVDMSettings.Bridgit_CompactionThresholdTokens & vbCrLf &
                                   "!!Bridgit_Content!!" & GlobalVars.ServiceVDMSettings.Bridgit_Content & vbCrLf &
                                   "!!SmartFiltering!!" & GlobalVars.ServiceVDMSettings.SmartFiltering & vbCrLf &
                                   "!!PersistentConnection!!" & GlobalVars.ServiceVDMSettings.PersistentConnection & vbCrLf &
                                   "!!MaxListSize!!" & GlobalVars.ServiceVDMSettings.MaxListSize & vbCrLf &
                                   "!!ClientSideSorting!!" & GlobalVars.ServiceVDMSettings.CSS & vbCrLf &
                                   "!!Site!!" & GlobalVars.ServiceVDMSettings.IsSiteLicense & vbCrLf &
                                   "!!FormSkin!!" & CurrentSkin & vbCrLf &
                                   "!!VerboseLogging!!" & GlobalVars.ServiceVDMSettings.VerboseLogging & vbCrLf &
                                   "!!SCSBrackets!!" & GlobalVars.ServiceVDMSettings.SCSBrackets & vbCrLf &
                                   "!!AvailableUpdate!!" & GlobalVars.ServiceVDMSettings.UpdateAvailable & vbCrLf &
                                   "!!AutoComplete!!" & GlobalVars.ServiceVDMSettings.AutoComplete & vbCrLf &
                                   "!!AutoCompleteFilter!!" & GlobalVars.ServiceVDMSettings.AdvQueryFilterType & vbCrLf &
                                   "!!InstallerID!!" & VDMMain.EncodeItem(GlobalVars.ServiceVDMSettings.InstallerID, "BridgeInstallerID") & vbCrLf &
                                   "!!SQLQueryDelay!!" & GlobalVars.ServiceVDMSettings.QueryDelay & vbCrLf &
                                   "!!UseFRChartWizard!!" & GlobalVars.ServiceVDMSettings.UseChartWizard & vbCrLf &
                                   "!!IdleTimeoutLength!!" & GlobalVars.ServiceVDMSettings.IdleTimeOut & vbCrLf &
                                   "!!WriteLogsToEvents!!" & GlobalVars.ServiceVDMSettings.WriteLogsToEvents & vbCrLf &
                                   "!!MDSSQLDatabase!!" & GlobalVars.ServiceVDMSettings.SQLDatabase & vbCrLf &
                                   "!!LoadAllConnections!!" & GlobalVars.ServiceVDMSettings.LoadAllConnections & vbCrLf &
                                   "!!CalendarLocation!!" & GlobalVars.ServiceVDMSettings.CalendarLocationRaw & vbCrLf &
                                   "!!DefaultConnection!!" & GlobalVars.ServiceVDMSettings.DefaultConnection & vbCrLf &
                                   "!!WriteHeartBeat!!" & GlobalVars.ServiceVDMSettings.WriteHeartBeat & vbCrLf &
                                   "!!ConnectionAttemptLimit!!" & GlobalVars.ServiceVDMSettings.ConnectionAttemptLimit & vbCrLf &
                                   "!!HeartbeatDuration!!" & GlobalVars.ServiceVDMSettings.HeartbeatDuration & vbCrLf &
                                   "!!DisplayCommunity!!" & GlobalVars.ServiceVDMSettings.DisplayCommunity & vbCrLf &
                                   "!!Promotion!!" & GlobalVars.ServiceVDMSettings.Promotion & vbCrLf &
                                   "!!BestFitAllOnSearch!!" & GlobalVars.ServiceVDMSettings.BestFitAllOnSearch & vbCrLf &
                                   "!!ShowServiceCommands!!" & GlobalVars.ServiceVDMSettings.ShowServiceCommands & vbCrLf &
                                   "!!InsightPages!!" & GlobalVars.ServiceVDMSettings.InsightPages & vbCrLf &
                                   "!!SchedulerUseSQL!!" & GlobalVars.ServiceVDMSettings.SchedulerUseSQL & vbCrLf &
                                   "!!SchedulerSQLDatabase!!" & GlobalVars.ServiceVDMSettings.SchedulerConnection & vbCrLf &
                                   "!!ServiceDefaultConnection!!" & GlobalVars.ServiceVDMSettings.ServiceDefaultConnection & vbCrLf &
                                   "!!SchedulerHistoricalDataRetention!!" & GlobalVars.ServiceVDMSettings.SchedulerHistoricalDataRetention & vbCrLf &
                                   "!!EmbeddedCommandTables!!" & GlobalVars.ServiceVDMSettings.EmbeddedCommandTables & vbCrLf &
                                   "!!FinishedReportingPivotOrCrossTab!!" & GlobalVars.ServiceVDMSettings.FinishedReportingPivotOrCrossTab & vbCrLf &
                                   "!!AllowFinishedReportingNoData!!" & GlobalVars.ServiceVDMSettings.AllowFinishedReportingNoData & vbCrLf &
                                   "!!EnableServiceTimerLogging!!" & GlobalVars.ServiceVDMSettings.EnableServiceTimerLogging & vbCrLf &
                                   "!!AppointmentDiagnosticLogging!!" & GlobalVars.ServiceVDMSettings.AppointmentDiagnosticLogging & vbCrLf &
                                   "!!ServiceCalendarLocation!!" & GlobalVars.ServiceVDMSettings.ServiceCalendarlocationRaw)
                ' Close flushes the whole string to disk and releases the handle before the
                ' success entry is logged.
                MyFile.Close()
                ' The event number logged here is distinct from those of the per-user and
                ' machine-wide writers, which marks a service options update in the log.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Service OPTIONS updated", False, "", "Info", 3812, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
            End If
        Catch ex As Exception
            ' The shared error number is reused here. The failure is logged and swallowed, so the
            ' caller cannot tell from a return value whether the file was written.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error writing options file: " & ex.Message, False, "", "Error", 3311, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Decides, from the command line alone, whether this process may write any options file. The
    ''' checks run in a fixed order. An AS SERVICE launch returns False before anything else, an
    ''' existing .vdm or .vdmv file argument returns True, the second argument-list entry is then
    ''' matched by value, and an empty list means True. Unlike the private detectors, this method
    ''' returns True on exceptions, so an unreadable argument list still allows writing.
    ''' </summary>
    Public Function CanWriteOptions() As Boolean

        Try
            ' This must stay ahead of the Select below, where AS alone returns True. If the order
            ' were reversed, an AS SERVICE launch would be allowed to write.
            If IsAutoSchedulerServiceLaunch() Then
                Return False
            End If

            ' This runs before the argument switch, so a file-open launch is allowed whatever
            ' entries the parsed argument list holds.
            If IsAssociatedVdmViewLaunch() Then
                Return True
            End If

            ' A count above zero does not guarantee that index 1 exists. With exactly one entry,
            ' reading index 1 throws and the catch returns True. A Nothing argument list throws
            ' here on Count and also ends in True.
            If GlobalVars.CommandLineArgs.Count > 0 Then
                ' ToUpper lets the labels match input in any case, and under Option Compare Text
                ' the Select Case match ignores case anyway. A value not listed, such as XYZ,
                ' leaves the Select without a Return, so the function returns its default value,
                ' False. For example, RV gives True and DASHBOARD gives False.
                Select Case GlobalVars.CommandLineArgs(1).ToUpper
                    ' MS, API, DASHBOARD, WEB-API, API-KEY and SS all refuse writing. AS, RV and
                    ' NL allow it.
                    Case "MS"
                        Return False
                    ' AS reaches this point only when the third entry is not SERVICE or is absent,
                    ' because IsAutoSchedulerServiceLaunch has already refused the AS SERVICE
                    ' pair.
                    Case "AS"
                        Return True
                    Case "RV"
                        Return True
                    Case "NL"
                        Return True
                    Case "API"
                        Return False
                    Case "DASHBOARD"
                        Return False
                    Case "WEB-API"
                        Return False
                    Case "API-KEY"
                        Return False
                    Case "SS"
                        Return False
                End Select
            Else
                ' This branch is reached only when the argument list exists and is empty, and an
                ' empty list allows writing.
                Return True
            End If
        Catch ex As Exception
            ' Any exception, including an index or null error from the argument list, allows
            ' writing.
            Return True
        End Try

    End Function

End Module
