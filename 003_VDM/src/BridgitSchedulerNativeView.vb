' Loads a saved .vdm view from the views root and checks that the job tools can handle it,
' returning its bytes, normalized records and a revision hash. The file is size-capped, decoded as
' UTF-8 with byte-order-mark detection, and its lines are normalized into records. Each record is
' then scanned once. Blocks opened by a Start record are skipped up to their End marker, and other
' records must use the !! layout. Known sections enforce the connection profile and a single
' source query, and reject View-of-Views sources. Connection ids gathered from fields and from the
' parsed source query are returned with the section names.
Option Compare Text
Option Strict On
Option Explicit On
Imports System.Text

Friend NotInheritable Class BridgitSchedulerNativeView
Friend Shared Function Read(root As String, connection As String, name As String) As VdmMcpNativeViewDocument
    Dim path = VdmMcpSchedulerFiles.Resolve(root, name, ".vdm")
    If Not System.IO.File.Exists(path) Then Throw New ModelContextProtocol.McpException("The saved view file was not found in the configured Views folder. Discover its exact relative filename before continuing.")
    ' The size is checked on disk before reading and again on the bytes read, since the file can
    ' change between the two steps.
    If New System.IO.FileInfo(path).Length > 16777216L Then Throw New ModelContextProtocol.McpException("The saved view exceeds the 16 MiB inspection limit; this does not establish that the file is invalid.")
    Dim bytes = System.IO.File.ReadAllBytes(path)
    If bytes.Length > 16777216 Then Throw New ModelContextProtocol.McpException("The saved view exceeds the inspection limit.")
    Dim physicalLines As New List(Of String)
    Using reader As New System.IO.StreamReader(New System.IO.MemoryStream(bytes), Encoding.UTF8, True)
        ' ReadLine drops line terminators, so CRLF and LF files yield the same lines.
        While Not reader.EndOfStream : physicalLines.Add(reader.ReadLine()) : End While
    End Using
    Dim values() As String
    Try
        values = NativeViewParameterRecords.Normalize(physicalLines)
    Catch ex As System.IO.InvalidDataException
        Throw New ModelContextProtocol.McpException("The job tools cannot safely interpret this parameter record layout. The source file was left unchanged; this is a tool compatibility limitation, not a diagnosis that the view must be replaced.")
    End Try
    ' Ids are seeded with the requested connection and compare case-insensitively; section names
    ' compare exactly.
    Dim sections As New HashSet(Of String)(StringComparer.Ordinal), connectionIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {connection}
    Dim sectionEnd As String = Nothing, sourceQuery As String = Nothing
    For Each line In values
        If sectionEnd IsNot Nothing Then
            If line = sectionEnd Then sectionEnd = Nothing
            Continue For
        End If
        If String.IsNullOrWhiteSpace(line) Then Continue For
        ' A record such as "!!Version!!3" splits into "", "Version" and "3", so fields(1) is the
        ' section and fields(2) its first value.
        Dim fields = line.Split({"!!"}, StringSplitOptions.None)
        If Not line.StartsWith("!!", StringComparison.Ordinal) OrElse fields.Length < 3 Then Throw New ModelContextProtocol.McpException("The job tools encountered an unsupported native record outside a saved section. The original view was not changed.")
        Dim section = fields(1)
        sections.Add(section)
        ' "!!StartQuery!!" sets sectionEnd to "!!EndQuery!!", and every line up to that marker is
        ' skipped unchecked. Under Option Compare Text the end match and the Select Case ignore
        ' case.
        If section.StartsWith("Start", StringComparison.Ordinal) AndAlso fields(2) = "" Then
            If section = "StartVoVView" Then Throw New ModelContextProtocol.McpException("Embedded View-of-Views sources are not supported by these job-authoring tools.")
            sectionEnd = "!!End" & section.Substring(5) & "!!" : Continue For
        End If
        Select Case section
            Case "McpConnection"
                If Not String.Equals(fields(2), connection, StringComparison.OrdinalIgnoreCase) Then Throw New ModelContextProtocol.McpException("The saved view declares another connection profile; choose its actual profile.")
            Case "AdvancedDetails"
                If sourceQuery IsNot Nothing Then Throw New ModelContextProtocol.McpException("The saved view contains more than one source-query record; these job tools cannot select one safely.")
                ' Stored line breaks appear as <br/> and are restored as CRLF before the query is
                ' parsed.
                sourceQuery = fields(2).Replace("<br/>", vbCrLf)
            Case "ReportField", "MDSLinkedField"
                ' Only 8-field records carry a connection id, in their last field; ReportTable
                ' records of 13 or 10 fields carry it at index 9.
                If fields.Length = 8 AndAlso Not String.IsNullOrWhiteSpace(fields(7)) Then connectionIds.Add(fields(7))
            Case "ReportTable" : If (fields.Length = 13 OrElse fields.Length = 10) AndAlso Not String.IsNullOrWhiteSpace(fields(9)) Then connectionIds.Add(fields(9))
            Case "VoVJob"
                Throw New ModelContextProtocol.McpException("Linked View-of-Views sources are not supported by these job-authoring tools.")
        End Select
    Next
    If sectionEnd IsNot Nothing Then Throw New ModelContextProtocol.McpException("A saved section could not be read completely; no source changes were made.")
    If Not sections.Contains("Version") Then Throw New ModelContextProtocol.McpException("The job tools could not identify the native view version.")
    If Not String.IsNullOrWhiteSpace(sourceQuery) Then
        For Each query In VdmMcpViewQuery.Parse(connection, sourceQuery, Nothing, False) : connectionIds.Add(query.ConnectionId) : Next
    End If
    ' Revision is the hex of Net48.HashData over the raw bytes, so any byte change yields a new
    ' revision.
    Return New VdmMcpNativeViewDocument() With {.Bytes = bytes, .Lines = values, .SavedPath = path, .Revision = Net48.ToHexString(Net48.HashData(bytes)), .ConnectionIds = connectionIds.ToArray(), .Sections = sections.ToArray()}
End Function
End Class
