' Persists a chat's pending designer request as a JSON file so it can be recovered later. Files
' live in a DesignerRequests folder under the configured chat history directory, named by a hash
' of the chat id; when no directory is configured, every operation does nothing. Save writes the
' exported chain or deletes the file when nothing is pending, and Load returns a history only if
' it is version 1 with a pending entry.
Imports System.IO
Imports System.Text.Json

Friend Module DesignerPendingStore

    Private Function PathFor(chatId As String) As String
        Dim historyDirectory = GlobalVars.VDMSettings?.BridgitChatHistoryDirectory
        If String.IsNullOrWhiteSpace(historyDirectory) Then
            Return Nothing
        End If
        Return Path.Combine(historyDirectory, "DesignerRequests", DesignerResponseChain.Hash(chatId) & ".json")
    End Function

    Friend Function Load(chatId As String) As DesignerChainHistory
        Try
            Dim path = PathFor(chatId)
            If path Is Nothing OrElse Not File.Exists(path) Then
                Return Nothing
            End If
            ' Any read or parse error is logged and rethrown as DesignerProviderException, whereas
            ' Save only logs its failures.
            Dim history = JsonSerializer.Deserialize(Of DesignerChainHistory)(File.ReadAllText(path))
            If history?.Version = 1 AndAlso history.Pending IsNot Nothing Then
                Return history
            End If
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "designer.recovery_load_failed", New With {.ErrorType = ex.GetType().Name}, "", "")
            Throw New DesignerProviderException("The saved OpenAI request cannot be read. Start a new chat to explicitly retry; Bridgit has not resent the request.", ex)
        End Try
        Return Nothing
    End Function

    Friend Sub Save(chatId As String)
        Try
            Dim filePath = PathFor(chatId)
            If filePath Is Nothing Then
                Exit Sub
            End If
            Dim history = DesignerResponseChain.Export(chatId)
            ' Nothing pending means there is nothing to recover, so a stale file is removed
            ' instead of written.
            If history?.Pending Is Nothing Then
                Clear(chatId)
                Exit Sub
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            ' Writing the full text to a temporary file first means the target is replaced only
            ' after serialization has completed.
            Dim temp = filePath & ".tmp"
            File.WriteAllText(temp, JsonSerializer.Serialize(history))
            Net48.Move(temp, filePath, True)
        Catch ex As Exception
            BridgitChatLogger.LogEvent(chatId, "designer.recovery_save_failed", New With {.ErrorType = ex.GetType().Name}, "", "")
        End Try
    End Sub

    Friend Sub Clear(chatId As String)
        Dim path = PathFor(chatId)
        If path IsNot Nothing Then
            Try
                ' File.Delete does not throw for a missing file; a missing directory is ignored
                ' here, while other errors reach the caller.
                File.Delete(path)
            Catch ex As DirectoryNotFoundException
            End Try
        End If
    End Sub

End Module
