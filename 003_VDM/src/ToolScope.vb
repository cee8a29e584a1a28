' Provides ambient tool settings for the current async flow through an AsyncLocal. Begin installs
' settings and returns a disposable that puts back whatever was there before, so nested scopes
' must be disposed in reverse order to unwind correctly. Because AsyncLocal values flow down into
' awaited and child work but not back up to callers, a scope set inside an async method does not
' leak out to its caller.
Imports System.Threading

Public Module ToolScope

    Private ReadOnly _settings As New AsyncLocal(Of BridgeitSettings)()

    ''' <summary>
    ''' Returns Nothing when no scope is active, which lets callers tell "not set" apart from an
    ''' explicit False.
    ''' </summary>
    Public ReadOnly Property WebEnabled As Boolean?
        Get
            If _settings.Value IsNot Nothing Then
                Return _settings.Value.WebTools
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CodeInterpreterEnabled As Boolean?
        Get
            If _settings.Value IsNot Nothing Then
                Return _settings.Value.CodeInterpreter
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CurrentSettings As BridgeitSettings
        Get
            ' Nothing outside any scope.
            Return _settings.Value
        End Get
    End Property

    Public Function Begin(settings As BridgeitSettings) As IDisposable
        ' Stored so that Dispose can restore the outer scope's settings rather than clearing them.
        Dim previous = _settings.Value
        _settings.Value = settings

        Return New Scope(
            Sub()
                _settings.Value = previous
            End Sub
        )
    End Function

    Public Function Begin(webTools As Boolean, codeInterpreter As Boolean) As IDisposable
        Dim previous = _settings.Value
        ' Builds settings of the Bridgit chat type that carry only the two tool flags.
        Dim settings = New BridgeitSettings(BridgitChatType.Bridgit) With {
            .WebTools = webTools,
            .CodeInterpreter = codeInterpreter
        }

        _settings.Value = settings

        Return New Scope(
            Sub()
                _settings.Value = previous
            End Sub
        )
    End Function

    ''' <summary>
    ''' Runs its restore action on each Dispose call; disposing twice restores the same previous
    ''' value again.
    ''' </summary>
    Private Class Scope
        Implements IDisposable

        Private ReadOnly _onDispose As Action

        Public Sub New(onDispose As Action)
            _onDispose = onDispose
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _onDispose IsNot Nothing Then
                _onDispose.Invoke()
            End If
        End Sub
    End Class

End Module
