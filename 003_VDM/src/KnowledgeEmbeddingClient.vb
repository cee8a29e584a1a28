' Fills in vector embeddings for retrieval index entries by posting their text to an embeddings
' endpoint and storing each returned vector on its entry. TryPopulateMissingEmbeddings scans the
' index for entries whose vector is absent, was built from a different source signature, or came
' from another model. It sends those entries in groups of 32 through RequestEmbeddings and reports
' progress along the way. TryCreateRequestEmbedding uses the same request path for a single text.
' Both first require a non-blank key and model, as checked by CanGenerateEmbeddings.
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers

Friend NotInheritable Class KnowledgeEmbeddingClient

    ''' <summary>
    ''' Built once for the type by plain concatenation with the settings base URL, so a later change
    ''' to that setting is not seen by this class.
    ''' </summary>
    Private Shared ReadOnly EmbeddingsEndpoint As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/embeddings"
    Private Const DefaultBatchSize As Integer = 32

    Private ReadOnly _apiKey As String
    Private ReadOnly _model As String
    Private ReadOnly _timeout As TimeSpan

    Public Sub New(apiKey As String, model As String, Optional timeout As TimeSpan = Nothing)
        ' A null key or model becomes an empty string, which makes CanGenerateEmbeddings return
        ' False instead of failing later.
        _apiKey = If(apiKey, "").Trim()
        _model = If(model, "").Trim()
        ' The default TimeSpan is zero, so an omitted or negative timeout becomes two minutes.
        _timeout = If(timeout <= TimeSpan.Zero, TimeSpan.FromMinutes(2), timeout)
    End Sub

    Public Function CanGenerateEmbeddings() As Boolean

        Return Not String.IsNullOrWhiteSpace(_apiKey) AndAlso Not String.IsNullOrWhiteSpace(_model)

    End Function

    Public Function TryPopulateMissingEmbeddings(index As KnowledgeRetrievalIndex,
                                                 Optional progress As IProgress(Of KnowledgeSchemaRefreshProgress) = Nothing) As Boolean

        If index Is Nothing OrElse index.Entries Is Nothing OrElse index.Entries.Count = 0 Then

            ReportEmbeddingProgress(progress, 0, 0, "No retrieval index entries are available for embedding refresh.", "embeddings", 15, "Checking retrieval embeddings")

            Return False

        End If

        If Not CanGenerateEmbeddings() Then

            ReportEmbeddingProgress(progress, 0, 0, "Embedding refresh skipped because Bridgit embedding settings are incomplete.", "embeddings", 15, "Checking retrieval embeddings")

            Return False

        End If

        Dim entriesToEmbed As New List(Of KnowledgeRetrievalIndexEntry)()
        Dim checkedCount As Integer = 0

        ReportEmbeddingProgress(progress, checkedCount, index.Entries.Count, "Checking retrieval entries for missing or stale embeddings.", "retrieval entries", 15, "Checking retrieval embeddings")

        For Each entry In index.Entries

            checkedCount += 1

            If entry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.RetrievalText) Then

                ' An entry is refreshed when its vector is empty, when the signature it was
                ' embedded from differs by ordinal comparison, or when the model name differs
                ' ignoring case. Changing the model therefore marks every entry for refresh.
                If entry.Embedding Is Nothing OrElse entry.Embedding.Count = 0 OrElse
                   Not String.Equals(entry.EmbeddingSourceSignature, entry.SourceSignature, StringComparison.Ordinal) OrElse
                   Not String.Equals(entry.EmbeddingModel, _model, StringComparison.OrdinalIgnoreCase) Then

                    entriesToEmbed.Add(entry)

                End If

            End If

            ' Progress is reported every 500 entries and on the last one, so 1,203 entries report
            ' at 500, 1,000 and 1,203.
            If checkedCount = index.Entries.Count OrElse checkedCount Mod 500 = 0 Then

                ReportEmbeddingProgress(progress, checkedCount, index.Entries.Count,
                                        $"Checking retrieval entries for missing or stale embeddings ({entriesToEmbed.Count:N0} need refresh).",
                                        "retrieval entries", 15, "Checking retrieval embeddings")

            End If

        Next

        If entriesToEmbed.Count = 0 Then

            ReportEmbeddingProgress(progress, 0, 0, "No retrieval index embeddings need to be refreshed.", "embeddings", 15, "Checking retrieval embeddings")

            Return False

        End If

        Dim entriesUpdated As Boolean = False
        Dim completedCount As Integer = 0

        ReportEmbeddingProgress(progress, completedCount, entriesToEmbed.Count,
                                $"Preparing {entriesToEmbed.Count:N0} retrieval index embedding{If(entriesToEmbed.Count = 1, "", "s")}.")

        ' With 70 entries to embed, offsets are 0, 32 and 64, and the last batch holds 6 entries.
        For offset As Integer = 0 To entriesToEmbed.Count - 1 Step DefaultBatchSize

            Dim batch = entriesToEmbed.Skip(offset).Take(DefaultBatchSize).ToList()

            ReportEmbeddingProgress(progress, completedCount, entriesToEmbed.Count,
                                    $"Requesting embeddings {offset + 1:N0}-{offset + batch.Count:N0} of {entriesToEmbed.Count:N0}.")

            Dim embeddings = RequestEmbeddings(batch.Select(Function(entry) entry.RetrievalText).ToList())

            ' A failed request or a count mismatch stops all remaining batches. Batches already
            ' written stay updated, so the method still returns True if any batch succeeded.
            ' Entries that were not reached keep their old state and are selected again on the
            ' next run.
            If embeddings Is Nothing OrElse embeddings.Count <> batch.Count Then

                Exit For

            End If

            For inputIndex As Integer = 0 To batch.Count - 1

                ' Positions line up because RequestEmbeddings sorts its results by the response
                ' index.
                batch(inputIndex).Embedding = embeddings(inputIndex)
                batch(inputIndex).EmbeddingModel = _model
                ' Recording the source signature and model here is what lets the staleness check
                ' skip this entry next time.
                batch(inputIndex).EmbeddingSourceSignature = batch(inputIndex).SourceSignature
                batch(inputIndex).EmbeddingUpdatedAtUtc = DateTime.UtcNow
                entriesUpdated = True

            Next

            completedCount += batch.Count

            ReportEmbeddingProgress(progress, completedCount, entriesToEmbed.Count,
                                    $"Refreshed {completedCount:N0} of {entriesToEmbed.Count:N0} retrieval index embedding{If(entriesToEmbed.Count = 1, "", "s")}.")

        Next

        Return entriesUpdated

    End Function

    Private Shared Sub ReportEmbeddingProgress(progress As IProgress(Of KnowledgeSchemaRefreshProgress),
                                               completedCount As Integer,
                                               totalCount As Integer,
                                               detailText As String,
                                               Optional unitText As String = "embeddings",
                                               Optional stepNumber As Integer = 16,
                                               Optional statusText As String = "Refreshing retrieval embeddings")

        If progress Is Nothing Then Return

        ' The step count is fixed at 18. When totalCount is positive, the detail reads like "32 of
        ' 70 embeddings. " followed by detailText. Otherwise only detailText is shown.
        progress.Report(New KnowledgeSchemaRefreshProgress() With {
            .StepNumber = stepNumber,
            .StepCount = 18,
            .StatusText = statusText,
            .DetailText = If(totalCount <= 0,
                              If(detailText, ""),
                              $"{completedCount:N0} of {totalCount:N0} {If(String.IsNullOrWhiteSpace(unitText), "items", unitText.Trim())}. {If(detailText, "")}")
        })

    End Sub

    Public Function TryCreateRequestEmbedding(text As String) As List(Of Single)

        ' Nothing means no embedding is available: settings are incomplete, the text is blank, or
        ' the request failed.
        If Not CanGenerateEmbeddings() OrElse String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim embeddings = RequestEmbeddings(New List(Of String) From {text})

        If embeddings Is Nothing OrElse embeddings.Count = 0 Then Return Nothing

        Return embeddings(0)

    End Function

    Private Function RequestEmbeddings(inputs As IReadOnlyList(Of String)) As List(Of List(Of Single))

        ' An empty input list returns an empty result without making a network call.
        If inputs Is Nothing OrElse inputs.Count = 0 Then Return New List(Of List(Of Single))()

        Try

            ' A new client is created for each call so it can carry this instance's timeout and
            ' bearer key.
            Using httpClient As New HttpClient()

                httpClient.Timeout = _timeout
                httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", _apiKey)

                Dim requestObject As New With {
                    .model = _model,
                    .input = inputs
                }

                Dim requestJson = JsonConvert.SerializeObject(requestObject)

                Using requestMessage As New HttpRequestMessage(HttpMethod.Post, EmbeddingsEndpoint)

                    requestMessage.Content = New StringContent(requestJson, Encoding.UTF8, "application/json")

                    ' Blocks the calling thread until the response arrives. The body is read
                    ' before the status is checked, but it is only used on success.
                    Dim response = httpClient.SendAsync(requestMessage).GetAwaiter().GetResult()
                    Dim responseJson = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    If Not response.IsSuccessStatusCode Then Return Nothing

                    Dim payload = JObject.Parse(responseJson)
                    Dim dataTokens = payload("data")

                    If dataTokens Is Nothing Then Return Nothing

                    ' Items are sorted by their "index" field so that vector n matches input n.
                    ' Each value is narrowed from Double to Single.
                    Return dataTokens.Children(Of JObject)().
                        OrderBy(Function(item) item.Value(Of Integer)("index")).
                        Select(Function(item)

                                   Dim embeddingTokens = item("embedding")

                                   Return embeddingTokens.Select(Function(value) CSng(value.Value(Of Double))).ToList()

                               End Function).ToList()

                End Using

            End Using

        Catch

            ' Any exception, such as a timeout, a network error or malformed JSON, becomes
            ' Nothing, which callers treat as a failed request.
            Return Nothing

        End Try

    End Function

End Class
