' Publishes a saved native view file to a QuaneVo profile and returns a summary of the upload. The
' profile and connection are checked first. The view is then read from the chosen root. For views
' with an MDS query, the caller must name the target database, and saved data rows need explicit
' consent. Only after these checks does the text go through the sanitizer and the client publish
' call. Option Compare Text makes plain string comparisons here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports BRATAREX.DataModel
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpApplicationService
    Implements IVdmMcpApplicationTools
    Implements IVdmMcpEmailProfileTools
    Implements IVdmMcpSavedCalendarTools
    Implements IVdmMcpArtifactHistoryTools
    Implements IVdmMcpQueryFeedbackTools
    Implements IVdmMcpQuaneVoTools

#Region "Quanevo view publication"

    ''' <summary>Publishes a saved native view to the selected QuaneVo profile.</summary>
    Public Async Function PublishQuaneVoViewAsync(profile As String, connectionId As String,
            viewName As String, source As String, includeSavedData As Boolean, quanevoDatabase As String,
            token As CancellationToken) As Task(Of Object) Implements IVdmMcpQuaneVoTools.PublishQuaneVoViewAsync
        Dim config = Context(profile)
        Dim client = RequireQuaneVoProfile(config, profile)
        schemas.RequireApproval(connectionId)
        ' Under Option Compare Text this test is case-insensitive, so "Views" is accepted and also
        ' picks the scheduler root.
        If source <> "views" AndAlso source <> "mcp_views" Then
            Throw New McpException("Use source=views or source=mcp_views.")
        End If
        ' Only "mcp_views" can reach the else branch, because the check above has already rejected
        ' every other value.
        Dim root = If(source = "views", config.SchedulerViewRoot, config.ViewRoot)
        Dim viewPath = ResolveTransferPath(root, viewName)
        Dim view = VdmMcpNativeViewDocument.Read(root, connectionId, viewName)
        RequireTransferSources(view, connectionId)
        Dim database As Object = Nothing
        If view.HasMdsQuery Then
            ' A null argument becomes "" and is trimmed and lowercased, so " MySQL " matches
            ' "mysql". Views without an MDS query never read this argument and leave database as
            ' Nothing.
            Select Case (If(quanevoDatabase, "")).Trim().ToLowerInvariant()
                Case "sql_server"
                    database = New With {
                        .quanevo_database = "sql_server",
                        .source_tables = "#Name",
                        .note = "QuaneVo runs the {MDSQuery} query as T-SQL over #Name temp tables, as VDM does."}
                Case "mysql"
                    database = New With {
                        .quanevo_database = "mysql",
                        .source_tables = "Name",
                        .note = "QuaneVo runs the {MDSQuery} query as MySQL over temporary tables named Name. It must not use #Name or T-SQL-only syntax, and VDM itself cannot run it."}
                Case ""
                    Throw New McpException("This view has an {MDSQuery} query. Ask the user what QuaneVo' backend database is (SQL Server or MySQL) and pass quanevo_database=sql_server or mysql. QuaneVo runs the MDS query on that database, so it must be written for it. It was not published.")
                Case Else
                    Throw New McpException("quanevo_database must be sql_server or mysql. QuaneVo on an Oracle database does not support {MDSQuery} views. It was not published.")
            End Select
        End If

        ' The ordinal comparer makes the marker match exactly, unlike the text comparisons above.
        Dim includesSavedData = view.Lines.Contains("!!StartSavedDataSet!!", StringComparer.Ordinal)
        ' Publishing is refused only when the view holds saved rows and the caller has not passed
        ' consent.
        If includesSavedData AndAlso Not includeSavedData Then Throw New McpException("This view includes saved data rows. Ask the user to explicitly approve sending them to the selected QuaneVo profile before supplying include_saved_data=true.")

        Dim guard = TransferGuard(config, profile, token)
        ' Only the last path segment is kept, for example "sub/report.vdm" becomes "report.vdm".
        ' The same name is reported as both report and source name.
        Dim fileName = Path.GetFileName(viewPath)
        Await client.PublishAsync(fileName, WRServices.SanitizeUploadedViewText(view.Lines), Sub()
                                                                                                End Sub, token).ConfigureAwait(False)
        Return New With {
            .published = True,
            .quanevo_profile = profile,
            .report_name = fileName,
            .source_view_name = fileName,
            .source_revision = view.Revision,
            .includes_saved_data = includesSavedData,
            .sql_executed = False,
            .mds_database = database,
            .guidance = "Published the view under its saved filename using the standard QuaneVo publish operation."}
    End Function

#End Region

End Class
