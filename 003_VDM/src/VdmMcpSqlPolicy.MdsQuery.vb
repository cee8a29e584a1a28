Partial Friend NotInheritable Class VdmMcpSqlPolicy

    ''' <summary>
    ''' An MDS query runs on the MDS SQL Database, which is always SQL Server (VdmMcpMdsRun), so it
    ''' is held to the SQL Server read-only SELECT rules whatever the source profiles are.
    ''' </summary>
    Friend Shared Sub ValidateMdsQuery(sql As String)
        ValidateSqlServerSelect(sql)
    End Sub

End Class
