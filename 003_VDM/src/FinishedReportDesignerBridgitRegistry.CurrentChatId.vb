Partial Friend Module FinishedReportDesignerBridgitRegistry

    ''' <summary>
    ''' The chat of the live designer the user is working in: the one whose form is active, else
    ''' any live registered designer; "" when none is registered.
    ''' </summary>
    Friend ReadOnly Property CurrentChatId As String
        Get
            Dim live = Hosts.Keys.Where(Function(chatId)
                                            Dim host As IFinishedReportDesignerBridgitHost = Nothing
                                            Return TryGetHost(chatId, host)
                                        End Function).ToList()
            Dim active = live.FirstOrDefault(Function(chatId)
                                                 Dim host As IFinishedReportDesignerBridgitHost = Nothing
                                                 Return TryGetHost(chatId, host) AndAlso TypeOf host Is Form AndAlso DirectCast(host, Form).ContainsFocus
                                             End Function)
            Return If(active, If(live.LastOrDefault(), ""))
        End Get
    End Property

End Module
