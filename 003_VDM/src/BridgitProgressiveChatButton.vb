''' <summary>
''' The renderer that marks a chat message as a progressive button entry (a button shown while work
''' goes on) rather than conversation text; such entries are not carried into another context.
''' </summary>
Friend Module BridgitProgressiveChatButton
    Friend ReadOnly Renderer As New Object()
End Module
