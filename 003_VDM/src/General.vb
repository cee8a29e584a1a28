''' <summary>App-wide state of the report being built, as the report builder's chat sets it.</summary>
Friend Module General

    Friend ReadOnly Property CurrentReportDef As New CurrentReportDefinition()

End Module

Friend NotInheritable Class CurrentReportDefinition
    ''' <summary>Set when applied SQL may bring new column names, so the schema is read again before the next run.</summary>
    Friend Property getSchema As Boolean
End Class
