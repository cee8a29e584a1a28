' Three sealed classes that only hold values through auto-properties, with no methods, no
' validation and no shared state, so callers may fill them in any order.
Option Strict On
Option Explicit On

#Region "Using directives"
Imports System
#End Region

Friend NotInheritable Class VdmMcpHelpAccess
    Public Property ApplicationConfigured As Boolean
    Public Property DesktopBridgeConfigured As Boolean
    ''' <summary>
    ''' This and the next three status strings start as "unavailable", so a field left unset reads
    ''' as that text rather than Nothing.
    ''' </summary>
    Public Property ParameterLibrary As String = "unavailable"
    Public Property Scheduler As String = "unavailable"
    Public Property Calendar As String = "unavailable"
    Public Property Knowledge As String = "unavailable"
    Public Property KnowledgeEmbeddingCalls As Boolean
End Class

Friend NotInheritable Class VdmMcpHelpConnection
    Public Property ConnectionId As String
    Public Property AccessLevel As String
    Public Property ExecuteQueries As Boolean
    Public Property AllowWrites As Boolean
    ''' <summary>
    ''' Nullable, so besides True or False it can stay Nothing when never assigned.
    ''' </summary>
    Public Property SupportsQueryExecution As Boolean?
End Class

Friend NotInheritable Class VdmMcpHelpSection
    Public Property Id As String
    Public Property Title As String
    Public Property Summary As String
    ''' <summary>
    ''' Object() lets entries of any type fit; these array properties stay Nothing until assigned.
    ''' </summary>
    Public Property Capabilities As Object()
    Public Property ExampleRequests As String()
    Public Property Workflow As Object()
    Public Property Limitations As String()
End Class
