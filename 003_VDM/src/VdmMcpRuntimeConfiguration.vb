' Builds a one-time snapshot of what MCP sharing needs, read from the global VDM settings and from
' the application's live connections. Capture fills the path and access properties, sets up
' calendar and MDS SQL factories, and for each distinct approved profile adds a connection
' factory, a QuaneVo client when the profile is one, and a knowledge snapshot when sharing is on.
' The factories are delegates, so connections are built only when a caller invokes them. Option
' Compare Text makes = and <> on strings in this file case-insensitive.
Option Compare Text

Imports System.Data.Common
Imports System.Text.Json
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpRuntimeConfiguration
    Friend Property ViewRoot As String
    Friend Property ApplicationVersion As String
    ''' <summary>
    ''' Off means knowledge is not shared, and ShareKnowledge reads and writes through this value.
    ''' </summary>
    Friend Property KnowledgeAccess As VdmMcpKnowledgeAccess
    Friend Property KnowledgeRoot As String
    Friend Property KnowledgeEmbeddingCalls As Boolean
    Friend Property KnowledgeEmbeddingApiKey As String = ""
    Friend Property KnowledgeEmbeddingModel As String = ""
    ''' <summary>
    ''' The ranking flags are read from the environment when the instance is constructed, not by
    ''' Capture.
    ''' </summary>
    Friend Property KnowledgeRankingFlags As ReportBuilderFeatureFlags = ReportBuilderFeatureFlags.FromEnvironment()
    ''' <summary>
    ''' This is a Boolean view over KnowledgeAccess. Setting False forces Off. Setting True turns
    ''' Off into Browse and leaves any other non-Off level as it was.
    ''' </summary>
    Friend Property ShareKnowledge As Boolean
        Get
            Return KnowledgeAccess <> VdmMcpKnowledgeAccess.Off
        End Get
        Set(value As Boolean)
            If Not value Then
                KnowledgeAccess = VdmMcpKnowledgeAccess.Off
            ElseIf KnowledgeAccess = VdmMcpKnowledgeAccess.Off Then
                KnowledgeAccess = VdmMcpKnowledgeAccess.Browse
            End If
        End Set
    End Property
    ''' <summary>
    ''' Keyed case-insensitively by profile name, and filled only when Capture is called with
    ''' shareKnowledge set to True.
    ''' </summary>
    Friend Property KnowledgeSnapshots As New Dictionary(Of String, VdmMcpKnowledgeSnapshot)(StringComparer.OrdinalIgnoreCase)
    Friend Property ParameterLibraryRoot As String
    Friend Property ParameterLibraryAccess As VdmMcpLibraryAccess = VdmMcpLibraryAccess.Off
    Friend Property SchedulerAccess As VdmMcpSchedulerAccess = VdmMcpSchedulerAccess.Off
    Friend Property SchedulerJobRoot As String
    Friend Property SchedulerViewRoot As String
    Friend Property LogRoot As String
    Friend Property DiagnosticDirectory As String
    Friend Property LogTimeZone As String = TimeZoneInfo.Local.Id
    Friend Property SchedulerEmailProfiles As New List(Of VdmMcpSchedulerEmailProfile)
    Friend Property EmailProfileRoot As String
    ''' <summary>
    ''' Capture never sets this, so it stays Nothing on a captured configuration.
    ''' </summary>
    Friend Property EmailProfilesRefreshedUtc As DateTime?
    Friend Property CalendarAccess As VdmMcpCalendarAccess = VdmMcpCalendarAccess.Off
    Friend Property CalendarUseSql As Boolean
    Friend Property CalendarFilePath As String
    ''' <summary>
    ''' Capture sets this only when calendar access is not Off and the scheduler uses SQL.
    ''' </summary>
    Friend Property CalendarSqlFactory As Func(Of DbConnection)
    Friend Property CalendarTimeZone As String = TimeZoneInfo.Local.Id
    ''' <summary>
    ''' Case-insensitive keys match the case-insensitive Distinct in Capture, so Add never gets two
    ''' spellings of one profile.
    ''' </summary>
    Friend Property ConnectionFactories As New Dictionary(Of String, Func(Of DbConnection))(StringComparer.OrdinalIgnoreCase)
    Friend Property MdsSqlProfile As String = ""
    Friend Property MdsSqlFactory As Func(Of DbConnection)
    Friend Property QuaneVoProfiles As New Dictionary(Of String, VdmMcpQuaneVoClient)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' approvedProfiles must not be Nothing, because Distinct is called on it.
    ''' </summary>
    Friend Shared Function Capture(approvedProfiles As IEnumerable(Of String), Optional libraryAccess As VdmMcpLibraryAccess = VdmMcpLibraryAccess.Off,
                                   Optional schedulerAccess As VdmMcpSchedulerAccess = VdmMcpSchedulerAccess.Off,
                                   Optional calendarAccess As VdmMcpCalendarAccess = VdmMcpCalendarAccess.Off,
                                   Optional shareKnowledge As Boolean = False) As VdmMcpRuntimeConfiguration
        Dim profilesFolder = GlobalVars.VDMSettings.ProfilesDirectory
        Dim companyId = GlobalVars.VDMSettings.CompanyID
        Dim allowServiceAccount = GlobalVars.RunningAPI OrElse GlobalVars.ServiceAccountOpenWithSetup
        ' Empty or whitespace settings become "" or Nothing instead of a path. For example,
        ' DefaultViewDirectory "D:\Views" gives ViewRoot "D:\Views\MCP". Email profiles are loaded
        ' only when scheduler access is not Off.
        Dim config As New VdmMcpRuntimeConfiguration() With {
            .ShareKnowledge = shareKnowledge,
            .KnowledgeRoot = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.KnowledgeDirectory), "", System.IO.Path.GetFullPath(GlobalVars.VDMSettings.KnowledgeDirectory)),
            .KnowledgeEmbeddingApiKey = If(GlobalVars.VDMSettings.Bridgit_APIKey, ""),
            .KnowledgeEmbeddingModel = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.Bridgit_EmbeddingModel), "text-embedding-3-large", GlobalVars.VDMSettings.Bridgit_EmbeddingModel.Trim()),
            .ViewRoot = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.DefaultViewDirectory), "", System.IO.Path.Combine(GlobalVars.VDMSettings.DefaultViewDirectory, "MCP")),
            .ApplicationVersion = GlobalVars.AppVersion().ToString(),
            .ParameterLibraryRoot = GlobalVars.VDMSettings.DefaultParametersDirectory,
            .ParameterLibraryAccess = libraryAccess,
            .SchedulerAccess = schedulerAccess,
            .SchedulerJobRoot = GlobalVars.VDMSettings.AutoSchedulerDirectory,
            .SchedulerViewRoot = GlobalVars.VDMSettings.DefaultViewDirectory,
            .LogRoot = GlobalVars.VDMSettings.LogsDirectory,
            .LogTimeZone = TimeZoneInfo.Local.Id,
            .EmailProfileRoot = If(String.IsNullOrWhiteSpace(profilesFolder), "", System.IO.Path.Combine(profilesFolder, "Email")),
            .SchedulerEmailProfiles = If(schedulerAccess = VdmMcpSchedulerAccess.Off, New List(Of VdmMcpSchedulerEmailProfile), VdmMcpSchedulerEmailProfiles.Capture(profilesFolder)),
            .CalendarAccess = calendarAccess,
            .CalendarUseSql = GlobalVars.VDMSettings.SchedulerUseSQL,
            .CalendarFilePath = If(String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.CalendarLocation), Nothing, System.IO.Path.GetFullPath(System.IO.Path.Combine(GlobalVars.VDMSettings.CalendarLocation, "CALENDAR")))
        }
        If calendarAccess <> VdmMcpCalendarAccess.Off AndAlso config.CalendarUseSql Then
            config.CalendarSqlFactory = VdmMcpCalendarConfiguration.CaptureSql(
                profilesFolder, GlobalVars.VDMSettings.SchedulerConnection)
        End If

        ' With "Sales" and "SALES", only the first spelling is kept, so the dictionary Adds below
        ' cannot throw on a duplicate key.
        For Each profileName In approvedProfiles.Distinct(StringComparer.OrdinalIgnoreCase)
            Dim connectionName = profileName
            ' A Nothing result leaves the profile without a QuaneVo client, and the loop still
            ' goes on to build its connection factory.
            Dim quaneVoClient = CaptureQuaneVoProfile(connectionName, profilesFolder, companyId, allowServiceAccount)
            If quaneVoClient IsNot Nothing Then config.QuaneVoProfiles.Add(connectionName, quaneVoClient)
            ' The snapshot is built from the raw KnowledgeDirectory setting, not from the full
            ' path stored in KnowledgeRoot.
            If shareKnowledge Then config.KnowledgeSnapshots.Add(connectionName,
                VdmMcpKnowledgeSnapshot.Capture(GlobalVars.VDMSettings.KnowledgeDirectory, connectionName))

            ' The null-conditional chain sends a missing connection list, a missing connection or
            ' a non-DbConnection to the profile-file branch.
            Dim liveConnection = GlobalVars.AppConnections?.ReturnConnection(connectionName)
            Dim liveDatabase = TryCast(liveConnection?.DConnection?.Connection, DbConnection)
            If liveDatabase IsNot Nothing Then
                Dim providerType = liveDatabase.GetType()
                ' The connection string stored on DConnection is used first, and the live
                ' DbConnection's string only when the stored one is blank.
                Dim connectionString = If(String.IsNullOrWhiteSpace(liveConnection.DConnection.ConnectionString),
                                          liveDatabase.ConnectionString, liveConnection.DConnection.ConnectionString)
                ' Each call creates a new instance of the live connection's provider type through
                ' its parameterless constructor and returns it unopened. Only the type and the
                ' string are captured, not the live connection itself.
                config.ConnectionFactories.Add(connectionName, Function()
                                                                   Dim connection = CType(Activator.CreateInstance(providerType), DbConnection)
                                                                   Try
                                                                       connection.ConnectionString = connectionString
                                                                       Return connection
                                                                   Catch
                                                                       connection.Dispose()
                                                                       Throw
                                                                   End Try
                                                               End Function)
            Else
                ' With no live connection, each call reloads the profile from the profiles folder
                ' through a new ApplicationConnections.
                config.ConnectionFactories.Add(connectionName,
                    Function() VdmMcpConnectionFactory.Create(
                        New ApplicationConnections().OpenProfileCon(
                            connectionName, profilesFolder, False, companyId, allowServiceAccount)))
            End If
        Next

        ' The profile name is recorded now, but the factory below reads the setting again on every
        ' call, so it follows later changes while MdsSqlProfile does not.
        config.MdsSqlProfile = If(GlobalVars.VDMSettings.SQLDatabase, "").Trim()
        config.MdsSqlFactory = Function()
                                   Dim sqlProfile = If(GlobalVars.VDMSettings.SQLDatabase, "").Trim()
                                   ' A missing or whitespace-only setting trims to "" and throws
                                   ' McpException here, before any profile is opened.
                                   If sqlProfile = "" Then Throw New McpException("No MDS SQL Database is configured. Select one in VDM Settings > MDS > SQL Database, then restart MCP sharing.")
                                   Dim databaseProfile = New ApplicationConnections().OpenProfileCon(sqlProfile, profilesFolder, False, companyId, allowServiceAccount)
                                   If databaseProfile Is Nothing Then Throw New McpException("The MDS SQL Database profile '" & sqlProfile & "' could not be loaded. Check VDM Settings > MDS > SQL Database.")
                                   ' Each call returns a new, unopened SqlConnection built from
                                   ' the loaded profile's MDS connection string.
                                   Return New Microsoft.Data.SqlClient.SqlConnection(ApplicationConnections.MDSSqlConnectionString(databaseProfile))
                               End Function

        Return config
    End Function

    ''' <summary>
    ''' Returns Nothing rather than throwing when the name is not a QuaneVo profile file or when
    ''' anything fails while reading it.
    ''' </summary>
    Private Shared Function CaptureQuaneVoProfile(name As String, root As String,
                                                     companyId As String,
                                                     allowServiceAccount As Boolean) As VdmMcpQuaneVoClient
        ' Only a bare file name is accepted. For "sub\x", GetFileName returns "x", which differs
        ' from the name, so the method returns Nothing. Invalid file-name characters and a blank
        ' root are rejected the same way.
        If String.IsNullOrWhiteSpace(root) OrElse IO.Path.GetFileName(name) <> name OrElse
                name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Return Nothing
        ' The profile file is expected at root\Connections\name.vdmcp.
        Dim path = IO.Path.Combine(root, "Connections", name & ".vdmcp")
        Try
            Dim info = New IO.FileInfo(path)
            ' Missing files, files over 262144 bytes and reparse points are rejected before
            ' OpenProfileCon parses anything.
            If Not info.Exists OrElse info.Length > 262144 OrElse
                    (info.Attributes And IO.FileAttributes.ReparsePoint) <> 0 Then Return Nothing
            Dim profile = New ApplicationConnections().OpenProfileCon(
                name, root, False, companyId, allowServiceAccount)
            ' A Nothing profile or any other type fails this case-insensitive check, so only
            ' QuaneVo profiles produce a client.
            If Not StringComparer.OrdinalIgnoreCase.Equals(profile?.Type, "QuaneVo") Then Return Nothing
            Return New VdmMcpQuaneVoClient(profile, companyId)
        Catch
            Return Nothing
        End Try
    End Function
End Class
