''' <summary>
''' Separates failures of the SQL itself from infrastructure failures and from cancellation.
''' </summary>
Friend Enum ReportBuilderDatabaseFailureKind
    DatabaseSql
    Infrastructure
    Cancelled
End Enum
