' Stands in for the OpenAI HTTP API (/v1/...): a local server on 127.0.0.1:PORT answering, in the API's shape, each call VDM makes, computed from what it is sent.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Public Module OpenAIServer
    Private ReadOnly Store As New Object()
    Private ReadOnly Files As New Dictionary(Of String, (Info As JsonObject, Data As Byte()))
    Private ReadOnly VectorStores As New Dictionary(Of String, JsonObject)
    Private ReadOnly VectorStoreFiles As New Dictionary(Of String, Dictionary(Of String, JsonObject))
    Private ReadOnly Responses As New Dictionary(Of String, JsonObject)
    ''' <summary>Each stored response's prompt: a request that continues it (previous_response_id) with tool outputs alone is answered from it.</summary>
    Private ReadOnly ResponsePrompts As New Dictionary(Of String, String)
    Private ReadOnly Models As New SortedSet(Of String)(StringComparer.Ordinal)
    Private idCounter As Integer
    Private ReadOnly JsonOut As New JsonSerializerOptions With {.Encoder = Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    ''' <summary>OpenAIServer PORT [--models id,id,...]: the models listed are reported by GET /v1/models, with every model a request names.</summary>
    Public Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length = 0 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: OpenAIServer PORT [--models id,id,...]")
            Return 2
        End If
        For i = 1 To args.Length - 2
            If args(i) = "--models" Then Models.UnionWith(args(i + 1).Split(","c).Select(Function(m) m.Trim()).Where(Function(m) m <> ""))
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"OpenAI stand-in listening on http://127.0.0.1:{port}/")
        Do
            Dim context = listener.GetContext()
            Task.Run(Sub() Serve(context))
        Loop
    End Function

    Private Sub Serve(context As HttpListenerContext)
        Dim response = context.Response
        Try
            Dim body As Byte()
            Using buffer As New MemoryStream()
                context.Request.InputStream.CopyTo(buffer)
                body = buffer.ToArray()
            End Using
            Dim path = context.Request.Url.AbsolutePath.Trim("/"c)
            Dim method = context.Request.HttpMethod
            Dim authorization = If(context.Request.Headers("Authorization"), "")
            If Not path.StartsWith("v1/", StringComparison.Ordinal) Then
                WriteJson(response, 404, ApiError($"Invalid URL ({method} /{path})", "invalid_request_error"))
            ElseIf Not authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) OrElse authorization.Substring(7).Trim() = "" Then
                WriteJson(response, 401, ApiError("You didn't provide an API key. You need to provide your API key in an Authorization header using Bearer auth (i.e. Authorization: Bearer YOUR_KEY).", "invalid_request_error"))
            Else
                Route(context, method, path.Substring(3).Split("/"c), body)
            End If
        Catch failure As Exception
            Try
                WriteJson(response, 500, ApiError(failure.Message, "server_error"))
            Catch
            End Try
        Finally
            Try
                response.Close()
            Catch
            End Try
        End Try
    End Sub

    Private Sub Route(context As HttpListenerContext, method As String, parts As String(), body As Byte())
        Dim response = context.Response
        ' Ids in the path become {id}: "GET vector_stores/{id}/files/{id}".
        Dim route = method & " " & String.Join("/", parts.Select(Function(p, i) If((i = 1 AndAlso Not {"chat", "audio", "realtime"}.Contains(parts(0))) OrElse i = 3, "{id}", p)))
        Dim id = If(parts.Length > 1, Uri.UnescapeDataString(parts(1)), "")
        Dim json = If(body.Length > 0 AndAlso (If(context.Request.ContentType, "").Contains("json")), TryCast(JsonNode.Parse(body), JsonObject), Nothing)
        ' Every model a request names is accepted and listed from then on, while the OpenAI API
        ' rejects an unknown model with a 404 and lists only models that exist.
        If json IsNot Nothing AndAlso json("model") IsNot Nothing Then SyncLock Store : Models.Add(json("model").ToString()) : End SyncLock
        Select Case route
            Case "GET models"
                SyncLock Store
                    WriteJson(response, 200, ListOf(Models.Select(Function(m) ModelObject(m))))
                End SyncLock
            Case "GET models/{id}"
                ' Any id gets a model object here; the OpenAI API answers 404 for a model that
                ' does not exist.
                WriteJson(response, 200, ModelObject(id))
            Case "POST chat/completions"
                ChatCompletion(response, json)
            Case "POST completions", "POST engines/{id}/completions"
                Dim prompt = If(json?("prompt")?.ToString(), "")
                WriteJson(response, 200, New JsonObject From {{"id", NewId("cmpl-")}, {"object", "text_completion"}, {"created", Now()}, {"model", If(json?("model")?.ToString(), id)},
                          {"choices", New JsonArray(New JsonObject From {{"text", Answer(prompt, 0)}, {"index", 0}, {"logprobs", Nothing}, {"finish_reason", "stop"}})}, {"usage", Usage(prompt, Answer(prompt, 0), "prompt_tokens", "completion_tokens")}})
            Case "POST responses"
                CreateResponse(response, json)
            ' Cancel returns the stored response unchanged, still completed, while the OpenAI API
            ' cancels only background responses and marks them cancelled.
            Case "GET responses/{id}", "POST responses/{id}/cancel", "DELETE responses/{id}"
                Dim stored As JsonObject = Nothing
                SyncLock Store
                    If Responses.TryGetValue(id, stored) AndAlso method = "DELETE" Then Responses.Remove(id)
                End SyncLock
                If stored Is Nothing Then
                    WriteJson(response, 404, ApiError($"Response with id '{id}' not found.", "invalid_request_error"))
                Else
                    WriteJson(response, 200, If(method = "DELETE", Deleted(id, "response"), stored))
                End If
            Case "POST embeddings"
                Embeddings(response, json)
            Case "POST audio/transcriptions"
                Transcription(response, Multipart(context.Request.ContentType, body))
            Case "POST realtime/client_secrets", "POST realtime/sessions"
                Dim session = If(TryCast(json?("session"), JsonObject)?.DeepClone(), If(json?.DeepClone(), New JsonObject()))
                Dim secret = "ek_" & Hash(Encoding.UTF8.GetBytes(session.ToJsonString(JsonOut) & NewId(""))).ToString("x16")
                Dim expires = Now() + 600
                DirectCast(session, JsonObject)("id") = NewId("sess_")
                If parts(1) = "sessions" Then
                    DirectCast(session, JsonObject)("client_secret") = New JsonObject From {{"value", secret}, {"expires_at", expires}}
                    WriteJson(response, 200, session)
                Else
                    WriteJson(response, 200, New JsonObject From {{"value", secret}, {"expires_at", expires}, {"session", session}})
                End If
            Case "POST realtime/calls"
                RealtimeCall(response, Encoding.UTF8.GetString(body), context.Request.ContentType)
            Case "POST files"
                Dim form = Multipart(context.Request.ContentType, body)
                Dim upload = form.FirstOrDefault(Function(p) p.Name = "file")
                If upload.Name Is Nothing Then
                    WriteJson(response, 400, ApiError("Missing required parameter: 'file'.", "invalid_request_error", "file"))
                    Return
                End If
                ' The file counts as processed at once, and purpose is copied as sent, even when
                ' it is missing; the OpenAI API requires a known purpose.
                Dim info As New JsonObject From {{"id", NewId("file-")}, {"object", "file"}, {"bytes", upload.Data.Length}, {"created_at", Now()}, {"filename", upload.FileName},
                                                 {"purpose", form.FirstOrDefault(Function(p) p.Name = "purpose").Text}, {"status", "processed"}, {"expires_at", Nothing}, {"status_details", Nothing}}
                SyncLock Store
                    Files(info("id").ToString()) = (info, upload.Data)
                End SyncLock
                WriteJson(response, 200, info)
            Case "GET files"
                SyncLock Store
                    WriteJson(response, 200, ListOf(Files.Values.Select(Function(f) f.Info.DeepClone())))
                End SyncLock
            Case "GET files/{id}", "DELETE files/{id}", "GET files/{id}/content"
                Dim found As (Info As JsonObject, Data As Byte()) = Nothing
                SyncLock Store
                    If Files.TryGetValue(id, found) AndAlso method = "DELETE" Then Files.Remove(id)
                    If found.Info IsNot Nothing AndAlso method = "GET" AndAlso parts.Length = 2 Then found.Info = DirectCast(found.Info.DeepClone(), JsonObject)
                End SyncLock
                If found.Info Is Nothing Then
                    WriteJson(response, 404, ApiError($"No such File object: {id}", "invalid_request_error", "id"))
                ElseIf parts.Length = 3 Then
                    response.ContentType = "application/octet-stream"
                    response.OutputStream.Write(found.Data, 0, found.Data.Length)
                Else
                    WriteJson(response, 200, If(method = "DELETE", Deleted(id, "file"), found.Info))
                End If
            Case "POST vector_stores"
                Dim created As New JsonObject From {{"id", NewId("vs_")}, {"object", "vector_store"}, {"created_at", Now()}, {"name", json?("name")?.ToString()}, {"usage_bytes", 0},
                                                    {"status", "completed"}, {"expires_after", json?("expires_after")?.DeepClone()}, {"expires_at", Nothing}, {"last_active_at", Now()}, {"metadata", If(json?("metadata")?.DeepClone(), New JsonObject())}}
                SyncLock Store
                    VectorStores(created("id").ToString()) = created
                    VectorStoreFiles(created("id").ToString()) = New Dictionary(Of String, JsonObject)
                    For Each fileId In If(TryCast(json?("file_ids"), JsonArray), New JsonArray())
                        AttachFile(created("id").ToString(), fileId.ToString(), Nothing)
                    Next
                    WriteJson(response, 200, VectorStoreObject(created("id").ToString()))
                End SyncLock
            Case "GET vector_stores"
                SyncLock Store
                    WriteJson(response, 200, ListOf(VectorStores.Keys.Select(Function(k) VectorStoreObject(k))))
                End SyncLock
            Case "GET vector_stores/{id}", "POST vector_stores/{id}", "DELETE vector_stores/{id}",
                 "POST vector_stores/{id}/files", "GET vector_stores/{id}/files", "GET vector_stores/{id}/files/{id}", "DELETE vector_stores/{id}/files/{id}"
                VectorStore(response, method, parts, json)
            Case Else
                WriteJson(response, 404, ApiError($"Invalid URL ({method} /v1/{String.Join("/", parts)})", "invalid_request_error"))
        End Select
    End Sub

    Private Sub VectorStore(response As HttpListenerResponse, method As String, parts As String(), json As JsonObject)
        Dim storeId = Uri.UnescapeDataString(parts(1))
        SyncLock Store
            If Not VectorStores.ContainsKey(storeId) Then
                WriteJson(response, 404, ApiError($"No vector store found with id '{storeId}'.", "invalid_request_error"))
                Return
            End If
            Dim attached = VectorStoreFiles(storeId)
            If parts.Length = 2 Then
                If method = "DELETE" Then
                    VectorStores.Remove(storeId)
                    VectorStoreFiles.Remove(storeId)
                    WriteJson(response, 200, Deleted(storeId, "vector_store"))
                    Return
                End If
                If method = "POST" AndAlso json?("name") IsNot Nothing Then VectorStores(storeId)("name") = json("name").ToString()
                WriteJson(response, 200, VectorStoreObject(storeId))
            ElseIf parts.Length = 3 AndAlso method = "POST" Then
                Dim fileId = If(json?("file_id")?.ToString(), "")
                If Not Files.ContainsKey(fileId) Then
                    WriteJson(response, 404, ApiError($"No file found with id '{fileId}'.", "invalid_request_error", "file_id"))
                    Return
                End If
                WriteJson(response, 200, AttachFile(storeId, fileId, json?("chunking_strategy")))
            ElseIf parts.Length = 3 Then
                WriteJson(response, 200, ListOf(attached.Values.Select(Function(f) f.DeepClone())))
            Else
                Dim fileId = Uri.UnescapeDataString(parts(3))
                Dim item As JsonObject = Nothing
                If Not attached.TryGetValue(fileId, item) Then
                    WriteJson(response, 404, ApiError($"No file found with id '{fileId}' in vector store '{storeId}'.", "invalid_request_error"))
                ElseIf method = "DELETE" Then
                    attached.Remove(fileId)
                    WriteJson(response, 200, Deleted(fileId, "vector_store.file"))
                Else
                    WriteJson(response, 200, item.DeepClone())
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>Called under the Store lock.</summary>
    Private Function AttachFile(storeId As String, fileId As String, chunking As JsonNode) As JsonObject
        Dim info = Files(fileId).Info
        ' Each attached file is completed at once here, while in the OpenAI API a vector store
        ' file starts in_progress while it is chunked and embedded.
        Dim item As New JsonObject From {{"id", fileId}, {"object", "vector_store.file"}, {"usage_bytes", info("bytes").DeepClone()}, {"created_at", Now()}, {"vector_store_id", storeId},
                                         {"status", "completed"}, {"last_error", Nothing}, {"chunking_strategy", If(chunking?.DeepClone(), New JsonObject From {{"type", "auto"}})},
                                         {"filename", info("filename").DeepClone()}, {"bytes", info("bytes").DeepClone()}}
        VectorStoreFiles(storeId)(fileId) = item
        Return DirectCast(item.DeepClone(), JsonObject)
    End Function

    ''' <summary>Called under the Store lock.</summary>
    Private Function VectorStoreObject(storeId As String) As JsonObject
        Dim result = DirectCast(VectorStores(storeId).DeepClone(), JsonObject)
        Dim attached = VectorStoreFiles(storeId).Values
        result("usage_bytes") = attached.Sum(Function(f) f("usage_bytes").GetValue(Of Integer)())
        result("file_counts") = New JsonObject From {{"in_progress", 0}, {"completed", attached.Count}, {"failed", 0}, {"cancelled", 0}, {"total", attached.Count}}
        Return result
    End Function

    Private Sub ChatCompletion(response As HttpListenerResponse, json As JsonObject)
        Dim messages = If(TryCast(json?("messages"), JsonArray), New JsonArray())
        Dim prompt = LastUserText(messages)
        Dim format = TryCast(json?("response_format"), JsonObject)
        Dim toolResult = messages.OfType(Of JsonObject)().LastOrDefault()
        Dim context = String.Join(vbLf, messages.OfType(Of JsonObject)().Where(Function(m) m("role")?.ToString() = "system" OrElse m("role")?.ToString() = "developer").Select(Function(m) ContentText(m("content"))))
        ' A json_object format is met with a schema of one string property, text, so the reply is
        ' always {"text": "You wrote: ..."}; the OpenAI API leaves the object's shape to the
        ' model.
        Dim replyText As String = Reply(prompt, If(TryCast(format?("json_schema"), JsonObject)?("schema"), If(format?("type")?.ToString() = "json_object", New JsonObject From {{"type", "object"}, {"properties", New JsonObject From {{"text", New JsonObject From {{"type", "string"}}}}}}, Nothing)), messages.Count,
                                        context, If(toolResult?("role")?.ToString() = "tool", ContentText(toolResult("content")), ""))
        Dim model = If(json?("model")?.ToString(), "")
        Dim id = NewId("chatcmpl-")
        Dim [call] = If(toolResult?("role")?.ToString() = "tool", Nothing, ToolCall(json, prompt, context))
        Dim callJson = If([call] Is Nothing, Nothing, New JsonArray(New JsonObject From {{"id", NewId("call_")}, {"type", "function"}, {"function", New JsonObject From {{"name", [call]("name").DeepClone()}, {"arguments", [call]("arguments").DeepClone()}}}}))
        If json?("stream")?.GetValue(Of Boolean)() Then
            StartEvents(response)
            Dim chunk = Function(delta As JsonObject, finish As String) New JsonObject From {{"id", id}, {"object", "chat.completion.chunk"}, {"created", Now()}, {"model", model},
                                                                                             {"choices", New JsonArray(New JsonObject From {{"index", 0}, {"delta", delta}, {"finish_reason", finish}})}}
            If callJson IsNot Nothing Then
                callJson(0)("index") = 0
                ' The whole call, arguments included, goes out in one chunk, while the OpenAI API
                ' streams the arguments in pieces over several chunks.
                WriteEvent(response, Nothing, chunk(New JsonObject From {{"role", "assistant"}, {"tool_calls", callJson}}, Nothing))
                WriteEvent(response, Nothing, chunk(New JsonObject(), "tool_calls"))
                WriteRaw(response, "data: [DONE]" & vbLf & vbLf)
                Return
            End If
            WriteEvent(response, Nothing, chunk(New JsonObject From {{"role", "assistant"}, {"content", ""}}, Nothing))
            For Each piece In Pieces(replyText)
                WriteEvent(response, Nothing, chunk(New JsonObject From {{"content", piece}}, Nothing))
            Next
            WriteEvent(response, Nothing, chunk(New JsonObject(), "stop"))
            WriteRaw(response, "data: [DONE]" & vbLf & vbLf)
            Return
        End If
        Dim choices As New JsonArray()
        ' Each of the n choices is the same text, and an n of 0 or less still gives one; the
        ' OpenAI API samples each choice separately.
        For index = 0 To Math.Max(1, If(json?("n")?.GetValue(Of Integer)(), 1)) - 1
            Dim message As New JsonObject From {{"role", "assistant"}, {"content", If(callJson Is Nothing, replyText, Nothing)}, {"refusal", Nothing}}
            If callJson IsNot Nothing Then message("tool_calls") = callJson.DeepClone()
            choices.Add(New JsonObject From {{"index", index}, {"message", message}, {"logprobs", Nothing}, {"finish_reason", If(callJson Is Nothing, "stop", "tool_calls")}})
        Next
        WriteJson(response, 200, New JsonObject From {{"id", id}, {"object", "chat.completion"}, {"created", Now()}, {"model", model}, {"choices", choices},
                                                      {"usage", Usage(String.Join(vbLf, messages.Select(Function(m) ContentText(m?("content")))), replyText, "prompt_tokens", "completion_tokens")}})
    End Sub

    Private Sub CreateResponse(response As HttpListenerResponse, json As JsonObject)
        If json Is Nothing Then
            WriteJson(response, 400, ApiError("We could not parse the JSON body of your request.", "invalid_request_error"))
            Return
        End If
        Dim input = json("input")
        Dim items = If(TryCast(input, JsonArray), New JsonArray())
        Dim prompt = If(TryCast(input, JsonValue) IsNot Nothing, input.ToString(), LastUserText(items))
        Dim earlier As String = Nothing
        SyncLock Store
            ' Only the earlier prompt is reused, and only when the new input holds items but no
            ' user message; the OpenAI API carries the whole earlier conversation into the new
            ' response.
            If items.Count > 0 AndAlso Not items.OfType(Of JsonObject)().Any(Function(m) m("role")?.ToString() = "user") AndAlso ResponsePrompts.TryGetValue(If(json("previous_response_id")?.ToString(), ""), earlier) Then prompt = earlier
        End SyncLock
        Dim attachedNames As New List(Of String)
        SyncLock Store
            For Each part In items.OfType(Of JsonObject)().SelectMany(Function(m) If(TryCast(m("content"), JsonArray), New JsonArray()).OfType(Of JsonObject)())
                Dim fileId = part("file_id")?.ToString()
                If fileId IsNot Nothing Then attachedNames.Add(If(If(Files.ContainsKey(fileId), Files(fileId).Info("filename")?.ToString(), Nothing), part("filename")?.ToString()))
                If fileId Is Nothing AndAlso part("filename") IsNot Nothing Then attachedNames.Add(part("filename").ToString())
            Next
        End SyncLock
        ' The files' contents never reach the reply: only their count and names are added, e.g. "
        ' [2 file(s): a.pdf, b.csv]", while the OpenAI API gives the model the contents.
        If attachedNames.Count > 0 Then prompt &= $" [{attachedNames.Count} file(s): {String.Join(", ", attachedNames)}]"
        Dim toolOutput = items.OfType(Of JsonObject)().LastOrDefault(Function(i) i("type")?.ToString() = "function_call_output")
        Dim replyText As String = Reply(prompt, TryCast(json("text")?("format"), JsonObject)?("schema"), items.Count, If(json("instructions")?.ToString(), ""), If(toolOutput?("output")?.ToString(), ""))
        Dim [call] = If(toolOutput Is Nothing, ToolCall(json, prompt, If(json("instructions")?.ToString(), ""), TryCast(json("text")?("format"), JsonObject)?("schema")), Nothing)
        If [call] IsNot Nothing Then [call] = New JsonObject From {{"type", "function_call"}, {"id", NewId("fc_")}, {"call_id", NewId("call_")}, {"name", [call]("name").DeepClone()}, {"arguments", [call]("arguments").DeepClone()}, {"status", "completed"}}
        Dim messageId = NewId("msg_")
        Dim outputText = New JsonObject From {{"type", "output_text"}, {"text", replyText}, {"annotations", New JsonArray()}, {"logprobs", New JsonArray()}}
        Dim message = New JsonObject From {{"type", "message"}, {"id", messageId}, {"status", "completed"}, {"role", "assistant"}, {"content", New JsonArray(outputText)}}
        ' background is echoed, but the response is finished at once with status completed; the
        ' OpenAI API returns a background response queued and finishes it later.
        Dim result As New JsonObject From {
            {"id", NewId("resp_")}, {"object", "response"}, {"created_at", Now()}, {"status", "completed"}, {"background", If(json("background")?.GetValue(Of Boolean)(), False)},
            {"error", Nothing}, {"incomplete_details", Nothing}, {"instructions", json("instructions")?.DeepClone()}, {"max_output_tokens", json("max_output_tokens")?.DeepClone()},
            {"model", If(json("model")?.ToString(), "")}, {"output", New JsonArray(If([call], message))}, {"parallel_tool_calls", True},
            {"previous_response_id", json("previous_response_id")?.DeepClone()}, {"reasoning", If(json("reasoning")?.DeepClone(), New JsonObject From {{"effort", Nothing}, {"summary", Nothing}})},
            {"store", If(json("store")?.GetValue(Of Boolean)(), True)}, {"temperature", json("temperature")?.DeepClone()}, {"text", If(json("text")?.DeepClone(), New JsonObject From {{"format", New JsonObject From {{"type", "text"}}}})},
            {"tool_choice", If(json("tool_choice")?.DeepClone(), "auto")}, {"tools", If(json("tools")?.DeepClone(), New JsonArray())}, {"top_p", json("top_p")?.DeepClone()}, {"truncation", "disabled"},
            {"usage", Usage(If(json("instructions")?.ToString(), "") & If(input?.ToJsonString(JsonOut), ""), replyText, "input_tokens", "output_tokens")}, {"metadata", If(json("metadata")?.DeepClone(), New JsonObject())}}
        ' Kept even when the request sets store to false; the OpenAI API keeps no such response
        ' for a later GET.
        SyncLock Store
            Responses(result("id").ToString()) = result
            ResponsePrompts(result("id").ToString()) = prompt
        End SyncLock
        If Not If(json("stream")?.GetValue(Of Boolean)(), False) Then
            WriteJson(response, 200, result)
            Return
        End If
        StartEvents(response)
        Dim sequence = 0
        Dim send = Sub(kind As String, fields As JsonObject)
                       fields.Insert(0, "type", kind)
                       fields("sequence_number") = sequence
                       sequence += 1
                       WriteEvent(response, kind, fields)
                   End Sub
        Dim pending = DirectCast(result.DeepClone(), JsonObject)
        pending("status") = "in_progress" : pending("output") = New JsonArray() : pending("usage") = Nothing
        send("response.created", New JsonObject From {{"response", pending}})
        ' A function call is sent as one finished output item, while the OpenAI API first adds the
        ' item and streams its arguments in delta events.
        If [call] IsNot Nothing Then
            send("response.output_item.done", New JsonObject From {{"output_index", 0}, {"item", [call].DeepClone()}})
            send("response.completed", New JsonObject From {{"response", result.DeepClone()}})
            Return
        End If
        send("response.output_item.added", New JsonObject From {{"output_index", 0}, {"item", New JsonObject From {{"type", "message"}, {"id", messageId}, {"status", "in_progress"}, {"role", "assistant"}, {"content", New JsonArray()}}}})
        send("response.content_part.added", New JsonObject From {{"item_id", messageId}, {"output_index", 0}, {"content_index", 0}, {"part", New JsonObject From {{"type", "output_text"}, {"text", ""}, {"annotations", New JsonArray()}}}})
        For Each piece In Pieces(replyText)
            send("response.output_text.delta", New JsonObject From {{"item_id", messageId}, {"output_index", 0}, {"content_index", 0}, {"delta", piece}, {"logprobs", New JsonArray()}})
        Next
        send("response.output_text.done", New JsonObject From {{"item_id", messageId}, {"output_index", 0}, {"content_index", 0}, {"text", replyText}, {"logprobs", New JsonArray()}})
        send("response.content_part.done", New JsonObject From {{"item_id", messageId}, {"output_index", 0}, {"content_index", 0}, {"part", outputText.DeepClone()}})
        send("response.output_item.done", New JsonObject From {{"output_index", 0}, {"item", message.DeepClone()}})
        send("response.completed", New JsonObject From {{"response", result.DeepClone()}})
    End Sub

    Private Sub Embeddings(response As HttpListenerResponse, json As JsonObject)
        Dim input = json?("input")
        Dim texts = If(TryCast(input, JsonArray)?.Select(Function(t) t?.ToString()).ToList(), New List(Of String) From {input?.ToString()})
        If texts.Count = 0 OrElse texts.Any(Function(t) String.IsNullOrEmpty(t)) Then
            WriteJson(response, 400, ApiError("'$.input' is invalid. Please check the API reference: https://platform.openai.com/docs/api-reference.", "invalid_request_error", "input"))
            Return
        End If
        Dim model = If(json("model")?.ToString(), "")
        Dim dimensions = If(json("dimensions")?.GetValue(Of Integer)(), If(model.Contains("large"), 3072, 1536))
        Dim base64 = json("encoding_format")?.ToString() = "base64"
        Dim data As New JsonArray()
        For index = 0 To texts.Count - 1
            ' The vector comes from Embed's hashed words, not from a learned model as in the
            ' OpenAI API, so only shared words make texts alike: "red car" and "car red" give the
            ' same vector, and a synonym counts for nothing.
            Dim vector = Embed(texts(index), dimensions)
            Dim bytes = vector.SelectMany(Function(v) BitConverter.GetBytes(v)).ToArray()
            data.Add(New JsonObject From {{"object", "embedding"}, {"index", index},
                                          {"embedding", If(base64, JsonValue.Create(Convert.ToBase64String(bytes)), New JsonArray(vector.Select(Function(v) JsonValue.Create(v)).ToArray()))}})
        Next
        Dim tokenCount = texts.Sum(Function(t) Tokens(t))
        WriteJson(response, 200, New JsonObject From {{"object", "list"}, {"data", data}, {"model", model}, {"usage", New JsonObject From {{"prompt_tokens", tokenCount}, {"total_tokens", tokenCount}}}})
    End Sub

    ''' <summary>Each word adds ±1 to a dimension chosen by its hash, so texts sharing words point the same way; the vector has length 1.</summary>
    Private Function Embed(text As String, dimensions As Integer) As Single()
        Dim vector(dimensions - 1) As Single
        Dim words = RegularExpressions.Regex.Matches(text.ToLowerInvariant(), "[\p{L}\p{N}_]+").Cast(Of RegularExpressions.Match)().Select(Function(m) m.Value).ToList()
        If words.Count = 0 Then words.Add(text)
        For Each word In words
            Dim h = Hash(Encoding.UTF8.GetBytes(word))
            vector(CInt(h Mod CULng(dimensions))) += If((h >> 63) = 0UL, 1.0F, -1.0F)
        Next
        Dim length = CSng(Math.Sqrt(vector.Sum(Function(v) CDbl(v) * v)))
        Return vector.Select(Function(v) If(length = 0, 0.0F, v / length)).ToArray()
    End Function

    Private Sub Transcription(response As HttpListenerResponse, form As List(Of (Name As String, FileName As String, Data As Byte(), Text As String)))
        Dim audio = form.FirstOrDefault(Function(p) p.Name = "file")
        If audio.Name Is Nothing OrElse audio.Data.Length = 0 Then
            WriteJson(response, 400, ApiError("Missing required parameter: 'file'.", "invalid_request_error", "file"))
            Return
        End If
        ' No speech engine here: the text tells what was sent, read from a WAV header where there is one.
        Dim data = audio.Data
        Dim text As String
        If data.Length > 44 AndAlso Encoding.ASCII.GetString(data, 0, 4) = "RIFF" AndAlso Encoding.ASCII.GetString(data, 8, 4) = "WAVE" Then
            Dim rate = BitConverter.ToInt32(data, 24)
            Dim byteRate = Math.Max(1, BitConverter.ToInt32(data, 28))
            text = $"{(data.Length - 44) / byteRate:0.0} seconds of audio at {rate} Hz in {audio.FileName}."
        Else
            text = $"{data.Length} bytes of audio in {audio.FileName}."
        End If
        If form.FirstOrDefault(Function(p) p.Name = "response_format").Text = "text" Then
            WriteRaw(response, text, "text/plain")
        Else
            WriteJson(response, 200, New JsonObject From {{"text", text}})
        End If
    End Sub

    ''' <summary>Answers an SDP offer with the same media sections, directions turned round; no media flows.</summary>
    Private Sub RealtimeCall(response As HttpListenerResponse, body As String, contentType As String)
        Dim offer = If(If(contentType, "").StartsWith("multipart/"), Multipart(contentType, Encoding.UTF8.GetBytes(body)).FirstOrDefault(Function(p) p.Name = "sdp").Text, body)
        If offer Is Nothing OrElse Not offer.StartsWith("v=0") Then
            WriteJson(response, 400, ApiError("Invalid SDP offer.", "invalid_request_error", "sdp"))
            Return
        End If
        ' The answer holds no ICE credentials, candidates or DTLS fingerprint, so no WebRTC
        ' connection can form, unlike the OpenAI API's answer, which carries them.
        Dim sdp As New StringBuilder($"v=0{vbCrLf}o=- {Hash(Encoding.UTF8.GetBytes(offer)) Mod 100000000UL} 2 IN IP4 127.0.0.1{vbCrLf}s=-{vbCrLf}t=0 0{vbCrLf}")
        For Each line In offer.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If line.StartsWith("m=") Then
                sdp.Append(line).Append(vbCrLf).Append("c=IN IP4 127.0.0.1").Append(vbCrLf)
            ElseIf line.StartsWith("a=mid:") OrElse line.StartsWith("a=rtpmap:") OrElse line.StartsWith("a=sctp-port:") Then
                sdp.Append(line).Append(vbCrLf)
            ElseIf line = "a=sendonly" OrElse line = "a=recvonly" OrElse line = "a=sendrecv" Then
                sdp.Append(If(line = "a=sendonly", "a=recvonly", If(line = "a=recvonly", "a=sendonly", line))).Append(vbCrLf)
            End If
        Next
        response.StatusCode = 201
        response.AddHeader("Location", "/v1/realtime/calls/" & NewId("rtc_"))
        WriteRaw(response, sdp.ToString(), "application/sdp")
    End Sub

    ' ---- text computed from what was sent ----

    ''' <summary>The replyText: the user's request's first sentence and its size; under a JSON schema, an instance of the schema with that text in its first string,
    ''' enum values chosen by the request's words and SQL fields a SELECT over a table that the context names.</summary>
    Private Function Reply(prompt As String, schema As JsonNode, messageCount As Integer, Optional context As String = "", Optional toolOutput As String = "") As String
        Dim text = Answer(prompt, messageCount) & If(toolOutput = "", "", $" The tool returned: {If(toolOutput.Length > 2000, toolOutput.Substring(0, 2000) & "…", toolOutput)}")
        If schema Is Nothing Then Return text
        Dim used = False
        Return If(Instance(schema, schema, text, used, UserText(prompt), If(context, "") & vbLf & prompt & vbLf & toolOutput), New JsonObject()).ToJsonString(JsonOut)
    End Function

    ''' <summary>The user's own words in a request that wraps them: the last "Latest user request:", "Latest user message:" or "User:" entry, else the whole text.</summary>
    Private Function UserText(prompt As String) As String
        Dim found = RegularExpressions.Regex.Matches(If(prompt, ""), "(?m)^(?:Latest user (?:request|message):|User:)[ \t]*(?:\r?\n)?[ \t]*(\S.*?)\r?$")
        Return If(found.Count = 0, If(prompt, ""), found(found.Count - 1).Groups(1).Value.Trim())
    End Function

    ''' <summary>How many of the name's parts (split at _ - . and spaces, 3 letters or more) start a word of the text.</summary>
    Private Function Score(name As String, text As String) As Integer
        Return name.Split({"_"c, "-"c, " "c, "."c}, StringSplitOptions.RemoveEmptyEntries).Count(Function(part) part.Length >= 3 AndAlso RegularExpressions.Regex.IsMatch(text, "\b" & RegularExpressions.Regex.Escape(part), RegularExpressions.RegexOptions.IgnoreCase))
    End Function

    ''' <summary>SELECT * FROM the first table that the context names (after FROM, JOIN or "Table:") and the request mentions (or its singular); else the first table named.</summary>
    Private Function SelectFor(request As String, context As String) As String
        Dim tables = RegularExpressions.Regex.Matches(context, "\b(?:FROM|JOIN|[Tt]able:)[ \t]+((?:[`""\[]?\w+[`""\]]?\.)?[`""\[]?[A-Za-z_]\w*[`""\]]?)|""\w*(?:[Tt]able|[Oo]bject)\w*""\s*:\s*""([\w.]+)""").Cast(Of RegularExpressions.Match)().
            Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).Distinct().ToList()
        If tables.Count = 0 Then Return ""
        Dim pick = If(tables.FirstOrDefault(Function(t) RegularExpressions.Regex.IsMatch(request, "\b" & RegularExpressions.Regex.Escape(t.Split("."c).Last().Trim("`"c, """"c, "["c, "]"c).TrimEnd("s"c)), RegularExpressions.RegexOptions.IgnoreCase)), tables(0))
        Return "SELECT * FROM " & pick
    End Function

    ''' <summary>Where the request offers tools (and doesn't rule them out), a call of the tool whose name and description share most words with the user's request, none where no tool does;
    ''' its arguments an instance of the tool's parameter schema (a SQL argument a SELECT over a table that the request's context names). Name and arguments (JSON text).
    ''' A reply that must hold SQL while the context names no table first calls a tool that reads (searches, where one does) the schema.</summary>
    Private Function ToolCall(json As JsonObject, prompt As String, context As String, Optional schema As JsonNode = Nothing) As JsonObject
        Dim tools = If(TryCast(json?("tools"), JsonArray), New JsonArray()).OfType(Of JsonObject)().Select(Function(t) If(TryCast(t("function"), JsonObject), t)).Where(Function(t) t("name") IsNot Nothing).ToList()
        If tools.Count = 0 OrElse json("tool_choice")?.ToString() = "none" Then Return Nothing
        Dim request = UserText(prompt)
        Dim wantsTables = schema?("properties")?("sql") IsNot Nothing AndAlso SelectFor(request, context & vbLf & prompt) = ""
        ' The OpenAI API lets the model choose; here a tool's rank is Score over its name and
        ' description, e.g. get_orders described "Fetch customer orders" scores 3 against "list
        ' the customer orders" (orders twice, customer once), plus 100, or 200 with search in the
        ' name, for a schema tool when SQL is wanted and no table is known.
        Dim rank = Function(t As JsonObject) If(wantsTables AndAlso t("name").ToString().IndexOf("schema", StringComparison.OrdinalIgnoreCase) >= 0, If(t("name").ToString().IndexOf("search", StringComparison.OrdinalIgnoreCase) >= 0, 200, 100), 0) + Score(t("name").ToString() & " " & t("description")?.ToString(), request)
        Dim chosen = tools.OrderByDescending(rank).First()
        If rank(chosen) = 0 AndAlso json("tool_choice")?.ToString() <> "required" Then Return Nothing
        Dim used = False
        Dim arguments = If(Instance(If(chosen("parameters"), New JsonObject From {{"type", "object"}}), chosen("parameters"), request, used, request, context & vbLf & prompt), New JsonObject())
        ' A list of words (search terms) holds the request's words of four letters or more.
        For Each [property] In If(TryCast(chosen("parameters")?("properties"), JsonObject), New JsonObject())
            If [property].Value?("type")?.ToString() = "array" AndAlso [property].Value("items")?("type")?.ToString() = "string" AndAlso [property].Value("items")("enum") Is Nothing Then
                DirectCast(arguments, JsonObject)([property].Key) = New JsonArray(RegularExpressions.Regex.Matches(request, "\w{4,}").Cast(Of RegularExpressions.Match)().Select(Function(m) JsonValue.Create(m.Value.ToLowerInvariant())).ToArray())
            End If
        Next
        Return New JsonObject From {{"name", chosen("name").ToString()}, {"arguments", arguments.ToJsonString(JsonOut)}}
    End Function

    ''' <summary>
    ''' The OpenAI API has a model write the reply, while here it only quotes the request's first
    ''' sentence, cut to 200 characters, with a word count: "Hi there. Bye." gives You wrote: "Hi
    ''' there." (3 words).
    ''' </summary>
    Private Function Answer(prompt As String, messageCount As Integer) As String
        Dim trimmed = UserText(prompt).Trim()
        Dim words = trimmed.Split({" "c, vbTab(0), vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).Length
        Dim sentence = RegularExpressions.Regex.Match(trimmed, "^.*?([.!?](\s|$)|$)", RegularExpressions.RegexOptions.Singleline).Value.Trim()
        If sentence.Length > 200 Then sentence = sentence.Substring(0, 200) & "…"
        Return $"You wrote: ""{sentence}"" ({words} words{If(messageCount > 1, $", {messageCount} messages in the conversation", "")})."
    End Function

    ''' <summary>
    ''' Where the OpenAI API's model writes the values, each here is fixed by the schema: numbers
    ''' its minimum or 0, booleans false, arrays minItems items, the first string the reply text and
    ''' later strings empty, and anyOf or oneOf its first non-null choice.
    ''' </summary>
    Private Function Instance(node As JsonNode, root As JsonNode, text As String, ByRef used As Boolean, request As String, context As String) As JsonNode
        Dim schema = TryCast(node, JsonObject)
        If schema Is Nothing Then Return Nothing
        If schema("$ref") IsNot Nothing Then
            Dim target As JsonNode = root
            For Each segment In schema("$ref").ToString().TrimStart("#"c).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                target = target?(segment)
            Next
            Return Instance(target, root, text, used, request, context)
        End If
        If TypeOf schema("enum") Is JsonArray AndAlso DirectCast(schema("enum"), JsonArray).Count > 0 Then Return DirectCast(schema("enum"), JsonArray).OrderByDescending(Function(v) Score(If(v?.ToString(), ""), request)).First()?.DeepClone()
        If schema("const") IsNot Nothing Then Return schema("const").DeepClone()
        Dim choices = If(TryCast(schema("anyOf"), JsonArray), TryCast(schema("oneOf"), JsonArray))
        If choices IsNot Nothing Then Return Instance(choices.FirstOrDefault(Function(c) c?("type")?.ToString() <> "null"), root, text, used, request, context)
        Dim kind = If(TryCast(schema("type"), JsonArray)?.Select(Function(t) t.ToString()).FirstOrDefault(Function(t) t <> "null"), schema("type")?.ToString())
        Select Case If(kind, If(schema("properties") IsNot Nothing, "object", "string"))
            Case "object"
                Dim result As New JsonObject()
                For Each [property] In If(TryCast(schema("properties"), JsonObject), New JsonObject())
                    Dim kinds = If(TryCast([property].Value?("type"), JsonArray)?.Select(Function(t) t.ToString()), {If([property].Value?("type")?.ToString(), "")})
                    If kinds.Contains("string") AndAlso [property].Value("enum") Is Nothing AndAlso [property].Key.IndexOf("sql", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        result([property].Key) = SelectFor(request, context)
                        Continue For
                    End If
                    result([property].Key) = Instance([property].Value, root, text, used, request, context)
                Next
                Return result
            Case "array"
                Dim result As New JsonArray()
                For i = 1 To If(schema("minItems")?.GetValue(Of Integer)(), 0)
                    result.Add(Instance(schema("items"), root, text, used, request, context))
                Next
                Return result
            Case "integer", "number"
                Return JsonValue.Create(If(schema("minimum")?.GetValue(Of Double)(), 0.0))
            Case "boolean"
                Return JsonValue.Create(False)
            Case "null"
                Return Nothing
            Case Else
                Dim value = If(used, "", text)
                used = True
                Return JsonValue.Create(value)
        End Select
    End Function

    Private Function LastUserText(messages As JsonArray) As String
        Dim items = messages.OfType(Of JsonObject)().ToList()
        Dim last = If(items.LastOrDefault(Function(m) m("role")?.ToString() = "user"), items.LastOrDefault())
        Return If(last Is Nothing, "", If(ContentText(last("content")), If(last("output")?.ToString(), "")))
    End Function

    Private Function ContentText(content As JsonNode) As String
        If TypeOf content Is JsonArray Then
            Return String.Join(vbLf, DirectCast(content, JsonArray).OfType(Of JsonObject)().Select(Function(p) p("text")?.ToString()).Where(Function(t) t IsNot Nothing))
        End If
        Return content?.ToString()
    End Function

    Private Iterator Function Pieces(text As String) As IEnumerable(Of String)
        For Each match As RegularExpressions.Match In RegularExpressions.Regex.Matches(text, "\S+\s*|\s+")
            Yield match.Value
        Next
    End Function

    ' ---- the API's shapes ----

    Private Function ModelObject(id As String) As JsonObject
        Return New JsonObject From {{"id", id}, {"object", "model"}, {"created", Now()}, {"owned_by", "system"}}
    End Function

    Private Function ListOf(items As IEnumerable(Of JsonNode)) As JsonObject
        Dim data As New JsonArray(items.ToArray())
        Return New JsonObject From {{"object", "list"}, {"data", data}, {"first_id", data.FirstOrDefault()?("id")?.DeepClone()}, {"last_id", data.LastOrDefault()?("id")?.DeepClone()}, {"has_more", False}}
    End Function

    Private Function Deleted(id As String, kind As String) As JsonObject
        Return New JsonObject From {{"id", id}, {"object", kind & ".deleted"}, {"deleted", True}}
    End Function

    Private Function Usage(prompt As String, replyText As String, inputName As String, outputName As String) As JsonObject
        Dim result As New JsonObject From {{inputName, Tokens(prompt)}, {outputName, Tokens(replyText)}, {"total_tokens", Tokens(prompt) + Tokens(replyText)}}
        If inputName = "input_tokens" Then
            result("input_tokens_details") = New JsonObject From {{"cached_tokens", 0}}
            result("output_tokens_details") = New JsonObject From {{"reasoning_tokens", 0}}
        End If
        Return result
    End Function

    ''' <summary>
    ''' A quarter of the character count, rounded up and at least 1, while the OpenAI API counts
    ''' with the model's tokenizer: 10 characters give (10 + 3) \ 4 = 3.
    ''' </summary>
    Private Function Tokens(text As String) As Integer
        Return Math.Max(1, (If(text, "").Length + 3) \ 4)
    End Function

    Private Function ApiError(message As String, kind As String, Optional param As String = Nothing) As JsonObject
        Return New JsonObject From {{"error", New JsonObject From {{"message", message}, {"type", kind}, {"param", param}, {"code", Nothing}}}}
    End Function

    Private Function NewId(prefix As String) As String
        Return prefix & Interlocked.Increment(idCounter).ToString("x6") & Guid.NewGuid().ToString("N").Substring(0, 18)
    End Function

    Private Function Now() As Long
        Return DateTimeOffset.UtcNow.ToUnixTimeSeconds()
    End Function

    ''' <summary>FNV-1a, 64 bits.</summary>
    Private Function Hash(data As Byte()) As ULong
        Dim h = 14695981039346656037UL
        For Each b In data
            h = (h Xor b) * 1099511628211UL
        Next
        Return h
    End Function

    ' ---- HTTP ----

    ''' <summary>The parts of a multipart/form-data body: name, file name, bytes and the bytes as UTF-8 text.</summary>
    Private Function Multipart(contentType As String, body As Byte()) As List(Of (Name As String, FileName As String, Data As Byte(), Text As String))
        Dim result As New List(Of (Name As String, FileName As String, Data As Byte(), Text As String))
        Dim boundary = RegularExpressions.Regex.Match(If(contentType, ""), "boundary=""?([^"";]+)""?").Groups(1).Value
        If boundary = "" Then Return result
        Dim latin1 = Encoding.GetEncoding(28591)
        For Each section In latin1.GetString(body).Split({"--" & boundary}, StringSplitOptions.None).Skip(1)
            Dim headerEnd = section.IndexOf(vbCrLf & vbCrLf)
            If headerEnd < 0 Then Continue For
            Dim headers = section.Substring(0, headerEnd)
            Dim content = section.Substring(headerEnd + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            Dim data = latin1.GetBytes(content)
            result.Add((RegularExpressions.Regex.Match(headers, "name=""?([^"";\r\n]+)").Groups(1).Value, RegularExpressions.Regex.Match(headers, "filename=""?([^"";\r\n]+)").Groups(1).Value, data, Encoding.UTF8.GetString(data)))
        Next
        Return result
    End Function

    Private Sub WriteJson(response As HttpListenerResponse, status As Integer, json As JsonNode)
        response.StatusCode = status
        WriteRaw(response, json.ToJsonString(JsonOut), "application/json")
    End Sub

    Private Sub WriteRaw(response As HttpListenerResponse, text As String, Optional contentType As String = Nothing)
        If contentType IsNot Nothing Then response.ContentType = contentType
        Dim bytes = Encoding.UTF8.GetBytes(text)
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.OutputStream.Flush()
    End Sub

    Private Sub StartEvents(response As HttpListenerResponse)
        response.ContentType = "text/event-stream"
        response.SendChunked = True
    End Sub

    Private Sub WriteEvent(response As HttpListenerResponse, kind As String, data As JsonNode)
        WriteRaw(response, If(kind Is Nothing, "", $"event: {kind}{vbLf}") & $"data: {data.ToJsonString(JsonOut)}{vbLf}{vbLf}")
    End Sub
End Module
