''' <summary>
''' Reads the data a Visualize Designer request rests on from the designer's object data sources.
''' </summary>
Friend NotInheritable Class VisualizeDesignerAssistantRuntime

    Private Sub New()
    End Sub

    ''' <summary>
    ''' One evidence row per source row that passes the source's filter, holding the required fields
    ''' the source has, up to rowLimit rows. No sources named means every object data source; no
    ''' fields named means every column. A request that lost the host is cancelled.
    ''' </summary>
    Public Shared Async Function BuildEvidenceAsync(designer As DevExpress.DashboardWin.DashboardDesigner, sources As IEnumerable(Of String), requiredFieldNames As IEnumerable(Of String), session As DashboardDataReuseSession, cancellationToken As Threading.CancellationToken, progress As IProgress(Of String), rowLimit As Integer, ownsHost As Func(Of Boolean)) As Task(Of IEnumerable(Of VisualizeDesignerAssistantEvidence))
        Dim wanted = If(sources, Enumerable.Empty(Of String)()).Where(Function(name) Not String.IsNullOrWhiteSpace(name)).ToList()
        Dim fields = If(requiredFieldNames, Enumerable.Empty(Of String)()).Where(Function(name) Not String.IsNullOrWhiteSpace(name)).ToList()
        Dim evidence As New List(Of VisualizeDesignerAssistantEvidence)()
        For Each source In designer.Dashboard.DataSources.OfType(Of DevExpress.DashboardCommon.DashboardObjectDataSource)()
            cancellationToken.ThrowIfCancellationRequested()
            If ownsHost IsNot Nothing AndAlso Not ownsHost() Then Throw New OperationCanceledException("The Visualize Designer request changed.", cancellationToken)
            If wanted.Count > 0 AndAlso Not wanted.Contains(source.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
            Dim table = session.GetTable(source)
            If table Is Nothing Then Continue For
            progress?.Report($"Reading {source.Name}")
            Dim columns = table.Columns.Cast(Of DataColumn)().Where(Function(column) fields.Count = 0 OrElse fields.Contains(column.ColumnName, StringComparer.OrdinalIgnoreCase)).ToList()
            Dim rows = Await Task.Run(Function() FilteredRows(table, source.Filter)).ConfigureAwait(True)
            For Each row In rows
                If evidence.Count >= rowLimit Then Return evidence
                Dim item As New VisualizeDesignerAssistantEvidence With {.Source = source.Name}
                For Each column In columns
                    item.Values(column.ColumnName) = row(column.ColumnName)
                Next
                evidence.Add(item)
            Next
        Next
        Return evidence
    End Function

    ''' <summary>The table's current rows that fit the data source's filter criteria.</summary>
    Private Shared Function FilteredRows(table As DataTable, filter As String) As List(Of DataRowView)
        Dim view As New DataView(table)
        Dim rows = view.Cast(Of DataRowView)().ToList()
        If String.IsNullOrWhiteSpace(filter) Then Return rows
        Dim evaluator As New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(
            System.ComponentModel.TypeDescriptor.GetProperties(If(CObj(rows.FirstOrDefault()), view)),
            DevExpress.Data.Filtering.CriteriaOperator.Parse(filter))
        Return rows.Where(Function(row) evaluator.Fit(row)).ToList()
    End Function

End Class
