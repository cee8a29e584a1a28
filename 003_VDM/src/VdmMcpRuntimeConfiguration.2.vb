' Builds a plain snapshot of application settings so later code can read paths, access levels,
' time zones and per-profile connection factories without consulting GlobalVars again. Capture is
' the builder: it reads GlobalVars.VDMSettings once and fills the properties. Then, for each
' distinct approved profile, it adds a connection factory and, when knowledge is shared, a
' knowledge snapshot. Email profiles, the SQL calendar factory and knowledge snapshots are
' captured only when their access option is on. The class is compiled only for .NET Core targets.
#If NETCOREAPP Then
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.IO
Imports System.Linq
Imports System.Text.Json

Friend NotInheritable Class VdmMcpRuntimeConfiguration
    Friend Property ViewRoot As String
    Friend Property ApplicationVersion As String
    Friend Property KnowledgeAccess As VdmMcpKnowledgeAccess
    Friend Property KnowledgeRoot As String
    Friend Property KnowledgeEmbeddingCalls As Boolean
    Friend Property KnowledgeEmbeddingApiKey As String = ""
    Friend Property KnowledgeEmbeddingModel As String = ""
    ''' <summary>
    ''' The flags are read from the environment when each instance is constructed, because property
    ''' initializers run in the constructor.
    ''' </summary>
    Friend Property KnowledgeRankingFlags As ReportBuilderFeatureFlags = ReportBuilderFeatureFlags.FromEnvironment()

    ''' <summary>
    ''' This is a view over KnowledgeAccess. True keeps any existing non-Off level and only raises
    ''' Off to Browse; false always sets Off.
    ''' </summary>
    Friend Property ShareKnowledge As Boolean
        Get
            Return KnowledgeAccess <> VdmMcpKnowledgeAccess.Off
        End Get
        Set(value As Boolean)
            If value Then
                If KnowledgeAccess = VdmMcpKnowledgeAccess.Off Then KnowledgeAccess = VdmMcpKnowledgeAccess.Browse
            Else
                KnowledgeAccess = VdmMcpKnowledgeAccess.Off
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keyed case-insensitively by profile name, and Capture fills it only when shareKnowledge is
    ''' true.
    ''' </summary>
    Friend Property KnowledgeSnapshots As New Dictionary(Of String, VdmMcpKnowledgeSnapshot)(StringComparer.OrdinalIgnoreCase)
    Friend Property ParameterLibraryRoot As String
    Friend Property ParameterLibraryAccess As VdmMcpLibraryAccess = VdmMcpLibraryAccess.Off
    Friend Property SchedulerAccess As VdmMcpSchedulerAccess = VdmMcpSchedulerAccess.Off
    Friend Property SchedulerJobRoot As String
    Friend Property SchedulerViewRoot As String
    Friend Property LogRoot As String
    Friend Property DiagnosticDirectory As String
    ''' <summary>
    ''' Capture also sets this to the local zone Id explicitly.
    ''' </summary>
    Friend Property LogTimeZone As String = TimeZoneInfo.Local.Id
    Friend Property SchedulerEmailProfiles As New List(Of VdmMcpSchedulerEmailProfile)
    Friend Property CalendarAccess As VdmMcpCalendarAccess = VdmMcpCalendarAccess.Off
    Friend Property CalendarUseSql As Boolean
    Friend Property CalendarFilePath As String
    Friend Property CalendarSqlFactory As Func(Of DbConnection)
    Friend Property CalendarTimeZone As String = TimeZoneInfo.Local.Id
    ''' <summary>
    ''' Each value builds a fresh DbConnection on every call rather than handing out a shared one.
    ''' </summary>
    Friend Property ConnectionFactories As New Dictionary(Of String, Func(Of DbConnection))(StringComparer.OrdinalIgnoreCase)

    Friend Shared Function Capture(approvedProfiles As IEnumerable(Of String),
                                    Optional libraryAccess As VdmMcpLibraryAccess = VdmMcpLibraryAccess.Off,
                                    Optional schedulerAccess As VdmMcpSchedulerAccess = VdmMcpSchedulerAccess.Off,
                                    Optional calendarAccess As VdmMcpCalendarAccess = VdmMcpCalendarAccess.Off,
                                    Optional shareKnowledge As Boolean = False) As VdmMcpRuntimeConfiguration
        ' These values are copied to locals because the fallback factory lambdas below use them
        ' later, at call time.
        Dim profilesDirectory = GlobalVars.VDMSettings.ProfilesDirectory
        Dim companyId = GlobalVars.VDMSettings.CompanyID
        ' The fallback factory opens profiles with setup when running as the API or when the
        ' service-account setup flag is set.
        Dim openWithSetup = GlobalVars.RunningAPI OrElse GlobalVars.ServiceAccountOpenWithSetup
        ' Setting ShareKnowledge goes through its property logic rather than assigning
        ' KnowledgeAccess directly. Blank settings are handled differently per property.
        ' KnowledgeRoot and ViewRoot become "", but CalendarFilePath becomes Nothing. For example,
        ' DefaultViewDirectory "D:\Views" gives ViewRoot "D:\Views\MCP" while SchedulerViewRoot
        ' stays "D:\Views". A blank embedding model falls back to "text-embedding-3-large", and
        ' any other value is trimmed. A Nothing API key becomes "".
        Dim settings As New VdmMcpRuntimeConfiguration() With {
            .ShareKnowledge = shareKnowledge,
            .KnowledgeRoot = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.KnowledgeDirectory), "", Path.GetFullPath(GlobalVars.VDMSettings.KnowledgeDirectory)),
            .KnowledgeEmbeddingApiKey = If(GlobalVars.VDMSettings.Bridgit_APIKey, ""),
            .KnowledgeEmbeddingModel = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.Bridgit_EmbeddingModel), "text-embedding-3-large", GlobalVars.VDMSettings.Bridgit_EmbeddingModel.Trim()),
            .ViewRoot = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.DefaultViewDirectory), "", Path.Combine(GlobalVars.VDMSettings.DefaultViewDirectory, "MCP")),
            .ApplicationVersion = GlobalVars.AppVersion().ToString(),
            .ParameterLibraryRoot = GlobalVars.VDMSettings.DefaultParametersDirectory,
            .ParameterLibraryAccess = libraryAccess,
            .SchedulerAccess = schedulerAccess,
            .SchedulerJobRoot = GlobalVars.VDMSettings.AutoSchedulerDirectory,
            .SchedulerViewRoot = GlobalVars.VDMSettings.DefaultViewDirectory,
            .LogRoot = GlobalVars.VDMSettings.LogsDirectory,
            .LogTimeZone = TimeZoneInfo.Local.Id,
            .SchedulerEmailProfiles = If(schedulerAccess = VdmMcpSchedulerAccess.Off, New List(Of VdmMcpSchedulerEmailProfile)(), VdmMcpSchedulerEmailProfiles.Capture(profilesDirectory)),
            .CalendarAccess = calendarAccess,
            .CalendarUseSql = GlobalVars.VDMSettings.SchedulerUseSQL,
            .CalendarFilePath = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.CalendarLocation), Nothing, Path.GetFullPath(Path.Combine(GlobalVars.VDMSettings.CalendarLocation, "CALENDAR")))
        }
        ' CalendarSqlFactory stays Nothing unless calendar access is on and SQL is used, so
        ' readers must check it.
        If calendarAccess <> VdmMcpCalendarAccess.Off AndAlso settings.CalendarUseSql Then
            ' The SQL factory is built from the profiles directory and the scheduler connection
            ' setting captured now, not from any per-profile connection.
            settings.CalendarSqlFactory = VdmMcpCalendarConfiguration.CaptureSql(profilesDirectory, GlobalVars.VDMSettings.SchedulerConnection)
        End If
        ' Both dictionaries are case-insensitive and Add throws on a duplicate key, so names
        ' differing only by case, like "Sales" and "sales", are collapsed here first.
        For Each profileName In approvedProfiles.Distinct(StringComparer.OrdinalIgnoreCase)
            ' The name is copied to a local declared inside the loop, so each factory lambda
            ' refers to its own profile name.
            Dim capturedProfileName = profileName
            If shareKnowledge Then
                ' The raw KnowledgeDirectory setting is passed here, not the normalized
                ' KnowledgeRoot.
                settings.KnowledgeSnapshots.Add(capturedProfileName, VdmMcpKnowledgeSnapshot.Capture(GlobalVars.VDMSettings.KnowledgeDirectory, capturedProfileName))
            End If
            ' The null-conditional chain yields Nothing when AppConnections, the returned
            ' connection or its DConnection is missing, and that leads to the fallback branch.
            Dim localConnection = GlobalVars.AppConnections?.ReturnConnection(capturedProfileName)
            ' TryCast also sends a live connection that is not a DbConnection to the fallback
            ' branch.
            Dim commandConnection = TryCast(localConnection?.DConnection?.Connection, DbConnection)
            If commandConnection IsNot Nothing Then
                ' Only the runtime type is kept, and it is later instantiated through
                ' Activator.CreateInstance. That requires a public parameterless constructor on
                ' the provider's connection class.
                Dim connectionType = commandConnection.GetType()
                ' The stored connection string wins; the live connection's own string is used only
                ' when the stored one is blank.
                Dim connectionString = If(String.IsNullOrWhiteSpace(localConnection.DConnection.ConnectionString), commandConnection.ConnectionString, localConnection.DConnection.ConnectionString)
                ' Only the provider type and connection string are kept, so each call builds a new
                ' connection instead of sharing the application's live one. The connection comes
                ' back unopened, and the caller owns and disposes it.
                settings.ConnectionFactories.Add(capturedProfileName, Function()
                                                                          ' The instance is created before the try block, so
                                                                          ' it exists when the catch needs to dispose it.
                                                                          Dim connection = CType(Activator.CreateInstance(connectionType), DbConnection)
                                                                          Try
                                                                              connection.ConnectionString = connectionString
                                                                              Return connection
                                                                          Catch
                                                                              ' If assigning the connection string throws, the new
                                                                              ' connection is disposed before the exception is
                                                                              ' rethrown, so a failed call leaves no undisposed
                                                                              ' connection behind.
                                                                              connection.Dispose()
                                                                              Throw
                                                                          End Try
                                                                      End Function)
            Else
                ' With no live connection, the profile is opened on every call, using the
                ' directory, company and setup flag read at capture time.
                settings.ConnectionFactories.Add(capturedProfileName, Function() VdmMcpConnectionFactory.Create(New ApplicationConnections().OpenProfileCon(capturedProfileName, profilesDirectory, False, companyId, openWithSetup)))
            End If
        Next
        ' Every distinct approved profile has an entry in ConnectionFactories. KnowledgeSnapshots
        ' has matching entries only when shareKnowledge was true.
        Return settings
    End Function

End Class
#End If
