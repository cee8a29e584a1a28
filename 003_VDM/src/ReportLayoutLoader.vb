Imports DevExpress.XtraReports.UI
Imports System.IO
Imports System.Text

Public Module ReportLayoutLoader

    ''' <summary>
    ''' Repairs common BOM/prefix issues in XML so we can safely load it into XtraReport.
    ''' </summary>
    Private Function CanonicalizeReportXml(ByVal xmlText As String) As String
        If String.IsNullOrWhiteSpace(xmlText) Then
            Return xmlText
        End If

        Dim x As String = xmlText

        ' Cut anything before the first '<' (handles stray encoding bytes)
        Dim firstAngle As Integer = x.IndexOf("<"c)
        If firstAngle > 0 Then x = x.Substring(firstAngle)
        ' Trim BOMs / odd leading whitespace
        x = x.TrimStart(ChrW(&HFEFF), ChrW(0), " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)

        Dim r As New XtraReport()
        Try

        ' IMPORTANT: LoadLayout triggers DevExpress legacy deserialization checks.
        DevExpress.Utils.DeserializationSettings.InvokeTrusted(Sub()
                                                                   Using ms As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(x))
                                                                       r.LoadLayout(ms)
                                                                   End Using
                                                               End Sub)

        ' Re-save to normalize XML headers / namespaces / structure for stable loading
        Using normalizedLayout As New MemoryStream()
            r.SaveLayoutToXml(normalizedLayout)
            Return System.Text.Encoding.UTF8.GetString(normalizedLayout.ToArray())
        End Using
        Finally
            r.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads an XtraReport from an ArrayList of strings originating from ReviewCommandTable.Lines
    ''' </summary>
    ''' <param name="subReportLines">ArrayList read from "ReviewCommandTable.Lines"</param>
    ''' <returns>XtraReport loaded from XML only. Throws on header load failures.</returns>
    Public Function LoadReportXtraReport(ByVal subReportLines As ArrayList) As XtraReport

        If subReportLines Is Nothing Then
            Throw New ArgumentNullException(NameOf(subReportLines))
        End If

        Dim r As New XtraReport()

        Dim joined As String = String.Join(vbCrLf, subReportLines.Cast(Of Object)().Select(Function(o) If(o Is Nothing, "", o.ToString())).ToArray())
        Dim isLegacy As Boolean = (joined.IndexOf("namespace XtraReportSerialization", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (joined.IndexOf("<XRTypeInfo>", StringComparison.OrdinalIgnoreCase) >= 0)
        Dim LogViewName As String = If(Not String.IsNullOrWhiteSpace(GlobalVars.RunInfo.View.ViewName), GlobalVars.RunInfo.View.ViewName, GlobalVars.LoadedView)

        If isLegacy Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Legacy Finished Report serialization detected for view: {LogViewName}. Attempting to update to XML.", False, "", "Info", 9997, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Dim converterExePath = Path.Combine(AppContext.BaseDirectory, "Converter", "RepConverter_4_8.exe")
            If String.IsNullOrWhiteSpace(converterExePath) Then
                Throw New ArgumentException("converterExePath is required for CodeDOM layouts.", NameOf(converterExePath))
            End If

            If Not File.Exists(converterExePath) Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Converter not found. {converterExePath}", False, "", "Warning", 9998, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Throw New FileNotFoundException("Converter EXE not found.", converterExePath)
            End If

            ' ONE process, piped I/O, no temp files.
            Dim Result As String = RepXConversion.ConvertOnce(joined, converterExePath)

            Dim xmlText As String = CanonicalizeReportXml(Result)

            ' Load the 4.8 XML into a fresh report instance
            DevExpress.Utils.DeserializationSettings.InvokeTrusted(Sub()
                                                                       Using legacymemstream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(xmlText))
                                                                           r.LoadLayout(legacymemstream)
                                                                       End Using
                                                                   End Sub)


        Else
            ' Load the XML into a fresh report instance
            DevExpress.Utils.DeserializationSettings.InvokeTrusted(Sub()
                                                                       Using legacymemstream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(joined))
                                                                           r.LoadLayout(legacymemstream)
                                                                       End Using
                                                                   End Sub)


        End If
        Return r
    End Function

    ''' <summary>
    ''' Returns a cleaned ArrayList of lines for a report. If a legacy
    ''' XtraReportSerialization block is detected, the content is converted
    ''' once via the converter EXE before cleaning.
    ''' </summary>
    Public Function GetReportLinesAsXmlIfNeeded(ByVal reportLines As ArrayList) As ArrayList

        If reportLines Is Nothing Then
            Throw New ArgumentNullException(NameOf(reportLines))
        End If

        ' Join the original lines so we can check for a legacy header.
        ' Pump it back into an ArrayList if there is no legacy header that needs to be converted.
        Dim joinedOriginal As String = String.Join(vbCrLf, reportLines.Cast(Of Object)().Select(Function(o) If(o Is Nothing, "", o.ToString())).ToArray())
        Dim containsLegacyHeader As Boolean = (joinedOriginal.IndexOf("namespace XtraReportSerialization", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (joinedOriginal.IndexOf("<XRTypeInfo>", StringComparison.OrdinalIgnoreCase) >= 0)
        Dim fullXmlText As String = joinedOriginal
        Dim logViewName As String = If(Not String.IsNullOrWhiteSpace(GlobalVars.RunInfo.View.ViewName), GlobalVars.RunInfo.View.ViewName, GlobalVars.LoadedView)

        If containsLegacyHeader Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Legacy Finished Report serialization detected for view: {logViewName}. Attempting to update to XML.", False, "", "Info", 9999, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Dim converterExePath As String = Path.Combine(AppContext.BaseDirectory, "Converter", "RepConverter_4_8.exe")
            If String.IsNullOrWhiteSpace(converterExePath) Then
                Throw New ArgumentException("converterExePath is required for CodeDOM layouts.", NameOf(converterExePath))
            End If

            If Not File.Exists(converterExePath) Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Converter not found. {converterExePath}", False, "", "Warning", 10000, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Throw New FileNotFoundException("Converter EXE not found.", converterExePath)
            End If

            ' ONE process, piped I/O, no temp files.
            Dim converted As String = RepXConversion.ConvertOnce(joinedOriginal, converterExePath)

            fullXmlText = CanonicalizeReportXml(converted)
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Finished Report serialization updated for view: {logViewName}.", False, "", "Info", 6006, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End If
        Dim NewReportLines As New ArrayList
        Dim normalized As String = fullXmlText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim lines() As String = normalized.Split(New String() {vbLf}, StringSplitOptions.None)
        For Each lineText As String In lines
            NewReportLines.Add(lineText)
        Next
        Return NewReportLines
    End Function

    ''' <summary>
    ''' Clears 'target' and repopulates it with one entry per line of 'text'.
    ''' </summary>
    Private Sub ReplaceArrayListContentsWithText(ByVal target As ArrayList, ByVal text As String)
        target.Clear()

        Dim normalized As String = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim lines() As String = normalized.Split(New String() {vbLf}, StringSplitOptions.None)
        For Each lineText As String In lines
            target.Add(lineText)
        Next
    End Sub

End Module
