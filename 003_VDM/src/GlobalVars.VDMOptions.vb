' Loads the application's settings at startup from text option files into the shared VDMSettings
' object and into the GlobalVDMSettings and ServiceVDMSettings copies, and applies the form skin.
' GetVDMOptions first fills in directory defaults. If a per-user OPTIONS file exists under
' AppData, it splits each line into a name and a value and assigns the matching setting; otherwise
' it sets a few defaults and migrates from a ProgramData OPTIONS file when one is present. Global
' and service settings come from ProgramData files or are cloned from VDMSettings. When the
' process was started with the AutoScheduler service arguments, the service settings replace
' VDMSettings before the settings paths are created and the fallback theme is applied. Option
' Compare Text makes the string comparisons here case-insensitive, including every Select Case on
' option names and values.
Option Compare Text
Option Explicit On
Imports System.Data.SqlClient
Imports DevExpress.XtraCharts
Imports DevExpress.XtraGrid.Views.Grid
Imports System.IO
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports AutoScheduler
Imports System.Runtime.InteropServices
Imports System
Imports System.Configuration
Imports System.Diagnostics
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports System.Security.Claims
Imports System.Runtime.CompilerServices
Imports System.Runtime
Imports System.Reflection
Imports DevExpress.XtraPrinting.Native
Imports System.Security.Cryptography
Imports DevExpress.Utils.Drawing.Helpers
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraPrinting

Partial Module GlobalVars

    ''' <summary>
    ''' Requires VDMSettings to exist already with MyDoc, AppData and ProgramData filled in, since
    ''' every path below is built from them. When AutoComplete options are present it also sets
    ''' checkboxes on VDMMain. Results are left in the module-level settings objects, and
    ''' LoadingOptions is set True at the start and cleared only on the last line.
    ''' </summary>
    Public Sub GetVDMOptions()

        'Get VDM Global Options from OPTIONS file.  Note: In VDM 4.7 Options are now loaded when a connection
        'is made after login to SDM.  This code is for other parts that need to load the OPTIONS file
        VDMSettings.LoadingOptions = True
        ' Stays True unless a FormSkin line is parsed; in that case the WXI fallback near the end
        ' is skipped.
        Dim loadDefaultTheme As Boolean = True
        'Defalt values

        VDMSettings.DefaultViewDirectoryRaw = VDMSettings.MyDoc & "\Views\"
        ' Defaults are set before the file is read, so any option missing from the file keeps
        ' them. They differ in places from the value used when an option is present but empty. A
        ' missing DefaultVDMViewDirectory gives MyDoc\Views\, while the same option with an empty
        ' value gives MyDoc\VDMQV\. Lists (\Lists\ vs \VDMLists\) and AutoScheduler (\Jobs\ vs
        ' \AutoSchedule\) differ the same way.
        VDMSettings.DefaultDashboardDirectoryRaw = VDMSettings.MyDoc & "\VDMDB\"
        VDMSettings.DefaultFormulasDirectoryRaw = VDMSettings.MyDoc & "\Formulas\"
        VDMSettings.DefaultParametersDirectoryRaw = VDMSettings.MyDoc & "\Parameters\"
        VDMSettings.DefaultVariableFiltersDirectoryRaw = VDMSettings.MyDoc & "\Variable Filters\"
        VDMSettings.DefaultFormatDirectoryRaw = VDMSettings.MyDoc & "\Formats\"
        VDMSettings.AutoSchedulerDirectoryRaw = VDMSettings.MyDoc & "\Jobs\"
        VDMSettings.LinkingDirectoryRaw = VDMSettings.MyDoc & "\Linking\"
        VDMSettings.ListsDirectoryRaw = VDMSettings.MyDoc & "\Lists\"
        VDMSettings.ProfilesDirectoryRaw = VDMSettings.MyDoc & "\Profiles\"
        ' Knowledge lives under AppData rather than MyDoc, both here and in its empty-value
        ' fallback.
        VDMSettings.KnowledgeDirectoryRaw = VDMSettings.AppData & "\Knowledge\"
        VDMSettings.LogsDirectoryRaw = VDMSettings.MyDoc & "\Logs\"
        VDMSettings.MapsDirectoryRaw = VDMSettings.MyDoc & "\Maps\"
        VDMSettings.FavoriteTablesDirectoryRaw = VDMSettings.MyDoc & "\Favorites\"
        VDMSettings.TemplatesDirectoryRaw = VDMSettings.MyDoc & "\Templates\"
        ' Command tables default to the Profiles folder. The CommandTablesDirectory option has no
        ' empty-value fallback, so an empty value in the file stores an empty path.
        VDMSettings.CommandTablesDirectoryRaw = VDMSettings.MyDoc & "\Profiles\"
        VDMSettings.InsightsDirectoryRaw = VDMSettings.MyDoc & "\Insights\"
        VDMSettings.InsightsLayoutDirectoryRaw = VDMSettings.MyDoc & "\Insights\"
        VDMSettings.BridgitChatHistoryDirectoryRaw = VDMSettings.MyDoc & "\BridgitAI\"
        ' A bare layout file name rather than a directory; the same text is restored when the
        ' option value is empty.
        VDMSettings.DefaultInsightsLayoutFileRaw = "Layout"
        ' This default ends with a backslash, but the CalendarLocation empty-value fallback is
        ' MyDoc without one.
        VDMSettings.CalendarLocationRaw = VDMSettings.MyDoc & "\"

        Dim Ln As Integer
        ' When no per-user OPTIONS file exists under AppData, the Else branch treats the run as an
        ' upgrade and migrates from the shared ProgramData file.
        If File.Exists(VDMSettings.AppData & "\OPTIONS") = True Then

            Dim optArray() As String
            ' Records each option name exactly as written, using ordinal comparison, even though
            ' the Select Case matching is case-insensitive. HashSet.Add returns False on a
            ' repeated name, so duplicate lines do not throw.
            Dim cachedOptionNames As New HashSet(Of String)(StringComparer.Ordinal)

            'Read the options file

            Try

                ' The whole file is kept in the module-level VDMOptions array, one element per
                ' line.
                VDMOptions = File.ReadAllLines(VDMSettings.AppData & "\OPTIONS")

                For Ln = 0 To VDMOptions.Count - 2
                    ' Splits on "!!" with no limit; the name is field 1 and the value is field 2,
                    ' so "a!!MaxListSize!!500" gives {"a","MaxListSize","500"}. A line with no
                    ' separator, such as a blank one, makes optArray(1) raise. A line with one
                    ' separator raises once a matched case reads optArray(2). Either way control
                    ' jumps to the Catch, which skips every later line and the global and service
                    ' loads. A value that itself contains "!!" keeps only the part before it.
                    optArray = Split(VDMOptions(Ln + 1), "!!", -1, CompareMethod.Text)
                    cachedOptionNames.Add(optArray(1))

                    ' Under Option Compare Text, "server" selects the Server case; unknown names
                    ' match nothing and are ignored. When a name repeats, the later line wins
                    ' because each case simply overwrites.
                    Select Case optArray(1)
                        Case "Server"
                            ' These four options fill FirstLoginConnection rather than
                            ' VDMSettings.
                            FirstLoginConnection.Server = optArray(2)
                        Case "Database"
                            FirstLoginConnection.Database = optArray(2)
                        Case "PrefixSchema"
                            FirstLoginConnection.PrefixSchema = optArray(2)
                        Case "TrustedConnection"
                            FirstLoginConnection.Trusted = optArray(2)
                        Case "ConnectionType"
                            ' Short codes from the file are mapped to display type names; a value
                            ' matching none of them leaves FirstLoginConnection.Type unchanged.
                            ' VDMOptConnType is set only for SelectProduct and OLEDB.
                            If optArray(2) = "SQL" Then FirstLoginConnection.Type = "SQL Client"
                            If optArray(2) = "CACHE" Then FirstLoginConnection.Type = "InterSystems Caché"
                            If optArray(2) = "SelectProduct" Then
                                VDMOptConnType = "SelectProduct"
                                FirstLoginConnection.Type = "Select Platform"
                            End If
                            If optArray(2) = "ODBC" Then FirstLoginConnection.Type = "Standard ODBC"
                            If optArray(2) = "OLEDB" Then
                                VDMOptConnType = "OLEDB"
                                If optArray(2).ToUpper().EndsWith(".ACCDB") Or optArray(2).ToUpper().EndsWith(".MDB") Then
                                    FirstLoginConnection.Type = "MS Access"
                                Else
                                    FirstLoginConnection.Type = "Microsoft OLE DB for ODBC"
                                End If

                            End If
                        'OLEDB remains for backward compatability
                        Case "DSN"
                            FirstLoginConnection.DSN = optArray(2)
                        Case "SelectProduct"
                            ' Only these three product values are accepted; any other value leaves
                            ' SelectedProduct as it was.
                            If optArray(2) = "ManageMed" Then
                                FirstLoginConnection.SelectedProduct = "ManageMed"
                            End If
                            If optArray(2) = "OBDAVIO" Then
                                FirstLoginConnection.SelectedProduct = "OBDAVIO"
                            End If
                            If optArray(2) = "JBASE" Then
                                FirstLoginConnection.SelectedProduct = "JBASE"
                            End If
                        'does not need to be loaded for CASE, leaving for BACK compatibility
                        Case "ImpliedAND"
                        'Do nothing with deprecated functionality
                        Case "ManageMedOption"
                            VDMSettings.ManageMedOption = optArray(2)
                        Case "NLSDates"
                            VDMSettings.NLSDates = optArray(2)
                        Case "BestFitAllOnSearch"
                            VDMSettings.BestFitAllOnSearch = optArray(2)
                        Case "ShowServiceCommands"
                            VDMSettings.ShowServiceCommands = optArray(2)
                        Case "ClientSideGrouping"
                            VDMSettings.CSG = optArray(2)
                        Case "ClientSideSorting"
                            VDMSettings.CSS = optArray(2)
                        Case "CompanyID"
                            VDMSettings.CompanyID = optArray(2)
                        Case "SCS"
                            VDMSettings.SpecialCharacterSupport = optArray(2)
                        Case "SCSBrackets"
                            VDMSettings.SCSBrackets = optArray(2)
                        Case "SmartFiltering"
                            VDMSettings.SmartFiltering = optArray(2)
                        Case "MaxListSize"
                            VDMSettings.MaxListSize = optArray(2)
                        Case "DefaultVDMViewDirectory"
                            ' Every directory option through the Maps case follows this pattern.
                            ' An empty value restores a built-in default, and anything else is
                            ' stored verbatim, with no check that the path exists or ends with a
                            ' backslash.
                            If optArray(2) = "" Then VDMSettings.DefaultViewDirectoryRaw = VDMSettings.MyDoc & "\VDMQV\" Else VDMSettings.DefaultViewDirectoryRaw = optArray(2)
                        Case "DefaultVDMDashboardDirectory"
                            If optArray(2) = "" Then VDMSettings.DefaultDashboardDirectoryRaw = VDMSettings.MyDoc & "\VDMDB\" Else VDMSettings.DefaultDashboardDirectoryRaw = optArray(2)
                        Case "DefaultVDMFormulasDirectory"
                            If optArray(2) = "" Then VDMSettings.DefaultFormulasDirectoryRaw = VDMSettings.MyDoc & "\Formulas\" Else VDMSettings.DefaultFormulasDirectoryRaw = optArray(2)
                        Case "DefaultVDMParametersDirectory"
                            If optArray(2) = "" Then VDMSettings.DefaultParametersDirectoryRaw = VDMSettings.MyDoc & "\Parameters\" Else VDMSettings.DefaultParametersDirectoryRaw = optArray(2)
                        Case "DefaultVDMVariableFiltersDirectory"
                            If optArray(2) = "" Then VDMSettings.DefaultVariableFiltersDirectoryRaw = VDMSettings.MyDoc & "\Variable Filters\" Else VDMSettings.DefaultVariableFiltersDirectoryRaw = optArray(2)
                        Case "DefaultVDMFormatsDirectory"
                            If optArray(2) = "" Then VDMSettings.DefaultFormatDirectoryRaw = VDMSettings.MyDoc & "\Formats\" Else VDMSettings.DefaultFormatDirectoryRaw = optArray(2)
                        Case "DefaultVDMAutoSchedulerDirectory"
                            If optArray(2) = "" Then VDMSettings.AutoSchedulerDirectoryRaw = VDMSettings.MyDoc & "\AutoSchedule\" Else VDMSettings.AutoSchedulerDirectoryRaw = optArray(2)
                        Case "DefaultVDMLinkingDirectory"
                            If optArray(2) = "" Then VDMSettings.LinkingDirectoryRaw = VDMSettings.MyDoc & "\Linking\" Else VDMSettings.LinkingDirectoryRaw = optArray(2)
                        Case "DefaultVDMListsDirectory"
                            If optArray(2) = "" Then VDMSettings.ListsDirectoryRaw = VDMSettings.MyDoc & "\VDMLists\" Else VDMSettings.ListsDirectoryRaw = optArray(2)
                        Case "DefaultVDMProfilesDirectory"
                            If optArray(2) = "" Then VDMSettings.ProfilesDirectoryRaw = VDMSettings.MyDoc & "\Profiles\" Else VDMSettings.ProfilesDirectoryRaw = optArray(2)
                        Case "DefaultVDMKnowledgeDirectory"
                            If optArray(2) = "" Then VDMSettings.KnowledgeDirectoryRaw = VDMSettings.AppData & "\Knowledge\" Else VDMSettings.KnowledgeDirectoryRaw = optArray(2)
                        Case "DefaultVDMLogsDirectory"
                            If optArray(2) = "" Then VDMSettings.LogsDirectoryRaw = VDMSettings.MyDoc & "\Logs\" Else VDMSettings.LogsDirectoryRaw = optArray(2)
                        Case "DefaultFavoriteTablesDirectory"
                            If optArray(2) = "" Then VDMSettings.FavoriteTablesDirectoryRaw = VDMSettings.MyDoc & "\Favorites\" Else VDMSettings.FavoriteTablesDirectoryRaw = optArray(2)
                        Case "InsightsDirectory"
                            If optArray(2) = "" Then VDMSettings.InsightsDirectoryRaw = VDMSettings.MyDoc & "\Insights\" Else VDMSettings.InsightsDirectoryRaw = optArray(2)
                        Case "CalendarLocation"
                            If optArray(2) = "" Then VDMSettings.CalendarLocationRaw = VDMSettings.MyDoc Else VDMSettings.CalendarLocationRaw = optArray(2)
                        Case "LoadInsights"
                            VDMSettings.LoadInsights = optArray(2)
                        Case "InsightPages"
                            VDMSettings.InsightPages = optArray(2)
                        Case "InsightsLayoutDirectory"
                            If optArray(2) = "" Then VDMSettings.InsightsLayoutDirectoryRaw = VDMSettings.MyDoc & "\Insights\" Else VDMSettings.InsightsLayoutDirectoryRaw = optArray(2)
                        Case "DefaultInsightsLayoutFile"
                            If optArray(2) = "" Then VDMSettings.DefaultInsightsLayoutFileRaw = "Layout" Else VDMSettings.DefaultInsightsLayoutFileRaw = optArray(2)
                        Case "BridgitChatHistoryDirectory"
                            If optArray(2) = "" Then VDMSettings.BridgitChatHistoryDirectoryRaw = VDMSettings.MyDoc & "\BridgitAI\" Else VDMSettings.BridgitChatHistoryDirectoryRaw = optArray(2)
                        Case "TemplatesDirectory"
                            If optArray(2) = "" Then VDMSettings.TemplatesDirectoryRaw = VDMSettings.MyDoc & "\Templates\" Else VDMSettings.TemplatesDirectoryRaw = optArray(2)
                        Case "DefaultVDMMapsDirectory"
                            If optArray(2) = "" Then VDMSettings.MapsDirectoryRaw = VDMSettings.MyDoc & "\Maps\" Else VDMSettings.MapsDirectoryRaw = optArray(2)
                        Case "PersistentConnection"
                            VDMSettings.PersistentConnection = optArray(2)
                        Case "Site"
                            VDMSettings.IsSiteLicense = optArray(2)
                        Case "FormSkin"
                            ' The base WXI skin and compact mode are set first, so the form still
                            ' gets plain WXI on versions below 12 or when the palette name is not
                            ' recognised.
                            DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle("WXI")
                            DevExpress.LookAndFeel.UserLookAndFeel.ForceCompactUIMode(True, False)
                            ' Version comparison is numeric per component, so AppVersion 12.1
                            ' passes and 11.9 skips palette selection. AppVersion.ToString() must
                            ' parse as a Version, or the constructor throws into the Catch.
                            If New Version("12.0.0.0") <= New Version(AppVersion.ToString()) Then
                                Select Case optArray(2)
                                    Case "Office White"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.OfficeWhite)
                                    Case "Sharpness"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.Sharpness)
                                    Case "Calmness"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.Calmness)
                                    Case "Clearness"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.Clearness)
                                    Case "Darkness"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.Darkness)
                                    Case "Office Black"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.OfficeBlack)
                                    Case "Office Colorful"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.OfficeColorful)
                                    Case "Office Dark Gray"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.OfficeDarkGray)
                                    Case "Office White"
                                        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.WXICompact.OfficeWhite)

                                End Select
                            End If
                            ' Cleared even when no palette matched, because the base skin was
                            ' already applied above.
                            loadDefaultTheme = False
                        Case "VerboseLogging"
                            ' Only the text "True" (in any case, under Option Compare Text) turns
                            ' verbose logging on; any other value, including "1", turns it off.
                            If optArray(2) = "True" Then
                                VDMSettings.VerboseLogging = True
                            Else
                                VDMSettings.VerboseLogging = False
                            End If

                        Case "AvailableUpdate"
                            VDMSettings.UpdateAvailable = optArray(2)
                        Case "DefaultUpdatesDirectory"
                            VDMSettings.UpdatesDirectoryRaw = optArray(2)
                        Case "InstallerID"
                            Dim encodedInstallerID As String
                            encodedInstallerID = optArray(2)
                            ' The installer ID is stored encoded and passed through
                            ' VDMMain.DecodeItem; Distributor receives the same decoded value.
                            VDMSettings.InstallerID = VDMMain.DecodeItem(encodedInstallerID, "BridgeInstallerID")
                            VDMSettings.Distributor = VDMSettings.InstallerID
                        Case "AutoComplete"
                            VDMSettings.AutoComplete = optArray(2)
                            ' Besides storing the setting, updates the VDMMain checkbox at once by
                            ' assigning the value to the Boolean Checked property.
                            VDMMain.chkAutoComplete.Checked = VDMSettings.AutoComplete
                        Case "AutoCompleteFilter"
                            VDMSettings.AdvQueryFilterType = optArray(2)
                            ' Only StartsWith and Contains tick a checkbox. Any other value is
                            ' stored without changing a box, and neither case clears the other
                            ' box.
                            Select Case VDMSettings.AdvQueryFilterType
                                Case "StartsWith"
                                    VDMMain.chkAutoCompleteFilterStartsWith.Checked = True
                                Case "Contains"
                                    VDMMain.chkAutoCompleteFilterContains.Checked = True

                            End Select


                        Case "SQLQueryDelay"
                            VDMSettings.QueryDelay = optArray(2)
                        Case "UseFRChartWizard"
                            VDMSettings.UseChartWizard = optArray(2)
                        Case "PersistentConnectionMinutes"
                            ' PersistentConnectionMinutes and IdleTimeoutLength both write
                            ' IdleTimeOut, so whichever line comes later in the file decides the
                            ' value.
                            VDMSettings.IdleTimeOut = optArray(2)
                        Case "IdleTimeoutLength"
                            VDMSettings.IdleTimeOut = optArray(2)
                        Case "WriteLogsToEvents"
                            VDMSettings.WriteLogsToEvents = optArray(2)
                        Case "MDSSQLDatabase"
                            VDMSettings.SQLDatabase = optArray(2)
                        Case "DefaultConnection"
                            VDMSettings.DefaultConnection = optArray(2)
                        Case "LoadAllConnections"
                            VDMSettings.LoadAllConnections = optArray(2)
                        Case "WriteHeartBeat"
                            VDMSettings.WriteHeartBeat = optArray(2)
                        Case "HeartbeatDuration"
                            VDMSettings.HeartbeatDuration = optArray(2)
                        Case "ConnectionAttemptLimit"
                            VDMSettings.ConnectionAttemptLimit = optArray(2)
                        Case "DisplayCommunity"
                            VDMSettings.DisplayCommunity = optArray(2)
                        Case "Promotion"
                            VDMSettings.Promotion = optArray(2)
                        Case "CommandTablesDirectory"
                            VDMSettings.CommandTablesDirectoryRaw = optArray(2)
                        Case "SchedulerHistoricalDataRetention"
                            VDMSettings.SchedulerHistoricalDataRetention = optArray(2)
                        Case "SchedulerSQLDatabase"
                            VDMSettings.SchedulerConnection = optArray(2)
                        Case "SchedulerUseSQL"
                            VDMSettings.SchedulerUseSQL = optArray(2)
                        Case "EmbeddedCommandTables"
                            VDMSettings.EmbeddedCommandTables = optArray(2)
                        Case "AllowFinishedReportingNoData"
                            VDMSettings.AllowFinishedReportingNoData = optArray(2)
                        Case "FinishedReportingPivotOrCrossTab"
                            VDMSettings.FinishedReportingPivotOrCrossTab = optArray(2)
                        Case "Bridgit_APIKey"
                            ' Decrypted with a key built from the machine name plus a fixed
                            ' suffix, so a value written on a different computer is decrypted with
                            ' a different key. Any exception from the decrypt call ends the loop
                            ' through the Catch.
                            VDMSettings.Bridgit_APIKey = AES.AES_Decrypt(optArray(2), Environment.MachineName.ToString & "-XrO0VtQa*$2")
                        Case "Bridgit_ApiBaseUrl"
                            VDMSettings.Bridgit_ApiBaseUrl = optArray(2)
                        Case "Bridgit_frequency_penalty"
                            VDMSettings.Bridgit_frequency_penalty = optArray(2)
                        Case "Bridgit_logit_bias"
                            VDMSettings.Bridgit_logit_bias = optArray(2)
                        Case "Bridgit_max_tokens"
                            VDMSettings.Bridgit_max_tokens = optArray(2)
                        Case "Bridgit_model"
                            VDMSettings.Bridgit_model = optArray(2)
                        Case "Bridgit_ChatModel"
                            VDMSettings.Bridgit_ChatModel = optArray(2)
                        Case "Bridgit_AnalysisModel"
                            VDMSettings.Bridgit_AnalysisModel = optArray(2)
                        Case "Bridgit_QueryModel"
                            VDMSettings.Bridgit_QueryModel = optArray(2)
                        Case "Bridgit_FinishedReportsDesignerModel"
                            VDMSettings.Bridgit_FinishedReportsDesignerModel = optArray(2)
                        Case "Bridgit_VisualizeDesignerModel"
                            VDMSettings.Bridgit_VisualizeDesignerModel = optArray(2)
                        Case "Bridgit_ReasoningEffort"
                            VDMSettings.Bridgit_ReasoningEffort = optArray(2)
                        Case "Bridgit_ChatReasoningEffort"
                            VDMSettings.Bridgit_ChatReasoningEffort = optArray(2)
                        Case "Bridgit_AnalysisReasoningEffort"
                            VDMSettings.Bridgit_AnalysisReasoningEffort = optArray(2)
                        Case "Bridgit_QueryReasoningEffort"
                            VDMSettings.Bridgit_QueryReasoningEffort = optArray(2)
                        Case "Bridgit_FinishedReportsDesignerReasoningEffort"
                            VDMSettings.Bridgit_FinishedReportsDesignerReasoningEffort = optArray(2)
                        Case "Bridgit_VisualizeDesignerReasoningEffort"
                            VDMSettings.Bridgit_VisualizeDesignerReasoningEffort = optArray(2)
                        Case "Bridgit_EmbeddingModel"
                            VDMSettings.Bridgit_EmbeddingModel = optArray(2)
                        Case "Bridgit_RealtimeModel"
                            VDMSettings.Bridgit_RealtimeModel = optArray(2)
                        Case "Bridgit_RealtimeVoice"
                            VDMSettings.Bridgit_RealtimeVoice = optArray(2)
                        Case "Bridgit_VoiceResponseStyle"
                            VDMSettings.Bridgit_VoiceResponseStyle = optArray(2)
                        Case "Bridgit_VoiceTurnEagerness"
                            VDMSettings.Bridgit_VoiceTurnEagerness = optArray(2)
                        Case "Bridgit_VoiceActivityDetection"
                            VDMSettings.Bridgit_VoiceActivityDetection = optArray(2)
                        Case "Bridgit_MicSensitivity"
                            VDMSettings.Bridgit_MicSensitivity = optArray(2)
                        Case "Bridgit_n"
                            VDMSettings.Bridgit_n = optArray(2)
                        Case "Bridgit_presence_penalty"
                            VDMSettings.Bridgit_presence_penalty = optArray(2)
                        Case "Bridgit_stop"
                            VDMSettings.Bridgit_stop = optArray(2)
                        Case "Bridgit_temperature"
                            VDMSettings.Bridgit_temperature = optArray(2)
                        Case "Bridgit_top_p"
                            VDMSettings.Bridgit_top_p = optArray(2)
                        Case "Bridgit_user"
                            VDMSettings.Bridgit_user = optArray(2)
                        Case "Bridgit_Content"
                            VDMSettings.Bridgit_Content = optArray(2)
                        Case "Bridgit_MaxMessages"
                            VDMSettings.Bridgit_MaxMessages = optArray(2)
                        Case "Bridgit_Streaming"
                            VDMSettings.Bridgit_Streaming = optArray(2)
                        Case "Bridgit_DockInVdmMain"
                            VDMSettings.Bridgit_DockInVdmMain = optArray(2)
                        Case "Bridgit_DockInFinishedReportsViewer"
                            VDMSettings.Bridgit_DockInFinishedReportsViewer = optArray(2)
                        Case "Bridgit_DockInVisualizeViewer"
                            VDMSettings.Bridgit_DockInVisualizeViewer = optArray(2)
                        Case "Bridgit_DockInFinishedReportsDesigner"
                            VDMSettings.Bridgit_DockInFinishedReportsDesigner = optArray(2)
                        Case "Bridgit_DockInVisualizeDesigner"
                            VDMSettings.Bridgit_DockInVisualizeDesigner = optArray(2)
                        Case "Bridgit_EnableChatLogging"
                            VDMSettings.Bridgit_EnableChatLogging = optArray(2)
                        Case "Bridgit_CompactionThresholdTokens"
                            VDMSettings.Bridgit_CompactionThresholdTokens = optArray(2)
                        Case "Bridgit_ResultObservationEnabled"
                            VDMSettings.Bridgit_ResultObservationEnabled = optArray(2)
                        Case "Bridgit_ResultCardinalityEnabled"
                            VDMSettings.Bridgit_ResultCardinalityEnabled = optArray(2)
                        Case "Bridgit_ResultProfileMaxRows"
                            VDMSettings.Bridgit_ResultProfileMaxRows = optArray(2)

                    End Select
                Next
                ' Runs once, after every line has been assigned, and receives the names that
                ' appeared in the file rather than their values.
                VDMSettings.ApplyLegacyBridgitModelSettings(cachedOptionNames)

                'Read GlobalVDMSettingsfile
                If File.Exists(VDMSettings.ProgramData & "\OPTIONS") = True Then
                    ' Global settings come from the shared ProgramData OPTIONS file when it
                    ' exists; otherwise they start as a copy of the per-user settings just read.
                    ' Both this load and the service load sit inside the Try, so a failing
                    ' user-file line leaves them unloaded.
                    LoadOptions(GlobalVDMSettings, VDMSettings.ProgramData & "\OPTIONS")
                Else
                    GlobalVDMSettings = VDMSettings.Clone
                End If

                'Read ServiceVDMSettings file

                If File.Exists(VDMSettings.ProgramData & "\SERVICEOPTIONS") = True Then
                    ' Service settings follow the same rule, using SERVICEOPTIONS.
                    LoadOptions(ServiceVDMSettings, VDMSettings.ProgramData & "\SERVICEOPTIONS")
                Else
                    ServiceVDMSettings = VDMSettings.Clone
                End If


            Catch ex As Exception
                ' The error is logged with message id 3172 and swallowed. Settings assigned before
                ' the failing line keep their values, and execution continues after the If.
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading options file" & ex.Message, False, "", "Error", 3172, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try
        Else
            'default values
            VDMSettings.CSG = True
            ' These defaults apply only when the per-user file is absent. In the parsed branch,
            ' these settings keep whatever value they had before this call unless the file sets
            ' them.
            VDMSettings.CSS = True
            VDMSettings.SmartFiltering = True
            VDMSettings.PersistentConnection = True
            VDMSettings.MaxListSize = 1000
            VDMSettings.ImpliedandOption = True


            'if the options file doesn't exist, upgrading from legacy.
            'Migrate option to new system
            If File.Exists(VDMSettings.ProgramData & "\OPTIONS") = True Then
                ' Migration order matters here. The shared file is loaded into GlobalVDMSettings,
                ' then VDMSettings becomes a clone of it, replacing the object whose defaults were
                ' just set. Only after that is UpdateOptionsFile.WriteOptions called.
                LoadOptions(GlobalVDMSettings, VDMSettings.ProgramData & "\OPTIONS")
                VDMSettings = GlobalVDMSettings.Clone

                UpdateOptionsFile.WriteOptions()
            Else
                ' With neither options file present, the global settings start as a copy of the
                ' defaults.
                GlobalVDMSettings = VDMSettings.Clone
            End If

            'Load the Service Options file
            If File.Exists(VDMSettings.ProgramData & "\SERVICEOPTIONS") = True Then

                ' Unlike the parsed branch, this load runs outside any Try, so an exception from
                ' LoadOptions here propagates to the caller.
                LoadOptions(ServiceVDMSettings, VDMSettings.ProgramData & "\SERVICEOPTIONS")

            Else

                ServiceVDMSettings = VDMSettings.Clone
            End If

        End If
        ' Loaded in both branches whenever the AutoScheduler config exists in ProgramData.
        If File.Exists(VDMSettings.ProgramData & "\AutoScheduler.exe.config") = True Then

            SSettings.Load(VDMSettings.ProgramData & "\AutoScheduler.exe.config")

        End If

        'Let's flag ServiceVDMSettings as a Service setting to keep it from being saved to the VDM OPTIONS file
        ServiceVDMSettings.ServiceSetting = True
        'VDM/Manage Settings variable should never be a ServiceSetting
        VDMSettings.ServiceSetting = False
        ' These flags are set after every Clone above, so whatever flag a clone carried over is
        ' replaced and only ServiceVDMSettings ends up marked.
        GlobalVDMSettings.ServiceSetting = False

        'If the running process is the AutoScheduler Service, overwrite VDMSettings with ServiceVDMSettings

        If CommandLineArgs.Count > 2 Then
            ' The Count > 2 guard makes elements 1 and 2 safe to read. With at least three
            ' arguments, where elements 1 and 2 are "AS" and "SERVICE" (case-insensitive here),
            ' the process runs as the service.
            If CommandLineArgs(1) = "AS" AndAlso CommandLineArgs(2) = "SERVICE" Then
                RunInfo.ServiceProcess = True

                WriteLog(ProcessID, "", "Setting options to SERVICEOPTIONS", False, "", "Info", 6022, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                ' The service process replaces VDMSettings wholesale with a clone of the service
                ' settings. It then copies ServiceCalendarLocation into CalendarLocation, so
                ' calendar paths follow the service's own setting.
                VDMSettings = ServiceVDMSettings.Clone
                VDMSettings.CalendarLocation = VDMSettings.ServiceCalendarLocation

            End If
        End If


        ' Runs after VDMSettings has its final value, so the service process uses the service
        ' settings' paths.
        CreateSettingsPaths()

        ' Reached when no FormSkin line was parsed. That includes a missing per-user file and a
        ' read that failed before the FormSkin line.
        If loadDefaultTheme = True Then
            DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle("WXI")
            DevExpress.LookAndFeel.UserLookAndFeel.ForceCompactUIMode(True, False)
        End If

        ' RunInfo.View is replaced with a fresh ViewInfo only here at the end; the Catch above
        ' still reads the previous view's name when it logs.
        RunInfo.View = New ViewInfo
        VDMSettings.LoadingOptions = False

    End Sub

End Module
