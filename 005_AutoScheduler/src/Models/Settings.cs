/*
 * Holds application and scheduler-service options, annotated with ComponentModel attributes so a
 * property browser such as a PropertyGrid can group, label, describe, hide or lock them. Path-like
 * options come in pairs. A ...Raw property is the one shown in the browser; it keeps the text as
 * entered in a private backing field. Its setter also writes the environment-expanded form into a
 * plain public property that other code reads. The constructor sets three defaults, and Clone
 * gives a shallow copy of the whole object.
 */
using System.ComponentModel;

namespace AutoScheduler.Models;

/// <summary>
/// Represents the configuration settings for the Visual Data Manager (VDM) application and its Scheduler Service.
/// These settings control various aspects of the application's behavior, such as connection options,
/// folder locations, view options, logging, and scheduler configurations. Values are initialized with defaults
/// and can be modified, with some properties marked as read-only or hidden from property browsing.
/// </summary>
public class Settings
{
    /// <summary>
    /// Backing fields for the ...Raw properties; each keeps the unexpanded text exactly as
    /// assigned, with null stored as an empty string, and starts empty, so a Raw getter never
    /// returns null.
    /// </summary>
    private string _calendarLocationRaw = string.Empty;
    private string _defaultViewDirectoryRaw = string.Empty;
    private string _defaultDashboardDirectoryRaw = string.Empty;
    private string _defaultFormulasDirectoryRaw = string.Empty;
    private string _defaultFormatDirectoryRaw = string.Empty;
    private string _autoSchedulerDirectoryRaw = string.Empty;
    private string _linkingDirectoryRaw = string.Empty;
    private string _listsDirectoryRaw = string.Empty;
    private string _profilesDirectoryRaw = string.Empty;
    private string _logsDirectoryRaw = string.Empty;
    private string _mapsDirectoryRaw = string.Empty;
    private string _favoriteTablesDirectoryRaw = string.Empty;
    private string _updatesDirectoryRaw = string.Empty;
    private string _templatesDirectoryRaw = string.Empty;
    private string _commandTablesDirectoryRaw = string.Empty;
    private string _insightsDirectoryRaw = string.Empty;
    private string _insightsLayoutDirectoryRaw = string.Empty;
    private string _defaultInsightsLayoutFileRaw = string.Empty;
    private string _serviceCalendarLocationRaw = string.Empty;

    /// <summary>
    /// Expanded path values, written by the matching ...Raw setter. They have public setters, so
    /// code can assign them directly; the raw field is then not updated and the pair no longer
    /// matches. Having no Browsable(false), they also appear in a property browser under its
    /// default category.
    /// </summary>
    public string DefaultViewDirectory { get; set; } = string.Empty;
    public string DefaultDashboardDirectory { get; set; } = string.Empty;
    public string DefaultFormulasDirectory { get; set; } = string.Empty;
    public string DefaultFormatDirectory { get; set; } = string.Empty;
    public string AutoSchedulerDirectory { get; set; } = string.Empty;
    public string LinkingDirectory { get; set; } = string.Empty;
    public string ListsDirectory { get; set; } = string.Empty;
    public string ProfilesDirectory { get; set; } = string.Empty;
    public string LogsDirectory { get; set; } = string.Empty;
    public string MapsDirectory { get; set; } = string.Empty;
    public string FavoriteTablesDirectory { get; set; } = string.Empty;
    public string UpdatesDirectory { get; set; } = string.Empty;
    public string TemplatesDirectory { get; set; } = string.Empty;
    public string CommandTablesDirectory { get; set; } = string.Empty;
    public string InsightsDirectory { get; set; } = string.Empty;
    public string InsightsLayoutDirectory { get; set; } = string.Empty;
    public string DefaultInsightsLayoutFile { get; set; } = string.Empty;
    public string CalendarLocation { get; set; } = string.Empty;
    
    /// <summary>
    /// Filled by ServiceCalendarlocationRaw or by direct assignment; it is separate from
    /// CalendarLocation, which belongs to the Scheduler category.
    /// </summary>
    public string ServiceCalendarLocation { get; set; } = string.Empty;

    /// <summary>
    /// Shown as SQL Connection under Scheduler and kept as plain text; this class applies no format
    /// check to it.
    /// </summary>
    [Category("Scheduler")]
    [DisplayName("SQL Connection")]
    public string SchedulerConnection { get; set; } = string.Empty;

    /// <summary>
    /// Shares the display name Default Connection with DefaultConnection; the different categories
    /// keep the two apart in a property browser.
    /// </summary>
    [Category("Scheduler Service")]
    [DisplayName("Default Connection")]
    public string ServiceDefaultConnection { get; set; } = string.Empty;

    /// <summary>
    /// Browsable(false) hides this and the other marked properties from a property browser only;
    /// they stay readable and writable from code and are copied by Clone.
    /// </summary>
    [Browsable(false)]
    public string AdvQueryFilterType { get; set; } = string.Empty;

    [Browsable(false)]
    public string Distributor { get; set; } = string.Empty;

    [Browsable(false)]
    public string InstallerID { get; set; } = string.Empty;

    [Browsable(false)]
    public string ManageMedOption { get; set; } = string.Empty;

    [Browsable(false)]
    public string MyDoc { get; set; } = string.Empty;

    [Browsable(false)]
    public string ProgramData { get; set; } = string.Empty;

    [Browsable(false)]
    public string AppData { get; set; } = string.Empty;

    [Category("Connection Options")]
    [DisplayName("Default Connection")]
    [Description("If Load All Connections is disabled, this connection will be automatically opened on launch.")]
    public string DefaultConnection { get; set; } = string.Empty;

    [Category("MDS")]
    [DisplayName("SQL Database")]
    public string SQLDatabase { get; set; } = string.Empty;

    /// <summary>
    /// ReadOnly(true) stops editing in a property browser, but the public setter still accepts
    /// assignments from code.
    /// </summary>
    [Category("Options")]
    [DisplayName("Company ID")]
    [ReadOnly(true)]
    public string CompanyID { get; set; } = string.Empty;

    [Category("QuaneVo Options")]
    [DisplayName("Options File Location")]
    [Description("Location of QuaneVo OPTIONS file.  This will allow QuaneVo to read returned data.")]
    public string WebOptionsFile { get; set; } = string.Empty;

    [Browsable(false)]
    public string Promotion { get; set; } = string.Empty;

    /// <summary>
    /// Only these three properties get non-default starting values; every other bool starts false,
    /// every other int starts 0, and every string property starts empty through its initializer.
    /// </summary>
    public Settings()
    {
        EnableServiceTimerLogging = true;
        AppointmentDiagnosticLogging = false;
        // A new instance therefore keeps 60 days of historical scheduler data until this is
        // changed.
        SchedulerHistoricalDataRetention = 60;
    }

    /// <summary>
    /// No bounds are applied here; zero or a negative number is stored as given.
    /// </summary>
    [Category("Scheduler")]
    [DisplayName("Historical Data")]
    [Description("The number of days to keep historical scheduler data(Failed Jobs/Completed Runtimes).")]
    public int SchedulerHistoricalDataRetention { get; set; }

    [Category("Scheduler")]
    [DisplayName("Use SQL Database")]
    public bool SchedulerUseSQL { get; set; }

    [Category("Scheduler Service")]
    [DisplayName("Enable Timer Logs")]
    public bool EnableServiceTimerLogging { get; set; }

    [Category("Scheduler Service")]
    [DisplayName("Appointment Diagnostic Logging")]
    [Description("When enabled, Scheduler Service will include appointment diagnostic logging.")]
    public bool AppointmentDiagnosticLogging { get; set; }

    /// <summary>
    /// Raw counterpart of ServiceCalendarLocation, shown as Calendar Location under Scheduler
    /// Service; CalendarLocationRaw uses the same display name under Scheduler.
    /// </summary>
    [Category("Scheduler Service")]
    [DisplayName("Calendar Location")]
    public string ServiceCalendarlocationRaw
    {
        get
        {
            return _serviceCalendarLocationRaw;
        }
        // The expanded property is computed first from the value or an empty string, then the raw
        // text is stored; both steps use the same null-to-empty rule, so assigning null leaves
        // both properties empty.
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            ServiceCalendarLocation = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _serviceCalendarLocationRaw = value ?? string.Empty;
        }
    }

    // Creates a shallow copy of the settings
    public Settings Clone()
    {
        // MemberwiseClone copies every field, including the raw backing fields and auto-property
        // backing fields. Strings are immutable, so changing a string on the copy leaves the
        // original unchanged. VDMLicense, however, refers to the same object in both instances.
        return (Settings)this.MemberwiseClone();
    }

    [Category("View Options")]
    [DisplayName("Best Fit On Search")]
    public bool BestFitAllOnSearch { get; set; }

    [Browsable(false)]
    public bool AutoComplete { get; set; }

    [Browsable(false)]
    public bool UpdateAvailable { get; set; }

    [Browsable(false)]
    public bool IsSiteLicense { get; set; }

    [Browsable(false)]
    public bool ImpliedandOption { get; set; }

    /// <summary>
    /// Pairs with CalendarLocation: reading this gives the text as typed, while reading
    /// CalendarLocation gives the expanded path.
    /// </summary>
    [Category("Scheduler")]
    [DisplayName("Calendar Location")]
    public string CalendarLocationRaw
    {
        get
        {
            return _calendarLocationRaw;
        }
        // Example: assigning %TEMP%\Cal stores %TEMP%\Cal here and writes the temp folder path
        // followed by \Cal to CalendarLocation. A variable name not defined in the environment is
        // left in place unexpanded. Expansion happens only at assignment, so later environment
        // changes do not reach the expanded value.
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            CalendarLocation = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _calendarLocationRaw = value ?? string.Empty;
        }
    }

    [Category("Insights")]
    [DisplayName("Launch on Load")]
    [Description("When enabled, Insights will load by default.")]
    public bool LoadInsights { get; set; }

    /// <summary>
    /// Holds a file path rather than a folder, but follows the same pattern, writing the expanded
    /// form to DefaultInsightsLayoutFile.
    /// </summary>
    [Category("Insights")]
    [DisplayName("Default Layout")]
    public string DefaultInsightsLayoutFileRaw
    {
        get
        {
            return _defaultInsightsLayoutFileRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            DefaultInsightsLayoutFile = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _defaultInsightsLayoutFileRaw = value ?? string.Empty;
        }
    }

    /// <summary>
    /// Plain stored flag hidden from the browser; no logic in this class reads or changes it, and
    /// it starts false.
    /// </summary>
    [Browsable(false)]
    public bool LoadingOptions { get; set; }

    [Category("Insights")]
    [DisplayName("Data Location")]
    [Description("The data location for Insights.")]
    public string InsightsDirectoryRaw
    {
        get
        {
            return _insightsDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            InsightsDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _insightsDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Insights")]
    [DisplayName("Layout Location")]
    [Description("The default layout location for Insights.")]
    public string InsightsLayoutDirectoryRaw
    {
        get
        {
            return _insightsLayoutDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            InsightsLayoutDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _insightsLayoutDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Logging")]
    [DisplayName("Write Heartbeats to logs")]
    public bool WriteHeartBeat { get; set; }

    /// <summary>
    /// Measured in minutes per its description; it starts at 0 because the constructor gives it no
    /// default, and any int is accepted.
    /// </summary>
    [Category("Connection Options")]
    [DisplayName("Heartbeat Duration")]
    [Description("If persistent connection is enabled, Heartbeat Duration is the duration between each heartbeat tick (in minutes).")]
    public int HeartbeatDuration { get; set; }

    /// <summary>
    /// Starts at 0 unless assigned; this class stores the count without validating it.
    /// </summary>
    [Category("Connection Options")]
    [DisplayName("Connection Attempt Limit")]
    [Description("The amount of times the connection will attempt to re-open if the connection has failed.")]
    public int ConnectionAttemptLimit { get; set; }

    [Category("Connection Options")]
    [DisplayName("Load All Connections")]
    [Description("Loads all available connection profiles to Tables and Fields automatically on startup.  If disabled, a single connection will need to be opened (if a Default Connection is set, the Default Connection will be opened.")]
    public bool LoadAllConnections { get; set; }

    [Category("Logging")]
    [DisplayName("Write to Event Logs")]
    public bool WriteLogsToEvents { get; set; }

    [Browsable(false)]
    public bool MultipleDatabase { get; set; }

    /// <summary>
    /// Interval in minutes per its description; it is left at 0 in a new instance.
    /// </summary>
    [Category("Auto Scheduler Options")]
    [DisplayName("Update Jobs Interval")]
    [Description("Retrives newly created Auto Scheduler jobs at the interval provided (minutes).")]
    public int ASUpdateJobs { get; set; }

    /// <summary>
    /// Category and DisplayName have no visible effect while Browsable(false) hides the property;
    /// the same holds for VerboseLogging and UseChartWizard.
    /// </summary>
    [Category("View Options")]
    [DisplayName("Smart Filtering")]
    [Browsable(false)]
    public bool SmartFiltering { get; set; }

    [Category("Connection Options")]
    [DisplayName("Special Character Support")]
    public bool SpecialCharacterSupport { get; set; }

    /// <summary>
    /// The empty Description leaves the browser's description panel blank for this option.
    /// </summary>
    [Category("Connection Options")]
    [DisplayName("Use Brackets (Special Character Support)")]
    [Description("")]
    public bool SCSBrackets { get; set; }

    [Category("Options")]
    [DisplayName("Verbose Logging")]
    [Browsable(false)]
    public bool VerboseLogging { get; set; }

    [Category("Connection Options")]
    [DisplayName("NLS Dates")]
    [Description("When enabled this option will change the date format for any applied date filter to YYYY-MM-DD.")]
    public bool NLSDates { get; set; }

    [Category("Connection Options")]
    [DisplayName("Persistent Connection")]
    [Description("When enabled allows VDM to maintain an open database connection.  When disabled VDM will close the database connection after 5 minutes of inactivity.")]
    public bool PersistentConnection { get; set; }

    /// <summary>
    /// Stored as given with no range check; a new instance starts at 0.
    /// </summary>
    [Category("Connection Options")]
    [DisplayName("Max List Size")]
    [Description("The maximum list size that VDM will allow before breaking a filtered list into sub queries.")]
    public int MaxListSize { get; set; }

    /// <summary>
    /// Each Folder Locations property below follows one pattern: the getter returns the raw backing
    /// field, and the setter writes the expanded path to the matching non-Raw property before
    /// storing the raw text.
    /// </summary>
    [Category("Folder Locations")]
    [DisplayName("Views")]
    [Description("The default location for View files.")]
    public string DefaultViewDirectoryRaw
    {
        get
        {
            return _defaultViewDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            DefaultViewDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            // Storing the raw text after expansion means the getter always hands back what was
            // assigned, so saving and reloading the settings keeps any %NAME% tokens intact.
            _defaultViewDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Favorite Tables")]
    public string FavoriteTablesDirectoryRaw
    {
        get
        {
            return _favoriteTablesDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            FavoriteTablesDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _favoriteTablesDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Dashboards")]
    [Description("The default location for Dashboard files.")]
    public string DefaultDashboardDirectoryRaw
    {
        get
        {
            return _defaultDashboardDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            DefaultDashboardDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _defaultDashboardDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Formulas")]
    [Description("The default location for Formulas/Expressions.")]
    public string DefaultFormulasDirectoryRaw
    {
        get
        {
            return _defaultFormulasDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            DefaultFormulasDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _defaultFormulasDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Formats")]
    [Description("The default location for historical formats.")]
    public string DefaultFormatDirectoryRaw
    {
        get
        {
            return _defaultFormatDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            DefaultFormatDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _defaultFormatDirectoryRaw = value ?? string.Empty;
        }
    }

    /// <summary>
    /// AutoSchedulerDirectory, the expanded result, is the value to read when a real folder path is
    /// needed; this property returns the unexpanded text.
    /// </summary>
    [Category("Folder Locations")]
    [DisplayName("Auto Scheduler")]
    [Description("The default location for Auto Scheduler jobs.")]
    public string AutoSchedulerDirectoryRaw
    {
        get
        {
            return _autoSchedulerDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            AutoSchedulerDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _autoSchedulerDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Linking")]
    [Description("The default location for historical links.")]
    public string LinkingDirectoryRaw
    {
        get
        {
            return _linkingDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            LinkingDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _linkingDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Lists")]
    [Description("The default location for List files.")]
    public string ListsDirectoryRaw
    {
        get
        {
            return _listsDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            ListsDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _listsDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Profiles")]
    [Description("The default location for Connection/Email profiles.")]
    public string ProfilesDirectoryRaw
    {
        get
        {
            return _profilesDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            ProfilesDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _profilesDirectoryRaw = value ?? string.Empty;
        }
    }

    [Category("Folder Locations")]
    [DisplayName("Logs")]
    [Description("The default location for Log files.")]
    public string LogsDirectoryRaw
    {
        get
        {
            return _logsDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            LogsDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _logsDirectoryRaw = value ?? string.Empty;
        }
    }
    [Category("Folder Locations")]
    [DisplayName("Templates")]
    [Description("The default location for Templates.")]
    public string TemplatesDirectoryRaw
    {
        get
        {
            return _templatesDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            TemplatesDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _templatesDirectoryRaw = value ?? string.Empty;
        }
    }
    [Category("Folder Locations")]
    [DisplayName("Command Tables")]
    [Description("The default location for Command Tables.")]
    public string CommandTablesDirectoryRaw
    {
        get
        {
            return _commandTablesDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            CommandTablesDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _commandTablesDirectoryRaw = value ?? string.Empty;
        }
    }


    [Category("Folder Locations")]
    [DisplayName("Maps")]
    [Description("The default location for Map files.")]
    public string MapsDirectoryRaw
    {
        get
        {
            return _mapsDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            MapsDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _mapsDirectoryRaw = value ?? string.Empty;
        }
    }

    /// <summary>
    /// The raw text returned here may still contain %NAME% tokens; UpdatesDirectory holds the
    /// expanded path.
    /// </summary>
    [Category("Folder Locations")]
    [DisplayName("Updates")]
    [Description("The default local path that VDM will scan for new releases and updates when updating via an online connection is not available.")]
    public string UpdatesDirectoryRaw
    {
        get
        {
            return _updatesDirectoryRaw;
        }
        set
        {
            // Expand environment variables but store the raw (unexpanded) string
            UpdatesDirectory = Environment.ExpandEnvironmentVariables(value ?? string.Empty);
            _updatesDirectoryRaw = value ?? string.Empty;
        }
    }

    /// <summary>
    /// CSG and CSS are independent flags; setting one does not change the other, and both start
    /// false.
    /// </summary>
    [Category("View Options")]
    [DisplayName("Client Side Grouping")]
    [Description("When enabled VDM will default new Views to use Client Side Grouping.  Client Side Grouping enables VDM to complete all grouping and summaries, defined on the FSGS tab, within VDM.  When Client Side Grouping is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.")]
    public bool CSG { get; set; }

    [Category("View Options")]
    [DisplayName("Client Side Sorting")]
    [Description("When enabled VDM will default new Views to use Client Side Sorting.  Client Side Sorting enables VDM to complete all sorting, defined on the FSGS tab, within VDM.  When Client Side Sorting is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.")]
    public bool CSS { get; set; }

    [Category("Finished Reports Options")]
    [DisplayName("Use Chart Wizard")]
    [Description("Enables use of the Legacy Chart wizard inside of Finished Reports.")]
    [Browsable(false)]
    public bool UseChartWizard { get; set; }

    /// <summary>
    /// Neither the description nor this class gives a unit for this delay; it starts at 0.
    /// </summary>
    [Category("Connection Options")]
    [DisplayName("Query Delay")]
    [Description("Adds a delay between queries.  This option is usefull when some databases can't handle multiple queries one after another very quickly.  For example, two parameters using Dynamic Queries are queried back to back.")]
    public int QueryDelay { get; set; }

    /// <summary>
    /// Minutes per its description; like the other int options, it starts at 0 because the
    /// constructor does not set it.
    /// </summary>
    [Category("Connection Options")]
    [DisplayName("Idle Timeout (Persistent Connection Disabled)")]
    [Description("Connection will timeout after the specified durration (minutes) if Persistent Connection is disabled.")]
    public int IdleTimeOut { get; set; }

    /// <summary>
    /// Has no initializer, so it keeps the default value for License until assigned; it is hidden
    /// from the browser.
    /// </summary>
    [Browsable(false)]
    public License VDMLicense { get; set; }

    /// <summary>
    /// Hidden flag that starts false and is only stored here.
    /// </summary>
    [Browsable(false)]
    public bool DisplayCommunity { get; set; }
}
