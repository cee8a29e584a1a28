' Turns layouts imported from Crystal into this form's report model and binds them to data.
' BuildCrystalImportFinishedReportDataSet builds one DataSet with a "Details" table, an optional
' "Summary" table, and an empty table per imported subreport. ApplyCrystalImportedSubreports
' stores each subreport layout on the ViewInfo as a line array, linking a control name to a table
' name, and can first nest its bands under a DetailReportBand.
' AttachCrystalImportedSubreportSources must run after that, because it follows those links to
' load each layout into the matching XRSubreport. The remaining helpers strip imported data-access
' components and reconcile report parameters with the view's parameters by normalized name.
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UI
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.WinForms
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private p As Point
    ''' <summary>
    ''' Moves the root report's detail and group bands into a DetailReportBand bound to dataMember,
    ''' so the nested band carries the binding and the root is left unbound. If a DetailReportBand
    ''' for that member already exists, the bands stay where they are and only the binding is
    ''' adjusted.
    ''' </summary>
    Private Sub WrapCrystalImportedReportForMulti(report As XtraReport, dataMember As String)
        If report Is Nothing Then Return
        ' A blank member falls back to "Details", the same table name
        ' BuildCrystalImportFinishedReportDataSet gives the main data.
        If String.IsNullOrWhiteSpace(dataMember) Then dataMember = "Details"

        Dim importedDetailReport = report.Bands.OfType(Of DetailReportBand)().
        FirstOrDefault(Function(d) String.Equals(d.DataMember, dataMember, StringComparison.OrdinalIgnoreCase))
        If importedDetailReport IsNot Nothing Then
            ' The lookup ignores case, so reassigning here sets the stored member to exactly the
            ' spelling passed in.
            importedDetailReport.DataMember = dataMember
            EnsureCrystalRootDetailBand(report)
            ' The root's binding is cleared so that only the nested DetailReportBand iterates the
            ' table's rows.
            report.DataSource = Nothing
            report.DataMember = ""
            Return
        End If

        ' Bands are collected first, because removing them from report.Bands inside the same loop
        ' would change the collection while it is being enumerated.
        Dim bandsToMove As New List(Of Band)
        For Each band As Band In report.Bands
            If CanMoveCrystalBandIntoDetailReport(band) Then bandsToMove.Add(band)
        Next

        ' With no detail or group bands there is nothing to nest, so the root only gets a detail
        ' band if it lacks one.
        If bandsToMove.Count = 0 Then
            EnsureCrystalRootDetailBand(report)
            Return
        End If

        Dim detailReport As New DetailReportBand With {
        .Name = GetUniqueCrystalBandName(report, "DetailReport" & NormalizeCrystalMultiQueryTableName(dataMember)),
        .DataMember = dataMember
    }

        For Each band As Band In bandsToMove
            report.Bands.Remove(band)
            detailReport.Bands.Add(band)
        Next

        ' If only group headers or footers were moved, the nested report still needs its own
        ' DetailBand.
        If detailReport.Bands.OfType(Of DetailBand)().Count() = 0 Then
            detailReport.Bands.Add(New DetailBand() With {
            .Name = GetUniqueCrystalBandName(report, "DetailBand" & NormalizeCrystalMultiQueryTableName(dataMember))
        })
        End If

        report.Bands.Add(detailReport)
        ' The root's original DetailBand may have just been moved into the nested report, so an
        ' empty one is added back when none remains.
        EnsureCrystalRootDetailBand(report)
        report.DataSource = Nothing
        report.DataMember = ""
    End Sub
    Private Sub EnsureCrystalRootDetailBand(report As XtraReport)
        If report Is Nothing Then Return
        If report.Bands.OfType(Of DetailBand)().Count() = 0 Then
            report.Bands.Add(New DetailBand() With {
            .Name = GetUniqueCrystalBandName(report, "Detail")
        })
        End If
    End Sub
    ''' <summary>
    ''' Only detail and group bands qualify, so report and page headers and footers stay on the root
    ''' report.
    ''' </summary>
    Private Function CanMoveCrystalBandIntoDetailReport(band As Band) As Boolean
        Return TypeOf band Is DetailBand OrElse TypeOf band Is GroupHeaderBand OrElse TypeOf band Is GroupFooterBand
    End Function
    ''' <summary>
    ''' Tries baseName first, then appends 1, 2, and so on to the base, not to the previous
    ''' candidate. For example, if "Detail" and "Detail1" are taken, the result is "Detail2". A
    ''' blank baseName is returned unchanged, because CrystalBandNameExists reports False for
    ''' blanks.
    ''' </summary>
    Private Function GetUniqueCrystalBandName(report As XtraReport, baseName As String) As String
        Dim candidate = baseName
        Dim index = 1
        While CrystalBandNameExists(report, candidate)
            candidate = baseName & index.ToString(Globalization.CultureInfo.InvariantCulture)
            index += 1
        End While
        Return candidate
    End Function
    Private Function CrystalBandNameExists(report As XtraReport, bandName As String) As Boolean
        If report Is Nothing OrElse String.IsNullOrWhiteSpace(bandName) Then Return False
        ' Both the full control tree and the top-level Bands collection are searched, with names
        ' compared without regard to case.
        Return report.AllControls(Of Band)().Any(Function(band) String.Equals(band.Name, bandName, StringComparison.OrdinalIgnoreCase)) OrElse
           report.Bands.OfType(Of Band)().Any(Function(band) String.Equals(band.Name, bandName, StringComparison.OrdinalIgnoreCase))
    End Function
    ''' <summary>
    ''' Builds the data used by the finished report. The details come from a copy of the filtered
    ''' binding table, else the unfiltered one. With neither available, a row-less table is built
    ''' with one column per distinct, non-blank imported field name. Copies are taken so that
    ''' renaming and adding tables here leaves the shared AppConnections tables untouched.
    ''' </summary>
    Private Function BuildCrystalImportFinishedReportDataSet(currentReport As ViewInfo, importResult As CrystalImportResult) As DataSet
        Dim dataSet As New DataSet With {
        .DataSetName = "VDMData",
        .Namespace = "VDMData"
    }

        Dim detailTable As DataTable = Nothing

        If AppConnections.BindingTableFiltered IsNot Nothing Then
            detailTable = AppConnections.BindingTableFiltered.Copy()
        ElseIf AppConnections.BindingTable IsNot Nothing Then
            detailTable = AppConnections.BindingTable.Copy()
        Else
            detailTable = New DataTable()

            If importResult IsNot Nothing AndAlso importResult.Fields IsNot Nothing Then
                For Each fld In importResult.Fields
                    If String.IsNullOrWhiteSpace(fld.Field) Then Continue For
                    If detailTable.Columns.Contains(fld.Field) Then Continue For
                    ' Adding a column by name alone creates a String column, so this fallback
                    ' schema is all text.
                    detailTable.Columns.Add(fld.Field)
                Next
            End If
        End If

        ' The table is renamed regardless of its source, so the main data is always reachable
        ' under "Details".
        detailTable.TableName = "Details"
        dataSet.Tables.Add(detailTable)

        If dtSummaryFiltered IsNot Nothing Then
            Dim summaryTable = dtSummaryFiltered.Copy()
            summaryTable.TableName = "Summary"
            dataSet.Tables.Add(summaryTable)
        End If

        If importResult?.SubReports IsNot Nothing Then
            For Each importedSubReport In importResult.SubReports
                Dim tableName = GetCrystalSubreportQueryTableName(importedSubReport)
                If String.IsNullOrWhiteSpace(tableName) Then Continue For
                ' The first subreport to resolve to a table name creates that table; later ones
                ' with the same name, or one named "Details" or "Summary", reuse the existing
                ' table and add no columns.
                If dataSet.Tables.Contains(tableName) Then Continue For

                Dim subTable As New DataTable(tableName)

                If importedSubReport.Fields IsNot Nothing Then
                    For Each fld In importedSubReport.Fields
                        If String.IsNullOrWhiteSpace(fld.Field) Then Continue For
                        If subTable.Columns.Contains(fld.Field) Then Continue For
                        subTable.Columns.Add(fld.Field)
                    Next
                End If

                dataSet.Tables.Add(subTable)
            Next
        End If

        Return dataSet
    End Function

    ''' <summary>
    ''' Replaces the subreport definitions on currentReport with the imported ones. If the import
    ''' has no subreports, or currentReport is null, existing entries are left untouched. Otherwise
    ''' both lists are cleared, and each subreport with layout XML becomes one FRSubReport keyed by
    ''' table name, plus one SubReportLink from the control name to that table.
    ''' </summary>
    Private Sub ApplyCrystalImportedSubreports(importResult As CrystalImportResult, currentReport As ViewInfo, importSubreportsAsMulti As Boolean)
        If importResult?.SubReports Is Nothing OrElse importResult.SubReports.Count = 0 Then Return
        If currentReport Is Nothing Then Return

        If currentReport.SubReports Is Nothing Then
            currentReport.SubReports = New List(Of FRSubReport)()
        End If

        If currentReport.SubReportLinks Is Nothing Then
            currentReport.SubReportLinks = New List(Of SubReportLink)()
        End If

        ' Clearing happens only after the early returns, so an import with no subreports keeps
        ' whatever definitions were there before.
        currentReport.SubReports.Clear()
        currentReport.SubReportLinks.Clear()

        For Each importedSubReport In importResult.SubReports
            If String.IsNullOrWhiteSpace(importedSubReport?.LayoutXml) Then Continue For

            Dim queryTableName As String = GetCrystalSubreportQueryTableName(importedSubReport)
            ' This name has to equal the XRSubreport's ReportSourceUrl, because that is how
            ' AttachCrystalImportedSubreportSources finds the link later.
            Dim subreportFieldName As String = If(String.IsNullOrWhiteSpace(importedSubReport.ControlName),
                                              queryTableName,
                                              importedSubReport.ControlName.Trim())
            Dim layoutXml As String = NormalizeCrystalFinishedReportLayoutXml(
            importedSubReport.LayoutXml,
            currentReport,
            queryTableName,
            queryTableName
        )

            ' In multi mode the bands are nested under a DetailReportBand bound to the table;
            ' otherwise only the DataMember attribute on the layout's root element is set.
            If importSubreportsAsMulti Then
                layoutXml = WrapCrystalImportedSubreportLayoutForMulti(layoutXml, currentReport, queryTableName)
            Else
                layoutXml = SetCrystalImportedSubreportDataMember(layoutXml, queryTableName)
            End If

            ' Layouts are kept as an ArrayList of lines, the form
            ' ReportLayoutLoader.LoadReportXtraReport reads back later in this file.
            Dim reportLayout As ArrayList = CreateCrystalReportLayoutArray(layoutXml)

            ' Two imported subreports that resolve to the same table share one FRSubReport, and
            ' the later layout overwrites the earlier one.
            Dim subReport As FRSubReport = currentReport.SubReports.
            FirstOrDefault(Function(x) String.Equals(x.Name, queryTableName, StringComparison.OrdinalIgnoreCase))

            If subReport Is Nothing Then
                subReport = New FRSubReport With {
                .Name = queryTableName
            }
                currentReport.SubReports.Add(subReport)
            End If

            subReport.Report = reportLayout

            ' Links are matched by control name, so a repeated control name only repoints its
            ' existing link to the newer table.
            Dim subReportLink As SubReportLink = currentReport.SubReportLinks.
            FirstOrDefault(Function(x) String.Equals(x.SubReport, subreportFieldName, StringComparison.OrdinalIgnoreCase))

            If subReportLink Is Nothing Then
                currentReport.SubReportLinks.Add(New SubReportLink With {
                .SubReport = subreportFieldName,
                .Report = queryTableName
            })
            Else
                subReportLink.Report = queryTableName
            End If
        Next
    End Sub

    ''' <summary>
    ''' Round-trips the layout: it loads the lines into an XtraReport, restructures the bands, saves
    ''' the layout back to XML as UTF-8, and normalizes it again for the same data member. Any
    ''' exception returns the input unchanged, so the caller then stores the unwrapped layout.
    ''' </summary>
    Private Function WrapCrystalImportedSubreportLayoutForMulti(xmlText As String, currentReport As ViewInfo, dataMember As String) As String
        If String.IsNullOrWhiteSpace(xmlText) OrElse String.IsNullOrWhiteSpace(dataMember) Then Return xmlText

        Try
            Using report As XtraReport = ReportLayoutLoader.LoadReportXtraReport(CreateCrystalReportLayoutArray(xmlText))
                WrapCrystalImportedReportForMulti(report, dataMember)
                Dim normalizedXml As String
                Using ms As New IO.MemoryStream()
                    report.SaveLayoutToXml(ms)
                    normalizedXml = System.Text.Encoding.UTF8.GetString(ms.ToArray())
                End Using
                Return NormalizeCrystalFinishedReportLayoutXml(normalizedXml, currentReport, dataMember, dataMember)
            End Using
        Catch
            Return xmlText
        End Try
    End Function

    ''' <summary>
    ''' For each XRSubreport found in the report, follows ReportSourceUrl to a SubReportLink and
    ''' then to the FRSubReport of the same name. It loads a fresh XtraReport from the stored lines
    ''' and binds it to the shared DataSet. Controls with no link, no matching subreport or an empty
    ''' layout are left as they are.
    ''' </summary>
    Private Sub AttachCrystalImportedSubreportSources(report As XtraReport, currentReport As ViewInfo, reportDataSet As DataSet)
        If report Is Nothing Then Return
        If currentReport?.SubReports Is Nothing OrElse currentReport.SubReportLinks Is Nothing Then Return

        For Each subreportControl In GetCrystalImportedSubreportControls(report)
            Dim subreportName = subreportControl.ReportSourceUrl

            Dim subReportLink = currentReport.SubReportLinks.
            FirstOrDefault(Function(x) String.Equals(x.SubReport, subreportName, StringComparison.OrdinalIgnoreCase))
            If subReportLink Is Nothing OrElse String.IsNullOrWhiteSpace(subReportLink.Report) Then Continue For

            Dim subReport = currentReport.SubReports.
            FirstOrDefault(Function(x) String.Equals(x.Name, subReportLink.Report, StringComparison.OrdinalIgnoreCase))
            If subReport Is Nothing OrElse subReport.Report Is Nothing OrElse subReport.Report.Count = 0 Then Continue For

            Dim subReportDoc As XtraReport = ReportLayoutLoader.LoadReportXtraReport(subReport.Report)
            subReportDoc.Name = subReportLink.Report
            subReportDoc.DisplayName = subReportLink.Report
            subReportDoc.DataSource = reportDataSet
            ' The data member is the link's table name, which matches the table created for that
            ' subreport in BuildCrystalImportFinishedReportDataSet when both come from
            ' GetCrystalSubreportQueryTableName.
            subReportDoc.DataMember = subReportLink.Report
            subreportControl.ReportSource = subReportDoc
        Next
    End Sub
    Private Sub RemoveCrystalImportedSubreportControls(report As XtraReport)
        If report Is Nothing Then Return
        ' Each found subreport control is detached from its parent container; a control with no
        ' parent stays where it is.
        For Each subreportControl In GetCrystalImportedSubreportControls(report).ToList()
            Dim parentControl = subreportControl.Parent
            If parentControl IsNot Nothing Then
                parentControl.Controls.Remove(subreportControl)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gathers subreport controls in two passes: the library's AllControls enumeration, then a
    ''' manual walk of bands, child controls and sub-bands. AddCrystalImportedSubreportControl drops
    ''' controls already in the list, so combining the passes lists each control once, in the order
    ''' it was first seen.
    ''' </summary>
    Private Function GetCrystalImportedSubreportControls(report As XtraReport) As List(Of XRSubreport)
        Dim result As New List(Of XRSubreport)()
        If report Is Nothing Then Return result

        For Each subreportControl As XRSubreport In report.AllControls(Of XRSubreport)()
            AddCrystalImportedSubreportControl(result, subreportControl)
        Next

        For Each importedBand As Band In report.Bands
            AddCrystalImportedSubreportControlsFromBand(result, importedBand)
        Next

        Return result
    End Function
    Private Sub AddCrystalImportedSubreportControlsFromBand(subreportControls As List(Of XRSubreport), band As Band)
        If band Is Nothing Then Return

        For Each control As XRControl In band.Controls
            AddCrystalImportedSubreportControlsFromControl(subreportControls, control)
        Next

        For Each subBand As SubBand In band.SubBands
            AddCrystalImportedSubreportControlsFromBand(subreportControls, subBand)
        Next
    End Sub

    ''' <summary>
    ''' Recurses through nested child controls. When a control is itself a Band, its sub-bands are
    ''' walked as well.
    ''' </summary>
    Private Sub AddCrystalImportedSubreportControlsFromControl(subreportControls As List(Of XRSubreport), control As XRControl)
        If control Is Nothing Then Return

        Dim subreport = TryCast(control, XRSubreport)
        If subreport IsNot Nothing Then
            AddCrystalImportedSubreportControl(subreportControls, subreport)
        End If

        For Each child As XRControl In control.Controls
            AddCrystalImportedSubreportControlsFromControl(subreportControls, child)
        Next

        Dim band = TryCast(control, Band)
        If band IsNot Nothing Then
            For Each subBand As SubBand In band.SubBands
                AddCrystalImportedSubreportControlsFromBand(subreportControls, subBand)
            Next
        End If
    End Sub
    Private Sub AddCrystalImportedSubreportControl(subreportControls As List(Of XRSubreport), subreportControl As XRSubreport)
        If subreportControl Is Nothing OrElse subreportControls.Contains(subreportControl) Then Return
        subreportControls.Add(subreportControl)
    End Sub

    ''' <summary>
    ''' Sets the DataMember attribute on the layout's root element. Any text before the first '&lt;'
    ''' is dropped first; if there is no '&lt;', the text is kept as is. If parsing fails, the text
    ''' is returned with that leading part already removed. When the document has no declaration,
    ''' the result starts with a bare newline.
    ''' </summary>
    Private Function SetCrystalImportedSubreportDataMember(xmlText As String, dataMember As String) As String
        If String.IsNullOrWhiteSpace(xmlText) OrElse String.IsNullOrWhiteSpace(dataMember) Then Return xmlText

        Dim xmlStart = xmlText.IndexOf("<"c)
        If xmlStart > 0 Then xmlText = xmlText.Substring(xmlStart)

        Try
            ' PreserveWhitespace together with DisableFormatting keeps the original text layout
            ' apart from the changed attribute.
            Dim doc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlText, System.Xml.Linq.LoadOptions.PreserveWhitespace)
            If doc.Root IsNot Nothing Then
                doc.Root.SetAttributeValue(XName.Get("DataMember"), dataMember)
            End If
            Return doc.Declaration?.ToString() & Environment.NewLine & doc.ToString(System.Xml.Linq.SaveOptions.DisableFormatting)
        Catch
            Return xmlText
        End Try
    End Function
    ''' <summary>
    ''' Splits XML text into lines after mapping CRLF and lone CR to LF. For example, "a\r\nb\rc"
    ''' becomes "a", "b", "c". CRLF has to be replaced before CR, or each CRLF would become two LFs
    ''' and add an empty line. Null input yields one empty line, and a trailing newline yields a
    ''' trailing empty entry.
    ''' </summary>
    Private Function CreateCrystalReportLayoutArray(xmlText As String) As ArrayList
        Dim reportLayout As New ArrayList()
        Dim normalizedXmlText As String = (If(xmlText, "")).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)

        For Each xmlLine In normalizedXmlText.Split({vbLf}, StringSplitOptions.None)
            reportLayout.Add(xmlLine)
        Next

        Return reportLayout
    End Function

    ''' <summary>
    ''' Removes imported data-access components from both ComponentStorage and the designer
    ''' container. Both loops run backwards so that removing an item does not shift the ones still
    ''' to be checked.
    ''' </summary>
    Private Sub RemoveImportedCrystalReportDataSources(report As XtraReport)
        For i As Integer = report.ComponentStorage.Count - 1 To 0 Step -1
            Dim component = report.ComponentStorage(i)
            If IsImportedCrystalReportDataSource(component) Then report.ComponentStorage.RemoveAt(i)
        Next

        If report.Container Is Nothing Then Return
        For i As Integer = report.Container.Components.Count - 1 To 0 Step -1
            Dim component = report.Container.Components(i)
            If IsImportedCrystalReportDataSource(component) Then report.Container.Remove(component)
        Next
    End Sub
    ''' <summary>
    ''' Matches by type name: any type whose full name contains the DevExpress.DataAccess namespace
    ''' or the text "SqlDataSource", in any case.
    ''' </summary>
    Private Function IsImportedCrystalReportDataSource(component As System.ComponentModel.IComponent) As Boolean
        If component Is Nothing Then Return False
        Dim typeName = component.GetType().FullName
        Return typeName IsNot Nothing AndAlso
           (typeName.IndexOf("DevExpress.DataAccess.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            typeName.IndexOf("SqlDataSource", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function
    ''' <summary>
    ''' Turns off the parameter prompt in every case. When view parameters exist, it drops report
    ''' parameters without the "ViewParameter_" prefix, and those that match no view parameter.
    ''' Matched ones are renamed to the canonical name, hidden, and retyped and revalued from the
    ''' view parameter. Any view parameter still missing is then added. For example,
    ''' "ViewParameter_Start Date" matches a view parameter named "Start Date" and becomes
    ''' "ViewParameter_Start_Date".
    ''' </summary>
    Private Sub NormalizeImportedCrystalReportParameters(report As XtraReport, currentReport As ViewInfo)
        If report Is Nothing Then Return

        report.RequestParameters = False

        If currentReport Is Nothing OrElse currentReport.Parameters Is Nothing Then Return

        ' The loop runs backwards because RemoveReportParameter removes by index.
        For i As Integer = report.Parameters.Count - 1 To 0 Step -1
            Dim reportParameter = report.Parameters(i)

            If Not reportParameter.Name.StartsWith("ViewParameter_", StringComparison.OrdinalIgnoreCase) Then
                RemoveReportParameter(report, i, reportParameter)
                Continue For
            End If

            Dim viewParameter = FindCrystalViewParameterForReportParameter(currentReport, reportParameter.Name, reportParameter.Description)
            If viewParameter Is Nothing Then
                RemoveReportParameter(report, i, reportParameter)
                Continue For
            End If

            reportParameter.Name = BuildVdmReportParameterName(viewParameter)
            reportParameter.Description = "View Level Parameter"
            reportParameter.Visible = False
            Dim parameterType = GetVdmReportParameterType(viewParameter)
            reportParameter.Type = parameterType
            reportParameter.Value = GetVdmReportParameterValue(viewParameter, parameterType)
        Next

        For Each viewParameter In currentReport.Parameters
            Dim reportParameterName = BuildVdmReportParameterName(viewParameter)

            ' Parameters renamed in the loop above already carry the canonical name, so this check
            ' keeps them from being added a second time.
            If report.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter).Any(Function(x) String.Equals(x.Name, reportParameterName, StringComparison.OrdinalIgnoreCase)) Then Continue For

            Dim parameterType = GetVdmReportParameterType(viewParameter)
            report.Parameters.Add(New DevExpress.XtraReports.Parameters.Parameter() With {
            .Name = reportParameterName,
            .Description = "View Level Parameter",
            .Visible = False,
            .Type = parameterType,
            .Value = GetVdmReportParameterValue(viewParameter, parameterType)
        })
        Next
    End Sub
    ''' <summary>
    ''' Removes the parameter at the index and then unregisters the same instance from the
    ''' container. An out-of-range index does nothing, and only the first reference match is removed
    ''' from the container.
    ''' </summary>
    Private Sub RemoveReportParameter(report As XtraReport, parameterIndex As Integer, reportParameter As DevExpress.XtraReports.Parameters.Parameter)
        If report Is Nothing OrElse parameterIndex < 0 OrElse parameterIndex >= report.Parameters.Count Then Return

        report.Parameters.RemoveAt(parameterIndex)

        If report.Container Is Nothing OrElse reportParameter Is Nothing Then Return

        For i As Integer = report.Container.Components.Count - 1 To 0 Step -1
            If Object.ReferenceEquals(report.Container.Components(i), reportParameter) Then
                report.Container.Remove(reportParameter)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds up to two match keys from the normalized report parameter name and description,
    ''' dropping blanks and duplicates. A view parameter matches if any key equals the normalized
    ''' form of its canonical name or of its raw name, or if the key and the canonical form agree
    ''' once reduced to letters and digits. The first view parameter in list order wins.
    ''' </summary>
    Private Function FindCrystalViewParameterForReportParameter(currentReport As ViewInfo, reportParameterName As String, Optional reportParameterDescription As String = "") As ViewParameter
        If currentReport Is Nothing OrElse currentReport.Parameters Is Nothing Then Return Nothing

        Dim matchNames As List(Of String) = New String() {
        NormalizeCrystalParameterMatchName(reportParameterName),
        NormalizeCrystalParameterMatchName(reportParameterDescription)
    }.Where(Function(candidate) Not String.IsNullOrWhiteSpace(candidate)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()

        Return currentReport.Parameters.Cast(Of ViewParameter)().
        FirstOrDefault(Function(x)
                           Dim viewParamMatchName = NormalizeCrystalParameterMatchName(Me.BuildVdmReportParameterName(x))
                           Dim vdmParamMatchName = NormalizeCrystalParameterMatchName(x.Name)

                           Return matchNames.Any(Function(matchName) Not String.IsNullOrWhiteSpace(matchName) AndAlso
                                                                  (String.Equals(matchName, viewParamMatchName, StringComparison.OrdinalIgnoreCase) OrElse
                                                                   String.Equals(matchName, vdmParamMatchName, StringComparison.OrdinalIgnoreCase) OrElse
                                                                   String.Equals(CompactCrystalParameterMatchName(matchName), CompactCrystalParameterMatchName(viewParamMatchName), StringComparison.OrdinalIgnoreCase)))
                       End Function)
    End Function

    ''' <summary>
    ''' Reduces a prompt-style name to an underscore-separated key. For example, "{?Enter
    ''' Start-Date:}" loses the outer ?, {, } and : characters, giving "Enter Start-Date". Then
    ''' "Enter " is stripped, the hyphen becomes "_", and the result is "Start_Date". The wrapper
    ''' characters are trimmed twice because "Enter " may sit inside them. Runs of underscores
    ''' collapse to one and outer underscores are removed.
    ''' </summary>
    Private Function NormalizeCrystalParameterMatchName(parameterName As String) As String
        If String.IsNullOrWhiteSpace(parameterName) Then Return ""
        Dim matchName As String = parameterName.Trim()
        If matchName.StartsWith("Parameters.", StringComparison.OrdinalIgnoreCase) Then matchName = matchName.Substring("Parameters.".Length)
        If matchName.StartsWith("ViewParameter_", StringComparison.OrdinalIgnoreCase) Then matchName = matchName.Substring("ViewParameter_".Length)
        matchName = matchName.Trim("?"c, "{"c, "}"c, "["c, "]"c, ":"c)
        If matchName.StartsWith("Enter ", StringComparison.OrdinalIgnoreCase) Then matchName = matchName.Substring("Enter ".Length)
        matchName = matchName.Trim("?"c, "{"c, "}"c, "["c, "]"c, ":"c)
        matchName = matchName.Replace(" ", "_").Replace("-", "_")
        matchName = System.Text.RegularExpressions.Regex.Replace(matchName, "[^\w]", "_")
        matchName = System.Text.RegularExpressions.Regex.Replace(matchName, "_+", "_").Trim("_"c)
        Return matchName
    End Function
    Private Function CompactCrystalParameterMatchName(parameterName As String) As String
        ' Keeps only Unicode letters and decimal digits, so "Start_Date" and "StartDate" both
        ' compact to "StartDate".
        Return System.Text.RegularExpressions.Regex.Replace(If(parameterName, ""), "[^\p{L}\p{Nd}]", "")
    End Function
    Private Function BuildVdmReportParameterName(parameter As ViewParameter) As String
        ' A null parameter or blank name yields just the prefix "ViewParameter_".
        Return "ViewParameter_" & NormalizeCrystalParameterMatchName(parameter?.Name)
    End Function
End Class
