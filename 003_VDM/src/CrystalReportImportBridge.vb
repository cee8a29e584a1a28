' Imports a Crystal report by running a converter executable, kept in a folder beside the
' application, as a separate process and reading back the JSON file it writes. ImportReport builds
' the helper's command line, starts it and waits for it to exit. It then deserializes the
' temporary JSON into CrystalImportResult and deletes the file. The result classes below mirror
' that JSON: tables, links, fields, formulas, parameters and nested subreports, where each
' subreport carries the same shape as a full result.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Public Module CrystalReportImportBridge

    Private Const CrystalConverterFolderName As String = "CrystalConverter"
    Private Const CrystalConverterExeName As String = "CrystalConverter.exe"

    ' Runs the legacy Crystal converter helper out-of-process and parses its JSON output.
    Public Function ImportReport(
        reportPath As String,
        Optional finishedReportOutputPath As String = Nothing) As CrystalImportResult

        ' A blank path fails before any process is started or any temp file is named.
        If String.IsNullOrWhiteSpace(reportPath) Then
            Throw New ArgumentException("Crystal report path is required.", NameOf(reportPath))
        End If

        Dim converterPath = Path.Combine(AppContext.BaseDirectory, CrystalConverterFolderName, CrystalConverterExeName)
        If Not File.Exists(converterPath) Then
            Throw New FileNotFoundException("Crystal converter helper was not found.", converterPath)
        End If

        ' The GUID makes each call's output file name unique, so concurrent imports do not share
        ' one JSON file.
        Dim tempJsonPath = Path.Combine(
            Path.GetTempPath(),
            $"PELLANIA_CrystalImport_{GlobalVars.ProcessID}_{Guid.NewGuid():N}.json")

        Dim argBuilder As New StringBuilder()
        argBuilder.Append(QuoteArg($"/in:{reportPath}"))
        argBuilder.Append(" ")
        argBuilder.Append(QuoteArg($"/out:{tempJsonPath}"))

        ' The layout output path is passed only when a finished-report path is given, and
        ' ReportsImport.exe is forwarded only if it exists next to the converter.
        If Not String.IsNullOrWhiteSpace(finishedReportOutputPath) Then
            argBuilder.Append(" ")
            argBuilder.Append(QuoteArg($"/layoutOut:{finishedReportOutputPath}"))

            Dim reportsImportExe = Path.Combine(AppContext.BaseDirectory, CrystalConverterFolderName, "ReportsImport.exe")
            If File.Exists(reportsImportExe) Then
                argBuilder.Append(" ")
                argBuilder.Append(QuoteArg($"/reportsImport:{reportsImportExe}"))
            End If
        End If

        ' Both streams are redirected, so the helper's output can be captured for the failure
        ' message while it runs without a console window.
        Using converterProcess = Process.Start(New ProcessStartInfo With {
            .FileName = converterPath,
            .Arguments = argBuilder.ToString(),
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True
        })
            If converterProcess Is Nothing Then Throw New InvalidOperationException("Failed to start Crystal converter helper.")
            ' Stderr is drained asynchronously while stdout is read synchronously; reading them
            ' one after the other could deadlock if the helper filled the unread pipe's buffer and
            ' blocked.
            Dim stderrTask = converterProcess.StandardError.ReadToEndAsync()
            Dim stdout = converterProcess.StandardOutput.ReadToEnd()
            Dim stderr = stderrTask.Result
            ' Waiting after both streams reach end makes ExitCode available for the check below.
            converterProcess.WaitForExit()

            ' On a nonzero exit the temp file is removed and both captured streams are included in
            ' the exception text.
            If converterProcess.ExitCode <> 0 Then
                Try
                    File.Delete(tempJsonPath)
                Catch
                    ' Best effort cleanup only.
                End Try
                Throw New InvalidOperationException(
                    $"Crystal converter helper failed with exit code {converterProcess.ExitCode}.{Environment.NewLine}{stdout}{Environment.NewLine}{stderr}")
            End If
        End Using

        Try
            ' If the helper exited with 0 but wrote no file, ReadAllText throws, and the Finally
            ' below still runs.
            Dim importResult = JsonConvert.DeserializeObject(Of CrystalImportResult)(File.ReadAllText(tempJsonPath))
            Return importResult
        Finally
            ' Deletion failures are swallowed so they never replace the parsed result or the read
            ' exception.
            Try
                If File.Exists(tempJsonPath) Then
                    File.Delete(tempJsonPath)
                End If
            Catch
                ' Best effort cleanup only.
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Wraps the value in double quotes and backslash-escapes embedded quotes, so /in:C:\My
    ''' Reports\x.rpt becomes "/in:C:\My Reports\x.rpt" and the space stays inside one argument.
    ''' </summary>
    Private Function QuoteArg(value As String) As String
        Return """" & value.Replace("""", "\""") & """"
    End Function

End Module


''' <summary>
''' Deserialization target for the helper's JSON; Newtonsoft matches property names to JSON keys
''' case-insensitively by default.
''' </summary>
Public Class CrystalImportResult
    Public Property SourcePath As String
    Public Property ReportName As String
    Public Property RecordSelectionFormulaRaw As String
    Public Property AdvancedFiltering As String
    Public Property AdvancedFilteringOption As Boolean
    Public Property LayoutOutputPath As String
    Public Property LayoutImportSucceeded As Boolean
    Public Property LayoutImportError As String
    Public Property SqlQueryString As String
    Public Property SqlQuerySource As String
    Public Property SqlQueryError As String
    Public Property UsesFullyQualifiedTableNames As Boolean
    Public Property Tables As List(Of CrystalTableInfo)
    Public Property Links As List(Of CrystalLinkInfo)
    Public Property Fields As List(Of CrystalFieldInfo)
    Public Property Formulas As List(Of CrystalFormulaInfo)
    Public Property Parameters As List(Of CrystalParameterInfo)
    Public Property SubReports As List(Of CrystalSubreportInfo)
End Class

''' <summary>
''' A subreport reuses every top-level result property and adds its host control name, query table
''' name and layout XML.
''' </summary>
Public Class CrystalSubreportInfo
    Inherits CrystalImportResult

    Public Property ControlName As String
    Public Property QueryTableName As String
    Public Property LayoutXml As String
End Class

Public Class CrystalTableInfo
    Public Property TableAlias As String
    Public Property TableName As String
    Public Property TablePrefix As String
    Public Property QualifiedName As String
    Public Property CommandText As String
End Class

Public Class CrystalLinkInfo
    Public Property SourceTable As String
    Public Property SourceField As String
    Public Property DestinationTable As String
    Public Property DestinationField As String
    Public Property Type As String
End Class

Public Class CrystalFieldInfo
    Public Property Schema As String
    Public Property Table As String
    Public Property Field As String
    Public Property Type As String
    Public Property QualifiedName As String
End Class

Public Class CrystalFormulaInfo
    Public Property Name As String
    Public Property FormulaName As String
    Public Property Text As String
    Public Property ValueType As String
End Class
