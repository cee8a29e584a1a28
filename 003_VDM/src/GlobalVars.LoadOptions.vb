' Fills a Settings object with startup options. It first derives per-product folder defaults under
' AppData. Then, if the options file exists, it reads the file line by line and overwrites each
' matching setting with the stored value. Each line after the first is split on "!!", with the key
' in the second field and the value in the third, and a Select Case maps known keys to properties,
' converting text with CBool, CInt or CDec. The raw lines stay in the module-level VDMOptions
' array, and the set of keys seen goes to ApplyLegacyBridgitModelSettings after the whole file is
' read.
Option Compare Text

Imports System.IO

Partial Module GlobalVars

#Region "Load Options from file"
    ''' <summary>
    ''' Loads options file contents into global variables
    ''' </summary>
    ''' <param name="SettingsToLoad">A loaded settings file to be populated with options</param>
    Private Sub LoadOptions(ByVal SettingsToLoad As Settings, ByVal FileName As String)
        'enter in defaults if none are set

        Select Case Application.ProductName
            ' Option Compare Text makes this product-name match case-insensitive. Each branch
            ' appends a folder to whatever AppData and ProgramData already hold, so both must
            ' contain their base folders on entry.
            Case "Ontario Reports™"
                SettingsToLoad.AppData = SettingsToLoad.AppData & "\Ontario Reports"
                SettingsToLoad.ProgramData = SettingsToLoad.ProgramData & "\Ontario Reports"
            Case "Analytics"
                SettingsToLoad.AppData = SettingsToLoad.AppData & "\Analytics"
                SettingsToLoad.ProgramData = SettingsToLoad.ProgramData & "\Analytics"
            ' Any product name not listed above gets this folder name instead.
            Case Else
                SettingsToLoad.AppData = SettingsToLoad.AppData & "\NorvaVel VDM"
                SettingsToLoad.ProgramData = SettingsToLoad.ProgramData & "\NorvaVel VDM"
        End Select
        ' These defaults are assigned before the file check, so a missing or unreadable file still
        ' leaves these paths populated. They are built after the product folder was appended, e.g.
        ' <AppData>\Analytics\VDMQV\ for the Analytics product.
        SettingsToLoad.DefaultViewDirectoryRaw = SettingsToLoad.AppData & "\VDMQV\"
        SettingsToLoad.DefaultDashboardDirectoryRaw = SettingsToLoad.AppData & "\VDMDB\"
        SettingsToLoad.DefaultFormulasDirectoryRaw = SettingsToLoad.AppData & "\Formulas\"
        SettingsToLoad.DefaultParametersDirectoryRaw = SettingsToLoad.AppData & "\Parameters\"
        SettingsToLoad.DefaultVariableFiltersDirectoryRaw = SettingsToLoad.AppData & "\Variable Filters\"
        SettingsToLoad.DefaultFormatDirectoryRaw = SettingsToLoad.AppData & "\Formats\"
        SettingsToLoad.AutoSchedulerDirectoryRaw = SettingsToLoad.AppData & "\AutoSchedule\"
        SettingsToLoad.LinkingDirectoryRaw = SettingsToLoad.AppData & "\Linking\"
        SettingsToLoad.ListsDirectoryRaw = SettingsToLoad.AppData & "\VDMLists\"
        SettingsToLoad.ProfilesDirectoryRaw = SettingsToLoad.AppData & "\Profiles\"
        SettingsToLoad.KnowledgeDirectoryRaw = SettingsToLoad.AppData & "\Knowledge\"
        SettingsToLoad.LogsDirectoryRaw = SettingsToLoad.AppData & "\Logs\"
        SettingsToLoad.MapsDirectoryRaw = SettingsToLoad.AppData & "\Maps\"
        SettingsToLoad.FavoriteTablesDirectoryRaw = SettingsToLoad.AppData & "\Favorites\"
        SettingsToLoad.TemplatesDirectoryRaw = SettingsToLoad.AppData & "\Templates\"
        ' Command tables default to the same Profiles folder as profiles.
        SettingsToLoad.CommandTablesDirectoryRaw = SettingsToLoad.AppData & "\Profiles\"
        SettingsToLoad.InsightsDirectoryRaw = SettingsToLoad.AppData & "\Insights\"
        ' Insights layouts default to the Insights folder, and the layout file name defaults to
        ' Layout.
        SettingsToLoad.InsightsLayoutDirectoryRaw = SettingsToLoad.AppData & "\Insights\"
        SettingsToLoad.DefaultInsightsLayoutFileRaw = "Layout"
        ' Unlike the directory defaults above, the calendar default adds no subfolder and points
        ' at AppData itself, keeping only a trailing separator.
        SettingsToLoad.CalendarLocationRaw = SettingsToLoad.AppData & "\"
        ' Starts at 0 and always indexes the line just before the one being parsed.
        Dim i As Integer

        ' A missing file is not treated as an error: the caller keeps the defaults above, and
        ' VDMOptions is not reassigned.
        If Not File.Exists(FileName) Then
            Return
        End If

        ' Ordinal comparison makes this set case-sensitive, while the Select Case below matches
        ' keys case-insensitively under Option Compare Text. So "verboselogging" and
        ' "VerboseLogging" both set VerboseLogging but are stored as two distinct keys. Adding a
        ' key already present simply returns False.
        Dim storedKeys As New HashSet(Of String)(StringComparer.Ordinal)

        Try
            ' The whole file is read at once into the shared VDMOptions array. A read failure
            ' jumps to the Catch with the defaults still in place.
            VDMOptions = File.ReadAllLines(FileName)
            While i < VDMOptions.Count - 1
                ' A line such as prefix!!MaxListSize!!500 gives j(1) = "MaxListSize" and j(2) =
                ' "500". A line with fewer fields throws on j(1) or j(2), which abandons the
                ' remaining lines in the Catch and keeps only the settings already assigned.
                Dim j() As String = Split(VDMOptions(i + 1), "!!")
                ' The key is recorded before matching, so keys that match no case below still end
                ' up in the set.
                storedKeys.Add(j(1))
                Select Case j(1)
                    Case "ImpliedAND"
                    Case "ManageMedOption"
                        SettingsToLoad.ManageMedOption = j(2)
                    Case "NLSDates"
                        ' CBool accepts True or False in any casing, and numeric text where 0 is
                        ' False and any other number True. Other text raises InvalidCastException
                        ' and stops loading at this line.
                        SettingsToLoad.NLSDates = CBool(j(2))
                    Case "ClientSideGrouping"
                        SettingsToLoad.CSG = CBool(j(2))
                    Case "ClientSideSorting"
                        SettingsToLoad.CSS = CBool(j(2))
                    Case "CompanyID"
                        SettingsToLoad.CompanyID = j(2)
                    Case "SCS"
                        SettingsToLoad.SpecialCharacterSupport = CBool(j(2))
                    Case "SCSBrackets"
                        SettingsToLoad.SCSBrackets = CBool(j(2))
                    Case "SmartFiltering"
                        SettingsToLoad.SmartFiltering = CBool(j(2))
                    Case "MaxListSize"
                        ' CInt rounds to the nearest integer with ties to even, so "7.5" becomes 8
                        ' and "6.5" becomes 6. Non-numeric text throws and ends loading here.
                        SettingsToLoad.MaxListSize = CInt(j(2))
                    Case "BestFitAllOnSearch"
                        SettingsToLoad.BestFitAllOnSearch = CBool(j(2))
                    Case "ShowServiceCommands"
                        SettingsToLoad.ShowServiceCommands = CBool(j(2))
                    Case "DefaultVDMViewDirectory"
                        ' An empty stored path falls back to a folder under MyDoc, not to the
                        ' AppData default set above. Any other value is taken verbatim, with no
                        ' trailing separator added. The directory keys below follow the same
                        ' pattern.
                        If j(2) = "" Then SettingsToLoad.DefaultViewDirectoryRaw = SettingsToLoad.MyDoc & "\VDMQV\" Else SettingsToLoad.DefaultViewDirectoryRaw = j(2)
                    Case "DefaultVDMDashboardDirectory"
                        If j(2) = "" Then SettingsToLoad.DefaultDashboardDirectoryRaw = SettingsToLoad.MyDoc & "\VDMDB\" Else SettingsToLoad.DefaultDashboardDirectoryRaw = j(2)
                    Case "DefaultVDMFormulasDirectory"
                        If j(2) = "" Then SettingsToLoad.DefaultFormulasDirectoryRaw = SettingsToLoad.MyDoc & "\Formulas\" Else SettingsToLoad.DefaultFormulasDirectoryRaw = j(2)
                    Case "DefaultVDMParametersDirectory"
                        If j(2) = "" Then SettingsToLoad.DefaultParametersDirectoryRaw = SettingsToLoad.MyDoc & "\Parameters\" Else SettingsToLoad.DefaultParametersDirectoryRaw = j(2)
                    Case "DefaultVDMVariableFiltersDirectory"
                        If j(2) = "" Then SettingsToLoad.DefaultVariableFiltersDirectoryRaw = SettingsToLoad.MyDoc & "\Variable Filters\" Else SettingsToLoad.DefaultVariableFiltersDirectoryRaw = j(2)
                    Case "DefaultVDMFormatsDirectory"
                        If j(2) = "" Then SettingsToLoad.DefaultFormatDirectoryRaw = SettingsToLoad.MyDoc & "\Formats\" Else SettingsToLoad.DefaultFormatDirectoryRaw = j(2)
                    Case "DefaultVDMAutoSchedulerDirectory"
                        If j(2) = "" Then SettingsToLoad.AutoSchedulerDirectoryRaw = SettingsToLoad.MyDoc & "\AutoSchedule\" Else SettingsToLoad.AutoSchedulerDirectoryRaw = j(2)
                    Case "DefaultVDMLinkingDirectory"
                        If j(2) = "" Then SettingsToLoad.LinkingDirectoryRaw = SettingsToLoad.MyDoc & "\Linking\" Else SettingsToLoad.LinkingDirectoryRaw = j(2)
                    Case "DefaultVDMListsDirectory"
                        If j(2) = "" Then SettingsToLoad.ListsDirectoryRaw = SettingsToLoad.MyDoc & "\VDMLists\" Else SettingsToLoad.ListsDirectoryRaw = j(2)
                    Case "DefaultVDMProfilesDirectory"
                        If j(2) = "" Then SettingsToLoad.ProfilesDirectoryRaw = SettingsToLoad.MyDoc & "\Profiles\" Else SettingsToLoad.ProfilesDirectoryRaw = j(2)
                    Case "DefaultVDMKnowledgeDirectory"
                        ' Knowledge is the only directory whose empty value falls back under
                        ' AppData, so a blank entry reproduces its default.
                        If j(2) = "" Then SettingsToLoad.KnowledgeDirectoryRaw = SettingsToLoad.AppData & "\Knowledge\" Else SettingsToLoad.KnowledgeDirectoryRaw = j(2)
                    Case "DefaultVDMLogsDirectory"
                        If j(2) = "" Then SettingsToLoad.LogsDirectoryRaw = SettingsToLoad.MyDoc & "\Logs\" Else SettingsToLoad.LogsDirectoryRaw = j(2)
                    Case "DefaultFavoriteTablesDirectory"
                        If j(2) = "" Then SettingsToLoad.FavoriteTablesDirectoryRaw = SettingsToLoad.MyDoc & "\Favorites\" Else SettingsToLoad.FavoriteTablesDirectoryRaw = j(2)
                    Case "InsightsDirectory"
                        If j(2) = "" Then SettingsToLoad.InsightsDirectoryRaw = SettingsToLoad.MyDoc & "\Insights\" Else SettingsToLoad.InsightsDirectoryRaw = j(2)
                    Case "BridgitChatHistoryDirectory"
                        ' BridgitChatHistoryDirectoryRaw receives no default before the file is
                        ' read, so this method sets it only when this key appears.
                        If j(2) = "" Then SettingsToLoad.BridgitChatHistoryDirectoryRaw = SettingsToLoad.MyDoc & "\BridgitAI\" Else SettingsToLoad.BridgitChatHistoryDirectoryRaw = j(2)
                    Case "CalendarLocation"
                        ' An empty calendar location becomes MyDoc with no trailing separator,
                        ' whereas the default above ends with one.
                        If j(2) = "" Then SettingsToLoad.CalendarLocationRaw = SettingsToLoad.MyDoc Else SettingsToLoad.CalendarLocationRaw = j(2)
                    Case "LoadInsights"
                        SettingsToLoad.LoadInsights = CBool(j(2))
                    Case "InsightPages"
                        SettingsToLoad.InsightPages = CInt(j(2))
                    Case "InsightsLayoutDirectory"
                        If j(2) = "" Then SettingsToLoad.InsightsLayoutDirectoryRaw = SettingsToLoad.MyDoc & "\Insights\" Else SettingsToLoad.InsightsLayoutDirectoryRaw = j(2)
                    Case "DefaultInsightsLayoutFile"
                        ' An empty layout file name restores the same Layout value assigned before
                        ' reading.
                        If j(2) = "" Then SettingsToLoad.DefaultInsightsLayoutFileRaw = "Layout" Else SettingsToLoad.DefaultInsightsLayoutFileRaw = j(2)
                    Case "TemplatesDirectory"
                        If j(2) = "" Then SettingsToLoad.TemplatesDirectoryRaw = SettingsToLoad.MyDoc & "\Templates\" Else SettingsToLoad.TemplatesDirectoryRaw = j(2)
                    Case "DefaultVDMMapsDirectory"
                        If j(2) = "" Then SettingsToLoad.MapsDirectoryRaw = SettingsToLoad.MyDoc & "\Maps\" Else SettingsToLoad.MapsDirectoryRaw = j(2)
                    Case "PersistentConnection"
                        SettingsToLoad.PersistentConnection = CBool(j(2))
                    Case "Site"
                        SettingsToLoad.IsSiteLicense = CBool(j(2))
                    Case "FormSkin"
                        If j(2) = "Office 2013 White" Then j(2) = "Office 2013"
                    Case "VerboseLogging"
                        ' Under Option Compare Text any casing of True matches. Every other value,
                        ' including 1, leaves VerboseLogging False, unlike the CBool-based
                        ' settings that accept numbers.
                        If j(2) = "True" Then
                            SettingsToLoad.VerboseLogging = True
                        Else
                            SettingsToLoad.VerboseLogging = False
                        End If
                    Case "AvailableUpdate"
                        SettingsToLoad.UpdateAvailable = CBool(j(2))
                    Case "DefaultUpdatesDirectory"
                        ' Taken verbatim with no fallback, unlike the directory keys above that
                        ' substitute a MyDoc path for a blank value.
                        SettingsToLoad.UpdatesDirectoryRaw = j(2)
                    Case "InstallerID"
                        Dim Temp As String = j(2)
                        ' The stored text goes through VDMMain.DecodeItem with the
                        ' BridgeInstallerID label. The decoded result is also copied into
                        ' Distributor, so the two always match after loading.
                        SettingsToLoad.InstallerID = VDMMain.DecodeItem(Temp, "BridgeInstallerID")
                        SettingsToLoad.Distributor = SettingsToLoad.InstallerID
                    Case "AutoComplete"
                        SettingsToLoad.AutoComplete = CBool(j(2))
                    Case "AutoCompleteFilter"
                        SettingsToLoad.AdvQueryFilterType = j(2)
                    Case "SQLQueryDelay"
                        SettingsToLoad.QueryDelay = CInt(j(2))
                    Case "UseFRChartWizard"
                        SettingsToLoad.UseChartWizard = CBool(j(2))
                    Case "PersistentConnectionMinutes"
                        ' This key and IdleTimeoutLength both write IdleTimeOut. Whichever appears
                        ' later in the file wins, since each line simply overwrites the property.
                        SettingsToLoad.IdleTimeOut = CInt(j(2))
                    Case "IdleTimeoutLength"
                        SettingsToLoad.IdleTimeOut = CInt(j(2))
                    Case "WriteLogsToEvents"
                        SettingsToLoad.WriteLogsToEvents = CBool(j(2))
                    Case "MDSSQLDatabase"
                        SettingsToLoad.SQLDatabase = j(2)
                    Case "DefaultConnection"
                        SettingsToLoad.DefaultConnection = j(2)
                    Case "LoadAllConnections"
                        SettingsToLoad.LoadAllConnections = CBool(j(2))
                    Case "WriteHeartBeat"
                        SettingsToLoad.WriteHeartBeat = CBool(j(2))
                    Case "HeartbeatDuration"
                        SettingsToLoad.HeartbeatDuration = CInt(j(2))
                    Case "ConnectionAttemptLimit"
                        SettingsToLoad.ConnectionAttemptLimit = CInt(j(2))
                    Case "DisplayCommunity"
                        SettingsToLoad.DisplayCommunity = CBool(j(2))
                    Case "Promotion"
                        SettingsToLoad.Promotion = j(2)
                    Case "CommandTablesDirectory"
                        ' Like the updates directory, a blank value here replaces the
                        ' Profiles-based default rather than falling back.
                        SettingsToLoad.CommandTablesDirectoryRaw = j(2)
                    Case "ServiceCalendarLocation"
                        ' Stored verbatim; ServiceCalendarlocationRaw gets no default before the
                        ' file is read.
                        SettingsToLoad.ServiceCalendarlocationRaw = j(2)
                    Case "ServiceDefaultConnection"
                        SettingsToLoad.ServiceDefaultConnection = j(2)
                    Case "EnableServiceTimerLogging"
                        SettingsToLoad.EnableServiceTimerLogging = CBool(j(2))
                    Case "AppointmentDiagnosticLogging"
                        SettingsToLoad.AppointmentDiagnosticLogging = CBool(j(2))
                    Case "SchedulerHistoricalDataRetention"
                        SettingsToLoad.SchedulerHistoricalDataRetention = CInt(j(2))
                    Case "SchedulerSQLDatabase"
                        SettingsToLoad.SchedulerConnection = j(2)
                    Case "SchedulerUseSQL"
                        SettingsToLoad.SchedulerUseSQL = CBool(j(2))
                    Case "EmbeddedCommandTables"
                        SettingsToLoad.EmbeddedCommandTables = CBool(j(2))
                    Case "AllowFinishedReportingNoData"
                        SettingsToLoad.AllowFinishedReportingNoData = CBool(j(2))
                    Case "FinishedReportingPivotOrCrossTab"
                        SettingsToLoad.FinishedReportingPivotOrCrossTab = j(2)
                    Case "Bridgit_APIKey"
                        ' The decryption passphrase joins Environment.MachineName to a fixed
                        ' suffix, so the stored value is decrypted with a passphrase that changes
                        ' with the computer name.
                        SettingsToLoad.Bridgit_APIKey = AES.AES_Decrypt(j(2), Environment.MachineName & "-XrO0VtQa*$2")
                    Case "Bridgit_ApiBaseUrl"
                        SettingsToLoad.Bridgit_ApiBaseUrl = j(2)
                    Case "Bridgit_frequency_penalty"
                        ' CDec reads the text using the current culture's number format, as do the
                        ' other CDec settings below.
                        SettingsToLoad.Bridgit_frequency_penalty = CDec(j(2))
                    Case "Bridgit_logit_bias"
                        SettingsToLoad.Bridgit_logit_bias = j(2)
                    Case "Bridgit_max_tokens"
                        SettingsToLoad.Bridgit_max_tokens = CInt(j(2))
                    Case "Bridgit_model"
                        SettingsToLoad.Bridgit_model = j(2)
                    Case "Bridgit_ChatModel"
                        SettingsToLoad.Bridgit_ChatModel = j(2)
                    Case "Bridgit_AnalysisModel"
                        SettingsToLoad.Bridgit_AnalysisModel = j(2)
                    Case "Bridgit_QueryModel"
                        SettingsToLoad.Bridgit_QueryModel = j(2)
                    Case "Bridgit_FinishedReportsDesignerModel"
                        SettingsToLoad.Bridgit_FinishedReportsDesignerModel = j(2)
                    Case "Bridgit_VisualizeDesignerModel"
                        SettingsToLoad.Bridgit_VisualizeDesignerModel = j(2)
                    Case "Bridgit_ReasoningEffort"
                        SettingsToLoad.Bridgit_ReasoningEffort = j(2)
                    Case "Bridgit_ChatReasoningEffort"
                        SettingsToLoad.Bridgit_ChatReasoningEffort = j(2)
                    Case "Bridgit_AnalysisReasoningEffort"
                        SettingsToLoad.Bridgit_AnalysisReasoningEffort = j(2)
                    Case "Bridgit_QueryReasoningEffort"
                        SettingsToLoad.Bridgit_QueryReasoningEffort = j(2)
                    Case "Bridgit_FinishedReportsDesignerReasoningEffort"
                        SettingsToLoad.Bridgit_FinishedReportsDesignerReasoningEffort = j(2)
                    Case "Bridgit_VisualizeDesignerReasoningEffort"
                        SettingsToLoad.Bridgit_VisualizeDesignerReasoningEffort = j(2)
                    Case "Bridgit_EmbeddingModel"
                        SettingsToLoad.Bridgit_EmbeddingModel = j(2)
                    Case "Bridgit_RealtimeModel"
                        SettingsToLoad.Bridgit_RealtimeModel = j(2)
                    Case "Bridgit_RealtimeVoice"
                        SettingsToLoad.Bridgit_RealtimeVoice = j(2)
                    Case "Bridgit_VoiceResponseStyle"
                        SettingsToLoad.Bridgit_VoiceResponseStyle = j(2)
                    Case "Bridgit_VoiceTurnEagerness"
                        SettingsToLoad.Bridgit_VoiceTurnEagerness = j(2)
                    Case "Bridgit_VoiceActivityDetection"
                        SettingsToLoad.Bridgit_VoiceActivityDetection = j(2)
                    Case "Bridgit_MicSensitivity"
                        SettingsToLoad.Bridgit_MicSensitivity = CDec(j(2))
                    Case "Bridgit_n"
                        SettingsToLoad.Bridgit_n = CInt(j(2))
                    Case "Bridgit_presence_penalty"
                        SettingsToLoad.Bridgit_presence_penalty = CDec(j(2))
                    Case "Bridgit_stop"
                        SettingsToLoad.Bridgit_stop = j(2)
                    Case "Bridgit_temperature"
                        SettingsToLoad.Bridgit_temperature = CDec(j(2))
                    Case "Bridgit_top_p"
                        SettingsToLoad.Bridgit_top_p = CDec(j(2))
                    Case "Bridgit_user"
                        SettingsToLoad.Bridgit_user = j(2)
                    Case "Bridgit_Content"
                        SettingsToLoad.Bridgit_Content = j(2)
                    Case "Bridgit_MaxMessages"
                        SettingsToLoad.Bridgit_MaxMessages = CInt(j(2))
                    Case "Bridgit_Streaming"
                        SettingsToLoad.Bridgit_Streaming = CBool(j(2))
                    Case "Bridgit_DockInVdmMain"
                        SettingsToLoad.Bridgit_DockInVdmMain = CBool(j(2))
                    Case "Bridgit_DockInFinishedReportsViewer"
                        SettingsToLoad.Bridgit_DockInFinishedReportsViewer = CBool(j(2))
                    Case "Bridgit_DockInVisualizeViewer"
                        SettingsToLoad.Bridgit_DockInVisualizeViewer = CBool(j(2))
                    Case "Bridgit_DockInFinishedReportsDesigner"
                        SettingsToLoad.Bridgit_DockInFinishedReportsDesigner = CBool(j(2))
                    Case "Bridgit_DockInVisualizeDesigner"
                        SettingsToLoad.Bridgit_DockInVisualizeDesigner = CBool(j(2))
                    Case "Bridgit_EnableChatLogging"
                        SettingsToLoad.Bridgit_EnableChatLogging = CBool(j(2))
                    Case "Bridgit_CompactionThresholdTokens"
                        SettingsToLoad.Bridgit_CompactionThresholdTokens = CInt(j(2))
                    Case "Bridgit_ResultObservationEnabled"
                        SettingsToLoad.Bridgit_ResultObservationEnabled = CBool(j(2))
                    Case "Bridgit_ResultCardinalityEnabled"
                        SettingsToLoad.Bridgit_ResultCardinalityEnabled = CBool(j(2))
                    Case "Bridgit_ResultProfileMaxRows"
                        ' Last recognised key; any key that matches no case is skipped after being
                        ' recorded in storedKeys.
                        SettingsToLoad.Bridgit_ResultProfileMaxRows = CInt(j(2))
                End Select

                ' Each line is visited once, in file order, so a key repeated later overwrites the
                ' earlier value.
                i = i + 1
            End While

            ' Reached only when every line was read without an exception. It receives the
            ' case-sensitive set of keys present in the file.
            SettingsToLoad.ApplyLegacyBridgitModelSettings(storedKeys)

        Catch ex As Exception
            ' The exception is logged under code 3172 with the current view name and selected
            ' connection, and is not rethrown. The caller continues with the defaults plus
            ' whatever lines were applied before the failure.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading options file" & ex.Message, False, "", "Error", 3172, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

#End Region

End Module
