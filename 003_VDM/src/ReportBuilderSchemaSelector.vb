''' <summary>
''' Loads a schema catalog for a named connection through a catalog provider, passing the
''' cancellation token and forceRefresh option straight through.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaSelector
    Private ReadOnly _provider As IReportBuilderSchemaCatalogProvider

    Friend Sub New(provider As IReportBuilderSchemaCatalogProvider)
        ' Passing Nothing uses the default catalog provider.
        _provider = If(provider, New ReportBuilderSchemaCatalogProvider())
    End Sub

    Friend Function LoadCatalogAsync(connectionName As String,
                                     cancellationToken As Threading.CancellationToken,
                                     Optional forceRefresh As Boolean = False) As Task(Of ReportBuilderSchemaCatalog)
        Return _provider.LoadCatalogAsync(connectionName, cancellationToken, forceRefresh)
    End Function
End Class
