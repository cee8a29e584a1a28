' Wraps the OpenAI REST endpoints for vector stores: creating, checking, listing and deleting
' stores, and uploading files into them. Every request is built by CreateRequest, which adds the
' bearer key and the assistants v2 header, and is sent through one HttpClient per instance. An
' upload runs in three steps: post the raw bytes to the files endpoint, attach the returned file
' id to the store with a static chunking strategy, then poll the store file until indexing ends.
' Failures surface as InvalidOperationException with the HTTP status in the message, and the retry
' helpers read that text to decide whether to try again.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Public Class OpenAIVectorStoreService

    ''' <summary>
    ''' Shared ReadOnly, so it is computed once when the class is first used and later settings
    ''' changes are not seen. The setting is joined directly to "v1/", so it must end with its own
    ''' slash. The trailing slash on "v1/" lets New Uri(base, relative) append paths such as "files"
    ''' instead of replacing the last segment.
    ''' </summary>
    Private Shared ReadOnly OpenAiApiBase As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/"
    ''' <summary>
    ''' The client is reused for every call on this instance. The five-minute timeout covers large
    ''' uploads, and the cancellation tokens passed to SendAsync can still end a call sooner.
    ''' </summary>
    Private ReadOnly _httpClient As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(5)}

    ''' <summary>Largest static chunk size supported by OpenAI; smaller sizes keep each retrievable unit smaller for VDM knowledge (more precise match).</summary>
    Private Const OpenAiMaxChunkSizeTokens As Integer = 4096

    ''' <summary>
    ''' A setting of zero or less means the maximum; any other value is clamped to the range 100 to
    ''' 4096. For example, 50 becomes 100, 8000 becomes 4096 and 800 stays 800.
    ''' </summary>
    Private Shared Function ResolveConfiguredChunkSize() As Integer
        Dim s As Integer = GlobalVars.VDMSettings.Bridgit_KnowledgeChunkSize
        If s <= 0 Then s = OpenAiMaxChunkSizeTokens
        Return Math.Min(OpenAiMaxChunkSizeTokens, Math.Max(100, s))
    End Function

    ''' <summary>Overlap should stay below max chunk size; cap for VDM knowledge (see chunk size setting).</summary>
    Private Shared Function ResolveConfiguredChunkOverlapTokens(maxChunkSizeTokens As Integer) As Integer
        ' Overlap is half the chunk size, capped at 400. For example, 800 gives 400, 500 gives
        ' 250, 4096 gives 400 and 100 gives 50. Given a value from ResolveConfiguredChunkSize, the
        ' overlap never exceeds half the chunk.
        Dim cap = Math.Max(100, maxChunkSizeTokens)
        Return Math.Min(400, cap \ 2)
    End Function

    ''' <summary>
    ''' The key check throws before any network traffic, so a missing key never produces an HTTP
    ''' error. The caller owns the returned request and disposes it with Using.
    ''' </summary>
    Private Function CreateRequest(method As HttpMethod, relativePath As String) As HttpRequestMessage
        Dim apiKey = ResolveApiKey()
        If String.IsNullOrWhiteSpace(apiKey) Then
            Throw New InvalidOperationException("Add an OpenAI API key in VDM Settings under Beltalor AI before using knowledge vector stores.")
        End If

        Dim request As New HttpRequestMessage(method, New Uri(New Uri(OpenAiApiBase), relativePath))
        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", apiKey)
        request.Headers.Add("OpenAI-Beta", "assistants=v2")
        Return request
    End Function

    ''' <summary>
    ''' A non-blank key in settings wins; otherwise the OPENAI_API_KEY environment variable is used.
    ''' This can return Nothing when neither is set, and CreateRequest rejects that.
    ''' </summary>
    Private Shared Function ResolveApiKey() As String
        If Not String.IsNullOrWhiteSpace(GlobalVars.VDMSettings.Bridgit_APIKey) Then
            Return GlobalVars.VDMSettings.Bridgit_APIKey
        End If

        Return Environment.GetEnvironmentVariable("OPENAI_API_KEY")
    End Function

    ''' <summary>
    ''' This checks the message text, not a status code, so callers must put the numeric status into
    ''' the exception message directly after "failed: ". Rate limiting (429) is retried along with the 5xx codes.
    ''' </summary>
    Private Shared Function IsTransientOpenAiFailure(message As String) As Boolean
        ' The first "failed: " in both error formats is the fixed prefix, so the text after it
        ' starts with the status. For example, "OpenAI request failed: 503 Service Unavailable.
        ' ..." yields "503 Service..." and returns True, while "404 Not Found" returns False. The
        ' trailing space in each prefix demands the exact three-digit code.
        Dim marker = message.IndexOf("failed: ", StringComparison.Ordinal)
        If marker < 0 Then Return False
        Dim status = message.Substring(marker + "failed: ".Length)
        Return status.StartsWith("500 ", StringComparison.Ordinal) _
            OrElse status.StartsWith("502 ", StringComparison.Ordinal) _
            OrElse status.StartsWith("503 ", StringComparison.Ordinal) _
            OrElse status.StartsWith("504 ", StringComparison.Ordinal) _
            OrElse status.StartsWith("429 ", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Returns "" for a missing object, a missing or null property, or a value that is not a JSON
    ''' string, such as a number. Callers therefore test with IsNullOrWhiteSpace and never see
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetStringValue(json As JsonObject, propertyName As String) As String
        If json Is Nothing OrElse json(propertyName) Is Nothing Then Return ""

        Try
            Return json(propertyName).GetValue(Of String)()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Names are tried in order, and the first one that yields a number wins. A JSON number or a
    ''' numeric string is accepted. For example, {"bytes":"1024"} gives 1024, and
    ''' {"bytes":true,"size":5} gives 5. Nothing is returned when no name parses.
    ''' </summary>
    Private Shared Function GetLongValue(json As JsonObject, ParamArray propertyNames As String()) As Long?
        For Each propertyName In propertyNames
            If json Is Nothing OrElse json(propertyName) Is Nothing Then Continue For

            Try
                Return json(propertyName).GetValue(Of Long)()
            Catch
                Try
                    Dim stringValue = json(propertyName).GetValue(Of String)()
                    Dim parsed As Long
                    If Long.TryParse(stringValue, parsed) Then Return parsed
                Catch
                End Try
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts Unix seconds as a JSON number or a numeric string and converts them to local time.
    ''' Seconds outside the range DateTimeOffset allows throw inside the Try, and those cases end as
    ''' Nothing.
    ''' </summary>
    Private Shared Function FromUnixTime(node As JsonNode) As DateTime?
        If node Is Nothing Then Return Nothing
        Try
            Dim unix = node.GetValue(Of Long)()
            Return DateTimeOffset.FromUnixTimeSeconds(unix).LocalDateTime
        Catch
            Try
                Dim fromString = node.GetValue(Of String)()
                Dim parsed As Long
                If Long.TryParse(fromString, parsed) Then
                    Return DateTimeOffset.FromUnixTimeSeconds(parsed).LocalDateTime
                End If
            Catch
            End Try
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first argument that is not blank, or "" when all are blank.
    ''' </summary>
    Private Shared Function Coalesce(ParamArray values As String()) As String
        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then Return value
        Next

        Return ""
    End Function

    Private Async Function UploadOpenAiFileAsync(fileName As String, contentType As String, content As Stream, cancellationToken As Threading.CancellationToken) As Task(Of String)
        Dim fileBytes As Byte()
        ' The whole stream is buffered first so each retry can send a fresh read-only copy of the
        ' same bytes. The caller's stream is read once from its current position and is not
        ' disposed here.
        Using stream As New MemoryStream()
            Await content.CopyToAsync(stream, cancellationToken).ConfigureAwait(False)
            fileBytes = stream.ToArray()
        End Using

        ' Up to four attempts are made. The waits between them are 350, 700 and 1050 ms, from 350
        ' times the attempt number.
        Const maxAttempts As Integer = 4
        Dim attempt As Integer = 1

        Do
            ' A new request and multipart body are built on every pass, because an
            ' HttpRequestMessage cannot be sent twice.
            Using request = CreateRequest(HttpMethod.Post, "files")
                Using multipart As New MultipartFormDataContent()
                    multipart.Add(New StringContent("assistants"), "purpose")

                    Using fileContent As New StreamContent(New MemoryStream(fileBytes, writable:=False))
                        ' A malformed content type makes Parse throw here. That exception is not
                        ' retried.
                        fileContent.Headers.ContentType = MediaTypeHeaderValue.Parse(contentType)
                        multipart.Add(fileContent, "file", fileName)
                        request.Content = multipart

                        Using response = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)
                            Dim responseText As String = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)

                            If response.IsSuccessStatusCode Then
                                Dim json = TryCast(JsonNode.Parse(responseText), JsonObject)
                                If json Is Nothing Then
                                    Throw New InvalidOperationException("OpenAI returned an empty file upload response.")
                                End If

                                Dim fileId = GetStringValue(json, "id")
                                If String.IsNullOrWhiteSpace(fileId) Then
                                    Throw New InvalidOperationException("OpenAI did not return a file id.")
                                End If

                                Return fileId
                            End If

                            ' The status code must stay directly after "failed: ", because
                            ' IsTransientOpenAiFailure parses this exact text.
                            Dim error_message = $"OpenAI file upload failed: {CInt(response.StatusCode)} {response.ReasonPhrase}. {responseText}"
                            ' On the last attempt, or for a non-transient status, the message is
                            ' thrown. Continue Do leaves the Using blocks, which disposes this
                            ' attempt's request and response before the next pass.
                            If attempt < maxAttempts AndAlso IsTransientOpenAiFailure(error_message) Then
                                Await Task.Delay(TimeSpan.FromMilliseconds(350 * attempt), cancellationToken).ConfigureAwait(False)
                                attempt += 1
                                Continue Do
                            End If

                            Throw New InvalidOperationException(error_message)
                        End Using
                    End Using
                End Using
            End Using
        Loop
    End Function

    Private Async Function WaitForFileProcessingAsync(vectorStoreId As String, vectorStoreFileId As String, cancellationToken As Threading.CancellationToken) As Task
        ' Polls up to 40 times with a one-second pause, so indexing gets roughly 40 seconds plus
        ' request time. Each poll is itself retried on transient errors. A completed status
        ' returns, failed or cancelled throws, and any other status keeps waiting.
        For attempt = 0 To 39
            Dim json = Await SendJsonWithRetryAsync(HttpMethod.Get, $"vector_stores/{vectorStoreId}/files/{vectorStoreFileId}", Nothing, cancellationToken, 4).ConfigureAwait(False)
            Dim status = GetStringValue(json, "status")

            If String.Equals(status, "completed", StringComparison.OrdinalIgnoreCase) Then Exit Function

            If String.Equals(status, "failed", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(status, "cancelled", StringComparison.OrdinalIgnoreCase) Then
                ' OpenAI's last_error message is preferred. A generic text is used when that
                ' message is absent or blank.
                Dim lastError = TryCast(json("last_error"), JsonObject)
                Dim errorMessage = If(lastError Is Nothing, "", GetStringValue(lastError, "message"))
                If String.IsNullOrWhiteSpace(errorMessage) Then errorMessage = "OpenAI reported that vector store indexing failed."
                Throw New InvalidOperationException(errorMessage)
            End If

            Await Task.Delay(TimeSpan.FromSeconds(1), cancellationToken).ConfigureAwait(False)
        Next

        Throw New InvalidOperationException("Timed out while waiting for OpenAI to finish indexing the uploaded file.")
    End Function

    ''' <summary>
    ''' Blank ids are skipped and duplicates are removed, then one GET is sent per id in sequence.
    ''' Any failure for an id is swallowed, so that id is left out of the map and the caller keeps
    ''' its existing name.
    ''' </summary>
    Private Async Function GetFileNamesByIdAsync(fileIds As IEnumerable(Of String), cancellationToken As Threading.CancellationToken) As Task(Of Dictionary(Of String, String))
        Dim names As New Dictionary(Of String, String)(StringComparer.Ordinal)

        For Each fileId In fileIds.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.Ordinal)
            Try
                Dim json = Await SendJsonAsync(HttpMethod.Get, $"files/{fileId}", Nothing, cancellationToken).ConfigureAwait(False)
                ' The first non-blank of filename, display_name and name is used. A file with none
                ' of them is left out.
                Dim fileName = Coalesce(GetStringValue(json, "filename"), GetStringValue(json, "display_name"), GetStringValue(json, "name"))
                If Not String.IsNullOrWhiteSpace(fileName) Then names(fileId) = fileName
            Catch
            End Try
        Next

        Return names
    End Function

    ''' <summary>
    ''' Makes a single attempt with no retry. Any non-success status throws with the code embedded.
    ''' A success body that parses to something other than a JSON object yields an empty JsonObject,
    ''' so callers read "" for every field.
    ''' </summary>
    Private Async Function SendJsonAsync(method As HttpMethod, relativePath As String, payload As JsonNode, cancellationToken As Threading.CancellationToken) As Task(Of JsonObject)
        Using _request = CreateRequest(method, relativePath)
            If payload IsNot Nothing Then
                _request.Content = New StringContent(payload.ToJsonString(), Encoding.UTF8, "application/json")
            End If

            Using _response = Await _httpClient.SendAsync(_request, cancellationToken).ConfigureAwait(False)
                Dim responseText As String = Await _response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)

                If Not _response.IsSuccessStatusCode Then
                    ' This format supplies both the "failed: " marker read by
                    ' IsTransientOpenAiFailure and the 404 prefix checked in
                    ' VectorStoreExistsAsync.
                    Throw New InvalidOperationException($"OpenAI request failed: {CInt(_response.StatusCode)} {_response.ReasonPhrase}. {responseText}")
                End If

                Dim json = TryCast(JsonNode.Parse(responseText), JsonObject)
                Return If(json, New JsonObject())
            End Using
        End Using
    End Function

    ''' <summary>Retries transient OpenAI errors (e.g. 500) during file attach/index, which often succeed on a retry.</summary>
    Private Async Function SendJsonWithRetryAsync(method As HttpMethod, relativePath As String, payload As JsonNode, cancellationToken As Threading.CancellationToken, Optional maxAttempts As Integer = 4) As Task(Of JsonObject)
        ' The Catch filter only matches transient statuses while attempts remain. On the final
        ' attempt, or for other statuses or exception types such as timeouts or cancellation, the
        ' exception propagates unchanged. The delay sits after the Try block because Visual Basic
        ' does not allow Await inside a Catch.
        Dim attempt As Integer = 1

        Do
            Dim shouldRetry As Boolean = False
            Try
                Return Await SendJsonAsync(method, relativePath, payload, cancellationToken).ConfigureAwait(False)
            Catch ex As InvalidOperationException When attempt < maxAttempts AndAlso IsTransientOpenAiFailure(ex.Message)
                shouldRetry = True
            End Try

            If shouldRetry Then
                Await Task.Delay(TimeSpan.FromMilliseconds(350 * attempt), cancellationToken).ConfigureAwait(False)
                attempt += 1
            End If
        Loop
    End Function

    ''' <summary>
    ''' Makes one attempt with no retry. When the response carries no name, the requested name is
    ''' reported instead.
    ''' </summary>
    Public Async Function CreateVectorStoreAsync(name As String, cancellationToken As Threading.CancellationToken) As Task(Of OpenAIVectorStoreInfo)

        Dim payload As New JsonObject()
        payload.Add("name", name)

        Dim json = Await SendJsonAsync(HttpMethod.Post, "vector_stores", payload, cancellationToken).ConfigureAwait(False)

        Dim vectorStoreId = GetStringValue(json, "id")
        If String.IsNullOrWhiteSpace(vectorStoreId) Then
            Throw New InvalidOperationException("OpenAI did not return a vector store id.")
        End If

        Dim actualName = GetStringValue(json, "name")
        If String.IsNullOrWhiteSpace(actualName) Then actualName = name

        Return New OpenAIVectorStoreInfo() With {
            .VectorStoreId = vectorStoreId,
            .VectorStoreName = actualName
        }

    End Function

    ''' <summary>
    ''' Makes one attempt, and a missing store throws like any other failure.
    ''' </summary>
    Public Async Function DeleteVectorStoreAsync(vectorStoreId As String, cancellationToken As Threading.CancellationToken) As Task
        Await SendJsonAsync(HttpMethod.Delete, $"vector_stores/{vectorStoreId}", Nothing, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Only a 404 counts as absent; other failures such as 401 or 500 propagate to the caller. A
    ''' success body with an error object or no id also counts as absent.
    ''' </summary>
    Public Async Function VectorStoreExistsAsync(vectorStoreId As String, cancellationToken As Threading.CancellationToken) As Task(Of Boolean)
        Dim json As JsonObject
        Try
            json = Await SendJsonAsync(HttpMethod.Get, $"vector_stores/{vectorStoreId}", Nothing, cancellationToken).ConfigureAwait(False)
        Catch ex As InvalidOperationException When ex.Message.StartsWith("OpenAI request failed: 404 ", StringComparison.Ordinal)
            Return False
        End Try

        ' A successful vector store payload is enough to treat it as available.
        If TypeOf json("error") Is JsonObject Then Return False

        Return Not String.IsNullOrWhiteSpace(GetStringValue(json, "id"))
    End Function

    Public Async Function ListFilesAsync(vectorStoreId As String, cancellationToken As Threading.CancellationToken) As Task(Of List(Of OpenAIVectorStoreFileItem))

        ' A single request with limit=100 is sent, so at most 100 entries are returned.
        Dim json = Await SendJsonAsync(HttpMethod.Get, $"vector_stores/{vectorStoreId}/files?limit=100", Nothing, cancellationToken).ConfigureAwait(False)

        Dim data = TryCast(json("data"), JsonArray)
        Dim items As New List(Of OpenAIVectorStoreFileItem)
        Dim fileIds As New List(Of String)

        If data IsNot Nothing Then
            For Each node In data
                Dim itemJson = TryCast(node, JsonObject)
                If itemJson Is Nothing Then Continue For

                ' FileName from the listing is provisional. It is replaced below by names fetched
                ' from the files endpoint.
                Dim item = New OpenAIVectorStoreFileItem() With {
                    .Id = GetStringValue(itemJson, "id"),
                    .FileName = GetStringValue(itemJson, "filename"),
                    .VectorStoreId = vectorStoreId,
                    .Status = GetStringValue(itemJson, "status"),
                    .SizeBytes = GetLongValue(itemJson, "bytes", "size"),
                    .CreatedAt = FromUnixTime(itemJson("created_at"))
                }

                items.Add(item)
                ' An item with a blank id stays in the result but is not looked up.
                If Not String.IsNullOrWhiteSpace(item.Id) Then fileIds.Add(item.Id)
            Next
        End If

        Dim fileNames = Await GetFileNamesByIdAsync(fileIds, cancellationToken).ConfigureAwait(False)

        For Each item In items
            Dim actualFileName As String = ""
            ' Id is never Nothing, because GetStringValue returns "", so TryGetValue is never
            ' given a null key.
            If fileNames.TryGetValue(item.Id, actualFileName) AndAlso Not String.IsNullOrWhiteSpace(actualFileName) Then
                item.FileName = actualFileName
            End If
        Next

        Return items

    End Function

    ''' <summary>
    ''' Returns the vector store file id only after indexing has completed. That id falls back to
    ''' the uploaded file id when the attach response carries no id.
    ''' </summary>
    Public Async Function UploadFileAsync(vectorStoreId As String, fileName As String, contentType As String, content As Stream, cancellationToken As Threading.CancellationToken) As Task(Of String)

        Dim fileId As String = Await UploadOpenAiFileAsync(fileName, contentType, content, cancellationToken).ConfigureAwait(False)

        ' For example, a setting of 1000 gives chunks of 1000 tokens with 400 overlap, and 600
        ' gives 600 with 300.
        Dim chunkTokens As Integer = ResolveConfiguredChunkSize()
        Dim overlapTokens As Integer = ResolveConfiguredChunkOverlapTokens(chunkTokens)

        Dim payload As New JsonObject()
        payload.Add("file_id", fileId)
        ' Use the configured chunk size for more precise retrieval.
        payload.Add("chunking_strategy", New JsonObject() From {
            {"type", "static"},
            {"static", New JsonObject() From {
                {"max_chunk_size_tokens", chunkTokens},
                {"chunk_overlap_tokens", overlapTokens}
            }}
        })

        ' Attaching is retried up to four attempts on 429 and 5xx statuses.
        Dim attachJson = Await SendJsonWithRetryAsync(HttpMethod.Post, $"vector_stores/{vectorStoreId}/files", payload, cancellationToken, 4).ConfigureAwait(False)
        Dim vectorStoreFileId = Coalesce(GetStringValue(attachJson, "id"), fileId)
        ' Throws if indexing fails, is cancelled or does not finish within the polling window. In
        ' those cases the caller never receives an id.
        Await WaitForFileProcessingAsync(vectorStoreId, vectorStoreFileId, cancellationToken).ConfigureAwait(False)

        Return vectorStoreFileId

    End Function

    Public Async Function UploadTextFileAsync(vectorStoreId As String, fileName As String, content As String, cancellationToken As Threading.CancellationToken) As Task(Of String)
        ' The text is encoded as UTF-8 and always sent as text/markdown, whatever the file name
        ' is. The stream can be disposed afterwards because the upload buffers it in full first.
        Using stream As New MemoryStream(Encoding.UTF8.GetBytes(content), writable:=False)
            Dim result = Await UploadFileAsync(vectorStoreId, fileName, "text/markdown", stream, cancellationToken).ConfigureAwait(False)
            Return result
        End Using
    End Function

    Public Async Function DeleteVectorStoreFileAsync(vectorStoreId As String, vectorStoreFileId As String, cancellationToken As Threading.CancellationToken) As Task
        ' Makes one attempt. It only detaches the file from the store; the entry created on the
        ' files endpoint is not deleted here.
        Await SendJsonAsync(HttpMethod.Delete, $"vector_stores/{vectorStoreId}/files/{vectorStoreFileId}", Nothing, cancellationToken).ConfigureAwait(False)
    End Function

End Class
