''' <summary>
''' Defines the limits that govern result profiling and the plain data objects that carry a
''' profiling outcome, then turns that outcome into prompt text. A policy is built from the global
''' VDM settings. When observation is off, it zeroes both the row and the column profile limits, and
''' the factory always sets raw values to disallowed. An observation holds whole-result counts, the
''' slice that was covered, and one entry per profiled column. BuildPromptSummary sorts those
''' entries by ordinal, caps them, and writes line-oriented text that states it carries no cell
''' values.
''' </summary>
Friend NotInheritable Class BridgitDataDisclosurePolicy
    Public Property PolicyName As String = "query_builder_metadata_only"
    Public Property DisclosureLevel As String = "aggregate_metadata"
    Public Property AllowRawValues As Boolean
    Public Property AllowColumnCardinality As Boolean = True
    Public Property MaxProfileRows As Integer = 1000
    Public Property MaxProfileColumns As Integer = 60

    Friend Shared Function CreateQueryBuilderDefault() As BridgitDataDisclosurePolicy
        ' Every later read of GlobalVars.VDMSettings in this factory sits behind this flag, either
        ' after AndAlso or in the chosen branch of If. A missing settings object therefore yields
        ' the disabled policy instead of a null dereference.
        Dim observationEnabled = GlobalVars.VDMSettings IsNot Nothing AndAlso GlobalVars.VDMSettings.Bridgit_ResultObservationEnabled
        ' Example: with observation enabled and a settings row limit of 500, profiling covers at
        ' most 500 rows and 60 columns. When disabled, both limits are 0, so Build still records
        ' result counts but profiles no column.
        Return New BridgitDataDisclosurePolicy With {
            .PolicyName = If(observationEnabled, "query_builder_metadata_only", "query_builder_observation_disabled"),
            .DisclosureLevel = If(observationEnabled, "aggregate_metadata", "disabled"),
            .AllowRawValues = False,
            .AllowColumnCardinality = observationEnabled AndAlso GlobalVars.VDMSettings.Bridgit_ResultCardinalityEnabled,
            .MaxProfileRows = If(observationEnabled, GlobalVars.VDMSettings.Bridgit_ResultProfileMaxRows, 0),
            .MaxProfileColumns = If(observationEnabled, 60, 0)
        }
    End Function
End Class

Public NotInheritable Class BridgitResultColumnObservation
    Public Property ColumnName As String = ""
    Public Property DataTypeName As String = ""
    Public Property Ordinal As Integer
    Public Property ProfiledRowCount As Integer
    Public Property NullCount As Integer
    Public Property DistinctCount As Integer?
    Public Property IsUniqueInProfile As Boolean?
End Class

Public NotInheritable Class BridgitResultObservation
    Public Property WorkspaceId As String = ""
    Public Property RunId As String = ""
    Public Property ConnectionName As String = ""
    Public Property ReportName As String = ""
    Public Property SourceSqlSignature As String = ""
    Public Property DisclosurePolicyName As String = ""
    Public Property DisclosureLevel As String = ""
    Public Property ContainsRawValues As Boolean
    Public Property ResultRowCount As Integer
    Public Property ResultColumnCount As Integer
    Public Property ProfiledRowCount As Integer
    Public Property ProfiledColumnCount As Integer
    Public Property ProfileWasSampled As Boolean
    Public Property ColumnsWereTruncated As Boolean
    Public Property Columns As New List(Of BridgitResultColumnObservation)
    Public Property CapturedAtUtc As DateTime = DateTime.UtcNow

    Friend Function BuildPromptSummary(Optional maxColumns As Integer = 40) As String
        ' Each count passes through Math.Max(0, …) so a negative value never reaches the text. The
        ' :N0 format adds group separators using the current culture.
        Dim lines As New List(Of String) From {
            "Privacy-safe result observation:",
            "- This observation was computed locally by VDM. It contains structural and aggregate metadata only; it does not contain result cell values.",
            $"- Rows returned: {Math.Max(0, ResultRowCount):N0}",
            $"- Columns returned: {Math.Max(0, ResultColumnCount):N0}",
            $"- Profile coverage: {Math.Max(0, ProfiledRowCount):N0} row(s), {Math.Max(0, ProfiledColumnCount):N0} column(s); rowSampled={If(ProfileWasSampled, "yes", "no")}; columnsTruncated={If(ColumnsWereTruncated, "yes", "no")}",
            $"- Disclosure policy: {If(DisclosurePolicyName, "").Trim()}; rawValuesIncluded={If(ContainsRawValues, "yes", "no")}",
            "- Do not claim to know individual returned values, labels, identifiers, minima, maxima, or row contents from this observation."
        }

        ' A negative maxColumns is treated as zero, which drops the whole column section.
        Dim columnLimit = Math.Max(0, maxColumns)
        ' Null entries are skipped and the rest are sorted by Ordinal before the cap, so the
        ' summary keeps the leftmost result columns whatever order they were added in.
        Dim profiledColumns = (If(Columns, New List(Of BridgitResultColumnObservation)())).
            Where(Function(item) item IsNot Nothing).
            OrderBy(Function(item) item.Ordinal).
            Take(columnLimit).
            ToList()

        If profiledColumns.Count > 0 Then
            lines.Add("Observed result columns:")
            For Each item In profiledColumns
                ' Cardinality text appears only when DistinctCount was filled, which Build does
                ' only when the policy allows cardinality. A missing IsUniqueInProfile reads as
                ' no.
                Dim cardinalityText = If(item.DistinctCount.HasValue,
                    $"; distinctInProfile={item.DistinctCount.Value:N0}; uniqueInProfile={If(item.IsUniqueInProfile.GetValueOrDefault(), "yes", "no")}",
                    "")
                lines.Add($"- {item.ColumnName} ({item.DataTypeName}); nullsInProfile={item.NullCount:N0}/{item.ProfiledRowCount:N0}{cardinalityText}")
            Next

            ' Example: 60 stored columns with the default cap of 40 adds one line saying 20 more
            ' were omitted.
            If Columns.Count > profiledColumns.Count Then
                lines.Add($"- {Columns.Count - profiledColumns.Count:N0} additional profiled column(s) omitted from this prompt summary.")
            End If
        End If

        Return String.Join(vbCrLf, lines)
    End Function
End Class
