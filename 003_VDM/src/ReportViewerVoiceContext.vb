''' <summary>
''' Holds one chat's report viewer voice state: chat and session ids with revision and render
''' counters, report prompts and rendered text, two artifacts each stored as file name, MIME type
''' and bytes, a processing state with a message, and a UTC update time. Copy returns a snapshot
''' whose artifact buffers are independent of this instance.
''' </summary>
Friend NotInheritable Class ReportViewerVoiceContext
    Public Property ChatId As String = ""
    Public Property SessionId As String = ""
    Public Property Revision As Long
    Public Property RenderGeneration As Long

    Public Property WorkspaceId As String = ""
    Public Property ChatType As BridgitChatType = BridgitChatType.FRViewer
    Public Property ViewerName As String = ""
    Public Property ReportName As String = ""
    Public Property ConnectionName As String = ""
    Public Property ReportSystemPrompt As String = ""
    Public Property ReportUserPrompt As String = ""
    Public Property Metadata As String = ""
    Public Property RenderedText As String = ""
    Public Property DataSnapshot As String = ""
    Public Property SafeWorkspaceHandoff As String = ""
    Public Property InitialAnalysisText As String = ""

    Public Property ReportArtifactFileName As String = ""
    Public Property ReportArtifactMimeType As String = ""
    Public Property ReportArtifactBytes As Byte()

    Public Property ConstructionArtifactFileName As String = ""
    Public Property ConstructionArtifactMimeType As String = ""
    Public Property ConstructionArtifactBytes As Byte()

    Public Property ProcessingState As String = "not_started"
    Public Property ProcessingMessage As String = ""

    ''' <summary>
    ''' Set when the object is constructed. Copy keeps the source's value rather than taking a new
    ''' time.
    ''' </summary>
    Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow

    Friend Function Copy() As ReportViewerVoiceContext
        ' MemberwiseClone copies every field, but the two byte arrays would still be shared by
        ' reference, so the next two lines replace them.
        Dim copied As ReportViewerVoiceContext = CType(MemberwiseClone(), ReportViewerVoiceContext)
        ' A Nothing array stays Nothing. Otherwise Clone gives a new array with the same bytes, so
        ' writes through the copy do not reach this instance.
        copied.ReportArtifactBytes = If(ReportArtifactBytes Is Nothing, Nothing, CType(ReportArtifactBytes.Clone(), Byte()))
        copied.ConstructionArtifactBytes = If(ConstructionArtifactBytes Is Nothing, Nothing, CType(ConstructionArtifactBytes.Clone(), Byte()))
        Return copied
    End Function
End Class
