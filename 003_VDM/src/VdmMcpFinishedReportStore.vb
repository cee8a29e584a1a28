' Saves a finished report as a new view file. The queries and parameters are first written to a
' uniquely named staging folder under root. The report sections are then appended to that staged
' file: a data table marker, a one-line JSON settings record wrapping the serialized brief, and
' the layout XML between start and end delimiters. After a size check, the file is moved to the
' destination without overwriting, and the Finally block removes whatever staging remains.
Imports System.IO
Imports ModelContextProtocol
Imports Newtonsoft.Json

Friend NotInheritable Class VdmMcpFinishedReportStore
    Friend Shared Function Save(ByVal root As String, ByVal version As String, ByVal viewName As String,
                                ByVal connectionId As String,
                                ByVal queries As List(Of VdmMcpViewQuery),
                                ByVal parameters As List(Of VdmMcpViewParameter),
                                ByVal layout As Byte(), ByVal brief As FinishedReportDesignerBrief,
                                ByVal token As Threading.CancellationToken)
        Dim destination = VdmMcpQueryViewStore.ResolvePath(root, viewName)
        Directory.CreateDirectory(root)
        ' The GUID in the folder name keeps concurrent saves into the same root from sharing a
        ' staging folder.
        Dim stage = Path.Combine(Path.GetFullPath(root), ".report-" & Guid.NewGuid().ToString("N"))
        Dim staged = Path.Combine(stage, Path.GetFileName(destination))
        Try
            ' The base view is written under the destination's file name, so it becomes the staged
            ' file that the StreamWriter below opens in append mode.
            VdmMcpQueryViewStore.Save(stage, connectionId, Nothing, Path.GetFileName(destination), version, token, queries, parameters)
            ' A leading U+FEFF byte order mark is stripped so the XML line starts directly with
            ' the layout text.
            Dim xml = Text.Encoding.UTF8.GetString(layout).TrimStart(ChrW(&HFEFF))
            ' The end delimiter marks where the layout stops in the written file, so it must not
            ' occur inside the XML.
            If xml.Contains("!!EndFinishedReport!!", StringComparison.Ordinal) Then
                Throw New McpException("The report includes a reserved native file delimiter.")
            End If
            Using writer = New StreamWriter(staged, True, New System.Text.UTF8Encoding(False))
                writer.WriteLine("!!FinishedReportDataTable!!Details")
                Dim settings = JsonConvert.SerializeObject(New With
                    {.DataTable = System.Text.Json.JsonSerializer.Serialize(brief)})
                ' Settings must fit on one line, with CRLF written as <br/>, so any literal !! or
                ' <br/> would be indistinguishable from a delimiter or an encoded line break.
                If settings.Contains("!!", StringComparison.Ordinal) OrElse
                   settings.Contains("<br/>", StringComparison.Ordinal) Then
                    Throw New McpException("The native VDM settings format cannot round-trip literal !! or <br/> in the design brief.")
                End If
                writer.WriteLine("!!FRDesignerBridgitSettings!!" & settings.Replace(vbCrLf, "<br/>"))
                writer.WriteLine("!!StartFinishedReport!!")
                writer.WriteLine(xml)
                writer.WriteLine("!!EndFinishedReport!!")
            End Using
            ' 2097152 bytes is 2 × 1024 × 1024, measured over the whole staged file including the
            ' queries.
            If New FileInfo(staged).Length > 2097152 Then Throw New McpException("The native Finished Report exceeds the supported 2 MiB file size.")
            token.ThrowIfCancellationRequested()
            Try
                Net48.Move(staged, destination, False)
            Catch exception As IOException When File.Exists(destination)
                Throw New McpException("A view with that name already exists. Choose a new view_name; existing files are never overwritten.")
            End Try
            Return New With {.view_name = Path.GetFileName(destination), .path = destination, .connection_id = connectionId, .saved = True, .overwritten = False}
        Finally
            ' After a successful move the staged file is gone, so only the now-empty folder is
            ' deleted.
            If File.Exists(staged) Then File.Delete(staged)
            If Directory.Exists(stage) Then Directory.Delete(stage)
        End Try
    End Function
End Class
