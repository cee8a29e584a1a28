Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Names of the connections now being reopened (ConnectionsTryingToReopen), so the heartbeat
    ''' asks no second reopen of one already waiting.
    ''' </summary>
    Public ReadOnly Property ReopenConnectionQueue As List(Of String)
        Get
            Return ConnectionsTryingToReopen.Select(Function(Con) Con.ConnectionName).ToList()
        End Get
    End Property

    ''' <summary>
    ''' The connection's table list as its schema load left it (ConnectionSchema.SchemaTables, the
    ''' GetSchema("Tables") rows: catalog, schema, name, type). TestConnection reads the names of
    ''' the first row from it.
    ''' </summary>
    Private Function TableList(ByVal Con As ConnectionSchema) As DataTable
        Return Con.SchemaTables
    End Function

End Class
