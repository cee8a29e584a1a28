' Builds text and file payloads that describe a finished report for an AI chat, and handles the
' viewer form's close, chat-detach, markdown and page-build events. Layout metadata comes from
' walking the report's bands and nested controls through the reflection helpers
' TryGetObjectPropertyValue and TryGetObjectPropertyString. Every value then passes through
' CleanLayoutValue, which flattens whitespace, replaces binary-looking text and truncates, and
' image data is replaced by placeholders. Data snapshots and the connection name are chosen
' through ordered fallbacks. The layout summary and a PDF export of the viewer's printing system
' are wrapped as AIChatUploadFileInfo objects whose MIME type carries the file name.
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraReports.UI
Imports Markdig

Partial Public Class FinishedReportingViewer
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' First choice in ResolveFinishedReportConnectionName; when it holds non-blank text, no other
    ''' connection source is consulted.
    ''' </summary>
    Private bridgitReportConnectionName As String
    ''' <summary>
    ''' Built once and shared by every form instance; the advanced extensions include pipe tables,
    ''' which the markdown handler below relies on after unescaping pipes.
    ''' </summary>
    Private Shared ReadOnly MdPipeline As MarkdownPipeline = New MarkdownPipelineBuilder().UseAdvancedExtensions().Build()
    Friend WithEvents DocumentViewer1 As DocumentViewer

    ''' <summary>
    ''' Output is one line per entry joined with CRLF: a fixed note, an optional page-setup line,
    ''' then for each band a band line followed by its controls indented two spaces per nesting
    ''' level, and finally an image count. A report with no bands yields just the fixed note.
    ''' </summary>
    Private Function BuildFinishedReportLayoutMetadata() As String
        If Me.Report Is Nothing Then Return ""

        Dim lines As New List(Of String) From {
            "Binary image payloads are intentionally omitted from this construction summary."
        }
        Dim pageSetupParts As New List(Of String)
        ' A blank property value adds nothing, so the page-setup line appears only when at least
        ' one of the five properties could be read.
        AddLayoutPart(pageSetupParts, "paperKind", TryGetObjectPropertyString(Report, "PaperKind"), 800)
        AddLayoutPart(pageSetupParts, "landscape", TryGetObjectPropertyString(Report, "Landscape"), 800)
        AddLayoutPart(pageSetupParts, "pageWidth", TryGetObjectPropertyString(Report, "PageWidth"), 800)
        AddLayoutPart(pageSetupParts, "pageHeight", TryGetObjectPropertyString(Report, "PageHeight"), 800)
        AddLayoutPart(pageSetupParts, "margins", TryGetObjectPropertyString(Report, "Margins"), 800)
        If pageSetupParts.Count > 0 Then
            lines.Add("Page setup: " & String.Join("; ", pageSetupParts))
        End If

        ' Both counters are passed ByRef through every band and nesting level, so the 350-control
        ' cap covers the whole report, not each band separately.
        Dim controlCount As Integer = 0
        Dim omittedImageCount As Integer = 0
        Const maxControls As Integer = 350
        ' An exception anywhere in the walk is swallowed; lines gathered before it are kept, and
        ' the image count line is still added.
        Try
            If Report.Bands IsNot Nothing Then
                For Each band As Band In Report.Bands
                    If band Is Nothing Then Continue For
                    Dim bandParts As New List(Of String) From {
                        "Band=" & CleanLayoutValue(If(band.Name, ""), 120),
                        "type=" & band.GetType().Name
                    }
                    AddLayoutPart(bandParts, "height", TryGetObjectPropertyString(band, "HeightF"), 800)
                    lines.Add(String.Join("; ", bandParts))
                    AppendFinishedReportLayoutControls(lines, band.Controls, "  ", controlCount, omittedImageCount, maxControls)
                    ' Once the shared cap is hit inside a band, this stops further band headers
                    ' from being listed with no controls under them.
                    If controlCount >= maxControls Then Exit For
                Next
            End If
        Catch
        End Try

        If omittedImageCount > 0 Then
            lines.Add($"Image controls summarized without image payloads: {omittedImageCount}.")
        End If
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Recursive depth-first walk; children of a control are listed directly beneath it with two
    ''' more spaces of indent. Controls that are not XRControl are skipped and not counted toward
    ''' the cap.
    ''' </summary>
    Private Sub AppendFinishedReportLayoutControls(lines As List(Of String), controls As System.Collections.IEnumerable, indent As String, ByRef controlCount As Integer, ByRef omittedImageCount As Integer, maxControls As Integer)
        If lines Is Nothing OrElse controls Is Nothing OrElse controlCount >= maxControls Then Exit Sub
        For Each item As Object In controls
            If item Is Nothing Then Exit For
            ' Checked on every item because a recursive call may have reached the cap while
            ' walking a previous sibling's children.
            If controlCount >= maxControls Then Exit Sub

            Dim control As XRControl = TryCast(item, XRControl)
            If control Is Nothing Then Continue For

            controlCount += 1
            If IsImageReportControl(control) Then omittedImageCount += 1
            lines.Add(indent & "- " & DescribeFinishedReportLayoutControl(control))

            ' Read by reflection, so any control type exposing a public Controls property that is
            ' enumerable gets descended into, not just known container types.
            Dim nestedControls As System.Collections.IEnumerable = TryCast(TryGetObjectPropertyValue(control, "Controls"), System.Collections.IEnumerable)
            If nestedControls IsNot Nothing Then
                AppendFinishedReportLayoutControls(lines, nestedControls, indent & "  ", controlCount, omittedImageCount, maxControls)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Produces a "; "-separated line such as type=XRLabel; name=label1; location=…; text=… with
    ''' each part present only when its value is non-blank.
    ''' </summary>
    Private Function DescribeFinishedReportLayoutControl(control As XRControl) As String
        If control Is Nothing Then Return ""

        Dim parts As New List(Of String) From {
            "type=" & control.GetType().Name
        }
        AddLayoutPart(parts, "name", control.Name, 800)
        AddLayoutPart(parts, "location", TryGetObjectPropertyString(control, "LocationF"), 800)
        AddLayoutPart(parts, "size", TryGetObjectPropertyString(control, "SizeF"), 800)
        AddLayoutPart(parts, "style", TryGetObjectPropertyString(control, "StyleName"), 800)

        ' Image controls report sizing and a cleaned URL instead of text, so picture data held in
        ' text-like properties never reaches the output.
        If IsImageReportControl(control) Then
            parts.Add("imagePayload=omitted")
            AddLayoutPart(parts, "sizing", TryGetObjectPropertyString(control, "Sizing"), 800)
            AddLayoutPart(parts, "imageUrl", CleanImageReference(TryGetObjectPropertyString(control, "ImageUrl")), 800)
        Else
            ' A limit of 0 turns off truncation in CleanLayoutValue, so label text and format
            ' strings are kept whole unless they look like serialized binary.
            AddLayoutPart(parts, "text", TryGetObjectPropertyString(control, "Text"), 0)
            AddLayoutPart(parts, "textFormat", TryGetObjectPropertyString(control, "TextFormatString"), 0)
        End If

        AddLayoutPart(parts, "bindings", DescribeReportControlDataBindings(control), 800)
        AddLayoutPart(parts, "expressions", DescribeReportControlExpressionBindings(control), 800)
        AddLayoutPart(parts, "summary", DescribeReportControlSummary(control), 800)

        Return String.Join("; ", parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    Private Function DescribeReportControlExpressionBindings(control As XRControl) As String
        Dim bindings As System.Collections.IEnumerable = TryCast(TryGetObjectPropertyValue(control, "ExpressionBindings"), System.Collections.IEnumerable)
        If bindings Is Nothing Then Return ""

        Dim parts As New List(Of String)
        For Each item As Object In bindings
            If item Is Nothing Then Continue For
            Dim propertyName As String = TryGetObjectPropertyString(item, "PropertyName")
            If IsImageLayoutProperty(propertyName) Then
                parts.Add($"{propertyName}=omitted-image-expression")
                Continue For
            End If
            Dim expression As String = CleanLayoutValue(TryGetObjectPropertyString(item, "Expression"), 0)
            If String.IsNullOrWhiteSpace(expression) Then Continue For
            Dim eventName As String = TryGetObjectPropertyString(item, "EventName")
            ' A binding without a property name is labelled "expression" so the entry still reads
            ' as key=value.
            Dim part As String = If(String.IsNullOrWhiteSpace(propertyName), "expression", propertyName)
            If Not String.IsNullOrWhiteSpace(eventName) Then part &= "@" & eventName
            parts.Add(part & "=" & expression)
        Next
        Return String.Join(" | ", parts)
    End Function

    ''' <summary>
    ''' Same shape as the expression-binding description, but for classic bindings: for example
    ''' PropertyName Text, DataMember Orders.Total and FormatString {0:c} give "Text=Orders.Total
    ''' format={0:c}".
    ''' </summary>
    Private Function DescribeReportControlDataBindings(control As XRControl) As String
        Dim bindings As System.Collections.IEnumerable = TryCast(TryGetObjectPropertyValue(control, "DataBindings"), System.Collections.IEnumerable)
        If bindings Is Nothing Then Return ""

        Dim parts As New List(Of String)
        For Each item As Object In bindings
            If item Is Nothing Then Continue For
            Dim propertyName As String = TryGetObjectPropertyString(item, "PropertyName")
            If IsImageLayoutProperty(propertyName) Then
                parts.Add($"{propertyName}=omitted-image-binding")
                Continue For
            End If
            Dim dataMember As String = CleanLayoutValue(TryGetObjectPropertyString(item, "DataMember"), 0)
            ' Bindings with no data member are dropped entirely, even if they carry a format
            ' string.
            If String.IsNullOrWhiteSpace(dataMember) Then Continue For
            Dim formatString As String = CleanLayoutValue(TryGetObjectPropertyString(item, "FormatString"), 0)
            Dim part As String = If(String.IsNullOrWhiteSpace(propertyName), "binding", propertyName) & "=" & dataMember
            If Not String.IsNullOrWhiteSpace(formatString) Then part &= " format=" & formatString
            parts.Add(part)
        Next
        Return String.Join(" | ", parts)
    End Function

    ''' <summary>
    ''' Reads four summary properties by name and joins the non-blank ones with ", "; an empty
    ''' result means AddLayoutPart adds no summary part.
    ''' </summary>
    Private Function DescribeReportControlSummary(control As XRControl) As String
        Dim summary As Object = TryGetObjectPropertyValue(control, "Summary")
        If summary Is Nothing Then Return ""

        Dim parts As New List(Of String)
        For Each propertyName As String In {"Running", "Func", "FormatString", "IgnoreNullValues"}
            Dim value As String = CleanLayoutValue(TryGetObjectPropertyString(summary, propertyName), 0)
            If Not String.IsNullOrWhiteSpace(value) Then parts.Add(propertyName & "=" & value)
        Next
        Return String.Join(", ", parts)
    End Function

    ''' <summary>
    ''' Classification is by type name only: any control type whose name contains Picture, Image or
    ''' Svg, in any letter case, counts as an image, e.g. XRPictureBox.
    ''' </summary>
    Private Function IsImageReportControl(control As XRControl) As Boolean
        If control Is Nothing Then Return False
        Dim typeName As String = control.GetType().Name
        Return ContainsIgnoreCase(typeName, "Picture") OrElse
               ContainsIgnoreCase(typeName, "Image") OrElse
               ContainsIgnoreCase(typeName, "Svg")
    End Function

    ''' <summary>
    ''' Also treats Background as image-related, so background bindings are reported as omitted
    ''' rather than shown. A null name is treated as empty and matches nothing.
    ''' </summary>
    Private Function IsImageLayoutProperty(propertyName As String) As Boolean
        Dim name As String = If(propertyName, "")
        Return ContainsIgnoreCase(name, "Image") OrElse
               ContainsIgnoreCase(name, "Picture") OrElse
               ContainsIgnoreCase(name, "Svg") OrElse
               ContainsIgnoreCase(name, "Background")
    End Function

    ''' <summary>
    ''' Skips blank labels and values so callers can pass unread properties without checks; the
    ''' value is cleaned with the given limit before being added.
    ''' </summary>
    Private Sub AddLayoutPart(parts As List(Of String), label As String, value As String, Optional maxCharacters As Integer = 800)
        If parts Is Nothing OrElse String.IsNullOrWhiteSpace(label) OrElse String.IsNullOrWhiteSpace(value) Then Exit Sub
        parts.Add(label & "=" & CleanLayoutValue(value, maxCharacters))
    End Sub

    ''' <summary>
    ''' Worked example: "a\r\n\tb" becomes "a   b", which the loop collapses to "a b". With a limit
    ''' of 800, a 900-character result keeps its first 800 characters plus a marker; with a limit of
    ''' 0 or less, no truncation happens.
    ''' </summary>
    Private Function CleanLayoutValue(value As String, maxCharacters As Integer) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim cleaned As String = value.Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(ChrW(9), " ").Trim()
        ' Repeated until no double space remains, because one Replace pass turns four spaces into
        ' two rather than one.
        While cleaned.Contains("  ")
            cleaned = cleaned.Replace("  ", " ")
        End While
        ' Checked before truncation so a long encoded blob is replaced as a whole instead of
        ' leaking its first part.
        If LooksLikeSerializedBinary(cleaned) Then Return "[omitted serialized/binary content]"
        If maxCharacters > 0 AndAlso cleaned.Length > maxCharacters Then
            Return cleaned.Substring(0, maxCharacters).TrimEnd() & " [additional construction text omitted]"
        End If
        Return cleaned
    End Function

    ''' <summary>
    ''' Capped at 260 characters, and any reference that mentions base64 or data:image is replaced
    ''' outright, so inline image data never appears in the summary.
    ''' </summary>
    Private Function CleanImageReference(value As String) As String
        Dim cleaned As String = CleanLayoutValue(value, 260)
        If String.IsNullOrWhiteSpace(cleaned) Then Return ""
        If ContainsIgnoreCase(cleaned, "base64") OrElse ContainsIgnoreCase(cleaned, "data:image") Then
            Return "[omitted embedded image reference]"
        End If
        Return cleaned
    End Function

    ''' <summary>
    ''' Values under 800 characters are never flagged. For longer ones only the first 1200
    ''' characters are sampled; the sample is flagged if it mentions base64 or data:image, or if
    ''' more than 92% of it is letters, digits, +, / or =. A 1000-character sample needs over 920
    ''' such characters, which ordinary prose, with its spaces and punctuation, normally does not
    ''' reach.
    ''' </summary>
    Private Function LooksLikeSerializedBinary(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse value.Length < 800 Then Return False
        Dim sample As String = value.Substring(0, Math.Min(value.Length, 1200))
        If ContainsIgnoreCase(sample, "base64") OrElse ContainsIgnoreCase(sample, "data:image") Then Return True
        Return sample.Count(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "+"c OrElse ch = "/"c OrElse ch = "="c) > sample.Length * 0.92
    End Function

    ''' <summary>
    ''' Ordinal case-insensitive search; a blank value or blank fragment always gives False rather
    ''' than matching.
    ''' </summary>
    Private Function ContainsIgnoreCase(value As String, fragment As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso
               Not String.IsNullOrWhiteSpace(fragment) AndAlso
               value.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Sources are tried in order: the view's loaded DataSet, a DataSet bound as the report's data
    ''' source, a DataTable bound as the data source, then the view's saved detail table. The first
    ''' one with data wins; the same limits are passed to the registry each time, and an empty
    ''' string means no source had data.
    ''' </summary>
    Private Function BuildFinishedReportDataSnapshot(current As ViewInfo) As String
        If current IsNot Nothing AndAlso current.LoadedDataSet IsNot Nothing AndAlso current.LoadedDataSet.Tables.Count > 0 Then
            Return ReportViewerVoiceContextRegistry.BuildDataSnapshot(current.LoadedDataSet, 4, 35, 45000)
        End If

        Dim reportDataSet As System.Data.DataSet = TryCast(If(Report Is Nothing, Nothing, Report.DataSource), System.Data.DataSet)
        If reportDataSet IsNot Nothing AndAlso reportDataSet.Tables.Count > 0 Then
            Return ReportViewerVoiceContextRegistry.BuildDataSnapshot(reportDataSet, 4, 35, 45000)
        End If

        Dim reportDataTable As System.Data.DataTable = TryCast(If(Report Is Nothing, Nothing, Report.DataSource), System.Data.DataTable)
        If reportDataTable IsNot Nothing Then
            Return ReportViewerVoiceContextRegistry.BuildTableSnapshot(reportDataTable, 35, 45000)
        End If

        If current IsNot Nothing AndAlso current.SavedDetailData IsNot Nothing Then
            Return ReportViewerVoiceContextRegistry.BuildTableSnapshot(current.SavedDetailData, 35, 45000)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Emits one "- "-prefixed line per non-null parameter. Name, value, type, dataType and enabled
    ''' always appear (name falls back to "(unnamed)"), while default, description, dynamic, sql and
    ''' queryOverride appear only when set, e.g. "- name=Region; value=West; type=; dataType=String;
    ''' enabled=yes".
    ''' </summary>
    Private Function BuildParameterMetadata(parameters As IEnumerable(Of ViewParameter)) As String
        If parameters Is Nothing Then Return ""

        Dim lines As New List(Of String)
        For Each parameter As ViewParameter In parameters
            If parameter Is Nothing Then Continue For
            Dim parts As New List(Of String)
            Dim parameterName As String = (If(parameter.Name, "")).Trim()
            If String.IsNullOrWhiteSpace(parameterName) Then parameterName = "(unnamed)"
            parts.Add("name=" & parameterName)
            parts.Add("value=" & (If(parameter.Value, "")).Trim())
            parts.Add("type=" & (If(parameter.Type, "")).Trim())
            parts.Add("dataType=" & (If(parameter.DataType, "")).Trim())
            parts.Add("enabled=" & If(parameter.Enabled, "yes", "no"))
            If Not String.IsNullOrWhiteSpace(parameter.DefaultValue) Then parts.Add("default=" & parameter.DefaultValue.Trim())
            If Not String.IsNullOrWhiteSpace(parameter.Description) Then parts.Add("description=" & parameter.Description.Trim())
            If parameter.Dynamic Then parts.Add("dynamic=yes")
            If Not String.IsNullOrWhiteSpace(parameter.SQLStatement) Then parts.Add("sql=" & parameter.SQLStatement.Trim())
            If parameter.QueryOverride_Enabled Then parts.Add("queryOverride=" & (If(parameter.QueryOverride_Value, "")).Trim())
            lines.Add("- " & String.Join("; ", parts))
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' The count is raised before the check, so with maxItems 3 the fourth non-null item writes the
    ''' omission marker and ends the list; with maxItems 0 the marker replaces the first item. Null
    ''' items are not counted.
    ''' </summary>
    Private Function BuildObjectListMetadata(items As System.Collections.IEnumerable, maxItems As Integer) As String
        If items Is Nothing Then Return ""

        Dim lines As New List(Of String)
        Dim count As Integer = 0
        For Each item As Object In items
            If item Is Nothing Then Continue For
            count += 1
            If count > maxItems Then
                lines.Add("- additional items omitted after " & maxItems)
                Exit For
            End If
            lines.Add("- " & DescribeReportMetadataObject(item))
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Probes a fixed list of common name, field and connection property names by reflection and
    ''' joins the non-blank ones; an object with none of them falls back to its ToString text.
    ''' </summary>
    Private Function DescribeReportMetadataObject(item As Object) As String
        If item Is Nothing Then Return ""

        Dim parts As New List(Of String)
        For Each propertyName As String In {"Name", "FullName", "AlternateName", "TableName", "TableAlias", "FieldName", "ReturnedName", "ColumnName", "Description", "Value", "CommandText", "Connection"}
            Dim value As String = TryGetObjectPropertyString(item, propertyName)
            If Not String.IsNullOrWhiteSpace(value) Then parts.Add(propertyName & "=" & value)
        Next

        If parts.Count > 0 Then Return String.Join("; ", parts)
        Return Convert.ToString(item)
    End Function

    Private Function TryGetObjectPropertyString(item As Object, propertyName As String) As String
        Try
            ' Convert.ToString turns a Nothing value into an empty string, and line breaks become
            ' spaces so each value stays on one output line.
            Return If((Convert.ToString(TryGetObjectPropertyValue(item, propertyName))), "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up a public property by name at run time, which lets the description code read report
    ''' objects of any type. A missing or write-only property, or any exception from lookup or the
    ''' getter, yields Nothing instead of failing.
    ''' </summary>
    Private Function TryGetObjectPropertyValue(item As Object, propertyName As String) As Object
        Try
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return Nothing

            Dim propertyInfo = item.GetType().GetProperty(propertyName)
            If propertyInfo Is Nothing OrElse Not propertyInfo.CanRead Then Return Nothing
            Return propertyInfo.GetValue(item)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fallback chain: the stored field, then the view's first connection (trying ConnectionName,
    ''' Name, ProfileName and Connection in that order), then the schema of the app's selected
    ''' connection (Name, then ConnectionName), then the selected connection's raw name. Errors
    ''' reading the global connection settings fall through to the next step or to an empty result.
    ''' </summary>
    Private Function ResolveFinishedReportConnectionName(current As ViewInfo) As String
        If Not String.IsNullOrWhiteSpace(bridgitReportConnectionName) Then
            Return bridgitReportConnectionName
        End If

        If current IsNot Nothing AndAlso current.ViewConnections IsNot Nothing AndAlso current.ViewConnections.Count > 0 Then
            Dim connectionName As String = TryGetObjectPropertyString(current.ViewConnections(0), "ConnectionName")
            If String.IsNullOrWhiteSpace(connectionName) Then connectionName = TryGetObjectPropertyString(current.ViewConnections(0), "Name")
            If String.IsNullOrWhiteSpace(connectionName) Then connectionName = TryGetObjectPropertyString(current.ViewConnections(0), "ProfileName")
            If String.IsNullOrWhiteSpace(connectionName) Then connectionName = TryGetObjectPropertyString(current.ViewConnections(0), "Connection")
            If Not String.IsNullOrWhiteSpace(connectionName) Then Return connectionName
        End If

        Try
            Dim connectionSchema As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            Dim schemaName As String = TryGetObjectPropertyString(connectionSchema, "Name")
            If String.IsNullOrWhiteSpace(schemaName) Then schemaName = TryGetObjectPropertyString(connectionSchema, "ConnectionName")
            If Not String.IsNullOrWhiteSpace(schemaName) Then Return schemaName
        Catch
        End Try

        Try
            Dim selectedConnection As String = If(GlobalVars.AppConnections.SelectedConnection, "").Trim()
            If Not String.IsNullOrWhiteSpace(selectedConnection) Then Return selectedConnection
        Catch
            Return ""
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Writes "label: value" plus a newline, and writes nothing at all for a blank value, so
    ''' callers can pass optional values unchecked.
    ''' </summary>
    Private Sub AppendMetadataValue(sb As Text.StringBuilder, label As String, value As String)
        If String.IsNullOrWhiteSpace(value) Then Exit Sub
        sb.Append(label)
        sb.Append(": ")
        sb.AppendLine(value.Trim())
    End Sub

    ''' <summary>
    ''' The byte count passed to AIChatUploadFileInfo is the UTF-8 length, which differs from the
    ''' character count when the text holds non-ASCII characters. A placeholder sentence is uploaded
    ''' when no layout text could be built.
    ''' </summary>
    Private Function CreateVirtualFRLayoutSummaryFile(name As String, fileName As String) As AIChatUploadFileInfo
        Dim payloadText As String = BuildFinishedReportLayoutMetadata()
        If String.IsNullOrWhiteSpace(payloadText) Then payloadText = "No finished report layout metadata was available."
        Dim payload As Byte() = Encoding.UTF8.GetBytes(payloadText)
        Return New AIChatUploadFileInfo(fileName, BuildOpenAiNamedMimeType("text/plain", fileName), payload.Length, payload)
    End Function

    Private Function GetEntireDocumentText() As String
        Dim PS = DocumentViewer1.PrintingSystem
        ' An empty string is returned when the viewer has no printing system or no built pages, so
        ' no export is attempted.
        If PS Is Nothing OrElse PS.Pages.Count = 0 Then
            Return String.Empty
        End If

        Using ms As New MemoryStream()
            PS.ExportToText(ms)
            ' The export leaves the stream positioned at its end; rewinding is needed or ReadToEnd
            ' would return nothing.
            ms.Position = 0

            Using sr As New StreamReader(ms)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The stream is rewound so a caller can read it from the start; the caller owns it and must
    ''' dispose it.
    ''' </summary>
    Private Function ExportReportPdfStream() As MemoryStream
        Dim pdfStream As New MemoryStream()
        DocumentViewer1.PrintingSystem.ExportToPdf(pdfStream)
        pdfStream.Position = 0
        Return pdfStream
    End Function

    Private Function ExportReportPdfBytes() As Byte()
        Using pdfStream As MemoryStream = ExportReportPdfStream()
            ' ToArray copies the whole buffer regardless of position, and the Using block disposes
            ' the stream once the bytes are copied.
            Return pdfStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing, rather than throwing, when there is no viewer, no printing system or no
    ''' built pages, or when the PDF export fails.
    ''' </summary>
    Private Function TryExportFinishedReportArtifactBytes() As Byte()
        Try
            Dim printingSystem As DevExpress.XtraPrinting.PrintingSystemBase = DocumentViewer1?.PrintingSystem
            If printingSystem Is Nothing OrElse printingSystem.Pages Is Nothing OrElse printingSystem.Pages.Count = 0 Then Return Nothing
            Return ExportReportPdfBytes()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike TryExportFinishedReportArtifactBytes, this exports without checking for pages and
    ''' lets export exceptions reach the caller.
    ''' </summary>
    Private Function CreateVirtualPdfFile(name As String) As AIChatUploadFileInfo
        Dim payload As Byte() = ExportReportPdfBytes()

        Dim fileName As String = $"{name}.pdf"
        Return New AIChatUploadFileInfo(fileName, BuildOpenAiNamedMimeType("application/pdf", fileName), payload.Length, payload)
    End Function

    ''' <summary>
    ''' Reduces a view name to a file-name-safe base with a timestamp: "reports\Sales Report"
    ''' becomes "Sales_Report_" followed by the current time formatted as yyyyMMdd_HHmmss_fff. A
    ''' blank name uses the fallback, and characters invalid in file names become underscores.
    ''' </summary>
    Private Shared Function BuildBridgitUploadBaseName(viewName As String, fallbackBaseName As String) As String
        Dim baseName As String = If(viewName, String.Empty).Trim()
        If Not String.IsNullOrWhiteSpace(baseName) Then
            Try
                ' Keeps only the last path segment; if the name cannot be parsed as a path, the
                ' trimmed name is used unchanged.
                baseName = Path.GetFileName(baseName)
            Catch
            End Try
        End If

        If String.IsNullOrWhiteSpace(baseName) Then baseName = fallbackBaseName
        baseName = baseName.Replace(" "c, "_"c)
        For Each invalidChar In Path.GetInvalidFileNameChars()
            baseName = baseName.Replace(invalidChar, "_"c)
        Next

        Return baseName & "_" & Date.Now.ToString("yyyyMMdd_HHmmss_fff")
    End Function

    ''' <summary>
    ''' Appends the escaped file name as a name parameter, e.g. "text/plain" and "my file.txt" give
    ''' "text/plain;name=my%20file.txt".
    ''' </summary>
    Private Shared Function BuildOpenAiNamedMimeType(mimeType As String, fileName As String) As String
        Return $"{mimeType};name={Uri.EscapeDataString(fileName)}"
    End Function

    ''' <summary>
    ''' In API mode closing this viewer flags and closes the main window, ending the session;
    ''' otherwise the main window's navigation returns to the view item.
    ''' </summary>
    Private Sub FinishedReportingViewer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If GlobalVars.RunningAPI Then
            GlobalVars.CloseVDM = True
            VDMMain.Close()
        Else
            VDMMain.NavBarMain.SelectedItem = VDMMain.NavBarItemView
        End If
    End Sub

    Private Sub FinishedReportingViewer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ReleaseStandaloneBridgitDockIfOpen()
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread before touching aiChat. A null argument clears the reference
    ''' unconditionally; otherwise it is cleared only when it is the same instance, so detaching an
    ''' old chat leaves a newer one attached.
    ''' </summary>
    Friend Sub DetachStandaloneFinishedReportViewerChat(chat As AIChatControl)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() DetachStandaloneFinishedReportViewerChat(chat)))
            Return
        End If
        If chat Is Nothing OrElse ReferenceEquals(aiChat, chat) Then aiChat = Nothing
    End Sub

    Private Sub AiChatControl1_MarkdownConvert(ByVal sender As System.Object, ByVal e As DevExpress.AIIntegration.Blazor.Chat.WebView.AIChatControlMarkdownConvertEventArgs)
        Dim md = e.MarkdownText
        If Not String.IsNullOrEmpty(md) Then
            ' Removes the backslash before an escaped pipe, parenthesis or bracket so Markdig sees
            ' the bare characters; for example "\|" becomes "|" and can then act as a table column
            ' separator.
            md = System.Text.RegularExpressions.Regex.Replace(md, "\\([|()\[\]])", "$1")
            md = md.Replace("\\|", "|")
            e.HtmlText = CType(Markdig.Markdown.ToHtml(md, MdPipeline), Microsoft.AspNetCore.Components.MarkupString)
        End If
    End Sub

    ''' <summary>
    ''' Runs after the printing system builds pages: the render generation is advanced and Analyze
    ''' is enabled. The chat settings for the viewer chat id are upserted before the voice context
    ''' is registered and the runtime is notified.
    ''' </summary>
    Private Sub PS_AfterBuildPages(ByVal sender As Object, ByVal e As EventArgs)
        bridgitRenderGeneration += 1
        BtnAnalyze.Enabled = True
        ChatSettingsRegistry.Upsert(BridgitViewerChatId, BuildFinishedReportViewerChatSettings())
        RegisterFinishedReportViewerVoiceContext()
        AiChatWebViewEnhancements.NotifyReportViewerVoiceRuntimeContextAsync(BridgitViewerChatId)
    End Sub

End Class
