' Plain data holders: a request carrying master-job identifiers with item and byte paging
' settings, and a run plan collecting jobs, files and connection ids.
Imports System.Collections.Generic

Friend NotInheritable Class VdmMcpMasterJobRequest
    Friend Property MasterJobId As String
    Friend Property ExpectedRevision As String
    Friend Property MasterJobName As String
    Friend Property RunId As String
    Friend Property JobNames As List(Of String)
    Friend Property Offset As Integer
    ''' <summary>
    ''' Defaults to 50 items; JobNames above has no initializer and stays Nothing unless set.
    ''' </summary>
    Friend Property Limit As Integer = 50
    Friend Property JobName As String
    Friend Property OutputId As String
    Friend Property OffsetBytes As Integer
    Friend Property MaxBytes As Integer = 64 * 1024
End Class

Friend NotInheritable Class VdmMcpMasterJobRunPlan
    ''' <summary>
    ''' Fresh for each plan, in "N" format: 32 hex digits, no hyphens.
    ''' </summary>
    Friend Property RunId As String = Guid.NewGuid().ToString("N")
    Friend Property SourceKind As String = "master_job"
    Friend Property MasterPath As String
    Friend Property MasterRevision As String
    Friend Property Jobs As New List(Of KeyValuePair(Of String, String))()
    ''' <summary>
    ''' Keys compare ordinally ignoring case, so "a.txt" and "A.TXT" collide.
    ''' </summary>
    Friend Property Files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend Property ConnectionIds As String() = Array.Empty(Of String)()
    Friend Property ExecutionCount As Integer
    Friend Property Effects As Object
End Class
