' Holds the application's options in one object that a property grid edits: each option is a
' property over a private backing field, tagged with category, display name, description and
' editor or converter attributes. The constructor writes defaults straight into the backing
' fields. It builds most folder paths from the user's Documents folder and a folder name chosen
' from the product name. Folder options come in raw/expanded pairs: each Raw setter stores the
' typed text and also fills a public field with environment variables expanded. Bridgit getters
' and setters normalize, clamp or fall back to defaults, ApplyLegacyBridgitModelSettings fills
' per-workflow model settings after a load, and Clone makes a shallow copy.
Option Compare Text
Imports System.ComponentModel

''' <summary>
''' The property grid gets this class's properties through SettingsProvider instead of plain
''' reflection, so what the grid lists comes from that provider.
''' </summary>
<TypeDescriptionProvider(GetType(SettingsProvider))>
Public Class Settings

    ''' <summary>
    ''' Seeds the shared model in the constructor and is the fallback returned by the five
    ''' per-workflow model getters (chat, analysis, query and both designers) when their field is
    ''' Nothing or whitespace. Changing it changes both what a new instance starts with and what
    ''' blank stored values read back as.
    ''' </summary>
    Private Const DefaultBridgitModel As String = "gpt-6.1-sol"

    ''' <summary>
    ''' Not created by the constructor; stays Nothing until a caller assigns a list.
    ''' </summary>
    Public TempModelNames As List(Of String)
    ''' <summary>
    ''' Most defaults go straight into backing fields, so setter side effects such as expansion,
    ''' clamping and normalization do not run here. Only WriteLogsToEvents, VDMLicense,
    ''' MultipleDatabase, OpenAIPrompt and OpenBrigitAIPrompt are set through properties, and those
    ''' setters only store. Fields not named in this body keep language defaults of False, 0 or
    ''' Nothing. The initializers for Bridgit_ApiBaseUrl and m_Bridgit_ReasoningEffort have already
    ''' run when this body starts.
    ''' </summary>
    Public Sub New()
        ' Read once here to pick the folder name. The MyDoc, ProgramData and AppData getters
        ' repeat the same read and comparison on every call instead of using AppName.
        Dim apprunning As String = Application.ProductName

        ' Option Compare Text makes this comparison case-insensitive. Any product name other than
        ' the first two falls through to the third folder name.
        If apprunning = "Ontario Reports™" Then
            ' The folder name is the product name without its trailing trademark sign, so that
            ' character never appears in a default path.
            AppName = "Ontario Reports"
        ElseIf apprunning = "Analytics" Then
            AppName = "Analytics"
        Else : AppName = "NorvaVel VDM"
        End If
        ' The three special folders are captured as bare paths with no trailing separator. Only
        ' m_MyDoc is read later in this constructor; the Knowledge default instead uses the
        ' AppData getter, which rebuilds its own path.
        m_AppData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        m_ProgramData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        ' m_MyDoc is the root for nearly every folder default below. It holds the Documents folder
        ' alone, whereas the MyDoc property returns Documents plus the folder name, so the two
        ' cannot be swapped when building paths.
        m_MyDoc = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
        ' Set through the property rather than the field; the setter only stores, so the effect is
        ' the same as a field write.
        WriteLogsToEvents = False
        m_ASUpdateJobs = 0
        m_SpecialCharacterSupport = False
        m_SCSBrackets = False
        ' Verbose logging starts on even though the property is hidden from the grid, so a user
        ' cannot switch it off there.
        m_VerboseLogging = True
        ' Empty text rather than Nothing, so code that reads CompanyID on a new instance gets a
        ' string it can concatenate or compare.
        m_CompanyID = ""
        ' Default of 1000. The setter accepts any Integer without checking, including 0 or
        ' negative values.
        m_MaxListSize = 1000
        ' These defaults are built from AppName, which must be assigned above first. Each folder
        ' path ends with "\". Only the backing fields are set here, so the expanded public fields
        ' stay Nothing until the matching Raw setter runs.
        m_DefaultViewDirectory = m_MyDoc & "\" & AppName & "\Views\"
        ' Worked example: with Documents at D:\Docs and AppName X, this yields D:\Docs\X\VDMDB\.
        ' The dashboard folder is named VDMDB on disk although the grid shows it as Dashboards.
        m_DefaultDashboardDirectory = m_MyDoc & "\" & AppName & "\VDMDB\"
        m_DefaultFormulasDirectory = m_MyDoc & "\" & AppName & "\Formulas\"
        m_DefaultParametersDirectory = m_MyDoc & "\" & AppName & "\Parameters\"
        m_DefaultVariableFiltersDirectory = m_MyDoc & "\" & AppName & "\Variable Filters\"
        m_DefaultFormatDirectory = m_MyDoc & "\" & AppName & "\Formats\"
        m_AutoSchedulerDirectory = m_MyDoc & "\" & AppName & "\Jobs\"
        m_LinkingDirectory = m_MyDoc & "\" & AppName & "\Linking\"
        m_ListsDirectory = m_MyDoc & "\" & AppName & "\Lists\"
        m_ProfilesDirectory = m_MyDoc & "\" & AppName & "\Profiles\"
        ' Knowledge is the one folder default placed under roaming application data, through the
        ' AppData property, rather than under Documents.
        m_KnowledgeDirectory = AppData & "\Knowledge\"
        m_LogsDirectory = m_MyDoc & "\" & AppName & "\Logs\"
        m_MapsDirectory = m_MyDoc & "\" & AppName & "\Maps\"
        m_FavoriteTablesDirectory = m_MyDoc & "\" & AppName & "\Favorites\"
        m_TemplatesDirectory = m_MyDoc & "\" & AppName & "\Templates\"
        ' Command tables default to the same Profiles folder as connection profiles.
        m_CommandTablesDirectory = m_MyDoc & "\" & AppName & "\Profiles\"
        ' Chat history gets its own BridgitAI folder under Documents, separate from the Knowledge
        ' folder that sits under roaming application data.
        m_BridgitChatHistoryDirectory = m_MyDoc & "\" & AppName & "\BridgitAI\"
        ' Insights data defaults to an Insights subfolder with a trailing separator. The expanded
        ' InsightsDirectory stays Nothing until InsightsDirectoryRaw is assigned.
        m_InsightsDirectory = m_MyDoc & "\" & AppName & "\Insights\"
        m_InsightsLayoutDirectory = m_MyDoc & "\" & AppName & "\Insights\"
        m_InsightsLayoutDirectory = m_MyDoc & "\" & AppName & "\"
        ' A bare name with no folder or extension. As with the folders, only the raw field is set,
        ' so DefaultInsightsLayoutFile stays Nothing until DefaultInsightsLayoutFileRaw is
        ' assigned.
        m_DefaultInsightsLayoutFile = "Layout"
        ' One page is kept in memory by default. The description gives 0 as the value that stops
        ' clearing; the setter accepts any Integer without a range check.
        m_InsightPages = 1
        ' The scheduler calendar defaults to the AppName root folder itself, not a subfolder, and
        ' the path ends in a separator.
        m_CalendarLocation = m_MyDoc & "\" & AppName & "\"
        ' Updates is the only folder option that starts as empty text rather than as a path under
        ' Documents.
        m_UpdatesDirectory = ""
        ' Persistent connections start on. IdleTimeOut, set below, is described as applying only
        ' when this is off.
        m_PersistentConnection = True
        m_NLSDates = True
        m_SmartFiltering = True
        ' Client-side grouping and sorting both default on; their descriptions say this choice
        ' seeds new Views.
        m_CSG = True
        m_CSS = True
        m_UseChartWizard = True
        m_WebOptionsFile = ""
        ' No delay between queries by default. The class fixes no unit for this number, and the
        ' setter stores negative values as given.
        m_QueryDelay = 0
        ' Five, which the property description gives in minutes.
        m_IdleTimeout = 5
        ' Each new instance gets its own License object through the property setter. Clone copies
        ' only the reference, so a clone and its source share this one instance.
        VDMLicense = New License
        MultipleDatabase = False
        ' Empty text rather than Nothing, like CompanyID. DefaultConnection and
        ' ServiceDefaultConnection get no default and start as Nothing.
        m_SQLDatabase = ""
        m_LoadAllConnections = False
        ' Heartbeat interval of five, described as minutes. The connection attempt limit below
        ' also starts at five, and neither setter rejects 0 or negative values.
        m_HeartbeatDuration = 5
        m_ConnectionAttemptLimit = 5
        ' Hidden from the grid, so this text default can only be changed by code that sets
        ' AdvQueryFilterType.
        m_AdvQueryFilterType = "Contains"
        ' Kept apart from m_CalendarLocation even though both start at the AppName root, so the
        ' scheduler and the scheduler service can point at different calendar folders.
        ' ServiceCalendarLocation stays Nothing until ServiceCalendarlocationRaw is assigned.
        m_ServiceCalendarLocation = m_MyDoc & "\" & AppName & "\"
        m_EnableServiceTimerLogging = True
        m_AppointmentDiagnosticLogging = False
        m_SchedulerUseSQL = False
        ' Sixty, which the description gives as days of failed-job and runtime history to keep.
        m_SchedulerHistoricalDataRetention = 60
        m_ManageMedOption = "Selfpay"
        m_EmbeddedCommandTables = False
        ' Stored as text. FRPivotorCrossTab supplies the grid's choices, but the setter itself
        ' accepts any string.
        m_FinishedReportingPivotOrCrossTab = "Crosstab"
        ' Both prompt flags go through their properties, whose setters only store the value.
        OpenAIPrompt = True
        OpenBrigitAIPrompt = True


        m_EnableServiceTimerLogging = True
        m_AppointmentDiagnosticLogging = False
        ' A hidden option with no grid entry; the constructor turns it on.
        m_ImpliedAndOption = True
        ' The shared model seeds the chat, analysis and query models, so a new instance uses one
        ' model everywhere. The two designer models are left Nothing here, and their getters then
        ' return DefaultBridgitModel.
        m_Bridgit_model = DefaultBridgitModel
        m_Bridgit_ChatModel = m_Bridgit_model
        m_Bridgit_AnalysisModel = m_Bridgit_model
        m_Bridgit_QueryModel = m_Bridgit_model
        ' Three Bridgit defaults here, the embedding model, realtime model and realtime voice, are
        ' repeated as literals in their getters' blank fallbacks. Edit each pair together, or a
        ' new instance and a blank value would disagree.
        m_Bridgit_EmbeddingModel = "text-embedding-3-large"
        m_Bridgit_RealtimeModel = "gpt-realtime-2"
        m_Bridgit_RealtimeVoice = "marin"
        ' Written straight to the field, but the getter and setter both map any value to "Direct",
        ' so this assignment does not change what callers read.
        m_Bridgit_VoiceResponseStyle = "Direct"
        ' Turn eagerness starts at "low", which is also what the normalizer returns for unknown
        ' input, so a new instance and a blank value behave alike.
        m_Bridgit_VoiceTurnEagerness = "low"
        m_Bridgit_VoiceActivityDetection = "server_vad"
        ' Written to the field directly, so the setter's 0 to 1 clamp is not applied. Keep this
        ' default inside that range.
        m_Bridgit_MicSensitivity = 0.72D
        ' Result metadata observations start on while cardinality starts off. The descriptions tie
        ' cardinality to those observations, but this class does not enforce any link between the
        ' two flags.
        m_Bridgit_ResultObservationEnabled = True
        m_Bridgit_ResultCardinalityEnabled = False
        ' Also bypasses the setter's 0 to 10000 limit, so the default must stay inside it.
        m_Bridgit_ResultProfileMaxRows = 1000
        ' Sampling defaults are a temperature of 0.2 and a top_p of 1, both held as Decimal so the
        ' fractions are stored exactly.
        m_Bridgit_temperature = 0.2
        m_Bridgit_top_p = 1
        ' One completion per request and no penalties. Stop, logit bias and user get no value
        ' here.
        m_Bridgit_n = 1
        m_Bridgit_presence_penalty = 0
        m_Bridgit_frequency_penalty = 0
        ' 2048 tokens by default; the setter accepts any Integer.
        m_Bridgit_max_tokens = 2048
        ' Default system prompt text. The property edits it through DynamicQueryPropertyEditor.
        m_Bridgit_Content = "You are a helpful assistant."
        ' Six messages per chat by default. The property is hidden, so only code can change it.
        m_Bridgit_MaxMessages = 6
        m_Bridgit_Streaming = False
        ' All five dock flags start off and are hidden from the grid.
        m_Bridgit_DockInVdmMain = False
        m_Bridgit_DockInFinishedReportsViewer = False
        m_Bridgit_DockInVisualizeViewer = False
        m_Bridgit_DockInFinishedReportsDesigner = False
        m_Bridgit_DockInVisualizeDesigner = False
        ' Chat logging starts on.
        m_Bridgit_EnableChatLogging = True
        ' Field assignment skips the setter's Math.Max(0, ...). The default is already
        ' non-negative.
        m_Bridgit_CompactionThresholdTokens = 100000
        ' The key starts as an empty string, not Nothing.
        m_Bridgit_APIKey = ""
        ' The Integer literal is stored in a String field, so InstallerID reads "100".
        m_InstallerID = 100
    End Sub

    'FR
    <Category("Finished Reports"),
DisplayName("Pivot or Crosstab"),
DescriptionAttribute("Changes the default control used inside of Finished Reports."),
TypeConverter(GetType(GlobalVars.FRPivotorCrossTab))>
    Public Property FinishedReportingPivotOrCrossTab As String
        Get
            ' Returns the stored text unchanged, so a value outside the converter's choices reads
            ' back exactly as it was set.
            Return m_FinishedReportingPivotOrCrossTab
        End Get
        Set(value As String)
            m_FinishedReportingPivotOrCrossTab = value
        End Set
    End Property
    ''' <summary>
    ''' Not set in the constructor, so it starts False until assigned.
    ''' </summary>
    <Category("Finished Reports"),
DisplayName("Allow Open With No Data"),
DescriptionAttribute("When enabled, Finished Reports will be allowed to open with or without data.")>
    Public Property AllowFinishedReportingNoData As Boolean
        Get
            Return m_AllowFinishedReportingNoData
        End Get
        Set(value As Boolean)
            m_AllowFinishedReportingNoData = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid, yet this is the one setter in the class with a side effect. Every
    ''' assignment, even of the same value, discards cached type information for this instance
    ''' through TypeDescriptor.Refresh.
    ''' </summary>
    <Browsable(False)>
    Public Property ServiceSetting As Boolean
        Get
            Return m_ServiceSetting
        End Get
        Set(value As Boolean)
            m_ServiceSetting = value
            ' TypeDescriptor.Refresh discards the cached descriptors for this instance. The
            ' property grid then asks SettingsProvider for the property list again after the flag
            ' changes.
            TypeDescriptor.Refresh(Me)
        End Set
    End Property

    ''' <summary>
    ''' Starts False from the constructor; the setter only stores.
    ''' </summary>
    <Category("View Options"),
    DisplayName("Embedded Command Tables"),
DescriptionAttribute("When enabled, command tables are embedded into the view file.")>
    Public Property EmbeddedCommandTables As Boolean
        Get
            Return m_EmbeddedCommandTables
        End Get
        Set(value As Boolean)
            m_EmbeddedCommandTables = value
        End Set
    End Property

    <Category("Scheduler Service"),
    DisplayName("Enable Timer Logs"),
    DescriptionAttribute("When enabled, Scheduler Service will log every time the timer ticks.")>
    Public Property EnableServiceTimerLogging() As Boolean
        Get
            Return m_EnableServiceTimerLogging
        End Get
        Set(value As Boolean)
            m_EnableServiceTimerLogging = value
        End Set
    End Property

    <Category("Scheduler Service"),
    DisplayName("Appointment Diagnostic Logging"),
    DescriptionAttribute("When enabled, Scheduler Service will include appointment diagnostic logging.")>
    Public Property AppointmentDiagnosticLogging() As Boolean
        Get
            Return m_AppointmentDiagnosticLogging
        End Get
        Set(value As Boolean)
            m_AppointmentDiagnosticLogging = value
        End Set
    End Property

    ''' <summary>
    ''' No constructor default, so it starts False.
    ''' </summary>
    <Category("Scheduler"),
    DisplayName("Show Service Commands"),
    DescriptionAttribute("When enabled, the command sent to execute the scheduled jobs will be displayed.")>
    Public Property ShowServiceCommands As Boolean
        Get
            Return m_ShowServiceCommands
        End Get
        Set(value As Boolean)
            m_ShowServiceCommands = value
        End Set
    End Property

    ''' <summary>
    ''' Starts False. When on, the description points to SchedulerConnection; when off, the Calendar
    ''' Location options apply. This class only stores the flag and does not check that a connection
    ''' has been chosen.
    ''' </summary>
    <Category("Scheduler"),
    DisplayName("Use SQL Database"),
    DescriptionAttribute("When enabled, the scheduler will use the selected SQL connection for all scheduled jobs instead of a CALENDAR text file.")>
    Public Property SchedulerUseSQL() As Boolean
        Get
            Return m_SchedulerUseSQL
        End Get
        Set(value As Boolean)
            m_SchedulerUseSQL = value
        End Set
    End Property

    ''' <summary>
    ''' No constructor default, so it reads Nothing until assigned. Its choices come from
    ''' SchedulerProfiles, not from the ConProfiles converter that the other connection options use.
    ''' </summary>
    <Category("Scheduler"),
    DisplayName("SQL Connection"),
    DescriptionAttribute("The SQL connection profile used when ""Use SQL Database"" is enabled."),
    TypeConverter(GetType(GlobalVars.SchedulerProfiles))>
    Public Property SchedulerConnection() As String
        Get
            Return m_SchedulerConnection
        End Get
        Set(value As String)
            m_SchedulerConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Days to keep, 60 by default. The setter stores 0 or negative values as given.
    ''' </summary>
    <Category("Scheduler Service"),
    DisplayName("Historical Data"),
    DescriptionAttribute("The number of days to keep historical scheduler data(Failed Jobs/Completed Runtimes).")>
    Public Property SchedulerHistoricalDataRetention() As Integer
        Get
            Return m_SchedulerHistoricalDataRetention
        End Get
        Set(value As Integer)
            m_SchedulerHistoricalDataRetention = value
        End Set
    End Property

    ''' <summary>
    ''' Code that needs a usable path reads the ServiceCalendarLocation field. This property returns
    ''' the unexpanded text, for example "%PUBLIC%\Cal\" rather than the folder it resolves to.
    ''' </summary>
    <Category("Scheduler Service"),
    DisplayName("Calendar Location"),
    DescriptionAttribute("If ""Use SQL Database"" is disabled, this is the location the scheduler service will look for the CALENDAR file."),
    Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property ServiceCalendarlocationRaw() As String
        Get
            Return m_ServiceCalendarLocation
        End Get
        Set(value As String)
            ' Two copies are kept. The backing field holds the text as entered, for display and
            ' saving. The public field holds it with environment variables expanded. Example:
            ' "%TEMP%\Jobs\" stays as typed here while the expanded copy holds the real temp path.
            ' Unknown %NAME% tokens are left unchanged by the expansion. Nothing makes
            ' ExpandEnvironmentVariables throw before either copy changes.
            ServiceCalendarLocation = Environment.ExpandEnvironmentVariables(value)
            m_ServiceCalendarLocation = value
        End Set
    End Property

    ''' <summary>
    ''' No constructor default, so it reads Nothing until assigned. It shares the ConProfiles
    ''' choices with DefaultConnection and SQLDatabase but holds its own separate value.
    ''' </summary>
    <Category("Scheduler Service"),
    DisplayName("Default Connection"),
    DescriptionAttribute("This is the default connection that will be used when the Scheduler Service is executing the Scheduled Executions."),
    TypeConverter(GetType(GlobalVars.ConProfiles))>
    Public Property ServiceDefaultConnection As String
        Get
            Return m_ServiceDefaultConnection
        End Get
        Set(value As String)
            m_ServiceDefaultConnection = value
        End Set
    End Property

    'Views
    <Category("View Options"),
    DisplayName("Best Fit On Search"),
    DescriptionAttribute("When enabled, by default the columns will ""Best Fit"" based on their size.")>
    Public Property BestFitAllOnSearch As Boolean
        Get
            Return m_BestFitAllOnSearch
        End Get
        Set(value As Boolean)
            m_BestFitAllOnSearch = value
        End Set
    End Property

    <Browsable(False)>
    Public Property AdvQueryFilterType As String
        Get
            Return m_AdvQueryFilterType
        End Get
        Set(value As String)
            m_AdvQueryFilterType = value
        End Set
    End Property


    'Mics
    <Browsable(False)>
    Public Property AutoComplete As Boolean
        Get
            Return m_AutoComplete
        End Get
        Set(value As Boolean)
            m_AutoComplete = value
        End Set
    End Property


    ''' <summary>
    ''' Set once in the constructor and read only while building the folder defaults there. Later
    ''' changes to folder defaults have to go through the Raw properties.
    ''' </summary>
    Private AppName As String
    ''' <summary>
    ''' Expanded copy written only by ServiceCalendarlocationRaw's setter. It is Nothing on a new
    ''' instance, and writing it directly does not change the raw text the grid shows.
    ''' </summary>
    Public ServiceCalendarLocation As String

    ''' <summary>
    ''' Hidden and not set in the constructor, so it reads Nothing on a new instance.
    ''' </summary>
    <Browsable(False)>
    Public Property Distributor As String
        Get
            Return m_Distributor
        End Get
        Set(ByVal value As String)
            m_Distributor = value
        End Set
    End Property
    <Browsable(False)>
    Public Property InstallerID As String
        Get
            Return m_InstallerID
        End Get
        Set(ByVal value As String)
            m_InstallerID = value
        End Set
    End Property
    <Browsable(False)>
    Public Property UpdateAvailable As Boolean
        Get
            Return m_UpdateAvailable
        End Get
        Set(Value As Boolean)
            m_UpdateAvailable = Value
        End Set
    End Property
    <Browsable(False)>
    Public Property IsSiteLicense As Boolean
        Get
            Return m_IsSiteLicense
        End Get
        Set(Value As Boolean)
            m_IsSiteLicense = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid although it carries a converter. The constructor sets the text default
    ''' "Selfpay".
    ''' </summary>
    <TypeConverter(GetType(GlobalVars.MMOptions))>
    <Browsable(False)>
    Public Property ManageMedOption As String
        Get
            Return m_ManageMedOption
        End Get
        Set(Value As String)
            m_ManageMedOption = Value
        End Set
    End Property
    <Browsable(False)>
    Public Property ImpliedandOption As Boolean
        Get
            Return m_ImpliedAndOption
        End Get
        Set(value As Boolean)
            m_ImpliedAndOption = value
        End Set
    End Property
    ''' <summary>
    ''' Both this property and ServiceCalendarlocationRaw use the display name Calendar Location,
    ''' under the Scheduler and Scheduler Service categories. They are separate properties with
    ''' separate backing fields, so setting one leaves the other unchanged.
    ''' </summary>
    <Category("Scheduler"), DisplayName("Calendar Location"), Browsable(True), DescriptionAttribute("If ""Use SQL Database"" is disabled, this is the location the scheduler will look for the CALENDAR file."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property CalendarLocationRaw() As String
        Get
            Return m_CalendarLocation
        End Get
        Set(value As String)
            ' Same raw/expanded pair. CalendarLocation is filled only here. The constructor writes
            ' m_CalendarLocation directly, so CalendarLocation stays Nothing until this setter
            ' runs.
            CalendarLocation = Environment.ExpandEnvironmentVariables(value)
            m_CalendarLocation = value
        End Set
    End Property

    'Insights
    <Category("Insights"), DisplayName("Launch on Load"), DescriptionAttribute("When enabled, Insights will load by default.")>
    Public Property LoadInsights As Boolean
        Get
            Return m_LoadInsights
        End Get
        Set(value As Boolean)
            m_LoadInsights = value
        End Set
    End Property
    ''' <summary>
    ''' Choices come from the InsightLayouts converter. The stored value is a file name rather than
    ''' a folder, and DefaultInsightsLayoutFile holds its expanded copy.
    ''' </summary>
    <Category("Insights"), DisplayName("Default Layout"), DescriptionAttribute("The default layout for insights.  Each user will see this layout when opening Insights."),
        TypeConverter(GetType(GlobalVars.InsightLayouts))> _
    Public Property DefaultInsightsLayoutFileRaw() As String
        Get
            Return m_DefaultInsightsLayoutFile
        End Get
        Set(value As String)
            ' The layout default is a file name, not a folder, but it gets the same expansion.
            DefaultInsightsLayoutFile = Environment.ExpandEnvironmentVariables(value)
            m_DefaultInsightsLayoutFile = value
        End Set
    End Property
    ''' <summary>
    ''' Described as the number of pages kept in memory, with 0 meaning no clearing. Negative values
    ''' are stored as given.
    ''' </summary>
    <Category("Insights"), DisplayName("Insight Pages"), DescriptionAttribute("The number of pages allowed to be in memory. Previous pages will be cleared in the order they were opened.  If 0 is entered, previous pages will not be cleared.")>
    Public Property InsightPages As Integer
        Get
            Return m_InsightPages
        End Get
        Set(value As Integer)
            m_InsightPages = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden flag with no constructor default, so it starts False.
    ''' </summary>
    <Browsable(False)>
    Public Property LoadingOptions As Boolean
        Get
            Return m_LoadingOptions
        End Get
        Set(value As Boolean)
            m_LoadingOptions = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to the Insights subfolder of the AppName folder. InsightsDirectory stays Nothing
    ''' until this setter runs.
    ''' </summary>
    <Category("Insights"), DisplayName("Data Location"), DescriptionAttribute("The data location for Insights."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property InsightsDirectoryRaw() As String
        Get
            Return m_InsightsDirectory
        End Get
        Set(value As String)
            InsightsDirectory = Environment.ExpandEnvironmentVariables(value)
            m_InsightsDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' The constructor leaves the layout folder at the AppName root itself, not the Insights
    ''' subfolder, so layouts and Insights data default to different places.
    ''' </summary>
    <Category("Insights"), DisplayName("Layout Location"), DescriptionAttribute("The default layout location for Insights."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property InsightsLayoutDirectoryRaw() As String
        Get
            Return m_InsightsLayoutDirectory
        End Get
        Set(value As String)
            InsightsLayoutDirectory = Environment.ExpandEnvironmentVariables(value)
            m_InsightsLayoutDirectory = value
        End Set
    End Property


    <Browsable(False)>
    Public Property [MyDoc] As String
        Get
            ' Rebuilt from the product name on every read. This mapping must stay in step with the
            ' one in the constructor so that folder defaults and this path agree. The result is
            ' the Documents folder, "\", and the folder name, with no trailing separator, unlike
            ' the constructor defaults.
            Dim folderName As String = ""
            Dim apprunning As String = Application.ProductName
            If apprunning = "Ontario Reports™" Then
                folderName = "Ontario Reports"
            ElseIf apprunning = "Analytics" Then
                folderName = "Analytics"
            Else : folderName = "NorvaVel VDM"
            End If
            ' Worked example: with Documents at D:\Docs and folder name X, this returns D:\Docs\X.
            ' A caller building D:\Docs\X\Views\ must add both separators itself.
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\" & folderName
        End Get
        Set(value As String)
            m_MyDoc = value
        End Set
    End Property
    <Browsable(False)>
    Public Property [ProgramData] As String
        Get
            ' Same product-name mapping as MyDoc and the constructor, applied to the common
            ' application data folder; keep all copies in step.
            Dim folderName As String = ""
            Dim apprunning As String = Application.ProductName
            If apprunning = "Ontario Reports™" Then
                folderName = "Ontario Reports"
            ElseIf apprunning = "Analytics" Then
                folderName = "Analytics"
            Else : folderName = "NorvaVel VDM"
            End If
            ' With the common application data folder at C:\ProgramData and folder name X, this
            ' returns C:\ProgramData\X. That folder is shared by all users of the machine, unlike
            ' the Documents and roaming paths.
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\" & folderName
        End Get
        Set(value As String)
            m_ProgramData = value
        End Set
    End Property
    <Browsable(False)>
    Public Property [AppData] As String
        Get
            ' Same product-name mapping, applied to the roaming application data folder. The
            ' Knowledge default in the constructor is built from this getter.
            Dim folderName As String = ""
            Dim apprunning As String = Application.ProductName
            If apprunning = "Ontario Reports™" Then
                folderName = "Ontario Reports"
            ElseIf apprunning = "Analytics" Then
                folderName = "Analytics"
            Else : folderName = "NorvaVel VDM"
            End If
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & folderName
        End Get
        Set(value As String)
            m_AppData = value
        End Set
    End Property
    ''' <summary>
    ''' Starts False, so heartbeats are not logged unless this is enabled.
    ''' </summary>
    <Category("Logging"), DisplayName("Write Heartbeats to Logs"), DescriptionAttribute("When enabled, connection heartbeats will be written to logs.")>
    Public Property WriteHeartBeat() As Boolean
        Get
            Return m_WriteHeartBeat
        End Get
        Set(ByVal value As Boolean)
            m_WriteHeartBeat = value
        End Set
    End Property
    ''' <summary>
    ''' Described in minutes and defaulted to 5. The setter keeps 0 or negative values as given.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Heartbeat Duration"), DescriptionAttribute("If persistent connection is enabled, Heartbeat Duration is the duration between each heartbeat tick (in minutes).")>
    Public Property HeartbeatDuration() As Integer
        Get
            Return m_HeartbeatDuration
        End Get
        Set(value As Integer)
            m_HeartbeatDuration = value
        End Set
    End Property
    ''' <summary>
    ''' Five by default, stored without a lower bound.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Connection Attempt Limit"), DescriptionAttribute("The amount of times the connection will attempt to re-open if the connection has failed.")>
    Public Property ConnectionAttemptLimit() As Integer
        Get
            Return m_ConnectionAttemptLimit
        End Get
        Set(value As Integer)
            m_ConnectionAttemptLimit = value
        End Set
    End Property
    ''' <summary>
    ''' Carries category and description attributes, but Browsable(False) keeps it out of the grid.
    ''' It starts False.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Load All Connections"), DescriptionAttribute("Loads all available connection profiles to Tables and Fields automatically on startup.  If disabled, a single connection will need to be opened (if a Default Connection is set, the Default Connection will be opened.")>
    <Browsable(False)>
    Public Property LoadAllConnections() As Boolean
        Get
            Return m_LoadAllConnections
        End Get
        Set(value As Boolean)
            m_LoadAllConnections = value
        End Set
    End Property
    ''' <summary>
    ''' No constructor default, so it reads Nothing until assigned. The description ties it to
    ''' LoadAllConnections being off.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Default Connection"), DescriptionAttribute("If Load All Connections is disabled, this connection will be automatically opened on launch."), TypeConverter(GetType(GlobalVars.ConProfiles))> Public Property DefaultConnection() As String
        Get
            Return m_DefaultConnection
        End Get
        Set(ByVal value As String)
            m_DefaultConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string and uses the same ConProfiles choices as DefaultConnection.
    ''' </summary>
    <Category("MDS"), DisplayName("SQL Database"), DescriptionAttribute("This is the SQL connection that will be used for doing MDS queries as well as Database Files."), TypeConverter(GetType(GlobalVars.ConProfiles))> Public Property SQLDatabase() As String
        Get
            Return m_SQLDatabase
        End Get
        Set(ByVal value As String)
            m_SQLDatabase = value
        End Set
    End Property
    ''' <summary>
    ''' The constructor sets this to False through the property.
    ''' </summary>
    <Category("Logging"), DisplayName("Write to Event Logs"), DescriptionAttribute("When enabled, logs will also be written to Windows Event Logs.")>
    Public Property WriteLogsToEvents() As Boolean
        Get
            Return m_WriteLogsToEvents
        End Get
        Set(ByVal value As Boolean)
            m_WriteLogsToEvents = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden; the constructor sets it to False through the property.
    ''' </summary>
    <Browsable(False)>
    Public Property MultipleDatabase() As Boolean
        Get
            Return m_MultipleDatabase
        End Get
        Set(ByVal value As Boolean)
            m_MultipleDatabase = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden even though it has a category and display name. It starts True.
    ''' </summary>
    <Category("View Options"), DisplayName("Smart Filtering"), Browsable(False)>
    Public Property SmartFiltering() As Boolean
        Get
            Return m_SmartFiltering
        End Get
        Set(ByVal value As Boolean)
            m_SmartFiltering = value
        End Set
    End Property
    ''' <summary>
    ''' Both special-character flags start False. SCSBrackets is described as changing the quoting
    ''' chosen when SpecialCharacterSupport is on, but the class does not enforce that dependency.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Special Character Support"), DescriptionAttribute("When enabled, surrounds all tables and field with quotes.")>
    Public Property SpecialCharacterSupport() As Boolean
        Get
            Return m_SpecialCharacterSupport
        End Get
        Set(ByVal value As Boolean)
            m_SpecialCharacterSupport = value
        End Set
    End Property
    <Category("Connection Options"), DisplayName("Use Brackets (Special Character Support)"), DescriptionAttribute("When enabled, Brackets will be used instead of quotes for Special Character Support.")>
    Public Property SCSBrackets() As Boolean
        Get
            Return m_SCSBrackets
        End Get
        Set(ByVal value As Boolean)
            m_SCSBrackets = value
        End Set
    End Property
    <Category("Options"), DisplayName("Verbose Logging"), Browsable(False)>
    Public Property VerboseLogging() As Boolean
        Get
            Return m_VerboseLogging
        End Get
        Set(ByVal value As Boolean)
            m_VerboseLogging = value
        End Set
    End Property
    ''' <summary>
    ''' Starts True, so date filters use the format given in the description unless this is turned
    ''' off.
    ''' </summary>
    <Category("Connection Options"), DisplayName("NLS Dates"), DescriptionAttribute("When enabled this option will change the date format for any applied date filter to YYYY-MM-DD.")>
    Public Property NLSDates() As Boolean
        Get
            Return m_NLSDates
        End Get
        Set(ByVal value As Boolean)
            m_NLSDates = value
        End Set
    End Property
    ''' <summary>
    ''' Starts True. The description mentions five minutes of inactivity, which equals the
    ''' IdleTimeOut default, but the two values are not linked in this class.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Persistent Connection"), DescriptionAttribute("When enabled allows VDM to maintain an open database connection.  When disabled VDM will close the database connection after 5 minutes of inactivity.")>
    Public Property PersistentConnection() As Boolean
        Get
            Return m_PersistentConnection
        End Get
        Set(ByVal value As Boolean)
            m_PersistentConnection = value
        End Set
    End Property
    ''' <summary>
    ''' Empty by default and stored without checking.
    ''' </summary>
    <Category("Options"), DisplayName("Company ID"), DescriptionAttribute("Your unique ID provided with your registration information.")>
    Public Property CompanyID() As String
        Get
            Return m_CompanyID
        End Get
        Set(ByVal value As String)
            m_CompanyID = value
        End Set
    End Property
    <Category("Connection Options"), DisplayName("Max List Size"), DescriptionAttribute("The maximum list size that VDM will allow before breaking a filtered list into sub queries.")>
    Public Property MaxListSize() As Integer
        Get
            Return m_MaxListSize
        End Get
        Set(ByVal value As Integer)
            m_MaxListSize = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Views"), DescriptionAttribute("The default location for View files."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property DefaultViewDirectoryRaw() As String
        Get
            Return m_DefaultViewDirectory
        End Get
        Set(value As String)
            ' Same raw/expanded pair as the other folder properties. DefaultViewDirectory stays
            ' Nothing until this setter is called, because the constructor sets only the backing
            ' field.
            DefaultViewDirectory = Environment.ExpandEnvironmentVariables(value)
            m_DefaultViewDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' The only folder Raw property without a FolderSelectionEditor, so the grid edits it as plain
    ''' text. Its default folder on disk is named Favorites.
    ''' </summary>
    <Category("Folder Locations"), DisplayName("Favorite Tables"), DescriptionAttribute("The default location for Favorite Tables")>
    Public Property FavoriteTablesDirectoryRaw() As String
        Get
            Return m_FavoriteTablesDirectory
        End Get
        Set(value As String)
            FavoriteTablesDirectory = Environment.ExpandEnvironmentVariables(value)
            m_FavoriteTablesDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Dashboards"), DescriptionAttribute("The default location for Dashboard files."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property DefaultDashboardDirectoryRaw() As String
        Get
            Return m_DefaultDashboardDirectory
        End Get
        Set(value As String)
            DefaultDashboardDirectory = Environment.ExpandEnvironmentVariables(value)
            m_DefaultDashboardDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Formulas"), DescriptionAttribute("The default location for Formulas/Expressions."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property DefaultFormulasDirectoryRaw() As String
        Get
            Return m_DefaultFormulasDirectory
        End Get
        Set(value As String)
            DefaultFormulasDirectory = Environment.ExpandEnvironmentVariables(value)
            m_DefaultFormulasDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Parameters"), DescriptionAttribute("The default location for Parameter Library files."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property DefaultParametersDirectoryRaw() As String
        Get
            Return m_DefaultParametersDirectory
        End Get
        Set(value As String)
            DefaultParametersDirectory = Environment.ExpandEnvironmentVariables(value)
            m_DefaultParametersDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Variable Filters"), DescriptionAttribute("The default location for Variable Filter Library files."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property DefaultVariableFiltersDirectoryRaw() As String
        Get
            Return m_DefaultVariableFiltersDirectory
        End Get
        Set(value As String)
            DefaultVariableFiltersDirectory = Environment.ExpandEnvironmentVariables(value)
            m_DefaultVariableFiltersDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Formats"), DescriptionAttribute("The default location for historical formats."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property DefaultFormatDirectoryRaw() As String
        Get
            Return m_DefaultFormatDirectory
        End Get
        Set(value As String)
            DefaultFormatDirectory = Environment.ExpandEnvironmentVariables(value)
            m_DefaultFormatDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' The default is the Jobs folder, and AutoSchedulerDirectory holds the expanded path.
    ''' </summary>
    <Category("Folder Locations"), DisplayName("Auto Scheduler"), DescriptionAttribute("The default location for Auto Scheduler jobs."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property AutoSchedulerDirectoryRaw() As String
        Get
            Return m_AutoSchedulerDirectory
        End Get
        Set(value As String)
            AutoSchedulerDirectory = Environment.ExpandEnvironmentVariables(value)
            m_AutoSchedulerDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Linking"), DescriptionAttribute("The default location for historical links."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property LinkingDirectoryRaw() As String
        Get
            Return m_LinkingDirectory
        End Get
        Set(value As String)
            LinkingDirectory = Environment.ExpandEnvironmentVariables(value)
            m_LinkingDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Lists"), DescriptionAttribute("The default location for List files."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property ListsDirectoryRaw() As String
        Get
            Return m_ListsDirectory
        End Get
        Set(value As String)
            ListsDirectory = Environment.ExpandEnvironmentVariables(value)
            m_ListsDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' Holds connection and email profiles. The command tables default points at this same folder,
    ''' but the two are stored separately, so changing one later leaves the other where it was.
    ''' </summary>
    <Category("Folder Locations"), DisplayName("Profiles"), DescriptionAttribute("The default location for Connection/Email profiles."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property ProfilesDirectoryRaw() As String
        Get
            Return m_ProfilesDirectory
        End Get
        Set(value As String)
            ProfilesDirectory = Environment.ExpandEnvironmentVariables(value)
            m_ProfilesDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' The raw default is already a full path built from the AppData getter, so expansion leaves it
    ''' unchanged unless a user enters %NAME% tokens.
    ''' </summary>
    <Category("Folder Locations"), DisplayName("Knowledge"), DescriptionAttribute("The default location for Bridgit Knowledge profiles, indexes, schema catalogs, and chat logs."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property KnowledgeDirectoryRaw() As String
        Get
            Return m_KnowledgeDirectory
        End Get
        Set(value As String)
            KnowledgeDirectory = Environment.ExpandEnvironmentVariables(value)
            m_KnowledgeDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Logs"), DescriptionAttribute("The default location for Log files."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property LogsDirectoryRaw() As String
        Get
            Return m_LogsDirectory
        End Get
        Set(value As String)
            LogsDirectory = Environment.ExpandEnvironmentVariables(value)
            m_LogsDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Templates"), DescriptionAttribute("The default location for Templates."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property TemplatesDirectoryRaw() As String
        Get
            Return m_TemplatesDirectory
        End Get
        Set(value As String)
            TemplatesDirectory = Environment.ExpandEnvironmentVariables(value)
            m_TemplatesDirectory = value
        End Set
    End Property
    <Category("Folder Locations"),
DisplayName("Bridgit AI"),
DescriptionAttribute("The default location for Bridgit AI chat history."),
Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property BridgitChatHistoryDirectoryRaw() As String
        Get
            Return m_BridgitChatHistoryDirectory
        End Get
        Set(value As String)
            BridgitChatHistoryDirectory = Environment.ExpandEnvironmentVariables(value)
            m_BridgitChatHistoryDirectory = value
        End Set
    End Property
    <Category("Folder Locations"), DisplayName("Command Tables"), DescriptionAttribute("The default location for Command Tables."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor))> Public Property CommandTablesDirectoryRaw() As String
        Get
            Return m_CommandTablesDirectory
        End Get
        Set(value As String)
            CommandTablesDirectory = Environment.ExpandEnvironmentVariables(value)
            m_CommandTablesDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the grid although it keeps a folder editor. The default folder is Maps.
    ''' </summary>
    <Category("Folder Locations"), DisplayName("Maps"), DescriptionAttribute("The default location for Map files."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor)), Browsable(False)> Public Property MapsDirectoryRaw() As String
        Get
            Return m_MapsDirectory
        End Get
        Set(value As String)
            MapsDirectory = Environment.ExpandEnvironmentVariables(value)
            m_MapsDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden and empty by default. UpdatesDirectory stays Nothing until assigned, and assigning ""
    ''' makes it an empty string.
    ''' </summary>
    <Category("Folder Locations"), DisplayName("Updates"), DescriptionAttribute("The default local path that VDM will scan for new releases and updates when updating via an online connection is not available."), Editor(GetType(FolderSelectionEditor), GetType(Drawing.Design.UITypeEditor)), Browsable(False)> Public Property UpdatesDirectoryRaw() As String
        Get
            Return m_UpdatesDirectory
        End Get
        Set(value As String)
            UpdatesDirectory = Environment.ExpandEnvironmentVariables(value)
            m_UpdatesDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Starts True, so new Views default to client-side grouping.
    ''' </summary>
    <Category("View Options"), DisplayName("Client Side Grouping"), DescriptionAttribute("When enabled VDM will default new Views to use Client Side Grouping.  Client Side Grouping enables VDM to complete all grouping and summaries, defined on the FSGS tab, within VDM.  When Client Side Grouping is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.")>
    Public Property CSG() As Boolean
        Get
            Return m_CSG
        End Get
        Set(value As Boolean)
            m_CSG = value
        End Set
    End Property
    <Category("View Options"), DisplayName("Client Side Sorting"), DescriptionAttribute("When enabled VDM will default new Views to use Client Side Sorting.  Client Side Sorting enables VDM to complete all sorting, defined on the FSGS tab, within VDM.  When Client Side Sorting is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.")>
    Public Property CSS() As Boolean
        Get
            Return m_CSS
        End Get
        Set(value As Boolean)
            m_CSS = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden; the constructor sets it to True.
    ''' </summary>
    <Category("Finished Reports Options"), DisplayName("Use Chart Wizard"), DescriptionAttribute("Enables use of the Legacy Chart wizard inside of Finished Reports."), Browsable(False)>
    Public Property UseChartWizard() As Boolean
        Get
            Return m_UseChartWizard
        End Get
        Set(value As Boolean)
            m_UseChartWizard = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0. The class sets no unit for it, and negative values are stored.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Query Delay"), DescriptionAttribute("Adds a delay between queries.  This option is usefull when some databases can't handle multiple queries one after another very quickly.  For example, two parameters using Dynamic Queries are queried back to back.")>
    Public Property QueryDelay() As Integer
        Get
            Return m_QueryDelay
        End Get
        Set(value As Integer)
            m_QueryDelay = value
        End Set
    End Property

    ''' <summary>
    ''' Five, in minutes per the description, and described as relevant only when
    ''' PersistentConnection is off.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Idle Timeout (Persistent Connection Disabled)"), DescriptionAttribute("Connection will timeout after the specified durration (minutes) if Persistent Connection is disabled.")>
    Public Property IdleTimeOut() As Integer
        Get
            Return m_IdleTimeout
        End Get
        Set(value As Integer)
            m_IdleTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid. The constructor assigns a new License through this setter, and a later
    ''' assignment replaces it for this instance only.
    ''' </summary>
    <Browsable(False)>
    Public Property VDMLicense() As License
        Get
            Return m_VDMLicense
        End Get
        Set(value As License)
            m_VDMLicense = value
        End Set
    End Property
    <Browsable(False)>
    Public Property DisplayCommunity() As Boolean
        Get
            Return m_DisplayCommunity
        End Get
        Set(ByVal value As Boolean)
            m_DisplayCommunity = value
        End Set
    End Property
    ''' <summary>
    ''' A hidden string with no default; it reads Nothing on a new instance.
    ''' </summary>
    <Browsable(False)>
    Public Property Promotion() As String
        Get
            Return m_Promotion
        End Get
        Set(ByVal value As String)
            m_Promotion = value
        End Set
    End Property

    Private m_SmartFiltering As Boolean
    Private m_SpecialCharacterSupport As Boolean
    Private m_SCSBrackets As Boolean
    Private m_VerboseLogging As Boolean
    Private m_NLSDates As Boolean
    Private m_PersistentConnection As Boolean
    Private m_CompanyID As String
    Private m_MaxListSize As Integer
    ''' <summary>
    ''' The public expanded copies start Nothing and are filled only by their Raw setters. Writing
    ''' one directly does not touch its raw backing field, so the grid still shows the older text.
    ''' </summary>
    Public DefaultViewDirectory As String
    Public DefaultDashboardDirectory As String
    Public DefaultFormulasDirectory As String
    Public DefaultParametersDirectory As String
    Public DefaultVariableFiltersDirectory As String
    Public DefaultFormatDirectory As String
    Public AutoSchedulerDirectory As String
    Public LinkingDirectory As String
    Public ListsDirectory As String
    Public ProfilesDirectory As String
    Public KnowledgeDirectory As String
    Public LogsDirectory As String
    Public MapsDirectory As String
    Public FavoriteTablesDirectory As String
    Public UpdatesDirectory As String
    Public TemplatesDirectory As String
    Public CommandTablesDirectory As String
    Public BridgitChatHistoryDirectory As String
    Public InsightsDirectory As String
    Public InsightsLayoutDirectory As String
    Public DefaultInsightsLayoutFile As String
    Public CalendarLocation As String
    Private m_Offline As Boolean
    Private m_ID As String
    Private m_CalendarLocation As String
    Private m_DefaultViewDirectory As String
    Private m_DefaultDashboardDirectory As String
    Private m_DefaultFormulasDirectory As String
    Private m_DefaultParametersDirectory As String
    Private m_DefaultVariableFiltersDirectory As String
    Private m_DefaultFormatDirectory As String
    Private m_AutoSchedulerDirectory As String
    Private m_LinkingDirectory As String
    Private m_ListsDirectory As String
    Private m_ProfilesDirectory As String
    Private m_KnowledgeDirectory As String
    Private m_LogsDirectory As String
    Private m_MapsDirectory As String
    Private m_FavoriteTablesDirectory As String
    Private m_UpdatesDirectory As String
    Private m_TemplatesDirectory As String
    Private m_CommandTablesDirectory As String
    Private m_BridgitChatHistoryDirectory As String
    Private m_InsightsDirectory As String
    Private m_InsightsLayoutDirectory As String
    Private m_DefaultInsightsLayoutFile As String
    Private m_CSG As Boolean
    Private m_CSS As Boolean
    Private m_UseChartWizard As Boolean
    Private m_WebOptionsFile As String
    Private m_QueryDelay As Integer
    Private m_IdleTimeout As Integer
    Private m_ASUpdateJobs As Integer
    Private m_VDMLicense As License
    Private m_MultipleDatabase As Boolean
    Private m_WriteLogsToEvents As Boolean
    Private m_SQLDatabase As String
    Private m_LoadAllConnections As Boolean
    Private m_DefaultConnection As String
    Private m_WriteHeartBeat As Boolean
    Private m_HeartbeatDuration As Integer
    Private m_ConnectionAttemptLimit As Integer
    Private m_DisplayCommunity As Boolean
    Private m_Promotion As String
    Private m_AppData As String
    Private m_ProgramData As String
    Private m_MyDoc As String
    Private m_LoadingOptions As Boolean
    Private m_LoadInsights As Boolean
    Private m_ImpliedAndOption As Boolean
    Private m_ManageMedOption As String
    Private m_IsSiteLicense As Boolean
    Private m_UpdateAvailable As Boolean
    Private m_InstallerID As String
    Private m_Distributor As String
    Private m_AutoComplete As Boolean
    Private m_AdvQueryFilterType As String
    Private m_BestFitAllOnSearch As Boolean

    Private m_ServiceCalendarLocation As String
    Private m_ServiceDefaultConnection As String
    Private m_EnableServiceTimerLogging As Boolean
    Private m_AppointmentDiagnosticLogging As Boolean
    Private m_ServiceSetting As Boolean
    Private m_ShowServiceCommands As Boolean
    Private m_InsightPages As Integer
    Private m_SchedulerUseSQL As Boolean
    Private m_SchedulerConnection As String
    Private m_SchedulerHistoricalDataRetention As Integer

    Private m_EmbeddedCommandTables As Boolean
    Private m_AllowFinishedReportingNoData As Boolean
    Private m_FinishedReportingPivotOrCrossTab As String

    ''' <summary>
    ''' Hidden identifier with no constructor default; it reads Nothing on a new instance.
    ''' </summary>
    <Browsable(False)>
    Public Property ID() As String
        Get
            Return m_ID
        End Get
        Set(value As String)
            m_ID = value
        End Set
    End Property
    Private m_Bridgit_APIKey As String
    ''' <summary>
    ''' Hidden, so its default of 6 changes only through code. The setter accepts any Integer.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Max Messages"), DescriptionAttribute("The maximum number of messages in each chat.  The oldest message will be removed when sending a message, if the maximum has been reached."), Browsable(False)>
    Public Property Bridgit_MaxMessages As Integer
        Get
            Return m_Bridgit_MaxMessages
        End Get
        Set(value As Integer)
            m_Bridgit_MaxMessages = value
        End Set
    End Property
    Private m_Bridgit_MaxMessages As Integer
    Private m_Bridgit_Content As String
    ''' <summary>
    ''' Shown in the grid and edited with DynamicQueryPropertyEditor. It starts with the
    ''' one-sentence default prompt set in the constructor.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("System Prompt"), DescriptionAttribute("The type of AI bot."), Editor(GetType(DynamicQueryPropertyEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property Bridgit_Content As String
        Get
            Return m_Bridgit_Content
        End Get
        Set(value As String)
            m_Bridgit_Content = value
        End Set
    End Property
    ''' <summary>
    ''' PasswordPropertyText only masks the value in the property grid. The key is held as a plain
    ''' string in this object, and Clone copies it.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("API Key"), PasswordPropertyText(True), DescriptionAttribute("Your OpenAI secret key, Personal or organization.")>
    Public Property Bridgit_APIKey As String
        Get
            Return m_Bridgit_APIKey
        End Get
        Set(value As String)
            m_Bridgit_APIKey = value
        End Set
    End Property

    ''' <summary>
    ''' An auto-property whose initializer runs before the constructor body. The description asks
    ''' for a trailing "/", but the setter neither adds nor checks it.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("API Address"), DescriptionAttribute("Base address of the OpenAI API, ending in /.")>
    Public Property Bridgit_ApiBaseUrl As String = "https://api.openai.com/"

    ''' <summary>
    ''' Starts False, so chats wait for the full response.
    ''' </summary>
    Private m_Bridgit_Streaming As Boolean
    <Category("Bridgit AI"), DisplayName("Streaming"), DescriptionAttribute("When enabled, Bridgit chats stream assistant responses into the UI as they are generated. When disabled, chats wait for the full response before displaying it.")>
    Public Property Bridgit_Streaming() As Boolean
        Get
            Return m_Bridgit_Streaming
        End Get
        Set(value As Boolean)
            m_Bridgit_Streaming = value
        End Set
    End Property
    ''' <summary>
    ''' Each dock flag has its own field and property, so turning one host on leaves the other hosts
    ''' unchanged.
    ''' </summary>
    Private m_Bridgit_DockInVdmMain As Boolean
    <Category("Bridgit AI"), Browsable(False), DisplayName("Dock in VDM Main"), DescriptionAttribute("When enabled, opening Bridgit from VDM Main pins the shared Bridgit surface into VDM Main instead of opening the floating form.")>
    Public Property Bridgit_DockInVdmMain() As Boolean
        Get
            Return m_Bridgit_DockInVdmMain
        End Get
        Set(value As Boolean)
            m_Bridgit_DockInVdmMain = value
        End Set
    End Property
    Private m_Bridgit_DockInFinishedReportsViewer As Boolean
    <Category("Bridgit AI"), Browsable(False), DisplayName("Dock in Finished Reports Viewer"), DescriptionAttribute("When enabled, opening Bridgit from the Finished Reports viewer pins the shared Bridgit surface into the viewer instead of opening the floating form.")>
    Public Property Bridgit_DockInFinishedReportsViewer() As Boolean
        Get
            Return m_Bridgit_DockInFinishedReportsViewer
        End Get
        Set(value As Boolean)
            m_Bridgit_DockInFinishedReportsViewer = value
        End Set
    End Property
    Private m_Bridgit_DockInVisualizeViewer As Boolean
    <Category("Bridgit AI"), Browsable(False), DisplayName("Dock in Visualize Viewer"), DescriptionAttribute("When enabled, opening Bridgit from the Visualize viewer pins the shared Bridgit surface into the viewer instead of opening the floating form.")>
    Public Property Bridgit_DockInVisualizeViewer() As Boolean
        Get
            Return m_Bridgit_DockInVisualizeViewer
        End Get
        Set(value As Boolean)
            m_Bridgit_DockInVisualizeViewer = value
        End Set
    End Property
    Private m_Bridgit_DockInFinishedReportsDesigner As Boolean
    <Category("Bridgit AI"), Browsable(False), DisplayName("Dock in Finished Reports Designer"), DescriptionAttribute("When enabled, opening Bridgit from the Finished Reports designer pins the shared Bridgit surface into the designer instead of opening the floating form.")>
    Public Property Bridgit_DockInFinishedReportsDesigner() As Boolean
        Get
            Return m_Bridgit_DockInFinishedReportsDesigner
        End Get
        Set(value As Boolean)
            m_Bridgit_DockInFinishedReportsDesigner = value
        End Set
    End Property
    Private m_Bridgit_DockInVisualizeDesigner As Boolean
    <Category("Bridgit AI"), Browsable(False), DisplayName("Dock in Visualize Designer"), DescriptionAttribute("When enabled, opening Bridgit from the Visualize designer pins the shared Bridgit surface into the designer instead of opening the floating form.")>
    Public Property Bridgit_DockInVisualizeDesigner() As Boolean
        Get
            Return m_Bridgit_DockInVisualizeDesigner
        End Get
        Set(value As Boolean)
            m_Bridgit_DockInVisualizeDesigner = value
        End Set
    End Property
    ''' <summary>
    ''' Starts True from the constructor.
    ''' </summary>
    Private m_Bridgit_EnableChatLogging As Boolean
    <Category("Bridgit AI"), DisplayName("Enable Chat Logging"), DescriptionAttribute("When enabled, Bridgit writes diagnostic chat-flow logs into the connection knowledge ChatLogs folder for later analysis.")>
    Public Property Bridgit_EnableChatLogging() As Boolean
        Get
            Return m_Bridgit_EnableChatLogging
        End Get
        Set(value As Boolean)
            m_Bridgit_EnableChatLogging = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 100000 tokens. The description gives 0 as the value that turns compaction off.
    ''' </summary>
    Private m_Bridgit_CompactionThresholdTokens As Integer
    <Category("Bridgit AI"), DisplayName("Compaction Threshold Tokens"), DescriptionAttribute("OpenAI Responses API compacts long-running conversation context when the rendered context reaches this token count. Set to 0 to disable compaction.")>
    Public Property Bridgit_CompactionThresholdTokens() As Integer
        Get
            Return m_Bridgit_CompactionThresholdTokens
        End Get
        Set(value As Integer)
            ' Negative values are stored as 0, e.g. -500 becomes 0. 0 is the value the description
            ' gives for turning compaction off.
            m_Bridgit_CompactionThresholdTokens = Math.Max(0, value)
        End Set
    End Property

    ''' <summary>
    ''' Seeded from m_Bridgit_model in the constructor. ApplyLegacyBridgitModelSettings reads this
    ''' field directly to tell a blank stored value from a missing one.
    ''' </summary>
    Private m_Bridgit_ChatModel As String
    <Category("Bridgit AI Models"), DisplayName("Chat Model"), DescriptionAttribute("Model used by the main Bridgit chat form."), TypeConverter(GetType(GlobalVars.OpenAPIModels))>
    Public Property Bridgit_ChatModel() As String
        Get
            ' A stored value that is Nothing, empty or whitespace reads back as
            ' DefaultBridgitModel. Callers never get a blank model name, even though the field may
            ' hold one.
            If Not String.IsNullOrWhiteSpace(m_Bridgit_ChatModel) Then Return m_Bridgit_ChatModel
            Return DefaultBridgitModel
        End Get
        Set(value As String)
            m_Bridgit_ChatModel = value
        End Set
    End Property

    ''' <summary>
    ''' No constructor default, so on a new instance this field is Nothing until
    ''' ApplyLegacyBridgitModelSettings or a caller assigns it. The getter passes that Nothing to
    ''' Normalize.
    ''' </summary>
    Private m_Bridgit_ChatReasoningEffort As String
    <Category("Bridgit AI Models"), DisplayName("Chat Reasoning Effort"), DescriptionAttribute("Reasoning effort for the Chat Model used by the main Bridgit chat form. Higher effort can increase response time and token usage. Models without support use their provider default."), TypeConverter(GetType(BridgitReasoningEfforts))>
    Public Property Bridgit_ChatReasoningEffort() As String
        Get
            ' Normalized on both read and write. A field that was never set, such as Nothing on a
            ' new instance, still comes back through BridgitReasoningSettings.Normalize.
            Return BridgitReasoningSettings.Normalize(m_Bridgit_ChatReasoningEffort)
        End Get
        Set(value As String)
            m_Bridgit_ChatReasoningEffort = BridgitReasoningSettings.Normalize(value)
        End Set
    End Property

    ''' <summary>
    ''' When they are missing or blank in a loaded file, both designer models are filled from this
    ''' analysis model.
    ''' </summary>
    Private m_Bridgit_AnalysisModel As String
    <Category("Bridgit AI Models"), DisplayName("Analysis Model"), DescriptionAttribute("Model used by Finished Reports Viewer and Visualize Viewer for report analysis and chat."), TypeConverter(GetType(GlobalVars.OpenAPIModels))>
    Public Property Bridgit_AnalysisModel() As String
        Get
            If Not String.IsNullOrWhiteSpace(m_Bridgit_AnalysisModel) Then Return m_Bridgit_AnalysisModel
            Return DefaultBridgitModel
        End Get
        Set(value As String)
            m_Bridgit_AnalysisModel = value
        End Set
    End Property

    ''' <summary>
    ''' The analysis effort is the source for both designer efforts in
    ''' ApplyLegacyBridgitModelSettings.
    ''' </summary>
    Private m_Bridgit_AnalysisReasoningEffort As String
    <Category("Bridgit AI Models"), DisplayName("Analysis Reasoning Effort"), DescriptionAttribute("Reasoning effort for the Analysis Model used by Finished Reports Viewer and Visualize Viewer. Higher effort can increase response time and token usage. Models without support use their provider default."), TypeConverter(GetType(BridgitReasoningEfforts))>
    Public Property Bridgit_AnalysisReasoningEffort() As String
        Get
            Return BridgitReasoningSettings.Normalize(m_Bridgit_AnalysisReasoningEffort)
        End Get
        Set(value As String)
            m_Bridgit_AnalysisReasoningEffort = BridgitReasoningSettings.Normalize(value)
        End Set
    End Property

    Private m_Bridgit_QueryModel As String
    <Category("Bridgit AI Models"), DisplayName("Query Model"), DescriptionAttribute("Model used by the VDM Main Report/Query Builder and its query workflows and agents."), TypeConverter(GetType(GlobalVars.OpenAPIModels))>
    Public Property Bridgit_QueryModel() As String
        Get
            If Not String.IsNullOrWhiteSpace(m_Bridgit_QueryModel) Then Return m_Bridgit_QueryModel
            Return DefaultBridgitModel
        End Get
        Set(value As String)
            m_Bridgit_QueryModel = value
        End Set
    End Property

    Private m_Bridgit_QueryReasoningEffort As String
    <Category("Bridgit AI Models"), DisplayName("Query Reasoning Effort"), DescriptionAttribute("Reasoning effort for the Query Model used by the VDM Main Report/Query Builder and its query workflows and agents. Higher effort can increase response time and token usage. Models without support use their provider default."), TypeConverter(GetType(BridgitReasoningEfforts))>
    Public Property Bridgit_QueryReasoningEffort() As String
        Get
            Return BridgitReasoningSettings.Normalize(m_Bridgit_QueryReasoningEffort)
        End Get
        Set(value As String)
            m_Bridgit_QueryReasoningEffort = BridgitReasoningSettings.Normalize(value)
        End Set
    End Property

    ''' <summary>
    ''' Not set in the constructor, so on a new instance the getter returns DefaultBridgitModel.
    ''' ApplyLegacyBridgitModelSettings can fill it from the analysis model.
    ''' </summary>
    Private m_Bridgit_FinishedReportsDesignerModel As String
    <Category("Bridgit AI Models"), DisplayName("Finished Reports Designer Model"), DescriptionAttribute("Model used independently by Finished Reports Designer for Bridgit report design, editing, review, and documentation lookup."), TypeConverter(GetType(GlobalVars.OpenAPIModels))>
    Public Property Bridgit_FinishedReportsDesignerModel() As String
        Get
            If Not String.IsNullOrWhiteSpace(m_Bridgit_FinishedReportsDesignerModel) Then Return m_Bridgit_FinishedReportsDesignerModel
            Return DefaultBridgitModel
        End Get
        Set(value As String)
            m_Bridgit_FinishedReportsDesignerModel = value
        End Set
    End Property

    Private m_Bridgit_FinishedReportsDesignerReasoningEffort As String
    <Category("Bridgit AI Models"), DisplayName("Finished Reports Designer Reasoning Effort"), DescriptionAttribute("Independent reasoning effort for the Finished Reports Designer Model. Higher effort can increase response time and token usage. Models without support use their provider default."), TypeConverter(GetType(BridgitReasoningEfforts))>
    Public Property Bridgit_FinishedReportsDesignerReasoningEffort() As String
        Get
            Return BridgitReasoningSettings.Normalize(m_Bridgit_FinishedReportsDesignerReasoningEffort)
        End Get
        Set(value As String)
            m_Bridgit_FinishedReportsDesignerReasoningEffort = BridgitReasoningSettings.Normalize(value)
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as the Finished Reports designer model: unset in the constructor
    ''' and read through the DefaultBridgitModel fallback.
    ''' </summary>
    Private m_Bridgit_VisualizeDesignerModel As String
    <Category("Bridgit AI Models"), DisplayName("Visualize Designer Model"), DescriptionAttribute("Model used independently by Visualize Designer for Bridgit dashboard design, editing, and review."), TypeConverter(GetType(GlobalVars.OpenAPIModels))>
    Public Property Bridgit_VisualizeDesignerModel() As String
        Get
            If Not String.IsNullOrWhiteSpace(m_Bridgit_VisualizeDesignerModel) Then Return m_Bridgit_VisualizeDesignerModel
            Return DefaultBridgitModel
        End Get
        Set(value As String)
            m_Bridgit_VisualizeDesignerModel = value
        End Set
    End Property

    Private m_Bridgit_VisualizeDesignerReasoningEffort As String
    <Category("Bridgit AI Models"), DisplayName("Visualize Designer Reasoning Effort"), DescriptionAttribute("Independent reasoning effort for the Visualize Designer Model. Higher effort can increase response time and token usage. Models without support use their provider default."), TypeConverter(GetType(BridgitReasoningEfforts))>
    Public Property Bridgit_VisualizeDesignerReasoningEffort() As String
        Get
            Return BridgitReasoningSettings.Normalize(m_Bridgit_VisualizeDesignerReasoningEffort)
        End Get
        Set(value As String)
            m_Bridgit_VisualizeDesignerReasoningEffort = BridgitReasoningSettings.Normalize(value)
        End Set
    End Property

    ''' <summary>
    ''' The initializer runs before the constructor body. This is the only reasoning value with a
    ''' default. ApplyLegacyBridgitModelSettings copies it into the per-workflow efforts that a
    ''' loaded file lacks.
    ''' </summary>
    Private m_Bridgit_ReasoningEffort As String = "Medium"
    ''' <summary>
    ''' Hidden. It is used only as the source for missing per-workflow efforts.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Reasoning Effort"), DescriptionAttribute("Legacy shared reasoning effort used to initialize missing workflow settings when loading older options files."), Browsable(False), TypeConverter(GetType(BridgitReasoningEfforts))>
    Public Property Bridgit_ReasoningEffort() As String
        Get
            Return BridgitReasoningSettings.Normalize(m_Bridgit_ReasoningEffort)
        End Get
        Set(value As String)
            m_Bridgit_ReasoningEffort = BridgitReasoningSettings.Normalize(value)
        End Set
    End Property

    ''' <summary>
    ''' Embedding choices come from OpenAIEmbeddingModels, a different converter from the one that
    ''' lists chat models.
    ''' </summary>
    Private m_Bridgit_EmbeddingModel As String
    <Category("Bridgit AI"), DisplayName("Embedding Model"), DescriptionAttribute("Model used to generate local cached knowledge embeddings for ReportBuilder retrieval."), TypeConverter(GetType(GlobalVars.OpenAIEmbeddingModels))>
    Public Property Bridgit_EmbeddingModel() As String
        Get
            ' This fallback matches the constructor default, so a blank value and a new instance
            ' agree.
            If Not String.IsNullOrWhiteSpace(m_Bridgit_EmbeddingModel) Then Return m_Bridgit_EmbeddingModel
            Return "text-embedding-3-large"
        End Get
        Set(value As String)
            m_Bridgit_EmbeddingModel = value
        End Set
    End Property

    Private m_Bridgit_RealtimeModel As String
    <Category("Bridgit AI"), DisplayName("Realtime Voice Model"), DescriptionAttribute("Model used by Ask Bridgit live voice discussions."), TypeConverter(GetType(GlobalVars.OpenAIRealtimeModels))>
    Public Property Bridgit_RealtimeModel() As String
        Get
            If Not String.IsNullOrWhiteSpace(m_Bridgit_RealtimeModel) Then Return m_Bridgit_RealtimeModel
            ' Fallback kept equal to the constructor default for the same reason.
            Return "gpt-realtime-2"
        End Get
        Set(value As String)
            m_Bridgit_RealtimeModel = value
        End Set
    End Property

    Private m_Bridgit_RealtimeVoice As String
    <Category("Bridgit AI"), DisplayName("Realtime Voice"), DescriptionAttribute("Voice used when Ask Bridgit speaks during live voice discussions."), TypeConverter(GetType(GlobalVars.OpenAIRealtimeVoices))>
    Public Property Bridgit_RealtimeVoice() As String
        Get
            If Not String.IsNullOrWhiteSpace(m_Bridgit_RealtimeVoice) Then Return m_Bridgit_RealtimeVoice
            ' Fallback kept equal to the constructor default for the same reason.
            Return "marin"
        End Get
        Set(value As String)
            m_Bridgit_RealtimeVoice = value
        End Set
    End Property

    Private m_Bridgit_VoiceResponseStyle As String
    <Category("Bridgit AI"), DisplayName("Voice Response Style"), DescriptionAttribute("Talk to Bridgit uses Direct voice responses only."), TypeConverter(GetType(GlobalVars.BridgitVoiceResponseStyles)), Browsable(False)>
    Public Property Bridgit_VoiceResponseStyle() As String
        Get
            ' Reads and writes both pass through a normalizer that ignores its argument and
            ' returns "Direct". This property therefore always reads "Direct", whatever was stored
            ' or assigned.
            Return NormalizeBridgitVoiceResponseStyle(m_Bridgit_VoiceResponseStyle)
        End Get
        Set(value As String)
            m_Bridgit_VoiceResponseStyle = NormalizeBridgitVoiceResponseStyle(value)
        End Set
    End Property

    ''' <summary>
    ''' Both accessors of Bridgit_VoiceResponseStyle call this, so after any assignment through the
    ''' property the stored field also holds "Direct".
    ''' </summary>
    Private Shared Function NormalizeBridgitVoiceResponseStyle(value As String) As String
        Return "Direct"
    End Function

    Private m_Bridgit_VoiceTurnEagerness As String
    <Category("Bridgit AI"), DisplayName("Voice Turn Eagerness"), DescriptionAttribute("Controls how readily Talk to Bridgit decides your spoken turn is complete. Low is less eager and allows longer thinking pauses."), TypeConverter(GetType(GlobalVars.BridgitVoiceTurnEagernessValues))>
    Public Property Bridgit_VoiceTurnEagerness() As String
        Get
            Return NormalizeBridgitVoiceTurnEagerness(m_Bridgit_VoiceTurnEagerness)
        End Get
        Set(value As String)
            m_Bridgit_VoiceTurnEagerness = NormalizeBridgitVoiceTurnEagerness(value)
        End Set
    End Property

    ''' <summary>
    ''' Both accessors call this, so the stored field and the value read back stay within the four
    ''' allowed values. The constructor's "low" is already one of them.
    ''' </summary>
    Private Shared Function NormalizeBridgitVoiceTurnEagerness(value As String) As String
        ' Input is trimmed and lowercased before matching, and Nothing is treated as empty.
        ' Example: " High " becomes "high"; "fast", empty or Nothing become "low". Returning the
        ' lowercased text keeps the stored form canonical, even though Option Compare Text would
        ' match other cases here anyway.
        Dim normalized As String = If(value, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "low", "medium", "high", "auto"
                Return normalized
            Case Else
                Return "low"
        End Select
    End Function

    Private m_Bridgit_VoiceActivityDetection As String
    <Category("Bridgit AI"), DisplayName("Voice Activity Detection"), DescriptionAttribute("Selects how Talk to Bridgit detects the end of a spoken turn. semantic_vad uses speech meaning; server_vad uses silence and mic sensitivity."), TypeConverter(GetType(GlobalVars.BridgitVoiceActivityDetectionValues))>
    Public Property Bridgit_VoiceActivityDetection() As String
        Get
            Return NormalizeBridgitVoiceActivityDetection(m_Bridgit_VoiceActivityDetection)
        End Get
        Set(value As String)
            m_Bridgit_VoiceActivityDetection = NormalizeBridgitVoiceActivityDetection(value)
        End Set
    End Property

    Private Shared Function NormalizeBridgitVoiceActivityDetection(value As String) As String
        ' Same handling. Anything other than the two known modes, including blank, becomes
        ' "server_vad", which matches the constructor default.
        Dim normalized As String = If(value, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "semantic_vad", "server_vad"
                Return normalized
            Case Else
                Return "server_vad"
        End Select
    End Function

    ''' <summary>
    ''' Held as Decimal so that values such as 0.72 are stored exactly.
    ''' </summary>
    Private m_Bridgit_MicSensitivity As Decimal
    <Category("Bridgit AI"), DisplayName("Mic Sensitivity"), DescriptionAttribute("Activation threshold used when Voice Activity Detection is server_vad. Enter 0 to 1; higher values require louder audio and are less sensitive.")>
    Public Property Bridgit_MicSensitivity() As Decimal
        Get
            Return m_Bridgit_MicSensitivity
        End Get
        Set(value As Decimal)
            ' Clamped to 0 through 1: 1.5 becomes 1, -0.2 becomes 0, and 0.72 is kept.
            m_Bridgit_MicSensitivity = Math.Min(1D, Math.Max(0D, value))
        End Set
    End Property

    ''' <summary>
    ''' Starts True. It and the two settings below govern what result metadata Bridgit may receive,
    ''' as their descriptions state.
    ''' </summary>
    Private m_Bridgit_ResultObservationEnabled As Boolean
    <Category("Bridgit Privacy"), DisplayName("Result Metadata Observations"), DescriptionAttribute("Allows Query Builder to send privacy-safe result structure and aggregate metadata to Bridgit. Result cell values are never included.")>
    Public Property Bridgit_ResultObservationEnabled() As Boolean
        Get
            Return m_Bridgit_ResultObservationEnabled
        End Get
        Set(value As Boolean)
            m_Bridgit_ResultObservationEnabled = value
        End Set
    End Property

    Private m_Bridgit_ResultCardinalityEnabled As Boolean
    <Category("Bridgit Privacy"), DisplayName("Result Cardinality"), DescriptionAttribute("Allows locally computed distinct counts and uniqueness indicators in privacy-safe result observations. No result values are included.")>
    Public Property Bridgit_ResultCardinalityEnabled() As Boolean
        Get
            Return m_Bridgit_ResultCardinalityEnabled
        End Get
        Set(value As Boolean)
            m_Bridgit_ResultCardinalityEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' The clamp lets 0 through, so a row limit of 0 is a valid stored value.
    ''' </summary>
    Private m_Bridgit_ResultProfileMaxRows As Integer
    <Category("Bridgit Privacy"), DisplayName("Result Profile Row Limit"), DescriptionAttribute("Maximum rows inspected locally to compute null and cardinality metadata. Rows are not sent to Bridgit.")>
    Public Property Bridgit_ResultProfileMaxRows() As Integer
        Get
            Return m_Bridgit_ResultProfileMaxRows
        End Get
        Set(value As Integer)
            ' Clamped to 0 through 10000: 25000 becomes 10000, and -5 becomes 0.
            m_Bridgit_ResultProfileMaxRows = Math.Min(10000, Math.Max(0, value))
        End Set
    End Property

    ''' <summary>
    ''' Hidden legacy model with no blank fallback, so unlike the per-workflow getters this can
    ''' return Nothing or whitespace. ApplyLegacyBridgitModelSettings copies it as-is into missing
    ''' chat, analysis and query models, whose getters then turn a blank into DefaultBridgitModel.
    ''' </summary>
    Private m_Bridgit_model As String
    <Category("Bridgit AI"), Browsable(False), DisplayName("Model"), DescriptionAttribute("Legacy shared model setting retained for compatibility."), TypeConverter(GetType(GlobalVars.OpenAPIModels))>
    Public Property Bridgit_model() As String
        Get
            Return m_Bridgit_model
        End Get
        Set(value As String)
            m_Bridgit_model = value
        End Set
    End Property

    ''' <summary>
    ''' Stored without the 0 to 2 range check that the description gives.
    ''' </summary>
    Private m_Bridgit_temperature As Decimal
    <Category("Bridgit AI"), DisplayName("Temperature"), DescriptionAttribute("What sampling temperature to use, between 0 and 2. Higher values like 0.8 will make the output more random, while lower values like 0.2 will make it more focused and deterministic.  We generally recommend altering this or top_p but not both."), Browsable(False)>
    Public Property Bridgit_temperature() As Decimal
        Get
            Return m_Bridgit_temperature
        End Get
        Set(value As Decimal)
            m_Bridgit_temperature = value
        End Set
    End Property
    Private m_Bridgit_top_p As Decimal
    <Category("Bridgit AI"), DisplayName("Top_P"), DescriptionAttribute("An alternative to sampling with temperature, called nucleus sampling, where the model considers the results of the tokens with top_p probability mass. So 0.1 means only the tokens comprising the top 10% probability mass are considered.  We generally recommend altering this or temperature but not both."), Browsable(False)>
    Public Property Bridgit_top_p() As Decimal
        Get
            Return m_Bridgit_top_p
        End Get
        Set(value As Decimal)
            m_Bridgit_top_p = value
        End Set
    End Property
    ''' <summary>
    ''' Stores any Integer; the constructor default is 1.
    ''' </summary>
    Private m_Bridgit_n As Integer
    <Category("Bridgit AI"), DisplayName("N"), DescriptionAttribute("How many chat completion choices to generate for each input message."), Browsable(False)>
    Public Property Bridgit_n() As Integer
        Get
            Return m_Bridgit_n
        End Get
        Set(value As Integer)
            m_Bridgit_n = value
        End Set
    End Property
    ''' <summary>
    ''' Stop, logit bias and user get no constructor default and stay Nothing unless loaded or
    ''' assigned.
    ''' </summary>
    Private m_Bridgit_stop As String
    ''' <summary>
    ''' The description allows up to four sequences, but this single string is stored without
    ''' checking.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Stop"), DescriptionAttribute("Up to 4 sequences where the API will stop generating further tokens."), Browsable(False)>
    Public Property Bridgit_stop() As String
        Get
            Return m_Bridgit_stop
        End Get
        Set(value As String)
            m_Bridgit_stop = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other sampling settings, this one is shown in the grid.
    ''' </summary>
    Private m_Bridgit_max_tokens As Integer
    <Category("Bridgit AI"), DisplayName("Max_Tokens"), DescriptionAttribute("The maximum number of tokens to generate in the chat completion.  The total length of input tokens and generated tokens is limited by the model's context length.")>
    Public Property Bridgit_max_tokens() As Integer
        Get
            Return m_Bridgit_max_tokens
        End Get
        Set(value As Integer)
            m_Bridgit_max_tokens = value
        End Set
    End Property
    ''' <summary>
    ''' A range of -2 to 2 is described for both penalties but not enforced by either setter.
    ''' </summary>
    Private m_Bridgit_presence_penalty As Decimal
    <Category("Bridgit AI"), DisplayName("Presence_Penalty"), DescriptionAttribute("Number between -2.0 and 2.0. Positive values penalize new tokens based on whether they appear in the text so far, increasing the model's likelihood to talk about new topics."), Browsable(False)>
    Public Property Bridgit_presence_penalty() As Decimal
        Get
            Return m_Bridgit_presence_penalty
        End Get
        Set(value As Decimal)
            m_Bridgit_presence_penalty = value
        End Set
    End Property
    Private m_Bridgit_frequency_penalty As Decimal
    <Category("Bridgit AI"), DisplayName("Frequency_Penalty"), DescriptionAttribute("Number between -2.0 and 2.0. Positive values penalize new tokens based on their existing frequency in the text so far, decreasing the model's likelihood to repeat the same line verbatim."), Browsable(False)>
    Public Property Bridgit_frequency_penalty() As Decimal
        Get
            Return m_Bridgit_frequency_penalty
        End Get
        Set(value As Decimal)
            m_Bridgit_frequency_penalty = value
        End Set
    End Property
    ''' <summary>
    ''' Held as raw JSON text; nothing here parses or validates it.
    ''' </summary>
    Private m_Bridgit_logit_bias As String
    <Category("Bridgit AI"), DisplayName("Logit_Bias"), DescriptionAttribute("Accepts a json object that maps tokens (specified by their token ID in the tokenizer) to an associated bias value from -100 to 100. Mathematically, the bias is added to the logits generated by the model prior to sampling. The exact effect will vary per model, but values between -1 and 1 should decrease or increase likelihood of selection; values like -100 or 100 should result in a ban or exclusive selection of the relevant token."), Browsable(False)>
    Public Property Bridgit_logit_bias() As String
        Get
            Return m_Bridgit_logit_bias
        End Get
        Set(value As String)
            m_Bridgit_logit_bias = value
        End Set
    End Property
    Private m_Bridgit_user As String
    <Category("Bridgit AI"), DisplayName("User"), DescriptionAttribute("A unique identifier representing your end-user, which can help OpenAI to monitor and detect abuse."), Browsable(False)>
    Public Property Bridgit_user() As String
        Get
            Return m_Bridgit_user
        End Get
        Set(value As String)
            m_Bridgit_user = value
        End Set
    End Property
    ''' <summary>
    ''' Both prompt flags are hidden and start True from the constructor.
    ''' </summary>
    <Browsable(False)>
    Public Property OpenAIPrompt() As Boolean
        Get
            Return _OpenAIPrompt
        End Get
        Set(value As Boolean)
            _OpenAIPrompt = value
        End Set
    End Property
    Private _OpenAIPrompt As Boolean
    <Browsable(False)>
    Public Property OpenBrigitAIPrompt() As Boolean
        Get
            Return _OpenBrigitAIPrompt
        End Get
        Set(value As Boolean)
            _OpenBrigitAIPrompt = value
        End Set
    End Property
    Private _OpenBrigitAIPrompt As Boolean
    ''' <summary>
    ''' Returns the copy typed as Settings. Because MemberwiseClone copies fields directly, no
    ''' setter runs, and the clone keeps the same expanded folder fields and normalized values as
    ''' its source.
    ''' </summary>
    Public Function Clone() As Settings
        ' MemberwiseClone is shallow. The clone shares the same License object in VDMLicense and
        ' the same TempModelNames list with the original, so changes to those objects through
        ' either instance show in both. String and value fields are independent after cloning.
        Return CType(MemberwiseClone(), Settings)
    End Function

    ''' <summary>
    ''' Fills the per-workflow model and reasoning settings that an options file did not provide,
    ''' using the shared Bridgit_model and Bridgit_ReasoningEffort. loadedOptionNames must hold the
    ''' property names actually read from the file and must not be Nothing, or Contains throws.
    ''' Entries are matched against NameOf, so renaming any of these properties changes which saved
    ''' entries count as loaded. Contains uses the set's own comparer, not this file's Option
    ''' Compare Text.
    ''' </summary>
    Friend Sub ApplyLegacyBridgitModelSettings(loadedOptionNames As ISet(Of String))
        ' A model is replaced when its name is missing from the file or its saved value is blank.
        ' The backing field is tested, not the property, because the getter never returns blank
        ' and would hide an empty saved value. Example: a file with Bridgit_model "abc" and no
        ' chat entry ends with Bridgit_ChatModel "abc".
        If Not loadedOptionNames.Contains(NameOf(Bridgit_ChatModel)) OrElse String.IsNullOrWhiteSpace(m_Bridgit_ChatModel) Then
            ' Written through the setter, which stores the value as given. If Bridgit_model is
            ' itself blank, this field stays blank and the getter later reports
            ' DefaultBridgitModel.
            Bridgit_ChatModel = Bridgit_model
        End If
        ' Same test and copy for the analysis model. Its result later seeds both designer models.
        If Not loadedOptionNames.Contains(NameOf(Bridgit_AnalysisModel)) OrElse String.IsNullOrWhiteSpace(m_Bridgit_AnalysisModel) Then
            Bridgit_AnalysisModel = Bridgit_model
        End If
        ' Same test and copy for the query model.
        If Not loadedOptionNames.Contains(NameOf(Bridgit_QueryModel)) OrElse String.IsNullOrWhiteSpace(m_Bridgit_QueryModel) Then
            Bridgit_QueryModel = Bridgit_model
        End If
        ' A reasoning effort is filled only when its name is absent. A saved entry, even a blank
        ' one, is kept as loaded after normalization.
        If Not loadedOptionNames.Contains(NameOf(Bridgit_ChatReasoningEffort)) Then
            ' Bridgit_ReasoningEffort is normalized on read and again in this setter. When the
            ' file has no legacy entry, the source is the "Medium" initializer value.
            Bridgit_ChatReasoningEffort = Bridgit_ReasoningEffort
        End If
        If Not loadedOptionNames.Contains(NameOf(Bridgit_AnalysisReasoningEffort)) Then
            ' Same fill for the analysis effort. The value resolved here seeds the designer
            ' efforts further down.
            Bridgit_AnalysisReasoningEffort = Bridgit_ReasoningEffort
        End If
        If Not loadedOptionNames.Contains(NameOf(Bridgit_QueryReasoningEffort)) Then
            Bridgit_QueryReasoningEffort = Bridgit_ReasoningEffort
        End If
        ' Must run after the analysis model step above. The designer models copy
        ' Bridgit_AnalysisModel, so they take whatever it just resolved to. That can come from
        ' Bridgit_model or, when that is blank, from DefaultBridgitModel through the getter.
        If Not loadedOptionNames.Contains(NameOf(Bridgit_FinishedReportsDesignerModel)) OrElse String.IsNullOrWhiteSpace(m_Bridgit_FinishedReportsDesignerModel) Then
            ' Worked example: a file with a blank Bridgit_model and no analysis or designer
            ' entries leaves m_Bridgit_AnalysisModel blank. Its getter then returns
            ' DefaultBridgitModel, so this field stores that constant's text rather than a blank.
            Bridgit_FinishedReportsDesignerModel = Bridgit_AnalysisModel
        End If
        If Not loadedOptionNames.Contains(NameOf(Bridgit_VisualizeDesignerModel)) OrElse String.IsNullOrWhiteSpace(m_Bridgit_VisualizeDesignerModel) Then
            Bridgit_VisualizeDesignerModel = Bridgit_AnalysisModel
        End If
        ' Copies the analysis effort only after it was resolved earlier in this method. Moving
        ' these blocks above that step would copy the unresolved value.
        If Not loadedOptionNames.Contains(NameOf(Bridgit_FinishedReportsDesignerReasoningEffort)) Then
            ' Example: a file with no effort entries gives the analysis effort
            ' Normalize("Medium"), and this line copies that same normalized value.
            Bridgit_FinishedReportsDesignerReasoningEffort = Bridgit_AnalysisReasoningEffort
        End If
        If Not loadedOptionNames.Contains(NameOf(Bridgit_VisualizeDesignerReasoningEffort)) Then
            Bridgit_VisualizeDesignerReasoningEffort = Bridgit_AnalysisReasoningEffort
        End If
    End Sub
End Class
