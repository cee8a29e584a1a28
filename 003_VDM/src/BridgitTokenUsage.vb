''' <summary>
''' Normalized token usage for one model response.
''' </summary>
Friend NotInheritable Class BridgitTokenUsage
    ''' <summary>
    ''' Each count is nullable so an absent figure stays distinct from a reported 0.
    ''' </summary>
    Public Property InputTokens As Integer?
    Public Property OutputTokens As Integer?
    Public Property TotalTokens As Integer?
    Public Property CachedInputTokens As Integer?
    Public Property CacheWriteTokens As Integer?
    Public Property ReasoningTokens As Integer?

    ''' <summary>
    ''' True once any of the six counts is set, even when that count is 0.
    ''' </summary>
    Friend ReadOnly Property HasValues As Boolean
        Get
            Return InputTokens.HasValue OrElse
                   OutputTokens.HasValue OrElse
                   TotalTokens.HasValue OrElse
                   CachedInputTokens.HasValue OrElse
                   CacheWriteTokens.HasValue OrElse
                   ReasoningTokens.HasValue
        End Get
    End Property
End Class
