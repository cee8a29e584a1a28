''' <summary>
''' Converts the strict assistant JSON into the shared Report Builder response contract.
''' </summary>
Friend NotInheritable Class ReportBuilderContractResponseService
    Private ReadOnly _responseText As ReportBuilderResponseTextService
    Private ReadOnly _vdmParameters As ReportBuilderVdmParameterService

    Friend Sub New(responseText As ReportBuilderResponseTextService, vdmParameters As ReportBuilderVdmParameterService)
        ' A null text service falls back to a new instance, but the parameter service may stay
        ' Nothing; ConvertParameterizedQueryToValueRequest handles that case.
        _responseText = If(responseText, New ReportBuilderResponseTextService())
        _vdmParameters = vdmParameters
    End Sub

    Friend Function Build(contract As ReportBuilderAssistantPayload, responseId As String, Optional context As ReportBuilderRequestContext = Nothing) As Microsoft.Extensions.AI.ChatResponse
        ' The check runs only when there is both a request context and non-blank SQL; without a
        ' context the payload reaches normalization as given.
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(contract?.sql) Then
            ' The provider kind comes from the context's connection name; when no provider info
            ' resolves, an empty string is passed as the kind.
            Dim provider = ReportBuilderSqlSafetyService.IsReadOnlySqlForProvider(If(ReportBuilderProviderMetadataService.ResolveProviderInfo(context.ConnectionName)?.ProviderKind, ""), contract.sql)
            If Not provider Then
                ' A failed check is recorded against the chat before the payload is replaced, so
                ' the authority log keeps the model's original SQL.
                ReportBuilderSqlAuthority.Record(context.ChatId, "publication_blocked", contract.sql, responseId, "model", ReportBuilderValidationProvenance.DataProtection)
                ' The whole payload is swapped for an answer with empty SQL, so the later query
                ' publishing and logging steps are skipped.
                contract = New ReportBuilderAssistantPayload() With {.intent = "answer", .sql = "", .answer = ReportBuilderSqlSafetyService.BuildReadOnlySqlBlockedAnswer(), .explanation = "Blocked a database-changing command before publication or application."}
            End If
        End If
        NormalizeAssistantPayload(contract)
        ' This captures the SQL before parameter conversion, so the published record can tell
        ' whether conversion changed the model's query.
        Dim modelQuery = If(contract?.sql, "")
        contract = ConvertParameterizedQueryToValueRequest(contract, context)
        If context IsNot Nothing AndAlso contract IsNot Nothing AndAlso String.Equals(If(contract.intent, ""), "query", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(contract.sql) Then
            ' The source is "model" when the final SQL is formatting-equivalent to the captured
            ' text, otherwise "normal_parameter_resolution".
            ReportBuilderSqlAuthority.Record(context.ChatId, "published", contract.sql, responseId, If(ReportBuilderSqlAuthority.FormattingEquivalent(modelQuery, contract.sql), "model", "normal_parameter_resolution"), ReportBuilderValidationProvenance.LocalAdvisory)
            BridgitTextLog.LogSqlPrepared(context, contract.sqlDisposition, contract.sql)
        End If
        Return ReportBuilderResponseFormatter.Build(contract, responseId, context)
    End Function

    Private Sub NormalizeAssistantPayload(contract As ReportBuilderAssistantPayload)
        If contract Is Nothing Then Return
        ' Placeholder answer or explanation text is cleared to empty rather than passed on to the
        ' formatter.
        If _responseText.IsPlaceholderAgentText(contract.answer) Then contract.answer = ""
        If _responseText.IsPlaceholderAgentText(contract.explanation) Then contract.explanation = ""
    End Sub

    Private Function ConvertParameterizedQueryToValueRequest(contract As ReportBuilderAssistantPayload, context As ReportBuilderRequestContext) As ReportBuilderAssistantPayload
        ' Without a parameter service, the payload is returned unchanged.
        Return If(_vdmParameters Is Nothing, contract, _vdmParameters.ConvertParameterizedQueryToValueRequest(contract, context))
    End Function
End Class
