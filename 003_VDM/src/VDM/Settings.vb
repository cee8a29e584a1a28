' Holds the application's settings as one object that a property grid can show and edit. Category,
' DisplayName and Description attributes drive the grid layout, and Browsable(False) members stay
' hidden. Folder settings come in pairs: each ...Raw property keeps the text as typed, which may
' contain %VARIABLE% tokens, and its setter writes the expanded path into a matching public field
' that other code reads directly. The constructor picks a product folder name from
' Application.ProductName and sets defaults through the backing fields, so the expanded fields
' stay Nothing until a Raw setter runs. Option Compare Text makes the product-name matches
' case-insensitive, and Clone returns a shallow copy.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Reflection

Namespace VDM
''' <summary>
''' Mixes grid-visible settings, hidden run-time flags and plain public fields. Adding a visible
''' setting only needs a property with the grid attributes; hiding one needs Browsable(False).
''' </summary>
Public Class Settings
    ''' <summary>
    ''' A public field rather than a property, so it never appears in the property grid. The
    ''' constructor does not assign it, so it is Nothing on a new instance and a caller must create
    ''' the list before adding to it.
    ''' </summary>
    Public TempModelNames As List(Of String)

    Private _specialchar As String
    Private _connectionTimeOut As Integer
    ''' <summary>
    ''' Chosen once in the constructor and placed between the Documents path and each default
    ''' subfolder. Unlike the MyDoc, ProgramData and AppData getters, it is not recomputed on later
    ''' reads.
    ''' </summary>
    Private _productFolder As String
    ''' <summary>
    ''' Set by the constructor to the bare Documents folder, without the product subfolder that the
    ''' MyDoc getter appends. Every default path is built from this field plus "\" and
    ''' _productFolder.
    ''' </summary>
    Private _myDoc As String
    Private _appData As String
    Private _programData As String
    Private _serviceSetting As Boolean

    ''' <summary>
    ''' Backing fields for the ...Raw properties. They keep the unexpanded text, so a token such as
    ''' %USERPROFILE% survives a round trip through the getter, while the paired public field near
    ''' the end of the class holds the expanded form.
    ''' </summary>
    Private _view As String
    Private _dashboard As String
    Private _formula As String
    Private _format As String
    Private _autoscheduler As String
    Private _linking As String
    Private _lists As String
    Private _profiles As String
    Private _logs As String
    Private _maps As String
    Private _favtables As String
    Private _updates As String
    Private _templates As String
    Private _commandtables As String
    Private _bridgITHistory As String
    Private _insightsloc As String
    Private _insightslayoutloc As String
    Private _defaultlayout As String
    Private _CalendarLocation As String
    Private _ServiceCalendarLocation As String

    ''' <summary>
    ''' Computed on every read from Application.ProductName, so the result follows the running
    ''' executable, not anything assigned through the setter. With product name "JalleRia" it returns
    ''' the Documents folder plus "\JalleRia"; any unmatched name gives the Documents folder plus
    ''' "\VDM".
    ''' </summary>
    <Browsable(False)>
    Public Property MyDoc As String
        Set(value As String)
            _myDoc = value
        End Set
        Get
            Dim value As String = ""
            ' Under Option Compare Text these Case strings match regardless of letter case. A
            ' product name that differs only in case from a listed one still selects that folder.
            Select Case Application.ProductName
                Case "BridgIT_IR"
                    value = "BridgIT_IR"
                Case "JalleRia"
                    value = "JalleRia"
                Case Else
                    value = "VDM"
            End Select
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\" & value
        End Get
    End Property

    ''' <summary>
    ''' Uses the same product-name selection as MyDoc, computed afresh on each read, but rooted in
    ''' the machine-wide CommonApplicationData folder. For example, an unmatched product name yields
    ''' that folder plus "\VDM".
    ''' </summary>
    <Browsable(False)>
    Public Property ProgramData As String
        Set(value As String)
            _programData = value
        End Set
        Get
            Dim value As String = ""
            Select Case Application.ProductName
                Case "BridgIT_IR"
                    value = "BridgIT_IR"
                Case "JalleRia"
                    value = "JalleRia"
                Case Else
                    value = "VDM"
            End Select
            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & value
        End Get
    End Property

    ''' <summary>
    ''' Returns the per-user ApplicationData folder plus the product folder name. It is computed on
    ''' each read with the same case-insensitive match as MyDoc and ProgramData, and any name not
    ''' listed falls through to "VDM".
    ''' </summary>
    <Browsable(False)>
    Public Property AppData As String
        Set(value As String)
            _appData = value
        End Set
        Get
            Dim value As String = ""
            Select Case Application.ProductName
                Case "BridgIT_IR"
                    value = "BridgIT_IR"
                Case "JalleRia"
                    value = "JalleRia"
                Case Else
                    value = "VDM"
            End Select
            Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & value
        End Get
    End Property

    'FILE LOCATION FILE SETTINGS
#Region "Folder Locations"

    ''' <summary>
    ''' Every ...Raw folder property follows this pattern. The getter returns the text as entered;
    ''' the setter first expands environment variables into the paired public field and only then
    ''' stores the raw text. Example: setting "%USERPROFILE%\Views" keeps that exact string here,
    ''' while DefaultViewDirectory receives the path with the variable replaced. A variable that is
    ''' not defined is left in the text unchanged.
    ''' </summary>
    <Category("Folder Locations"), Description("The default location for View files."), DisplayName("Views"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property DefaultViewDirectoryRaw As String
        Get
            Return _view
        End Get
        Set(value As String)
            ' The expansion runs before the raw field is written. A Nothing value, which
            ' ExpandEnvironmentVariables rejects with ArgumentNullException, therefore leaves both
            ' the raw and the expanded value as they were.
            DefaultViewDirectory = Environment.ExpandEnvironmentVariables(value)
            _view = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike its neighbours, this property has no Editor attribute, so the grid offers only plain
    ''' text entry for it. Its expanded value goes to FavoriteTablesDirectory.
    ''' </summary>
    <Category("Folder Locations"), Description("The default location for Favorite Tables"), DisplayName("Favorite Tables")>
    Public Property FavoriteTablesDirectoryRaw As String
        Get
            Return _favtables
        End Get
        Set(value As String)
            FavoriteTablesDirectory = Environment.ExpandEnvironmentVariables(value)
            _favtables = value
        End Set
    End Property
    ''' <summary>
    ''' Default raw value is the Dashboards subfolder of the product folder under Documents. The
    ''' Templates setting starts with this same path.
    ''' </summary>
    <Category("Folder Locations"), Description("The default location for Dashboard files."), DisplayName("Dashboards"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property DefaultDashboardDirectoryRaw As String
        Get
            Return _dashboard
        End Get
        Set(value As String)
            DefaultDashboardDirectory = Environment.ExpandEnvironmentVariables(value)
            _dashboard = value
        End Set
    End Property
    <Category("Folder Locations"), Description("The default location for Formulas/Expressions."), DisplayName("Formulas"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property DefaultFormulasDirectoryRaw As String
        Get
            Return _formula
        End Get
        Set(value As String)
            DefaultFormulasDirectory = Environment.ExpandEnvironmentVariables(value)
            _formula = value
        End Set
    End Property

    <Category("Folder Locations"), Description("The default location for historical formats."), DisplayName("Formats"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property DefaultFormatDirectoryRaw As String
        Get
            Return _format
        End Get
        Set(value As String)
            DefaultFormatDirectory = Environment.ExpandEnvironmentVariables(value)
            _format = value
        End Set
    End Property
    <Category("Folder Locations"), Description("The default location for Auto Scheduler jobs."), DisplayName("Auto Scheduler"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property AutoSchedulerDirectoryRaw As String
        Get
            Return _autoscheduler
        End Get
        Set(value As String)
            AutoSchedulerDirectory = Environment.ExpandEnvironmentVariables(value)
            _autoscheduler = value
        End Set
    End Property

    <Category("Folder Locations"), Description("The default location for historical links."), DisplayName("Linking"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property LinkingDirectoryRaw As String
        Get
            Return _linking
        End Get
        Set(value As String)
            LinkingDirectory = Environment.ExpandEnvironmentVariables(value)
            _linking = value
        End Set
    End Property

    <Category("Folder Locations"), Description("The default location for List files."), DisplayName("Lists"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property ListsDirectoryRaw As String
        Get
            Return _lists
        End Get
        Set(value As String)
            ListsDirectory = Environment.ExpandEnvironmentVariables(value)
            _lists = value
        End Set
    End Property
    ''' <summary>
    ''' Default raw value is the Profiles subfolder under Documents. The Command Tables setting
    ''' starts with this same path.
    ''' </summary>
    <Category("Folder Locations"), Description("The default location for Connection/Email profiles."), DisplayName("Profiles"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property ProfilesDirectoryRaw As String
        Get
            Return _profiles
        End Get
        Set(value As String)
            ProfilesDirectory = Environment.ExpandEnvironmentVariables(value)
            _profiles = value
        End Set
    End Property
    <Category("Folder Locations"), Description("The default location for Log files."), DisplayName("Logs"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property LogsDirectoryRaw As String
        Get
            Return _logs
        End Get
        Set(value As String)
            LogsDirectory = Environment.ExpandEnvironmentVariables(value)
            _logs = value
        End Set
    End Property
    ''' <summary>
    ''' The constructor points this at the Dashboards folder, so until it is changed, templates and
    ''' dashboards resolve to one directory.
    ''' </summary>
    <Category("Folder Locations"), Description("The default location for Templates."), DisplayName("Templates"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property TemplatesDirectoryRaw As String
        Get
            Return _templates
        End Get
        Set(value As String)
            TemplatesDirectory = Environment.ExpandEnvironmentVariables(value)
            _templates = value
        End Set
    End Property
    <Category("Folder Locations"), Description("The default location for Bridgit AI chat history."), DisplayName("Bridgit AI"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property BridgitChatHistoryDirectoryRaw As String
        Get
            Return _bridgITHistory
        End Get
        Set(value As String)
            BridgitChatHistoryDirectory = Environment.ExpandEnvironmentVariables(value)
            _bridgITHistory = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor points this at the Profiles folder, so until it is changed, command tables
    ''' and profiles resolve to one directory.
    ''' </summary>
    <Category("Folder Locations"), Description("The default location for Command Tables."), DisplayName("Command Tables"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property CommandTablesDirectoryRaw As String
        Get
            Return _commandtables
        End Get
        Set(value As String)
            CommandTablesDirectory = Environment.ExpandEnvironmentVariables(value)
            _commandtables = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the grid by BrowsableAttribute(False), yet its setter still expands the value.
    ''' Code that assigns MapsDirectoryRaw therefore still fills MapsDirectory.
    ''' </summary>
    <Category("Folder Locations"), Description("The default location for Map files."), BrowsableAttribute(False), DisplayName("Maps"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property MapsDirectoryRaw As String
        Get
            Return _maps
        End Get
        Set(value As String)
            MapsDirectory = Environment.ExpandEnvironmentVariables(value)
            _maps = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the grid. Unlike the other folder settings, the constructor does not point it at
    ''' a Documents subfolder.
    ''' </summary>
    <Category("Folder Locations"), Browsable(False), Description("The default local path that VDM will scan for new releases and updates when updating via an online connection is not available."), DisplayName("Updates"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))>
    Public Property UpdatesDirectoryRaw As String
        Get
            Return _updates
        End Get
        Set(value As String)
            UpdatesDirectory = Environment.ExpandEnvironmentVariables(value)
            _updates = value
        End Set
    End Property
#End Region


    'Insight
#Region "Insights"
    ''' <summary>
    ''' An auto-property with no constructor assignment, so it starts as False.
    ''' </summary>
    <Category("Insights"), DisplayName("Launch on Load"), Description("When enabled, Insights will load by default.")> Public Property LoadInsights As Boolean
    ''' <summary>
    ''' The list of choices comes from the InsightLayouts converter. The constructor's default is
    ''' the bare relative text "\Insights\Default.ilyt", not joined to any folder. Whatever is
    ''' chosen is expanded into DefaultInsightsLayoutFile, as with the folder properties.
    ''' </summary>
    <Category("Insights"), DisplayName("Default Layout"), TypeConverter(GetType(InsightLayouts)), Description("The default layout for insights.  Each user will see this layout when opening Insights.")> Public Property DefaultInsightsLayoutFileRaw As String
        Get
            Return _defaultlayout
        End Get
        Set(value As String)
            DefaultInsightsLayoutFile = Environment.ExpandEnvironmentVariables(value)
            _defaultlayout = value
        End Set
    End Property
    ''' <summary>
    ''' The constructor sets this to 1.
    ''' </summary>
    <Category("Insights"), Description("The number of pages allowed to be in memory. Previous pages will be cleared in the order they were opened. " & " If 0 is entered, previous pages will not be cleared."), DisplayName("Insight Pages")> Public Property InsightPages As Integer
    ''' <summary>
    ''' Hidden, with no constructor assignment, so it starts as False.
    ''' </summary>
    <Browsable(False)> Public Property LoadingOptions As Boolean
    ''' <summary>
    ''' Defaults to the Insights subfolder of the product folder under Documents. Its expanded form
    ''' goes to InsightsDirectory.
    ''' </summary>
    <Category("Insights"), Description("The data location for Insights."), DisplayName("Data Location"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))> Public Property InsightsDirectoryRaw As String
        Get
            Return _insightsloc
        End Get
        Set(value As String)
            InsightsDirectory = Environment.ExpandEnvironmentVariables(value)
            _insightsloc = value
        End Set
    End Property
    ''' <summary>
    ''' The raw default is the product folder itself with a trailing backslash, for example
    ''' &lt;Documents&gt;\VDM\. This is because the constructor's second assignment replaces the
    ''' Insights subfolder it set first.
    ''' </summary>
    <Category("Insights"), Description("The default layout location for Insights."), DisplayName("Layout Location"), Editor(GetType(FolderSelectionEditor), GetType(UITypeEditor))> Public Property InsightsLayoutDirectoryRaw As String
        Get
            Return _insightslayoutloc
        End Get
        Set(value As String)
            InsightsLayoutDirectory = Environment.ExpandEnvironmentVariables(value)
            _insightslayoutloc = value
        End Set
    End Property
#End Region


    'LOGGING
#Region "Logging"
    ''' <summary>
    ''' The constructor sets this explicitly to False. WriteHeartBeat below has no assignment and
    ''' also starts as False.
    ''' </summary>
    <Category("Logging"), Description("When enabled, logs will also be written to Windows Event Logs."), DisplayName("Write to Event Logs")> Public Property WriteLogsToEvents As Boolean

    <Category("Logging"), DisplayName("Write Heartbeats to Logs"), Description("When enabled, connection heartbeats will be written to logs.")> Public Property WriteHeartBeat As Boolean
#End Region

    'SCHEDULER
#Region "Scheduler"

    ''' <summary>
    ''' Choices come from the SchedulerProfiles converter. There is no constructor default, so the
    ''' value starts as Nothing.
    ''' </summary>
    <Category("Scheduler"), Description("The SQL connection profile used when ""Use SQL Database"" is enabled."), DisplayName("SQL Connection"), TypeConverter(GetType(SchedulerProfiles))> Public Property SchedulerConnection As String
    ''' <summary>
    ''' Hidden; the constructor sets 60 days.
    ''' </summary>
    <Category("Scheduler Service"), Description("The number of days to keep historical scheduler data(Failed Jobs/Completed Runtimes)."), DisplayName("Historical Data"), Browsable(False)> Public Property SchedulerHistoricalDataRetention As Integer
    <Category("Scheduler"), DisplayName("Show Service Commands"), Description("When enabled, the command sent to execute the scheduled jobs will be displayed.")> Public Property ShowServiceCommands As Boolean
    ''' <summary>
    ''' The constructor sets this to False, so by default the scheduler relies on the calendar
    ''' folder below.
    ''' </summary>
    <Category("Scheduler"), DisplayName("Use SQL Database"), Description("When enabled, the scheduler will use the selected SQL connection for all scheduled jobs instead of a CALENDAR text file.")> Public Property SchedulerUseSQL As Boolean
    ''' <summary>
    ''' The raw default is the product folder under Documents with a trailing backslash. Each
    ''' assignment also expands the value into the public CalendarLocation field.
    ''' </summary>
    <Category("Scheduler"), Browsable(True), EditorAttribute(GetType(FolderSelectionEditor), GetType(UITypeEditor)), Description("If ""Use SQL Database"" is disabled, this is the location the scheduler will look for the CALENDAR file."), DisplayName("Calendar Location")> Public Property CalendarLocationRaw As String
        Get
            Return _CalendarLocation
        End Get
        Set(value As String)
            CalendarLocation = Environment.ExpandEnvironmentVariables(value)
            _CalendarLocation = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' A hidden counterpart with its own backing field, so grid edits to CalendarLocationRaw do not
    ''' change it. It starts with the same path and is expanded into ServiceCalendarLocation.
    ''' </summary>
    <Category("Scheduler Service"), Browsable(False), EditorAttribute(GetType(FolderSelectionEditor), GetType(UITypeEditor)), Description("If ""Use SQL Database"" is disabled, this is the location the scheduler service will look for the CALENDAR file."), DisplayName("Calendar Location")> Public Property ServiceCalendarlocationRaw As String
        Get
            Return _ServiceCalendarLocation
        End Get
        Set(value As String)
            ServiceCalendarLocation = Environment.ExpandEnvironmentVariables(value)
            _ServiceCalendarLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden; choices come from ConProfiles, and with no constructor default it starts as Nothing.
    ''' </summary>
    <Browsable(False), TypeConverter(GetType(ConProfiles)), Description("This is the default connection that will be used when the Scheduler Service is executing the Scheduled Executions."), Category("Scheduler Service"), DisplayName("Default Connection")> Public Property ServiceDefaultConnection As String
    ''' <summary>
    ''' The constructor assigns True to this in two places, so it starts enabled.
    ''' </summary>
    <Description("When enabled, Scheduler Service will log every time the timer ticks."), Browsable(False), DisplayName("Enable Timer Logs"), Category("Scheduler Service")> Public Property EnableServiceTimerLogging As Boolean

    ''' <summary>
    ''' Besides storing the flag, the setter changes at run time which grid entries are visible. It
    ''' does this by rewriting the BrowsableAttribute instances of five properties.
    ''' </summary>
    <Browsable(False)>
    Public Property ServiceSetting As Boolean
        Get
            Return _serviceSetting
        End Get
        Set(value As Boolean)
            ' The value is stored before the reflection steps, so the getter reports the new value
            ' even if a later step throws.
            _serviceSetting = value
            ' Descriptors are taken from TypeDescriptor for the type, not for this instance. The
            ' BrowsableAttribute objects reached here are therefore tied to the Settings type as a
            ' whole, and a change affects how every Settings object appears in a grid.
            Dim descriptor1 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())("")
            Dim attribute1 As BrowsableAttribute = CType(descriptor1.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            ' BrowsableAttribute exposes its flag only as a read-only property. Writing a
            ' non-public instance field through FieldInfo is the route this code takes to change
            ' visibility after the attribute has been created.
            Dim field1 As FieldInfo = attribute1.GetType().GetField("", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim descriptor2 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())("")
            Dim attribute2 As BrowsableAttribute = CType(descriptor2.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim field2 As FieldInfo = attribute2.GetType().GetField("", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim descriptor3 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())("")
            Dim attribute3 As BrowsableAttribute = CType(descriptor3.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim field3 As FieldInfo = attribute3.GetType().GetField("", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim descriptor4 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())("")
            Dim attribute4 As BrowsableAttribute = CType(descriptor4.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim field4 As FieldInfo = attribute4.GetType().GetField("", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim descriptor5 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())("")
            Dim attribute5 As BrowsableAttribute = CType(descriptor5.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim field5 As FieldInfo = attribute5.GetType().GetField("", BindingFlags.Instance Or BindingFlags.NonPublic)
            ' The two branches mirror each other: descriptors 1, 2, 3 and 5 take the new value and
            ' descriptor 4 takes the opposite. Example: setting True makes 1, 2, 3 and 5 browsable
            ' and hides 4, while False does the reverse.
            Select Case _serviceSetting
                Case False
                    field1.SetValue(attribute1, False)
                    field2.SetValue(attribute2, False)
                    field3.SetValue(attribute3, False)
                    field5.SetValue(attribute5, False)
                    field4.SetValue(attribute4, True)
                Case True
                    field1.SetValue(attribute1, True)
                    field2.SetValue(attribute2, True)
                    field3.SetValue(attribute3, True)
                    field5.SetValue(attribute5, True)
                    field4.SetValue(attribute4, False)
            End Select
        End Set
    End Property

    'CONNECTION OPTIONS
#Region "Connection Options"
    ''' <summary>
    ''' The constructor sets this to True. When it is False, the IdleTimeOut value governs closing
    ''' the connection.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Persistent Connection"), Description("When enabled allows VDM to maintain an open database connection.  When disabled VDM will close the database connection after 5 minutes of inactivity.")> Public Property PersistentConnection As Boolean
    ''' <summary>
    ''' Both this and SCSBrackets start as False in the constructor.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Special Character Support"), Description("When enabled, surrounds all tables and field with quotes.")> Public Property SpecialCharacterSupport As Boolean
    <Category("Connection Options"), DisplayName("Use Brackets (Special Character Support)"), Description("When enabled, Brackets will be used instead of quotes for Special Character Support.")> Public Property SCSBrackets As Boolean

    ''' <summary>
    ''' Hidden; the constructor sets False.
    ''' </summary>
    <Category("Connection Options"), Description("Loads all available connection profiles to Tables and Fields automatically on startup.  If disabled, a single connection will need to be opened (if a Default Connection is set, the Default Connection will be opened."), DisplayName("Load All Connections"), Browsable(False)> Public Property LoadAllConnections As Boolean
    ''' <summary>
    ''' The constructor sets 5.
    ''' </summary>
    <Category("Connection Options"), Description("If persistent connection is enabled, Heartbeat Duration is the duration between each heartbeat tick (in minutes)."), DisplayName("Heartbeat Duration")> Public Property HeartbeatDuration As Integer
    ''' <summary>
    ''' The constructor sets 5 attempts.
    ''' </summary>
    <Category("Connection Options"), Description("The amount of times the connection will attempt to re-open if the connection has failed."), DisplayName("Connection Attempt Limit")> Public Property ConnectionAttemptLimit As Integer
    ''' <summary>
    ''' Choices come from the ConProfiles converter. There is no constructor default, so it starts
    ''' as Nothing.
    ''' </summary>
    <Category("Connection Options"), Description("If Load All Connections is disabled, this connection will be automatically opened on launch."), DisplayName("Default Connection"), TypeConverter(GetType(ConProfiles))> Public Property DefaultConnection As String
    ''' <summary>
    ''' The constructor sets True.
    ''' </summary>
    <Category("Connection Options"), DisplayName("NLS Dates"), Description("When enabled this option will change the date format for any applied date filter to YYYY-MM-DD.")> Public Property NLSDates As Boolean
    ''' <summary>
    ''' The constructor sets 5.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Idle Timeout (Persistent Connection Disabled)"), Description("Connection will timeout after the specified durration (minutes) if Persistent Connection is disabled.")> Public Property IdleTimeOut As Integer
    ''' <summary>
    ''' The constructor sets 0, meaning no added delay.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Query Delay"), Description("Adds a delay between queries.  This option is usefull when some databases can't handle multiple queries one after another very quickly.  For example, two parameters using Dynamic Queries are queried back to back.")> Public Property QueryDelay As Integer
    ''' <summary>
    ''' The constructor sets 1000.
    ''' </summary>
    <Category("Connection Options"), DisplayName("Max List Size"), Description("The maximum list size that VDM will allow before breaking a filtered list into sub queries.")> Public Property MaxListSize As Integer

#End Region


    'VIEW OPTIONS
#Region "View Options"
    ''' <summary>
    ''' Both CSG and CSS start as True in the constructor, so new Views default to client-side
    ''' grouping and sorting.
    ''' </summary>
    <Category("View Options"), DisplayName("Client Side Grouping"), Description("When enabled VDM will default new Views to use Client Side Grouping.  Client Side Grouping enables VDM to complete all grouping and summaries, defined on the FSGS tab, within VDM.  When Client Side Grouping is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.")> Public Property CSG As Boolean
    <Category("View Options"), DisplayName("Client Side Sorting"), Description("When enabled VDM will default new Views to use Client Side Sorting.  Client Side Sorting enables VDM to complete all sorting, defined on the FSGS tab, within VDM.  When Client Side Sorting is disabled all grouping and summaries, defined on the FSGS tab, will be completed on the server/database side.")> Public Property CSS As Boolean
    ''' <summary>
    ''' Hidden; the constructor sets True.
    ''' </summary>
    <Category("View Options"), DisplayName("Smart Filtering"), Browsable(False)> Public Property SmartFiltering As Boolean
    ''' <summary>
    ''' No constructor assignment, so it starts as False.
    ''' </summary>
    <Category("View Options"), DisplayName("Best Fit On Search"), Description("When enabled, by default the columns will ""Best Fit"" based on their size.")> Public Property BestFitAllOnSearch As Boolean
    ''' <summary>
    ''' The constructor sets False.
    ''' </summary>
    <Category("View Options"), DisplayName("Embedded Command Tables"), Description("When enabled, command tables are embedded into the view file.")> Public Property EmbeddedCommandTables As Boolean

#End Region

    'VDM COMPANY SETTINGS
#Region "Options"
    ''' <summary>
    ''' Hidden; the constructor sets True.
    ''' </summary>
    <Category("Options"), DisplayName("Verbose Logging"), Browsable(False)> Public Property VerboseLogging As Boolean
    ''' <summary>
    ''' The constructor starts this as an empty string rather than Nothing.
    ''' </summary>
    <Category("Options"), Description("Your unique ID provided with your registration information."), DisplayName("Company ID")> Public Property CompanyID As String
#End Region

    'FINISHED REPORTING

#Region "Finished Reports"
    ''' <summary>
    ''' Choices come from the FRPivotorCrossTab converter. The constructor default is "Crosstab".
    ''' </summary>
    <Category("Finished Reports"), DisplayName("Pivot or Crosstab"), Description("Changes the default control used inside of Finished Reports."), TypeConverter(GetType(FRPivotorCrossTab))> Public Property FinishedReportingPivotOrCrossTab As String
    ''' <summary>
    ''' No constructor assignment, so it starts as False.
    ''' </summary>
    <Category("Finished Reports"), DisplayName("Allow Open With No Data"), Description("When enabled, Finished Reports will be allowed to open with or without data.")> Public Property AllowFinishedReportingNoData As Boolean
    ''' <summary>
    ''' Hidden; the constructor sets True.
    ''' </summary>
    <Browsable(False), Category("Finished Reports Options"), DisplayName("Use Chart Wizard"), Description("Enables use of the Legacy Chart wizard inside of Finished Reports.")> Public Property UseChartWizard As Boolean
#End Region


    'MDS
#Region "MDS"
    ''' <summary>
    ''' Choices come from ConProfiles. The constructor starts it as an empty string rather than
    ''' Nothing.
    ''' </summary>
    <Category("MDS"), Description("This is the SQL connection that will be used for doing MDS queries as well as Database Files."), TypeConverter(GetType(ConProfiles)), DisplayName("SQL Database")> Public Property SQLDatabase As String
#End Region


    'LICENSE
    <Browsable(False)> Public Property VDMLicense As License
    ''' <summary>
    ''' These hidden members are changed outside the grid. UpdateAvailable, IsSiteLicense,
    ''' AutoComplete, InstallerID, Distributor, DisplayCommunity and Promotion have no constructor
    ''' assignment, so they start as False or Nothing.
    ''' </summary>
    <Browsable(False)> Public Property UpdateAvailable As Boolean
    <Browsable(False)> Public Property IsSiteLicense As Boolean
    <Browsable(False)> Public Property AutoComplete As Boolean
    <Browsable(False)> Public Property InstallerID As String
    <Browsable(False)> Public Property Distributor As String
    ''' <summary>
    ''' The constructor sets "Like mssql, #".
    ''' </summary>
    <Browsable(False)> Public Property AdvQueryFilterType As String
    ''' <summary>
    ''' Hidden despite its converter; the constructor sets "Within set".
    ''' </summary>
    <TypeConverter(GetType(MMOptions)), Browsable(False)> Public Property ManageMedOption As String
    ''' <summary>
    ''' The constructor sets MultipleDatabase to False and ImpliedandOption to True.
    ''' </summary>
    <Browsable(False)> Public Property MultipleDatabase As Boolean
    <Browsable(False)> Public Property ImpliedandOption As Boolean
    <Browsable(False)> Public Property DisplayCommunity As Boolean
    <Browsable(False)> Public Property Promotion As String

    ''' <summary>
    ''' Choices come from the OpenAPIEngine converter. The constructor starts it as an empty string.
    ''' </summary>
    <Category("NLQ"), DisplayName("Model"), Description("ID of the model to use."), TypeConverter(GetType(OpenAPIEngine))> Public Property Engine As String

    ''' <summary>
    ''' The constructor starts this as an empty string.
    ''' </summary>
    <Category("NLQ"), Description("Optional additional text to be sent in the prompt. This value can help define the types of responses you recieve.")> Public Property CTPrefix As String


    ''' <summary>
    ''' The constructor sets both prompt flags to True.
    ''' </summary>
    <Browsable(False)> Public Property OpenAIPrompt As Boolean
    <Browsable(False)> Public Property OpenBrigitAIPrompt As Boolean

#Region "Bridgit AI"


    ''' <summary>
    ''' The constructor sets 6.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Max Messages"), Description("The maximum number of messages in each chat.  The oldest message will be removed when sending a message, if the maximum has been reached.")> Public Property Bridgit_MaxMessages As Integer
    ''' <summary>
    ''' Edited through DynamicQueryPropertyEditor. The constructor default is a one-sentence
    ''' assistant instruction.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Disposition"), Description("The type of AI bot."), Editor(GetType(DynamicQueryPropertyEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property Bridgit_Content As String
    ''' <summary>
    ''' PasswordPropertyText masks the value only in the grid display. There is no constructor
    ''' assignment, so it starts as Nothing.
    ''' </summary>
    <Category("Bridgit AI"), PasswordPropertyText(True), Description("Your OpenAI secret key, Personal or organization."), DisplayName("API Key")> Public Property Bridgit_APIKey As String
    ''' <summary>
    ''' Choices come from the OpenAPIModels converter. The constructor supplies a default model ID.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Model"), Description("ID of the model to use. See the model endpoint compatibility table for details on which models work with the Chat API."), TypeConverter(GetType(OpenAPIModels))> Public Property Bridgit_model As String
    ''' <summary>
    ''' The constructor sets 0.2.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Temperature"), Description("What sampling temperature to use, between 0 and 2. Higher values like 0.8 will make the output more random, while lower values like 0.2 will make it more focused and deterministic." & "  We generally recommend altering this or top_p but not both.")> Public Property Bridgit_temperature As Decimal
    ''' <summary>
    ''' The constructor sets 1.
    ''' </summary>
    <Category("Bridgit AI"), Description("An alternative to sampling with temperature, called nucleus sampling, where the model considers the results of the tokens with top_p probability mass. So 0.1 means only the tokens comprising the top 10% probability mass are considered." & "  We generally recommend altering this or temperature but not both."), DisplayName("Top_P")> Public Property Bridgit_top_p As Decimal
    ''' <summary>
    ''' The constructor sets 1.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("N"), Description("How many chat completion choices to generate for each input message.")> Public Property Bridgit_n As Integer
    ''' <summary>
    ''' Hidden, with no constructor assignment, so it starts as Nothing.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Stop"), Description("Up to 4 sequences where the API will stop generating further tokens."), Browsable(False)> Public Property Bridgit_stop As String
    ''' <summary>
    ''' The constructor sets 2048.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Max_Tokens"), Description("The maximum number of tokens to generate in the chat completion." & "  The total length of input tokens and generated tokens is limited by the model's context length.")> Public Property Bridgit_max_tokens As Integer
    ''' <summary>
    ''' The constructor sets 0.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Presence_Penalty"), Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on whether they appear in the text so far, increasing the model's likelihood to talk about new topics.")> Public Property Bridgit_presence_penalty As Decimal
    ''' <summary>
    ''' The constructor does not assign this property, so it holds the Decimal default of 0.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Frequency_Penalty"), Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on their existing frequency in the text so far, decreasing the model's likelihood to repeat the same line verbatim.")> Public Property Bridgit_frequency_penalty As Decimal
    ''' <summary>
    ''' Hidden, with no constructor assignment. Bridgit_user below is the same, and both start as
    ''' Nothing.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Logit_Bias"), Description("Accepts a json object that maps tokens (specified by their token ID in the tokenizer) to an associated bias value from -100 to 100. Mathematically, the bias is added to the logits generated by the model prior to sampling. The exact effect will vary per model, but values between -1 and 1 should decrease or increase likelihood of selection; values like -100 or 100 should result in a ban or exclusive selection of the relevant token."), Browsable(False)> Public Property Bridgit_logit_bias As String
    <Category("Bridgit AI"), DisplayName("User"), Description("A unique identifier representing your end-user, which can help OpenAI to monitor and detect abuse."), Browsable(False)> Public Property Bridgit_user As String
#End Region


    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Value-type and string members are independent after
    ''' the copy, but TempModelNames and VDMLicense are shared, so changing the list or the License
    ''' object through the clone also changes the original.
    ''' </summary>
    Public Function Clone() As Settings
        Dim v As Settings = Me.MemberwiseClone
        Return v
    End Function
    ''' <summary>
    ''' Defaults are written straight into backing fields rather than through the Raw properties. As
    ''' a result, the expanded public fields stay Nothing after construction until something assigns
    ''' the matching Raw property.
    ''' </summary>
    Public Sub New()
        ' This is the same case-insensitive product-name match as the folder getters, resolved
        ' once here and kept in _productFolder.
        Select Case Application.ProductName
            Case "BridgIT_IR"
                _productFolder = "BridgIT_IR"
            Case "JalleRia"
                _productFolder = "JalleRia"
            Case Else
                _productFolder = "VDM"
        End Select
        ' These are the bare special folders; the default paths below add "\" and the product
        ' folder to _myDoc.
        _appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        _programData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        _myDoc = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        WriteLogsToEvents = False
        _connectionTimeOut = 0
        SpecialCharacterSupport = False
        SCSBrackets = False
        VerboseLogging = True
        CompanyID = ""
        MaxListSize = 1000
        ' Worked example: with Documents at <Documents> and an unmatched product name, this gives
        ' <Documents>\VDM\Views. The other defaults differ only in the last segment.
        _view = _myDoc + "\" + _productFolder + "\Views"
        _dashboard = _myDoc + "\" + _productFolder + "\Dashboards"
        _formula = _myDoc + "\" + _productFolder + "\Formulas"
        _format = _myDoc + "\" + _productFolder + "\Formats"
        _autoscheduler = _myDoc + "\" + _productFolder + "\AutoScheduler"
        _linking = _myDoc + "\" + _productFolder + "\Linking"
        _lists = _myDoc + "\" + _productFolder + "\Lists"
        _profiles = _myDoc + "\" + _productFolder + "\Profiles"
        _logs = _myDoc + "\" + _productFolder + "\Logs"
        _maps = _myDoc + "\" + _productFolder + "\Maps"
        _favtables = _myDoc + "\" + _productFolder + "\FavoriteTables"
        _templates = _myDoc + "\" + _productFolder + "\Dashboards"
        _commandtables = _myDoc + "\" + _productFolder + "\Profiles"
        _bridgITHistory = _myDoc + "\" + _productFolder + "\Bridgit History"
        _insightsloc = _myDoc + "\" + _productFolder + "\Insights"
        _insightslayoutloc = _myDoc + "\" + _productFolder + "\Insights"
        ' This overwrites the previous line, so the layout location default is the product folder
        ' with a trailing backslash.
        _insightslayoutloc = _myDoc + "\" + _productFolder + "\"
        ' A literal relative text that is not joined with _myDoc. It is stored raw, and
        ' DefaultInsightsLayoutFile stays Nothing until the property setter runs.
        _defaultlayout = "\Insights\Default.ilyt"
        InsightPages = 1
        ' A folder with a trailing backslash, not a file. The service calendar below starts with
        ' the same path.
        _CalendarLocation = _myDoc + "\" + _productFolder + "\"
        _updates = ""
        PersistentConnection = True
        NLSDates = True
        SmartFiltering = True
        CSG = True
        CSS = True
        UseChartWizard = True
        _specialchar = ""
        QueryDelay = 0
        IdleTimeOut = 5
        ' Each construction creates its own License, but Clone copies only the reference, so a
        ' clone shares this object.
        VDMLicense = New License
        MultipleDatabase = False
        SQLDatabase = ""
        LoadAllConnections = False
        HeartbeatDuration = 5
        ConnectionAttemptLimit = 5
        ' Stored as one literal string; nothing in this class splits or checks it.
        AdvQueryFilterType = "Like mssql, #"
        _ServiceCalendarLocation = _myDoc + "\" + _productFolder + "\"

        EnableServiceTimerLogging = True
        SchedulerUseSQL = False

        SchedulerHistoricalDataRetention = 60

        ManageMedOption = "Within set"
        EmbeddedCommandTables = False
        FinishedReportingPivotOrCrossTab = "Crosstab"

        'Open AI
        Me.Temperature = 0
        ' NLQ defaults: Temperature 0, Max_tokens 1000, Top_p 1, Best_of 1, N 1, penalties 0, and
        ' an empty API key and engine.
        Me.Max_tokens = 1000
        Me.Top_p = 1
        Me.Best_of = 1
        Frequency_penalty = 0
        Presence_penalty = 0
        Me.N = 1
        Me.APIKey = ""
        Me.Engine = ""
        Me.CTPrefix = ""
        Me.OpenAIPrompt = True
        Me.OpenBrigitAIPrompt = True


        'Bridgit AI
        EnableServiceTimerLogging = True
        ImpliedandOption = True
        ' Chat defaults: temperature 0.2, top_p 1, n 1, presence penalty 0.
        Bridgit_model = "gpt-3.5-turbo"
        Bridgit_temperature = 0.2D
        Bridgit_top_p = 1
        Bridgit_n = 1
        Bridgit_presence_penalty = 0
        Frequency_penalty = 0

        ' This is larger than the NLQ Max_tokens default of 1000 set above.
        Bridgit_max_tokens = 2048

        Bridgit_Content = "You are an AI assistant who is helpful to Vision Data Manager users."
        ' Together with Bridgit_Content, this is the last default the constructor sets.
        Bridgit_MaxMessages = 6
    End Sub
    ''' <summary>
    ''' Expanded paths. Each is written only by its matching ...Raw setter, which stores
    ''' Environment.ExpandEnvironmentVariables of the raw text. Being public fields, they are
    ''' neither shown in the grid nor kept in step if assigned directly.
    ''' </summary>
    Public DefaultViewDirectory As String
    Public DefaultDashboardDirectory As String
    Public DefaultFormulasDirectory As String
    Public DefaultFormatDirectory As String
    Public AutoSchedulerDirectory As String
    Public LinkingDirectory As String
    Public ListsDirectory As String
    Public ProfilesDirectory As String
    Public LogsDirectory As String
    Public MapsDirectory As String
    Public FavoriteTablesDirectory As String
    Public UpdatesDirectory As String
    Public TemplatesDirectory As String
    Public CommandTablesDirectory As String
    Public BridgitChatHistoryDirectory As String
    Public InsightsDirectory As String
    Public InsightsLayoutDirectory As String
    ''' <summary>
    ''' Filled by the DefaultInsightsLayoutFileRaw setter. It is a file path, unlike the folder
    ''' fields around it.
    ''' </summary>
    Public DefaultInsightsLayoutFile As String
    ''' <summary>
    ''' CalendarLocation and ServiceCalendarLocation are fed by two separate Raw properties, so they
    ''' can differ.
    ''' </summary>
    Public CalendarLocation As String
    Public ServiceCalendarLocation As String

#Region "NLQ"

    ''' <summary>
    ''' The constructor sets 0.
    ''' </summary>
    <Category("NLQ"), Description("What sampling temperature to use. Higher values means the model will take more risks. Try 0.9 for more creative applications, and 0 (argmax sampling) for ones with a well-defined answer." & "  We generally recommend altering this or top_p but not both.")> Public Property Temperature As Decimal
    ''' <summary>
    ''' The constructor sets 1000.
    ''' </summary>
    <Category("NLQ"), Description("The maximum number of tokens to generate in the completion." & "  The token count of your prompt plus max_tokens cannot exceed the model's context length. Most models have a context length of 2048 tokens (except for the newest models, which support 4096).")> Public Property Max_tokens As Integer
    ''' <summary>
    ''' The constructor sets 1.
    ''' </summary>
    <Category("NLQ"), Description("An alternative to sampling with temperature, called nucleus sampling, where the model considers the results of the tokens with top_p probability mass. So 0.1 means only the tokens comprising the top 10% probability mass are considered." & " We generally recommend altering this or temperature but not both.")> Public Property Top_p As Decimal
    ''' <summary>
    ''' The constructor assigns this 0 in two places, and Presence_penalty below also starts at 0.
    ''' </summary>
    <Category("NLQ"), Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on their existing frequency in the text so far, decreasing the model's likelihood to repeat the same line verbatim.")> Public Property Frequency_penalty As Decimal
    <Category("NLQ"), Description("Number between -2.0 and 2.0. Positive values penalize new tokens based on whether they appear in the text so far, increasing the model's likelihood to talk about new topics.")> Public Property Presence_penalty As Decimal
    ''' <summary>
    ''' The constructor sets 1. N below also starts at 1.
    ''' </summary>
    <Category("NLQ"), Description("Generates best_of completions server-side and returns the ""best"" (the one with the highest log probability per token). Results cannot be streamed. When used with n, best_of controls the number of candidate completions and n specifies how many to return – best_of must be greater than n.")> Public Property Best_of As Integer
    <Category("NLQ"), Description("How many completions to generate for each prompt.")> Public Property N As Integer
    ''' <summary>
    ''' Masked in the grid by PasswordPropertyText. The constructor starts it as an empty string.
    ''' </summary>
    <PasswordPropertyText(True), Category("NLQ"), Description("Your OpenAI secret key, Personal or organization.")> Public Property APIKey As String
#End Region
End Class

End Namespace
