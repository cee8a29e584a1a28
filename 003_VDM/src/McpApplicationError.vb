' Carries one CallToolResult, assigned once in the constructor and exposed through a field that
' cannot be reassigned.
Option Compare Text

Imports System.Data.Common
Imports System.Diagnostics
Imports System.Text.Json
Imports ModelContextProtocol.Protocol

Friend NotInheritable Class VdmMcpErrorOutput
    Friend ReadOnly Result As CallToolResult

    Friend Sub New(ByVal result As CallToolResult)
        Me.Result = result
    End Sub
End Class
