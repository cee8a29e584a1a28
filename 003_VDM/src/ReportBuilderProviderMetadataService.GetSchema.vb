Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Friend Module ReportBuilderProviderMetadataService
    ''' <summary>
    ''' The catalog read from the provider's own column metadata (GetSchema "Columns").
    ''' </summary>
    Friend Function GetSchema(connectionName As String) As ReportBuilderSchemaCatalog
        Dim connection = If(String.IsNullOrWhiteSpace(connectionName), Nothing, GlobalVars.AppConnections.ReturnConnection(connectionName))
        Return ReportBuilderSchemaContextService.LoadProviderSchemaColumnsCatalog(connectionName, connection)
    End Function
End Module
