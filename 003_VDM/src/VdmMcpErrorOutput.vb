' Wraps a single CallToolResult in a read-only field for passing along.
Imports ModelContextProtocol.Protocol

Friend NotInheritable Class VdmMcpErrorOutput
    Friend ReadOnly Result As CallToolResult

    Friend Sub New(result As CallToolResult)
        Me.Result = result
    End Sub
End Class
