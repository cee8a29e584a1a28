' Carries the inputs of one scheduler call: job, view, execution and connection identifiers, the
' output and format, settings and parameter values as raw JSON elements, an expected revision and
' paging bounds.
Imports System.Text.Json

Friend NotInheritable Class VdmMcpSchedulerRequest
    Friend Property JobId As String
    Friend Property ExpectedRevision As String
    Friend Property JobName As String
    Friend Property ViewName As String
    Friend Property ViewId As String
    Friend Property ExecutionId As String
    Friend Property ExecutionName As String
    Friend Property ConnectionId As String
    Friend Property CopyFromExecutionId As String
    ''' <summary>
    ''' Scope is "execution" and Resource is "jobs" unless the caller sets them.
    ''' </summary>
    Friend Property Scope As String = "execution"
    Friend Property Output As String
    Friend Property Format As String
    Friend Property Resource As String = "jobs"
    Friend Property ProfileName As String
    ''' <summary>
    ''' Keys are setting paths or parameter names, and each value is left as unparsed JSON for
    ''' per-field validation.
    ''' </summary>
    Friend Property Settings As Dictionary(Of String, JsonElement)
    Friend Property ParameterValues As Dictionary(Of String, JsonElement)
    Friend Property Offset As Integer
    ''' <summary>
    ''' Paging starts at Offset 0 and returns 50 items unless the caller sets a Limit.
    ''' </summary>
    Friend Property Limit As Integer = 50
End Class
