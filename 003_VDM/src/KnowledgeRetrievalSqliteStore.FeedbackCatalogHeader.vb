Imports System.IO

Partial Friend NotInheritable Class KnowledgeRetrievalSqliteStore
    ''' <summary>
    ''' Only the header (connection, provider, fingerprint) of the catalog saved for this discovery
    ''' SQL, read without write access. Nothing in the cases LoadSchemaCatalog gives Nothing.
    ''' </summary>
    Friend Shared Function ReadFeedbackCatalogHeader(databasePath As String, discoverySql As String) As ReportBuilderSchemaCatalog
        If String.IsNullOrWhiteSpace(databasePath) OrElse String.IsNullOrWhiteSpace(discoverySql) OrElse Not File.Exists(databasePath) Then Return Nothing
        Using connection = OpenConnection(databasePath, True)
            If Not HasTable(connection, "schema_catalogs") Then Return Nothing
            Return LoadSchemaCatalogHeader(connection, ComputeHash(discoverySql))
        End Using
    End Function
End Class
