' Collects the program's options in one mutable object whose properties carry
' System.ComponentModel attributes, so a property grid can group them by Category, label them by
' DisplayName, show Description text, hide Browsable(False) entries and lock ReadOnly(True) ones.
' Folder and file locations come in pairs. A Raw property keeps the text exactly as entered, and
' its setter also writes the environment-expanded form into a plain public field that callers read
' as a usable path. Most other options are plain backing-field wrappers with no range checks.
' Clone makes a shallow copy, so the copy shares any reference-type value with the source.
Namespace AutoScheduler
''' <summary>
''' This is the full listing of VDM's Settings and default values (for fresh installs).
''' </summary>
Public Class Settings

    ''' <summary>
    ''' Expanded form of DefaultViewDirectoryRaw. Within this class it is written only by that
    ''' property's setter, so assigning this field directly leaves the Raw text unchanged, and the
    ''' next Raw assignment overwrites it. Like the other public fields here, it is not listed by a
    ''' property grid, which shows properties only.
    ''' </summary>
    Public DefaultViewDirectory As String
    ''' <summary>
    ''' Expanded form of DefaultDashboardDirectoryRaw, refreshed each time that property is set.
    ''' </summary>
    Public DefaultDashboardDirectory As String
    ''' <summary>
    ''' Expanded form of DefaultFormulasDirectoryRaw; it stays Nothing until that property is first
    ''' assigned.
    ''' </summary>
    Public DefaultFormulasDirectory As String
    ''' <summary>
    ''' Expanded form of DefaultFormatDirectoryRaw.
    ''' </summary>
    Public DefaultFormatDirectory As String
    ''' <summary>
    ''' Expanded form of AutoSchedulerDirectoryRaw; code that needs the real job folder reads this
    ''' field, not the Raw text.
    ''' </summary>
    Public AutoSchedulerDirectory As String
    ''' <summary>
    ''' Expanded form of LinkingDirectoryRaw.
    ''' </summary>
    Public LinkingDirectory As String
    ''' <summary>
    ''' Expanded form of ListsDirectoryRaw.
    ''' </summary>
    Public ListsDirectory As String
    ''' <summary>
    ''' Expanded form of ProfilesDirectoryRaw.
    ''' </summary>
    Public ProfilesDirectory As String
    ''' <summary>
    ''' Expanded form of LogsDirectoryRaw.
    ''' </summary>
    Public LogsDirectory As String
    ''' <summary>
    ''' Expanded form of MapsDirectoryRaw.
    ''' </summary>
    Public MapsDirectory As String
    ''' <summary>
    ''' Expanded form of FavoriteTablesDirectoryRaw.
    ''' </summary>
    Public FavoriteTablesDirectory As String
    ''' <summary>
    ''' Expanded form of UpdatesDirectoryRaw.
    ''' </summary>
    Public UpdatesDirectory As String
    ''' <summary>
    ''' Expanded form of TemplatesDirectoryRaw.
    ''' </summary>
    Public TemplatesDirectory As String
    ''' <summary>
    ''' Expanded form of CommandTablesDirectoryRaw.
    ''' </summary>
    Public CommandTablesDirectory As String
    ''' <summary>
    ''' Expanded form of InsightsDirectoryRaw.
    ''' </summary>
    Public InsightsDirectory As String
    ''' <summary>
    ''' Expanded form of InsightsLayoutDirectoryRaw.
    ''' </summary>
    Public InsightsLayoutDirectory As String
    ''' <summary>
    ''' Expanded form of DefaultInsightsLayoutFileRaw; unlike its neighbours it holds a file path
    ''' rather than a folder.
    ''' </summary>
    Public DefaultInsightsLayoutFile As String
    ''' <summary>
    ''' Expanded form of CalendarLocationRaw, the calendar path shown under the Scheduler category.
    ''' </summary>
    Public CalendarLocation As String
    ''' <summary>
    ''' Expanded form of ServiceCalendarlocationRaw, the calendar path shown under Scheduler
    ''' Service; the two calendar locations are stored and expanded independently.
    ''' </summary>
    Public ServiceCalendarLocation As String

    ''' <summary>
    ''' The number of days to keep historical scheduler data(Failed Jobs/Completed Runtimes).
    ''' </summary>
    <System.ComponentModel.Category("Scheduler"), _
    System.ComponentModel.Description("The number of days to keep historical scheduler data(Failed Jobs/Completed Runtimes)."), _
    System.ComponentModel.DisplayName("Historical Data")> _
    Public Property SchedulerHistoricalDataRetention() As Integer = 60
    ''' <summary>
    ''' Starts False. The retention value above starts at 60 days, and EnableServiceTimerLogging
    ''' starts True. These are the only two properties with initializers, so on a new instance every
    ''' other option is zero, False or Nothing until something assigns it.
    ''' </summary>
    <System.ComponentModel.DisplayName("Use SQL Database"), _
    System.ComponentModel.Category("Scheduler")> _
    Public Property SchedulerUseSQL() As Boolean
    ''' <summary>
    ''' Starts as Nothing. It is a free-form string, and nothing here checks that it is usable or
    ''' that SchedulerUseSQL is on.
    ''' </summary>
    <System.ComponentModel.DisplayName("SQL Connection"), _
    System.ComponentModel.Category("Scheduler")> _
    Public Property SchedulerConnection() As String

    ''' <summary>
    ''' Initialized to True, so a fresh instance has service timer logging switched on before any
    ''' saved values are applied.
    ''' </summary>
    <System.ComponentModel.DisplayName("Enable Timer Logs"), _
    System.ComponentModel.Category("Scheduler Service")> _
    Public Property EnableServiceTimerLogging() As Boolean = True
    ''' <summary>
    ''' Holds the calendar path exactly as entered, with any %NAME% tokens left in place.
    ''' </summary>
    Dim _ServiceCalendarlocationRaw As String
    <System.ComponentModel.DisplayName("Calendar Location"), _
    System.ComponentModel.Category("Scheduler Service")> _
    Public Property ServiceCalendarlocationRaw() As String
        Get
            ' Returns the unexpanded text, so an editor shows and saves the variable references
            ' rather than one machine's resolved path.
            Return _ServiceCalendarlocationRaw
        End Get
        Set(ByVal value As String)
            ' Expansion runs before the raw value is stored. A Nothing value makes
            ' ExpandEnvironmentVariables throw ArgumentNullException, which leaves both fields as
            ' they were. For example, with HOME set to X, "%HOME%\cal" gives X\cal, while a token
            ' naming an undefined variable stays literally in the result.
            ServiceCalendarLocation = System.Environment.ExpandEnvironmentVariables(value)
            ' Stored second, so the raw and expanded values only change together once expansion
            ' has succeeded.
            _ServiceCalendarlocationRaw = value
        End Set
    End Property

    ''' <summary>
    ''' Shares the display name "Default Connection" with DefaultConnection, but the two sit in
    ''' different categories and are separate values.
    ''' </summary>
    <System.ComponentModel.DisplayName("Default Connection"), _
    System.ComponentModel.Category("Scheduler Service")> _
    Public Property ServiceDefaultConnection() As String

    ''' <summary>
    ''' Copies every field of this instance into a new Settings. Strings and value types copy
    ''' directly, and the expanded path fields come along with their Raw partners, so the pairs stay
    ''' in step in the copy. The License object in VDMLicense is shared rather than duplicated.
    ''' </summary>
    Public Function Clone() As Settings
        ' MemberwiseClone returns Object, which is converted implicitly to Settings here.
        Dim Obj As Settings = Me.MemberwiseClone()
        ' Nothing is re-run on the copy, so no setter logic or environment expansion happens
        ' during cloning.
        Return Obj
    End Function

    ''' <summary>
    ''' The only visible option in this block; the Browsable(False) properties below it are hidden
    ''' from a property grid but can still be read and set from code.
    ''' </summary>
    <System.ComponentModel.DisplayName("Best Fit On Search"), System.ComponentModel.Category("View Options")> Public Property BestFitAllOnSearch As Boolean
    ''' <summary>
    ''' Hidden from the grid; starts as Nothing.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property AdvQueryFilterType As String
    <System.ComponentModel.Browsable(False)> Public Property AutoComplete As Boolean
    ''' <summary>
    ''' Hidden string with no expansion or validation here.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property Distributor As String
    <System.ComponentModel.Browsable(False)> Public Property InstallerID As String
    <System.ComponentModel.Browsable(False)> Public Property UpdateAvailable As Boolean
    ''' <summary>
    ''' Hidden flag, False on a new instance.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property IsSiteLicense As Boolean
    <System.ComponentModel.Browsable(False)> Public Property ManageMedOption As String
    <System.ComponentModel.Browsable(False)> Public Property ImpliedandOption As Boolean

    ''' <summary>
    ''' Backing store for the Scheduler calendar path as entered.
    ''' </summary>
    Dim _CalendarLocationRaw As String
    ''' <summary>
    ''' Uses the same display name as ServiceCalendarlocationRaw, and the different Category keeps
    ''' the two apart in a grouped grid.
    ''' </summary>
    <System.ComponentModel.Category("Scheduler"), _
    System.ComponentModel.DisplayName("Calendar Location")> _
    Public Property CalendarLocationRaw() As String
        Get
            ' Returns the unexpanded text.
            Return _CalendarLocationRaw
        End Get
        Set(value As String)
            ' Same expansion pattern as the service calendar. Assigning Nothing throws before the
            ' backing field changes.
            CalendarLocation = Environment.ExpandEnvironmentVariables(value)
            _CalendarLocationRaw = value
        End Set
    End Property

    ''' <summary>
    ''' Plain flag, False by default.
    ''' </summary>
    <System.ComponentModel.Description("When enabled, Insights will load by default."), _
    System.ComponentModel.DisplayName("Launch on Load"), _
    System.ComponentModel.Category("Insights")> _
    Public Property LoadInsights As Boolean

    ''' <summary>
    ''' Backing store for the layout file path as entered.
    ''' </summary>
    Dim _DefaultInsightsLayoutFileRaw As String
    <System.ComponentModel.DisplayName("Default Layout"), _
    System.ComponentModel.Category("Insights")> _
    Public Property DefaultInsightsLayoutFileRaw() As String
        Get
            Return _DefaultInsightsLayoutFileRaw
        End Get
        Set(value As String)
            ' Expands variables into DefaultInsightsLayoutFile. Nothing here checks that the
            ' resulting file exists.
            DefaultInsightsLayoutFile = Environment.ExpandEnvironmentVariables(value)
            _DefaultInsightsLayoutFileRaw = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden flag with no other logic.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property LoadingOptions As Boolean

    ''' <summary>
    ''' Backing store for the Insights data folder as entered.
    ''' </summary>
    Dim _InsightsDirectoryRaw As String
    <System.ComponentModel.DisplayName("Data Location"), _
    System.ComponentModel.Description("The data location for Insights."), _
    System.ComponentModel.Category("Insights")> _
    Public Property InsightsDirectoryRaw() As String
        Get
            Return _InsightsDirectoryRaw
        End Get
        Set(value As String)
            ' Writes the expanded path to InsightsDirectory before keeping the raw text, so a
            ' failed expansion changes neither.
            InsightsDirectory = Environment.ExpandEnvironmentVariables(value)
            _InsightsDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' Backing store for the Insights layout folder as entered.
    ''' </summary>
    Dim _InsightsLayoutDirectoryRaw As String
    <System.ComponentModel.Category("Insights"), _
    System.ComponentModel.Description("The default layout location for Insights."), _
    System.ComponentModel.DisplayName("Layout Location")> _
    Public Property InsightsLayoutDirectoryRaw() As String
        Get
            Return _InsightsLayoutDirectoryRaw
        End Get
        Set(value As String)
            ' Expanded into InsightsLayoutDirectory, which is separate from the single default
            ' layout file held in DefaultInsightsLayoutFile.
            InsightsLayoutDirectory = Environment.ExpandEnvironmentVariables(value)
            _InsightsLayoutDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' These three hidden strings are stored as given. Unlike the Raw properties, they get no
    ''' environment expansion, so any %NAME% text in them stays literal.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property MyDoc As String
    <System.ComponentModel.Browsable(False)> Public Property ProgramData As String
    <System.ComponentModel.Browsable(False)> Public Property AppData As String

    ''' <summary>
    ''' Plain flag, False by default.
    ''' </summary>
    <System.ComponentModel.DisplayName("Write Heartbeats to logs"), _
    System.ComponentModel.Category("Logging")> _
    Public Property WriteHeartBeat As Boolean

    ''' <summary>
    ''' Defaults to 0 and accepts any Integer, including zero or negative values. The class does not
    ''' link it to PersistentConnection.
    ''' </summary>
    <System.ComponentModel.Description("If persistent connection is enabled, Heartbeat Duration is the duration between each heartbeat tick (in minutes)."), _
    System.ComponentModel.DisplayName("Heartbeat Duration"), _
    System.ComponentModel.Category("Connection Options")> _
    Public Property HeartbeatDuration As Integer

    ''' <summary>
    ''' Defaults to 0 with no lower or upper bound enforced here.
    ''' </summary>
    <System.ComponentModel.Description("The amount of times the connection will attempt to re-open if the connection has failed."), _
    System.ComponentModel.DisplayName("Connection Attempt Limit"), _
    System.ComponentModel.Category("Connection Options")> _
    Public Property ConnectionAttemptLimit As Integer

    ''' <summary>
    ''' False on a new instance, so without a stored value the single-connection path described here
    ''' applies.
    ''' </summary>
    <System.ComponentModel.Description("Loads all available connection profiles to Tables and Fields automatically on startup.  If disabled, a single connection will need to be opened (if a Default Connection is set, the Default Connection will be opened."), _
    System.ComponentModel.DisplayName("Load All Connections"), _
    System.ComponentModel.Category("Connection Options")> _
    Public Property LoadAllConnections As Boolean

    ''' <summary>
    ''' Plain string with no check that it names an existing profile; it starts as Nothing.
    ''' </summary>
    <System.ComponentModel.Description("If Load All Connections is disabled, this connection will be automatically opened on launch."), _
    System.ComponentModel.Category("Connection Options"), _
    System.ComponentModel.DisplayName("Default Connection")> _
    Public Property DefaultConnection As String

    ''' <summary>
    ''' Free-form database name under the MDS category, with no validation.
    ''' </summary>
    <System.ComponentModel.Category("MDS"), _
    System.ComponentModel.DisplayName("SQL Database")> _
    Public Property SQLDatabase As String

    ''' <summary>
    ''' Plain flag, False by default, independent of WriteHeartBeat.
    ''' </summary>
    <System.ComponentModel.Category("Logging"), _
    System.ComponentModel.DisplayName("Write to Event Logs")> _
    Public Property WriteLogsToEvents As Boolean

    ''' <summary>
    ''' Hidden flag with no other logic.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property MultipleDatabase As Boolean

    ''' <summary>
    ''' Interval in minutes, defaulting to 0; nothing here rejects zero or negative values.
    ''' </summary>
    <System.ComponentModel.Category("Auto Scheduler Options"), _
    System.ComponentModel.DisplayName("Update Jobs Interval"), _
    System.ComponentModel.Description("Retrives newly created Auto Scheduler jobs at the interval provided (minutes).")> _
    Public Property ASUpdateJobs As Integer

    ''' <summary>
    ''' Backing field for a hidden option. The Category and DisplayName on the property have no
    ''' visible effect while Browsable(False) keeps it out of the grid.
    ''' </summary>
    Dim _SmartFiltering As Boolean
    <System.ComponentModel.Category("View Options"), _
        System.ComponentModel.DisplayName("Smart Filtering"), System.ComponentModel.Browsable(False)> _
    Public Property SmartFiltering() As Boolean
        Get
            Return _SmartFiltering
        End Get
        Set(value As Boolean)
            _SmartFiltering = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for the special character flag.
    ''' </summary>
    Dim _SpecialCharacterSupport As Boolean
    <System.ComponentModel.Category("Connection Options"), _
        System.ComponentModel.DisplayName("Special Character Support")> _
    Public Property SpecialCharacterSupport() As Boolean
        Get
            Return _SpecialCharacterSupport
        End Get
        Set(value As Boolean)
            ' Stores the flag only. Turning it off does not clear SCSBrackets, and the two flags
            ' are kept independently.
            _SpecialCharacterSupport = value
        End Set
    End Property

    ''' <summary>
    ''' Allows for special characters to be used in the database connection.
    ''' </summary>
    Dim _SCSBrackets As Boolean
    ''' <summary>
    ''' Shown in the same category as Special Character Support. Setting it True does not set
    ''' SpecialCharacterSupport.
    ''' </summary>
    <System.ComponentModel.Description(""), _
    System.ComponentModel.Category("Connection Options"), _
    System.ComponentModel.DisplayName("Use Brackets (Special Character Support)")> _
    Public Property SCSBrackets As Boolean
        Get
            Return _SCSBrackets
        End Get
        Set(value As Boolean)
            _SCSBrackets = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for a hidden logging flag, separate from WriteHeartBeat and WriteLogsToEvents.
    ''' </summary>
    Dim _VerboseLogging As Boolean
    <System.ComponentModel.Browsable(False), _
    System.ComponentModel.Category("Options"), _
    System.ComponentModel.DisplayName("Verbose Logging")> _
    Public Property VerboseLogging() As Boolean
        Get
            Return _VerboseLogging
        End Get
        Set(value As Boolean)
            _VerboseLogging = value
        End Set
    End Property

    ''' <summary>
    ''' When enabled this option will change the date format for any applied date filter to YYYY-MM-DD.
    ''' </summary>
    Dim _NLSDates As Boolean
    ''' <summary>
    ''' Stores the flag only; the date format change it controls happens wherever filter text is
    ''' built, not in this setter.
    ''' </summary>
    <System.ComponentModel.Description("When enabled this option will change the date format for any applied date filter to YYYY-MM-DD."), _
    System.ComponentModel.Category("Connection Options"), _
    System.ComponentModel.DisplayName("NLS Dates")> _
    Public Property NLSDates() As Boolean
        Get
            Return _NLSDates
        End Get
        Set(value As Boolean)
            _NLSDates = value
        End Set
    End Property

    ''' <summary>
    ''' When enabled allows VDM to maintain an open database connection.  When disabled VDM will close the database connection after 5 minutes of inactivity.
    ''' </summary>
    Dim _PersistentConnection As Boolean
    ''' <summary>
    ''' Stores the flag only. IdleTimeOut and HeartbeatDuration are separate numbers that the class
    ''' does not adjust when this changes.
    ''' </summary>
    <System.ComponentModel.Description("When enabled allows VDM to maintain an open database connection.  When disabled VDM will close the database connection after 5 minutes of inactivity."), _
    System.ComponentModel.Category("Connection Options"), _
    System.ComponentModel.DisplayName("Persistent Connection")> _
    Public Property PersistentConnection() As Boolean
        Get
            Return _PersistentConnection
        End Get
        Set(value As Boolean)
            _PersistentConnection = value
        End Set
    End Property
    ''' <summary>
    ''' Backing field for the company identifier.
    ''' </summary>
    Dim _CompanyID As String
    ''' <summary>
    ''' ReadOnly(True) only stops editing in a property grid; the public setter still accepts
    ''' assignments from code.
    ''' </summary>
    <System.ComponentModel.Category("Options"), _
    System.ComponentModel.DisplayName("Company ID"), _
    System.ComponentModel.ReadOnly(True)> _
    Public Property CompanyID() As String
        Get
            Return _CompanyID
        End Get
        Set(value As String)
            _CompanyID = value
        End Set
    End Property
    ''' <summary>
    ''' Backing field, 0 on a new instance.
    ''' </summary>
    Dim _MaxListSize As Integer
    <System.ComponentModel.Description("The maximum list size that VDM will allow before breaking a filtered list into sub queries."), _
    System.ComponentModel.Category("Connection Options"), _
    System.ComponentModel.DisplayName("Max List Size")> _
    Public Property MaxListSize() As Integer
        Get
            Return _MaxListSize
        End Get
        Set(value As Integer)
            ' No bound is enforced, so 0 or negative values are stored as given.
            _MaxListSize = value
        End Set
    End Property

    ''' <summary>
    ''' The default location for View files.
    ''' </summary>
    Dim _DefaultViewDirectoryRaw As String
    ''' <summary>
    ''' Setting this refreshes DefaultViewDirectory with the expanded text; a Nothing value throws
    ''' and leaves both unchanged.
    ''' </summary>
    <System.ComponentModel.Description("The default location for View files."), _
        System.ComponentModel.Category("Folder Locations"), _
        System.ComponentModel.DisplayName("Views")> _
    Public Property DefaultViewDirectoryRaw() As String
        Get
            Return _DefaultViewDirectoryRaw
        End Get
        Set(value As String)
            DefaultViewDirectory = Environment.ExpandEnvironmentVariables(value)
            _DefaultViewDirectoryRaw = value
        End Set
    End Property
    ''' <summary>
    ''' Backing store and Raw property for Favorite Tables, following the same expand-then-store
    ''' order as the other folder pairs.
    ''' </summary>
    Dim _FavoriteTablesDirectoryRaw As String
    <System.ComponentModel.DisplayName("Favorite Tables"), _
    System.ComponentModel.Category("Folder Locations")> _
    Public Property FavoriteTablesDirectoryRaw() As String
        Get
            Return _FavoriteTablesDirectoryRaw
        End Get
        Set(value As String)
            FavoriteTablesDirectory = Environment.ExpandEnvironmentVariables(value)
            _FavoriteTablesDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' The default location for Dashboard files.
    ''' </summary>
    Dim _DefaultDashboardDirectoryRaw As String
    ''' <summary>
    ''' Refreshes DefaultDashboardDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.DisplayName("Dashboards"), _
    System.ComponentModel.Category("Folder Locations"), _
    System.ComponentModel.Description("The default location for Dashboard files.")> _
    Public Property DefaultDashboardDirectoryRaw() As String
        Get
            Return _DefaultDashboardDirectoryRaw
        End Get
        Set(value As String)
            DefaultDashboardDirectory = Environment.ExpandEnvironmentVariables(value)
            _DefaultDashboardDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' The default location for Formulas/Expressions.
    ''' </summary>
    Dim _DefaultFormulasDirectoryRaw As String
    ''' <summary>
    ''' Refreshes DefaultFormulasDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.DisplayName("Formulas"), _
    System.ComponentModel.Category("Folder Locations"), _
    System.ComponentModel.Description("The default location for Formulas/Expressions.")> _
    Public Property DefaultFormulasDirectoryRaw() As String
        Get
            Return _DefaultFormulasDirectoryRaw
        End Get
        Set(value As String)
            DefaultFormulasDirectory = Environment.ExpandEnvironmentVariables(value)
            _DefaultFormulasDirectoryRaw = value
        End Set
    End Property
    ''' <summary>
    ''' The default location for historical formats.
    ''' </summary>
    Dim _DefaultFormatDirectoryRaw As String
    ''' <summary>
    ''' Refreshes DefaultFormatDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.Description("The default location for historical formats."), _
        System.ComponentModel.Category("Folder Locations"), _
        System.ComponentModel.DisplayName("Formats")> _
    Public Property DefaultFormatDirectoryRaw() As String
        Get
            Return _DefaultFormatDirectoryRaw
        End Get
        Set(value As String)
            DefaultFormatDirectory = Environment.ExpandEnvironmentVariables(value)
            _DefaultFormatDirectoryRaw = value
        End Set
    End Property
    ''' <summary>
    ''' The default location for Auto Scheduler Jobs.
    ''' </summary>
    Dim _AutoSchedulerDirectoryRaw As String
    ''' <summary>
    ''' Refreshes AutoSchedulerDirectory whenever the raw text is assigned. Because that field is
    ''' only updated here, reading it before this property is set gives Nothing.
    ''' </summary>
    <System.ComponentModel.Category("Folder Locations"), _
        System.ComponentModel.DisplayName("Auto Scheduler"), _
        System.ComponentModel.Description("The default location for Auto Scheduler jobs.")> _
    Public Property AutoSchedulerDirectoryRaw() As String
        Get
            Return _AutoSchedulerDirectoryRaw
        End Get
        Set(value As String)
            AutoSchedulerDirectory = Environment.ExpandEnvironmentVariables(value)
            _AutoSchedulerDirectoryRaw = value
        End Set
    End Property
    ''' <summary>
    ''' The default location for historical links.
    ''' </summary>
    Dim _LinkingDirectoryRaw As String
    ''' <summary>
    ''' Refreshes LinkingDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.Description("The default location for historical links."), _
        System.ComponentModel.Category("Folder Locations"), _
        System.ComponentModel.DisplayName("Linking")> _
    Public Property LinkingDirectoryRaw() As String
        Get
            Return _LinkingDirectoryRaw
        End Get
        Set(value As String)
            LinkingDirectory = Environment.ExpandEnvironmentVariables(value)
            _LinkingDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' The default location for List files.
    ''' </summary>
    Dim _ListsDirectoryRaw As String
    ''' <summary>
    ''' Refreshes ListsDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.Description("The default location for List files."), _
        System.ComponentModel.Category("Folder Locations"), _
        System.ComponentModel.DisplayName("Lists")> _
    Public Property ListsDirectoryRaw() As String
        Get
            Return _ListsDirectoryRaw
        End Get
        Set(value As String)
            ListsDirectory = Environment.ExpandEnvironmentVariables(value)
            _ListsDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' The default location for Connection/Email profiles.
    ''' </summary>
    Dim _ProfilesDirectoryRaw As String
    ''' <summary>
    ''' Refreshes ProfilesDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.Category("Folder Locations"), _
        System.ComponentModel.DisplayName("Profiles"), _
        System.ComponentModel.Description("The default location for Connection/Email profiles.")> _
        Public Property ProfilesDirectoryRaw() As String
        Get
            Return _ProfilesDirectoryRaw
        End Get
        Set(value As String)
            ProfilesDirectory = Environment.ExpandEnvironmentVariables(value)
            _ProfilesDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' The default location for Log files.
    ''' </summary>
    Dim _LogsDirectoryRaw As String
    ''' <summary>
    ''' Refreshes LogsDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.Description("The default location for Log files."), _
        System.ComponentModel.DisplayName("Logs"), _
        System.ComponentModel.Category("Folder Locations")> _
        Public Property LogsDirectoryRaw() As String
        Get
            Return _LogsDirectoryRaw
        End Get
        Set(value As String)
            LogsDirectory = Environment.ExpandEnvironmentVariables(value)
            _LogsDirectoryRaw = value
        End Set
    End Property
    ''' <summary>
    ''' The default location for Templates.
    ''' </summary>
    Dim _TemplatesDirectoryRaw As String
    ''' <summary>
    ''' Refreshes TemplatesDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.Description("The default location for Templates."), _
        System.ComponentModel.Category("Folder Locations"), _
        System.ComponentModel.DisplayName("Templates")> _
    Public Property TemplatesDirectoryRaw() As String
        Get
            Return _TemplatesDirectoryRaw
        End Get
        Set(value As String)
            TemplatesDirectory = Environment.ExpandEnvironmentVariables(value)
            _TemplatesDirectoryRaw = value
        End Set
    End Property
    ''' <summary>
    ''' Backing store and Raw property for Command Tables; the expanded path goes to
    ''' CommandTablesDirectory.
    ''' </summary>
    Dim _CommandTablesDirectoryRaw As String
    <System.ComponentModel.Category("Folder Locations"), _
    System.ComponentModel.DisplayName("Command Tables"), _
    System.ComponentModel.Description("The default location for Command Tables.")> _
    Public Property CommandTablesDirectoryRaw() As String
        Get
            Return _CommandTablesDirectoryRaw
        End Get
        Set(value As String)
            CommandTablesDirectory = Environment.ExpandEnvironmentVariables(value)
            _CommandTablesDirectoryRaw = value
        End Set
    End Property

    ''' <summary>
    ''' The default location for Map files.
    ''' </summary>
    Dim _MapsDirectoryRaw As String
    ''' <summary>
    ''' Refreshes MapsDirectory whenever the raw text is assigned.
    ''' </summary>
    <System.ComponentModel.Description("The default location for Map files."), _
        System.ComponentModel.DisplayName("Maps"), _
        System.ComponentModel.Category("Folder Locations")> _
        Public Property MapsDirectoryRaw() As String
        Get
            Return _MapsDirectoryRaw
        End Get
        Set(value As String)
            MapsDirectory = Environment.ExpandEnvironmentVariables(value)
            _MapsDirectoryRaw = value
        End Set
    End Property
    ''' <summary>
    ''' The default local path that VDM will scan for new releases and updates when updating via an online connection is not available.
    ''' </summary>
    Dim _UpdatesDirectoryRaw As String
    ''' <summary>
    ''' Refreshes UpdatesDirectory whenever the raw text is assigned. No check is made that the
    ''' folder exists.
    ''' </summary>
    <System.ComponentModel.Description("The default local path that VDM will scan for new releases and updates when updating via an online connection is not available."), _
        System.ComponentModel.DisplayName("Updates"), _
        System.ComponentModel.Category("Folder Locations")> _
        Public Property UpdatesDirectoryRaw() As String
        Get
            Return _UpdatesDirectoryRaw
        End Get
        Set(value As String)
            UpdatesDirectory = Environment.ExpandEnvironmentVariables(value)
            _UpdatesDirectoryRaw = value
        End Set
    End Property

    'Client Side Grouping 
    Dim _CSG As Boolean
    ''' <summary>
    ''' When enabled VDM will default new Views to use Client Side Grouping.  Client Side Grouping enables VDM to complete all grouping and summaries, defined on the FSGS tab, within VDM.  When Client Side Grouping is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.
    ''' </summary>
    <System.ComponentModel.Description("When enabled VDM will default new Views to use Client Side Grouping.  Client Side Grouping enables VDM to complete all grouping and summaries, defined on the FSGS tab, within VDM.  When Client Side Grouping is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side."), _
    System.ComponentModel.Category("View Options"), _
        System.ComponentModel.DisplayName("Client Side Grouping")> _
    Public Property CSG() As Boolean
        Get
            ' Returns the stored flag. The class does not apply it to any existing view object.
            Return _CSG
        End Get
        Set(value As Boolean)
            ' Stores the value only, with no other effect.
            _CSG = value
        End Set
    End Property

    'Client Side Sorting
    Dim _CSS As Boolean
    ''' <summary>
    ''' When enabled VDM will default new Views to use Client Side Sorting.  Client Side Sorting enables VDM to complete all sorting, defined on the FSGS tab, within VDM.  When Client Side Sorting is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.
    ''' </summary>
    <System.ComponentModel.Category("View Options"), _
        System.ComponentModel.DisplayName("Client Side Sorting"), _
        System.ComponentModel.Description("When enabled VDM will default new Views to use Client Side Sorting.  Client Side Sorting enables VDM to complete all sorting, defined on the FSGS tab, within VDM.  When Client Side Sorting is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.")> _
    Public Property CSS() As Boolean
        Get
            ' Returns the stored flag, independent of CSG; either can be on without the other.
            Return _CSS
        End Get
        Set(value As Boolean)
            _CSS = value
        End Set
    End Property

    ''' <summary>
    ''' Enables use of the Legacy Chart wizard inside of Finished Reports.
    ''' </summary>
    Dim _UseChartWizard As Boolean
    ''' <summary>
    ''' Hidden from the grid, so it can only be changed from code.
    ''' </summary>
    <System.ComponentModel.Description("Enables use of the Legacy Chart wizard inside of Finished Reports."), _
    System.ComponentModel.Browsable(False), _
    System.ComponentModel.Category("Finished Reports Options"), _
    System.ComponentModel.DisplayName("Use Chart Wizard")> _
    Public Property UseChartWizard() As Boolean
        Get
            Return _UseChartWizard
        End Get
        Set(value As Boolean)
            _UseChartWizard = value
        End Set
    End Property

    ''' <summary>
    ''' Location of QuaneVo OPTIONS file.  This will allow QuaneVo to read returned data.
    ''' </summary>
    Dim _WebOptionsFile As String
    ''' <summary>
    ''' Stored exactly as given. Unlike the folder Raw properties, it is not passed through
    ''' environment expansion.
    ''' </summary>
    <System.ComponentModel.Description("Location of QuaneVo OPTIONS file.  This will allow QuaneVo to read returned data."), _
    System.ComponentModel.DisplayName("Options File Location"), _
    System.ComponentModel.Category("QuaneVo Options")> _
    Public Property WebOptionsFile() As String
        Get
            Return _WebOptionsFile
        End Get
        Set(value As String)
            _WebOptionsFile = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a delay between queries.  This option is usefull when some databases can't handle multiple queries one after another very quickly.  For example, two parameters using Dynamic Queries are queried back to back.
    ''' </summary>
    Dim _QueryDelay As Integer
    ''' <summary>
    ''' Defaults to 0. The unit is not stated here, and no bound is enforced.
    ''' </summary>
    <System.ComponentModel.Description("Adds a delay between queries.  This option is usefull when some databases can't handle multiple queries one after another very quickly.  For example, two parameters using Dynamic Queries are queried back to back."), _
    System.ComponentModel.Category("Connection Options"), _
    System.ComponentModel.DisplayName("Query Delay")> _
    Public Property QueryDelay() As Integer
        Get
            Return _QueryDelay
        End Get
        Set(value As Integer)
            _QueryDelay = value
        End Set
    End Property

    ''' <summary>
    ''' Connection will timeout after the specified durration (minutes) if Persistent Connection is disabled.
    ''' </summary>
    Dim _IdleTimeOut As Integer
    ''' <summary>
    ''' Minutes, defaulting to 0, with no lower bound enforced.
    ''' </summary>
    <System.ComponentModel.Description("Connection will timeout after the specified durration (minutes) if Persistent Connection is disabled."), _
    System.ComponentModel.Category("Connection Options"), _
    System.ComponentModel.DisplayName("Idle Timeout (Persistent Connection Disabled)")> _
    Public Property IdleTimeOut() As Integer
        Get
            Return _IdleTimeOut
        End Get
        Set(value As Integer)
            _IdleTimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a reference to a System.ComponentModel.License. Clone copies the reference, so a clone
    ''' and its source point to the same license object.
    ''' </summary>
    Dim _VDMLicense As ComponentModel.License
    <System.ComponentModel.Browsable(False)> _
    Public Property VDMLicense() As ComponentModel.License
        Get
            Return _VDMLicense
        End Get
        Set(value As ComponentModel.License)
            _VDMLicense = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden flag with no other logic.
    ''' </summary>
    Dim _DisplayCommunity As Boolean
    <System.ComponentModel.Browsable(False)> _
    Public Property DisplayCommunity() As Boolean
        Get
            Return _DisplayCommunity
        End Get
        Set(value As Boolean)
            _DisplayCommunity = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden string stored as given.
    ''' </summary>
    Dim _Promotion As String
    <System.ComponentModel.Browsable(False)> _
    Public Property Promotion() As String
        Get
            Return _Promotion
        End Get
        Set(value As String)
            _Promotion = value
        End Set
    End Property

End Class
End Namespace
