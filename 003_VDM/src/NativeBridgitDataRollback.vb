''' <summary>
''' The data bindings and filters of a designer's object data sources, taken before a preview
''' reads them, and put back if the preview fails.
''' </summary>
Friend NotInheritable Class NativeBridgitDataRollback
    Private ReadOnly bindings As New List(Of Tuple(Of DevExpress.DashboardCommon.DashboardObjectDataSource, Object, String))()

    Private Sub New()
    End Sub

    Public Shared Function Capture(designer As DevExpress.DashboardWin.DashboardDesigner) As NativeBridgitDataRollback
        Dim rollback As New NativeBridgitDataRollback()
        For Each source In designer.Dashboard.DataSources.OfType(Of DevExpress.DashboardCommon.DashboardObjectDataSource)()
            rollback.bindings.Add(Tuple.Create(source, source.DataSource, source.Filter))
        Next
        Return rollback
    End Function

    ''' <summary>Puts each binding and filter back and reloads the designer's data.</summary>
    Public Shared Function RestoreAsync(designer As DevExpress.DashboardWin.DashboardDesigner, rollback As NativeBridgitDataRollback) As Task
        If rollback Is Nothing Then Return Task.CompletedTask
        For Each binding In rollback.bindings
            binding.Item1.DataSource = binding.Item2
            binding.Item1.Filter = binding.Item3
        Next
        designer.ReloadData()
        Return Task.CompletedTask
    End Function
End Class
