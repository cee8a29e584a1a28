' Starts the MCP server for the desktop app from MCP settings. StartAsync checks the licence,
' validates the settings and token, lowers every enabled profile to read-only queries, and
' captures schema snapshots and runtime configuration. It hands both to the server before the
' server starts listening, so the first request already sees them. StartSavedAsync loads the
' stored settings and starts the server only when StartWithVdm is set, keeping diagnostics in a
' folder under the settings directory.
Imports System.IO

Friend NotInheritable Class VdmMcpDesktopSharing

    Friend Shared Async Function StartAsync(server As VdmMcpServer, settings As VdmMcpSettings, Optional diagnosticDirectory As String = Nothing) As Task
        ' Serving queries runs views, which a bad licence keeps off, as it does in the main window.
        If GlobalVars.VDMSettings.VDMLicense.BadLicense Then Throw New InvalidOperationException("MCP needs a valid license. Register VDM before starting MCP.")
        settings.Validate()
        settings.UseEnabledProfiles()

        ' Off profiles are dropped, and every other level is lowered to ReadOnlyQueries, so this
        ' path never grants more than read-only access.
        Dim enabledProfiles = settings.Profiles.Where(Function(item) item.Value <> VdmMcpAccessLevel.Off).ToDictionary(Function(item) item.Key, Function(item) VdmMcpAccessLevel.ReadOnlyQueries, StringComparer.OrdinalIgnoreCase)
        If enabledProfiles.Count = 0 Then Throw New InvalidOperationException("Enable at least one connection profile before starting MCP.")

        VdmMcpSettingsStore.ValidateToken(settings.ApiKeyHash)

        Dim profileIds = enabledProfiles.Keys.ToArray()
        Dim snapshots = VdmMcpSnapshotBuilder.Capture(profileIds)

        Dim runtime = VdmMcpRuntimeConfiguration.Capture(
            profileIds, settings.LibraryAccess, settings.SchedulerAccess, settings.CalendarAccess, True)
        runtime.KnowledgeAccess = settings.KnowledgeAccess.Value
        runtime.KnowledgeEmbeddingCalls = settings.KnowledgeEmbeddingCalls
        runtime.DiagnosticDirectory = diagnosticDirectory
        ' A schema that refresh_schema saved under the Knowledge root stands in for the captured one.
        If Net48.IsPathFullyQualified(runtime.KnowledgeRoot) Then snapshots = snapshots.Select(Function(item) If(VdmMcpSchemaCache.Load(runtime.KnowledgeRoot, item.ConnectionId, item.ProviderType), item)).ToList()
        ' If the tools object is not a VdmMcpApplicationService, this configuration step is
        ' skipped.
        TryCast(server.ApplicationTools, VdmMcpApplicationService)?.Configure(runtime)
        server.SchemaService.ReplaceSnapshots(snapshots, enabledProfiles)
        server.DiagnosticDirectory = diagnosticDirectory
        Await server.StartWithKeyHashAsync(settings.Port, settings.ApiKeyHash).ConfigureAwait(False)
    End Function

    Friend Shared Async Function StartSavedAsync(server As VdmMcpServer, settingsDirectory As String) As Task(Of Boolean)
        Dim settings = New VdmMcpSettingsStore(settingsDirectory).Load()
        ' False means the server was not started. True is returned only after startup has
        ' completed.
        If Not settings.StartWithVdm Then Return False

        Await StartAsync(
            server,
            settings,
            Path.Combine(settingsDirectory, "diagnostics")).ConfigureAwait(False)
        Return True
    End Function

End Class
