''' <summary>
''' The checkpoint registry reads only Success, AppliedOperationCount, StateRevision and
''' HostHealthy.
''' </summary>
Public Class VisualizeDesignerApplyResult

    Public Property Success As Boolean
    Public Property AppliedOperationCount As Integer
    ''' <summary>
    ''' String properties here start as empty strings rather than Nothing.
    ''' </summary>
    Public Property StatusMarkdown As String = ""
    Public Property ErrorMessage As String = ""
    Public Property StateRevision As String = ""
    Public Property StaleState As Boolean
    ''' <summary>
    ''' Defaults to True, so a result reports a healthy host unless code sets it False.
    ''' </summary>
    Public Property HostHealthy As Boolean = True
    Public Property PostCommitWarning As String = ""
    ''' <summary>
    ''' Friend, so only code in this assembly sees it.
    ''' </summary>
    Friend Property SuppressPostCommitWarningSpeech As Boolean
    Public Property CommitOutcomeUnknown As Boolean
    Public Property CandidateId As String = ""
    ''' <summary>
    ''' Starts as an empty list, not Nothing.
    ''' </summary>
    Public Property RenderedImages As New List(Of Byte())
    Public Property RenderedEvidence As String = ""

End Class
