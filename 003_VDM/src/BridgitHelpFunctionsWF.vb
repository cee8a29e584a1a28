''' <summary>Bridgit helpers for the WinForms designer windows.</summary>
Friend Module BridgitHelpFunctionsWF

    ''' <summary>
    ''' Publishes a designer request's outcome through the designer's Bridgit host: the answer, then
    ''' the applied contract and its result. Nothing is published once the host no longer owns the
    ''' request.
    ''' </summary>
    Friend Async Function RequestPublicationAsync(host As IVisualizeDesignerBridgitHost,
                                                  answer As String,
                                                  contract As VisualizeDesignerAssistantContract,
                                                  result As VisualizeDesignerApplyResult,
                                                  cancellationToken As System.Threading.CancellationToken,
                                                  ownsHost As Func(Of Boolean)) As Task
        cancellationToken.ThrowIfCancellationRequested()
        If host Is Nothing OrElse (ownsHost IsNot Nothing AndAlso Not ownsHost()) Then Return
        If Not String.IsNullOrWhiteSpace(answer) Then Await host.PublishVisualizeDesignerAnswerAsync(answer)
        If contract IsNot Nothing OrElse result IsNot Nothing Then
            If ownsHost IsNot Nothing AndAlso Not ownsHost() Then Return
            Await host.PublishVisualizeDesignerResultAsync(contract, result)
        End If
    End Function

End Module
