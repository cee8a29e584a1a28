' Gives one chat control its own chat client without changing the global DevExpress AI extension
' container. The binding creates a unique service key and a container whose provider returns the
' identity-stamping client for that key and passes every other lookup to the global container. A
' handler on the global container query swaps in this container only when the query comes from the
' bound control. The control's Disposed event triggers Dispose, which removes both handlers and
' disposes the client.
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.WinForms.Chat
Imports Microsoft.Extensions.AI
Imports Microsoft.Extensions.DependencyInjection

''' <summary>
''' Scope one DevExpress global AI-extension resolution window to the current source Control.
''' </summary>
Friend NotInheritable Class BridgitControlChatBinding
    Implements IDisposable

    ''' <summary>
    ''' Keyed requests for IChatClient under the owned key get the identity client; all other
    ''' lookups go first to a local ServiceContainer, then to the global provider.
    ''' </summary>
    Private NotInheritable Class OwnedServiceProvider
        Implements IServiceProvider, IKeyedServiceProvider

        Private ReadOnly _key As String
        Private ReadOnly _client As IChatClient
        Private ReadOnly _fallback As IServiceProvider
        Private ReadOnly _localServices As New System.ComponentModel.Design.ServiceContainer()

        Friend Sub New(key As String, client As IChatClient, fallback As IServiceProvider)
            _key = key
            _client = client
            _fallback = fallback
        End Sub

        Public Overloads Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            ' Handing out the local container keeps services registered through it inside this
            ' provider, where the next GetService call finds them.
            If serviceType Is GetType(System.ComponentModel.Design.IServiceContainer) Then
                Return _localServices
            End If
            Dim localService = _localServices.
                GetService(serviceType)
            If localService IsNot Nothing Then
                Return localService
            End If
            Return _fallback.GetService(serviceType)
        End Function

        Public Overloads Function GetKeyedService(serviceType As Type, serviceKey As Object) As Object Implements IKeyedServiceProvider.GetKeyedService
            If serviceType Is GetType(IChatClient) AndAlso Object.Equals(serviceKey, _key) Then
                Return _client
            End If
            ' A fallback that is not keyed yields Nothing, so GetRequiredKeyedService then throws.
            Dim keyedFallback = TryCast(_fallback, IKeyedServiceProvider)
            Return If(keyedFallback?.GetKeyedService(serviceType, serviceKey), Nothing)
        End Function

        Public Overloads Function GetRequiredKeyedService(serviceType As Type, serviceKey As Object) As Object Implements IKeyedServiceProvider.GetRequiredKeyedService
            Dim service = GetKeyedService(serviceType, serviceKey)
            If service Is Nothing Then
                Throw New InvalidOperationException("The requested keyed chat service is unavailable.")
            End If
            Return service
        End Function
    End Class

    Private ReadOnly _client As BridgitControlChatIdentityClient
    Private ReadOnly _queryHandler As EventHandler(Of AIExtensionsContainerQueryEventArgs)
    Private ReadOnly _disposedHandler As EventHandler
    ''' <summary>
    ''' The control is held weakly because the handler on the static query event keeps this binding
    ''' alive, and the binding must not keep the control alive too.
    ''' </summary>
    Private ReadOnly _control As WeakReference(Of AIChatControl)
    Private _disposed As Integer

    Friend Sub New(control As AIChatControl, resolveChatId As Func(Of String))
        _control = New WeakReference(Of AIChatControl)(control)
        Dim services As IServiceProvider = AIExtensionsContainerDesktop.Default
        ' The inner client is looked up in the global container on every call, so a later change
        ' to the global registration is picked up.
        _client = New BridgitControlChatIdentityClient(
            Function() TryCast(services.GetService(GetType(IChatClient)), IChatClient),
            resolveChatId)
        ' The key looks like "BridgitControl_" followed by 32 hex digits, so it is unique per
        ' binding.
        Dim key = $"BridgitControl_{Guid.NewGuid():N}"
        Dim bridgitContainer = New AIExtensionsContainerDefault(
            New OwnedServiceProvider(key, _client, services))
        _queryHandler = Sub(sender As Object, args As AIExtensionsContainerQueryEventArgs)
                            Dim target As AIChatControl = Nothing
                            ' The container is swapped only when the binding is live, the control
                            ' still exists and the query's source is that same control instance;
                            ' queries from other controls are left alone.
                            If Threading.Volatile.Read(_disposed) = 0 AndAlso _control.TryGetTarget(target) AndAlso Object.ReferenceEquals(args.Source, target) Then
                                args.Container = bridgitContainer
                            End If
                        End Sub
        _disposedHandler = Sub(sender, args)
                               Dispose()
                           End Sub
        AddHandler AIExtensionsContainerDesktop.QueryIAIExtensionsContainer, _queryHandler
        AddHandler control.Disposed, _disposedHandler
        ' The control now asks for its chat client under this key, which only the bound
        ' container's provider answers.
        control.ChatClientServiceKey = key
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The exchange lets only the first caller do the cleanup, whether Dispose comes from the
        ' control's Disposed event, from code or from both at once.
        If Threading.Interlocked.Exchange(_disposed, 1) <> 0 Then Return
        RemoveHandler AIExtensionsContainerDesktop.QueryIAIExtensionsContainer, _queryHandler
        Dim control As AIChatControl = Nothing
        ' If the control has already been collected, there is no Disposed handler left to remove.
        If _control.TryGetTarget(control) Then RemoveHandler control.Disposed, _disposedHandler
        _client.Dispose()
    End Sub

End Class
