' Loads a connection's schema catalog asynchronously; an optional flag, False by default, requests
' a forced refresh.
Imports System.Threading
Imports System.Threading.Tasks

Friend Interface IReportBuilderSchemaCatalogProvider

    Function LoadCatalogAsync(connectionName As String, cancellationToken As CancellationToken, Optional forceRefresh As Boolean = False) As Task(Of ReportBuilderSchemaCatalog)

End Interface
