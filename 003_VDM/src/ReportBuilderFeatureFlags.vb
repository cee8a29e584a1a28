#Region "ReportBuilderFeatureFlags"

' Runtime kill-switches for phased ReportBuilder behavior changes, read from environment variables.
Friend NotInheritable Class ReportBuilderFeatureFlags

#Region "Properties"

    ''' <summary>
    ''' These are set only by FromEnvironment; a plain New instance leaves every flag False whatever
    ''' the environment says.
    ''' </summary>
    Public Property UseTrustWeightedKnowledgeRanking As Boolean
    Public Property PreferCuratedExamplesOverRuntimeQueries As Boolean
    Public Property EnforceSchemaFingerprintCompatibility As Boolean
    Public Property RestrictRepairLessonsByProviderIssueAndFingerprint As Boolean
    Public Property EnableSchemaCoverageGapClarification As Boolean
    Public Property PayloadOptimizerEnabled As Boolean
    Public Property PayloadOptimizerLearnFromOutcomes As Boolean
    Public Property PayloadOptimizerLogExcerpts As Boolean
    Public Property ChatLogFullPayloads As Boolean
    Public Property EnableIntentRecovery As Boolean
    Public Property EnableModelFallbackIntentOverrides As Boolean
    Public Property EnableLegacyVoicePasteRegexCompatibility As Boolean
    Public Property EnableLegacyVoiceRegexCompatibility As Boolean
    Public Property EnableSemanticKnowledgeRanking As Boolean
    ' Toggle with env var ASK_BELTALOR_SIMPLIFIED_WORKFLOW_ENABLED=0 to revert.
    Public Property EnableSimplifiedWorkflow As Boolean

#End Region


#Region "Factory"

    ''' <summary>
    ''' Reads each variable once, at call time, so a later environment change needs another call.
    ''' Every flag has its own variable and default, except EnableModelFallbackIntentOverrides,
    ''' which is fixed at False and ignores the environment.
    ''' </summary>
    Friend Shared Function FromEnvironment() As ReportBuilderFeatureFlags
        Return New ReportBuilderFeatureFlags() With {
            .UseTrustWeightedKnowledgeRanking = ReadBooleanFlag("ASK_BELTALOR_USE_TRUST_WEIGHTED_KNOWLEDGE_RANKING", True),
            .PreferCuratedExamplesOverRuntimeQueries = ReadBooleanFlag("ASK_BELTALOR_PREFER_CURATED_EXAMPLES", True),
            .EnforceSchemaFingerprintCompatibility = ReadBooleanFlag("ASK_BELTALOR_ENFORCE_SCHEMA_FINGERPRINT", True),
            .RestrictRepairLessonsByProviderIssueAndFingerprint = ReadBooleanFlag("ASK_BELTALOR_RESTRICT_REPAIR_LESSONS", True),
            .EnableSchemaCoverageGapClarification = ReadBooleanFlag("ASK_BELTALOR_SCHEMA_COVERAGE_GAP_CLARIFICATION", False),
            .PayloadOptimizerEnabled = ReadBooleanFlag("ASK_BELTALOR_PAYLOAD_OPTIMIZER_ENABLED", True),
            .PayloadOptimizerLearnFromOutcomes = ReadBooleanFlag("ASK_BELTALOR_PAYLOAD_OPTIMIZER_LEARN_FROM_OUTCOMES", True),
            .PayloadOptimizerLogExcerpts = ReadBooleanFlag("ASK_BELTALOR_PAYLOAD_OPTIMIZER_LOG_EXCERPTS", False),
            .ChatLogFullPayloads = ReadBooleanFlag("ASK_BELTALOR_CHAT_LOG_FULL_PAYLOADS", False),
            .EnableIntentRecovery = ReadBooleanFlag("ASK_BELTALOR_INTENT_RECOVERY_ENABLED", True),
            .EnableModelFallbackIntentOverrides = False,
            .EnableLegacyVoicePasteRegexCompatibility = ReadBooleanFlag("ASK_BELTALOR_ENABLE_LEGACY_VOICE_PASTE_REGEX", False),
            .EnableLegacyVoiceRegexCompatibility = ReadBooleanFlag("ASK_BELTALOR_ENABLE_LEGACY_VOICE_REGEX", False),
            .EnableSemanticKnowledgeRanking = ReadBooleanFlag("ASK_BELTALOR_SEMANTIC_KNOWLEDGE_RANKING", True),
            .EnableSimplifiedWorkflow = ReadBooleanFlag("ASK_BELTALOR_SIMPLIFIED_WORKFLOW_ENABLED", True)
        }
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Maps an environment variable to a Boolean, ignoring case. Unset or blank gives defaultValue,
    ''' 0/false/no gives False and 1/true/yes gives True. Any other text also gives False, so a typo
    ''' such as "ture" turns a default-True flag off.
    ''' </summary>
    Private Shared Function ReadBooleanFlag(name As String, defaultValue As Boolean) As Boolean
        Try
            ' GetEnvironmentVariable returns Nothing for an unset variable. Coalescing to an empty
            ' string lets the trim and length check treat unset and whitespace-only values alike.
            ' Example: " Yes " trims to "Yes" and matches "yes" below.
            Dim rawValue As String = If(Environment.GetEnvironmentVariable(name), "").Trim()
            If rawValue.Length = 0 Then Return defaultValue

            If String.Equals(rawValue, "0", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(rawValue, "false", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(rawValue, "no", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            ' Reached only when the value is not one of the false words. Anything outside the true
            ' words falls through to False, not to defaultValue.
            Return String.Equals(rawValue, "1", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(rawValue, "true", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(rawValue, "yes", StringComparison.OrdinalIgnoreCase)
        Catch
            ' Any exception while reading the variable falls back to the flag's default, so
            ' building the flags does not fail.
            Return defaultValue
        End Try
    End Function

#End Region

End Class

#End Region
