Partial Friend NotInheritable Class VdmMcpLogService

    ''' <summary>
    ''' One error of an observed job run, redacted the way log messages are (credentials, tokens,
    ''' connection metadata and SQL withheld), with the reasons for any redaction.
    ''' </summary>
    Friend Shared Function ProjectRunError(value As String) As Object
        Dim reasons As New HashSet(Of String)(StringComparer.Ordinal)
        Dim message = Project(value, reasons, 2000)
        Return New With {.message = message, .redaction_reasons = reasons.OrderBy(Function(reason) reason, StringComparer.Ordinal).ToArray()}
    End Function

End Class
