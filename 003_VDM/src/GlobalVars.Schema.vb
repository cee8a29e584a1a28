Partial Module GlobalVars

    ''' <summary>
    ''' A schema of a connection's database (the owner part of a table name, such as "dbo"). The
    ''' filter-statement builders in VDMMain declare one beside the field's connection.
    ''' </summary>
    Public Class Schema
    End Class

End Module
