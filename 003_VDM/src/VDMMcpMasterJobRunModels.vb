''' <summary>
''' Two plain data holders: a run plan built fresh for each master job run, and a request naming a
''' master job, run and jobs with paging.
''' </summary>
Friend NotInheritable Class VdmMcpMasterJobRunPlan
    ''' <summary>
    ''' "N" format gives 32 hex digits with no hyphens, so each new plan gets its own id unless it
    ''' is overwritten.
    ''' </summary>
    Friend Property RunId As String = Guid.NewGuid().ToString("N")
    Friend Property MasterPath As String
    Friend Property MasterRevision As String
    Friend Property Jobs As New List(Of KeyValuePair(Of String, String))()
    ''' <summary>
    ''' Keys ignore case, so paths "A.txt" and "a.txt" map to one entry.
    ''' </summary>
    Friend Property Files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Starts as an empty array, not Nothing.
    ''' </summary>
    Friend Property ConnectionIds As String() = Array.Empty(Of String)()
    Friend Property ExecutionCount As Integer
    Friend Property Effects As Object
End Class

Friend NotInheritable Class VdmMcpMasterJobRequest
    Friend Property MasterJobId As String
    Friend Property ExpectedRevision As String
    Friend Property MasterJobName As String
    Friend Property RunId As String
    Friend Property JobNames As List(Of String)
    Friend Property Offset As Integer
    ''' <summary>
    ''' Limit defaults to 50 while Offset defaults to 0.
    ''' </summary>
    Friend Property Limit As Integer = 50
End Class
