''' <summary>
''' The rows of each dashboard data source read once for one evidence build and handed out again
''' to later reads under the same state.
''' </summary>
Friend NotInheritable Class DashboardDataReuseSession
    Private ReadOnly tables As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(coordinator As DashboardStateCoordinator)
        Me.Coordinator = If(coordinator, DashboardStateCoordinator.None)
    End Sub

    Public ReadOnly Property Coordinator As DashboardStateCoordinator

    ''' <summary>The source's rows as a table (DataTable, first table of a DataSet, or a DataView's rows); Nothing for other bindings.</summary>
    Public Function GetTable(source As DevExpress.DashboardCommon.DashboardObjectDataSource) As DataTable
        Dim key = Coordinator.StateKey & "|" & source.Name
        Dim table As DataTable = Nothing
        If tables.TryGetValue(key, table) Then Return table
        Dim value = source.DataSource
        table = TryCast(value, DataTable)
        If table Is Nothing AndAlso TypeOf value Is DataSet AndAlso DirectCast(value, DataSet).Tables.Count > 0 Then table = DirectCast(value, DataSet).Tables(0)
        If table Is Nothing AndAlso TypeOf value Is DataView Then table = DirectCast(value, DataView).ToTable()
        tables(key) = table
        Return table
    End Function
End Class
