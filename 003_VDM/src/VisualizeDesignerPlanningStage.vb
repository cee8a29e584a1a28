Partial Public NotInheritable Class VisualizeDesignerPlanningStage

    ''' <summary>
    ''' A stage of one capability that cannot fit the model's context window even alone with its
    ''' output reserve; False while the window size is unknown.
    ''' </summary>
    Public ReadOnly Property IsOversizedSingleCapability As Boolean
        Get
            Return CapabilityIds IsNot Nothing AndAlso CapabilityIds.Count = 1 AndAlso ContextWindowTokenCount.HasValue AndAlso
                   EstimatedInputTokens + ReservedOutputTokens > ContextWindowTokenCount.Value
        End Get
    End Property

End Class
