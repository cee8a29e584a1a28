' Sends files to an HTTP AI backend and returns the model's answer. Each file is first posted to
' v1/files as multipart form data, and the returned ids are collected. A single v1/responses
' request then references those ids as input_file items, and also as code_interpreter container
' files when that tool is enabled. AnalyzeFilesToHtmlAsync reads files from disk, blocks on the
' async helpers and asks for an HTML fragment; the in-memory pair takes byte arrays, can force the
' code interpreter and a JSON schema, and returns text plus code-interpreter metadata. Each public
' path builds one HttpClient that its upload and response helpers share, and every step logs
' start, complete and error entries before rethrowing. Option Compare Text makes plain `=` string
' comparisons here, such as the type checks in ExtractOutputText, case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Holds no per-call state: every public call creates, uses and disposes its own HttpClient, so
''' concurrent calls do not share request headers or timeouts.
''' </summary>
Public Module BackendAIAnalysis

    ''' <summary>
    ''' Module-level ReadOnly fields are initialized once, when the module is first used, so a later
    ''' change to the base URL setting is not picked up by this module during the same process.
    ''' </summary>
    Private ReadOnly BaseUrl As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl
    ''' <summary>
    ''' Action tag passed to every WriteLog call from this module, so all analysis entries can be
    ''' grouped together regardless of step.
    ''' </summary>
    Private Const AnalysisLogAction As String = "BridgitAnalysis"

    'Uploads each input file to the Files API, then creates a response with those files as input.
    Public Function AnalyzeFilesToHtmlAsync(instructions As String,
                                            files As IEnumerable(Of (String, String)),
                                            cancellationToken As CancellationToken,
                                            settings As BridgeitSettings) As String

        ' Materializes the input so it can be counted, logged, uploaded and still reported from
        ' the Catch block without enumerating the caller's sequence twice. A null input becomes an
        ' empty list, which yields a request carrying only the prompt text.
        Dim fileList As New List(Of (String, String))()

        If files IsNot Nothing Then
            For Each f In files
                fileList.Add(f)
            Next
        End If

        ' Started before the Try so the elapsed time in both the completion and the error log
        ' covers validation, every upload and the response call.
        Dim sw = Stopwatch.StartNew()

        Try
            ' Checked inside the Try so a missing settings object is also written as an
            ' AnalyzeError entry before it propagates; the start log below reads settings and must
            ' come after this check.
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
            ' Logs only the lengths of the prompts, not their text, plus the file names without
            ' directories.
            WriteAnalysisLog("AnalyzeStart", 11779, String.Format("Starting AI analysis. file_count={0}; files={1}; model={2}; timeout_minutes={3}; web_tools={4}; code_interpreter={5}; prompt_length={6}; system_prompt_length={7}", {
                fileList.Count,
                SummarizeFilePaths(fileList.Select(Function(item) item.Item1)),
                BridgitModelResolver.ResolveModel(BridgitChatType.Analysis),
                settings.Timeout,
                settings.WebTools,
                settings.CodeInterpreter,
                If(settings.Prompt, String.Empty).Length,
                If(settings.SystemPrompt, String.Empty).Length
            }), "Info")

            ' The timeout is clamped to at least one minute: a setting of 0 or -5 gives 1 minute,
            ' 10 gives 10. HttpClient.Timeout applies to each request separately, so every upload
            ' and the final response call each get the full limit.
            Using http As New HttpClient With {
                .BaseAddress = New Uri(BaseUrl),
                .Timeout = TimeSpan.FromMinutes(Math.Max(1, settings.Timeout))
            }

                ' PDFs: rely on OpenAI's native PDF processing (file input).
                http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", GlobalVars.VDMSettings.Bridgit_APIKey)

                ' Pairs of (local path, returned file id). The path is kept because
                ' CreateResponseHtmlAsync decides by its extension whether the file is sent as a
                ' direct input item.
                Dim uploadedIds As New List(Of (String, String))()
                For Each f In fileList
                    ' Uploads run one after another, blocking on each task. If any upload throws,
                    ' the loop stops, later files are not uploaded and no response request is
                    ' made.
                    Dim fileId = UploadFileAsync(http, f.Item1, f.Item2, cancellationToken, settings).GetAwaiter().GetResult()
                    uploadedIds.Add((f.Item1, fileId))
                Next

                ' The caller's instructions are appended after settings.SystemPrompt inside the
                ' helper, while the user message text comes from settings.Prompt, not from this
                ' method's arguments.
                Dim html = CreateResponseHtmlAsync(http, BridgitModelResolver.ResolveModel(BridgitChatType.Analysis), instructions, uploadedIds, cancellationToken, settings).GetAwaiter().GetResult()
                WriteAnalysisLog("AnalyzeComplete", 11780, String.Format("AI analysis completed. file_count={0}; uploaded_count={1}; html_length={2}; elapsed_ms={3}", {
                    fileList.Count,
                    uploadedIds.Count,
                    If(html, String.Empty).Length,
                    sw.ElapsedMilliseconds
                }), "Info")
                ' Returning inside the Using disposes the HttpClient after every request on it has
                ' already finished.
                Return html
            End Using
        Catch ex As Exception
            WriteAnalysisLog("AnalyzeError", 11781, String.Format("AI analysis failed after {0} ms. file_count={1}; files={2}; details={3}", {
                sw.ElapsedMilliseconds,
                fileList.Count,
                SummarizeFilePaths(fileList.Select(Function(item) item.Item1)),
                GlobalVars.GetExceptionDetails(ex)
            }), "Error")
            ' A bare Throw rethrows the original exception with its stack intact, after the
            ' failure has been logged with the elapsed time and file names.
            Throw
        End Try
    End Function

    'Uploads in-memory files to the Files API, creates a Responses request, and returns the plain text output.
    Public Async Function AnalyzeInMemoryFilesToTextAsync(instructions As String,
                                                          prompt As String,
                                                          files As IEnumerable(Of (String, String, Byte())),
                                                          cancellationToken As CancellationToken,
                                                          settings As BridgeitSettings,
                                                          chatType As BridgitChatType) As Task(Of String)
        ' Delegates to the result-returning variant with no forced code interpreter and no JSON
        ' schema, keeping only the text.
        Dim result = Await AnalyzeInMemoryFilesToTextResultAsync(instructions,
                                                                 prompt,
                                                                 files,
                                                                 cancellationToken,
                                                                 settings,
                                                                 chatType,
                                                                 False,
                                                                 Nothing).ConfigureAwait(False)
        ' Maps a Nothing result to an empty string, so this wrapper never returns Nothing.
        Return If(result?.Text, "")
    End Function

    'Uploads in-memory files to the Files API, creates a Responses request, and returns the text plus code-interpreter metadata.
    Friend Async Function AnalyzeInMemoryFilesToTextResultAsync(instructions As String,
                                                                prompt As String,
                                                                files As IEnumerable(Of (String, String, Byte())),
                                                                cancellationToken As CancellationToken,
                                                                settings As BridgeitSettings,
                                                                chatType As BridgitChatType,
                                                                requireCodeInterpreter As Boolean,
                                                                responseJsonSchema As JObject) As Task(Of BackendAIInMemoryTextResult)

        ' Entries with a null or zero-length byte array are skipped silently, so they appear
        ' neither in counts nor in logs. Names are normalized and a null MIME type becomes "",
        ' e.g. (Nothing, Nothing, {1,2}) becomes ("finished-report-context.txt", "", {1,2}).
        Dim inputFiles As New List(Of (String, String, Byte()))()
        If files IsNot Nothing Then
            For Each f In files
                If f.Item3 Is Nothing OrElse f.Item3.Length = 0 Then Continue For
                inputFiles.Add((NormalizeUploadFileName(f.Item1), If(f.Item2, ""), f.Item3))
            Next
        End If

        ' Started before the Try so failure logs report time spent on validation, uploads and the
        ' response call.
        Dim sw = Stopwatch.StartNew()

        Try
            ' Validated inside the Try so the null case is written as InMemoryAnalyzeError before
            ' propagating.
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

            ' Same clamp as the file path: any value below 1 becomes a one-minute per-request
            ' timeout.
            Dim timeoutMinutes As Integer = Math.Max(1, settings.Timeout)

            WriteAnalysisLog("InMemoryAnalyzeStart", 11820, String.Format("Starting in-memory AI analysis. file_count={0}; files={1}; model={2}; timeout_minutes={3}; code_interpreter={4}; prompt_length={5}; instruction_length={6}", {
                inputFiles.Count,
                String.Join("|", inputFiles.Select(Function(item) item.Item1)),
                BridgitModelResolver.ResolveModel(chatType),
                timeoutMinutes,
                settings.CodeInterpreter,
                If(prompt, String.Empty).Length,
                If(instructions, String.Empty).Length
            }), "Info")

            Using http As New HttpClient With {
                .BaseAddress = New Uri(BaseUrl),
                .Timeout = TimeSpan.FromMinutes(timeoutMinutes)
            }
                ' The bearer key and the disabled Expect: 100-continue header are set once on the
                ' client and apply to every upload and to the response request that share it.
                http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", GlobalVars.VDMSettings.Bridgit_APIKey)
                http.DefaultRequestHeaders.ExpectContinue = False

                ' Pairs of (normalized name, file id); the name's extension later decides whether
                ' the id becomes an input_file item.
                Dim uploadedIds As New List(Of (String, String))()
                For Each f In inputFiles
                    ' Uploads are awaited sequentially; ConfigureAwait(False) keeps continuations
                    ' off any captured synchronization context. The first failing upload ends the
                    ' loop and the whole call.
                    Dim fileId = Await UploadFileBytesAsync(http, f.Item1, f.Item2, f.Item3, cancellationToken, settings).ConfigureAwait(False)
                    uploadedIds.Add((f.Item1, fileId))
                Next

                ' The chat type selects both the model here and the reasoning settings inside the
                ' helper, so the two always follow the same type.
                Dim result = Await CreateResponseTextResultAsync(http,
                                                                 BridgitModelResolver.ResolveModel(chatType),
                                                                 instructions,
                                                                 prompt,
                                                                 uploadedIds,
                                                                 cancellationToken,
                                                                 settings,
                                                                 requireCodeInterpreter,
                                                                 responseJsonSchema,
                                                                 chatType).ConfigureAwait(False)
                WriteAnalysisLog("InMemoryAnalyzeComplete", 11821, String.Format("In-memory AI analysis completed. file_count={0}; uploaded_count={1}; output_length={2}; code_interpreter_used={3}; code_interpreter_status={4}; elapsed_ms={5}", {
                    inputFiles.Count,
                    uploadedIds.Count,
                    If(result?.Text, String.Empty).Length,
                    If(result?.CodeInterpreterUsed, False),
                    If(result?.CodeInterpreterStatus, String.Empty),
                    sw.ElapsedMilliseconds
                }), "Info")

                ' The helper either throws or returns a new result object, so on success the
                ' caller always receives a result with non-empty Text.
                Return result
            End Using

        Catch ex As Exception
            WriteAnalysisLog("InMemoryAnalyzeError", 11822, String.Format("In-memory AI analysis failed after {0} ms. file_count={1}; files={2}; details={3}", {
                sw.ElapsedMilliseconds,
                inputFiles.Count,
                String.Join("|", inputFiles.Select(Function(item) item.Item1)),
                GlobalVars.GetExceptionDetails(ex)
            }), "Error")
            ' Rethrows the original exception after logging elapsed time and the normalized file
            ' names.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Streams one disk file into a multipart upload and returns the id from the JSON "id" field.
    ''' It throws, after logging, on a non-success status, an unparseable body or a blank id.
    ''' </summary>
    Private Async Function UploadFileAsync(http As HttpClient,
                                           filePath As String,
                                           mime As String,
                                           ct As CancellationToken,
                                           settings As BridgeitSettings) As Task(Of String)
        Try
            ' GetFileSize returns -1 when the file is missing or unreadable, so the start entry is
            ' still written; opening the file below would then throw.
            WriteAnalysisLog("UploadStart", 11782, String.Format("Uploading analysis file. file_name={0}; mime={1}; file_path={2}; file_size_bytes={3}", {
                Path.GetFileName(filePath),
                mime,
                filePath,
                GetFileSize(filePath)
            }), "Info")

            ' Buffered multipart. Since we wait for the response before we delete anything, we don’t need the extra streaming flow control
            http.DefaultRequestHeaders.ExpectContinue = False
            ' Two form parts: a "purpose" field with the value user_data and a "file" part
            ' carrying the bytes under the file name.
            Using content As New MultipartFormDataContent()
                content.Add(New StringContent("user_data"), "purpose")

                ' Only the name part is sent to the server; the full local path stays in logs and
                ' in the caller's id list.
                Dim fileName = Path.GetFileName(filePath)

                ' Use a scoped variable so Dispose is guaranteed
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, True)
                    Dim streamContent As New StreamContent(fs)
                    ' A blank or missing MIME type falls back to application/octet-stream so the
                    ' part always has a content type.
                    streamContent.Headers.ContentType = New MediaTypeHeaderValue(If(String.IsNullOrWhiteSpace(mime), "application/octet-stream", mime))
                    content.Add(streamContent, "file", fileName)

                    ' The post sits inside the FileStream's Using because StreamContent reads from
                    ' the stream while the request is sent; moving it past End Using would send a
                    ' closed stream.
                    Using resp = Await http.PostAsync("v1/files", content, ct).ConfigureAwait(False)
                        ' The body is read before the status check so the thrown message carries
                        ' the server's error text along with the numeric status code.
                        Dim body = Await resp.Content.ReadAsStringAsync(ct).ConfigureAwait(False)

                        If Not resp.IsSuccessStatusCode Then
                            Throw New Exception($"Files upload failed ({CInt(resp.StatusCode)}): {body}")
                        End If

                        ' JObject.Parse throws on a body that is not a JSON object; that is caught
                        ' below and logged as an upload error.
                        Dim json = JObject.Parse(body)
                        Dim fileId = json("id")?.ToString()

                        If String.IsNullOrWhiteSpace(fileId) Then
                            Throw New Exception("Files upload succeeded but no file id was returned.")
                        End If

                        ' Log the uploaded file response so diagnostics include the created file id.
                        WriteAnalysisLog("UploadComplete", 11783, String.Format("Uploaded analysis file. file_name={0}; file_id={1}; status_code={2}", {
                            fileName,
                            fileId,
                            CInt(resp.StatusCode)
                        }), "Info")
                        ' Returning inside the nested Usings disposes the response, the file
                        ' stream and the multipart content in that order.
                        Return fileId
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Logs the full path and MIME type so the failing input can be identified, then
            ' rethrows.
            WriteAnalysisLog("UploadError", 11784, String.Format("Analysis file upload failed. file_name={0}; file_path={1}; mime={2}; details={3}", {
                Path.GetFileName(filePath),
                filePath,
                mime,
                GlobalVars.GetExceptionDetails(ex)
            }), "Error")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Byte-array counterpart of UploadFileAsync: same form fields, endpoint and id handling, but
    ''' the part's name is normalized and no file is opened.
    ''' </summary>
    Private Async Function UploadFileBytesAsync(http As HttpClient,
                                                fileName As String,
                                                mime As String,
                                                data As Byte(),
                                                ct As CancellationToken,
                                                settings As BridgeitSettings) As Task(Of String)
        ' Normalizing again is harmless for names the caller already normalized, since the
        ' function returns a valid, non-blank name unchanged.
        Dim safeFileName As String = NormalizeUploadFileName(fileName)
        ' A null array becomes an empty one so the length can be logged; the empty check below
        ' then rejects it.
        Dim payload As Byte() = If(data, Array.Empty(Of Byte)())

        Try
            WriteAnalysisLog("InMemoryUploadStart", 11823, String.Format("Uploading in-memory analysis file. file_name={0}; mime={1}; file_size_bytes={2}", {
                safeFileName,
                mime,
                payload.Length
            }), "Info")

            ' Rejected after the start entry is written, so an empty payload shows up as a start
            ' entry followed by an InMemoryUploadError.
            If payload.Length = 0 Then
                Throw New Exception("In-memory analysis file was empty.")
            End If

            http.DefaultRequestHeaders.ExpectContinue = False
            Using content As New MultipartFormDataContent()
                content.Add(New StringContent("user_data"), "purpose")

                ' The byte content is added under the normalized name, so the extension seen by
                ' the response helper matches the one uploaded.
                Using byteContent As New ByteArrayContent(payload)
                    byteContent.Headers.ContentType = New MediaTypeHeaderValue(If(String.IsNullOrWhiteSpace(mime), "application/octet-stream", mime))
                    content.Add(byteContent, "file", safeFileName)

                    Using resp = Await http.PostAsync("v1/files", content, ct).ConfigureAwait(False)
                        ' As in the disk upload, the body is read first so a failed status
                        ' includes the server's text.
                        Dim body = Await resp.Content.ReadAsStringAsync(ct).ConfigureAwait(False)

                        If Not resp.IsSuccessStatusCode Then
                            Throw New Exception($"Files upload failed ({CInt(resp.StatusCode)}): {body}")
                        End If

                        ' A body that is not a JSON object throws here and is logged as an
                        ' in-memory upload error.
                        Dim json = JObject.Parse(body)
                        Dim fileId = json("id")?.ToString()

                        If String.IsNullOrWhiteSpace(fileId) Then
                            Throw New Exception("Files upload succeeded but no file id was returned.")
                        End If

                        WriteAnalysisLog("InMemoryUploadComplete", 11824, String.Format("Uploaded in-memory analysis file. file_name={0}; file_id={1}; status_code={2}", {
                            safeFileName,
                            fileId,
                            CInt(resp.StatusCode)
                        }), "Info")
                        Return fileId
                    End Using
                End Using
            End Using
        Catch ex As Exception
            WriteAnalysisLog("InMemoryUploadError", 11825, String.Format("In-memory analysis file upload failed. file_name={0}; mime={1}; details={2}", {
                safeFileName,
                mime,
                GlobalVars.GetExceptionDetails(ex)
            }), "Error")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the HTML-oriented Responses request: one user message holding settings.Prompt plus
    ''' input_file items, instructions made of the system prompt, the caller's text and fixed HTML
    ''' rules, and optional tools.
    ''' </summary>
    Private Async Function CreateResponseHtmlAsync(http As HttpClient,
                                                   model As String,
                                                   instructions As String,
                                                   fileIds As List(Of (String, String)),
                                                   ct As CancellationToken,
                                                   settings As BridgeitSettings) As Task(Of String)
        Try
            ' The prompt text is always the first content item, placed before any file items.
            Dim content As New JArray
            content.Add(
                New JObject From {
                    {"type", "input_text"},
                    {"text", GlobalVars.NormalizePromptForChat(settings.Prompt)}
                }
            )

            ' Extensions accepted as direct input_file items, compared case-insensitively, so
            ' "Report.PDF" matches ".pdf".
            Dim supportedExt As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                ".pdf", ".txt", ".md", ".html", ".htm", ".json", ".csv", ".xml", ".yaml", ".yml"
            }

            ' Add each uploaded file with a supported extension as a content item
            '    NOTE: Using type "input_file" here since file IDs come from the Files API today; switch if your API expects different types.
            Dim supportedInputFileCount As Integer = 0
            ' A file such as "data.xlsx" has an extension outside the set and is left out of the
            ' message. It still reaches the model through the code interpreter container when that
            ' tool is on, and not at all when it is off.
            For Each file In fileIds
                ' Path.GetExtension returns "" for a name with no dot, such as "README", so such
                ' files are never added as direct inputs.
                Dim ext As String = Path.GetExtension(file.Item1)
                If supportedExt.Contains(ext) Then
                    supportedInputFileCount += 1
                    content.Add(New JObject From {
                        {"type", "input_file"},
                        {"file_id", file.Item2}
                    })
                End If
            Next

            ' All content goes into a single user-role message.
            Dim input As New JArray
            input.Add(
                New JObject From {
                    {"role", "user"},
                    {"content", content}
                }
            )

            ' Parts are joined with CRLF in a fixed order: system prompt, caller instructions,
            ' then the HTML fragment rules. With `&`, a Nothing SystemPrompt or instructions value
            ' concatenates as empty text rather than throwing.
            Dim finalInstructions As String = settings.SystemPrompt & vbCrLf &
                                              instructions & vbCrLf &
                                              "Return your final answer as an HTML fragment suitable for embedding in an email." & vbCrLf &
                                              "- Use <h2>, <h3>, <p>, <ul>/<li>, and <table> where helpful." & vbCrLf &
                                              "- Do NOT include <html>, <head>, or <body> tags." & vbCrLf &
                                              "- Keep styling minimal (inline styles only if needed)."

            ' The request carries model, instructions and input; tools are added below only when
            ' at least one is enabled.
            Dim reqObj As New JObject From {
                {"model", model},
                {"instructions", GlobalVars.NormalizePromptForChat(finalInstructions)},
                {"input", input}
            }
            ' Reasoning options are always taken for the Analysis chat type here. Both settings
            ' calls modify reqObj in place, so they must run before it is serialized below.
            BridgitReasoningSettings.ApplyToJObject(reqObj, BridgitChatType.Analysis)
            BridgitCompactionSettings.ApplyToJObject(reqObj)

            'This triggers code interpreter. The AI decides on its own when to use it
            Dim tools As New JArray()

            ' The container lists every uploaded id, whatever its extension, so the tool can open
            ' files that were not sent as direct inputs.
            If settings.CodeInterpreter Then
                tools.Add(
                    New JObject From {
                        {"type", "code_interpreter"},
                        {"container", New JObject From {
                                {"type", "auto"},
                                {"memory_limit", "4g"},
                                {"file_ids", New JArray(fileIds.Select(Function(x) x.Item2).ToArray())}
                    }}
                    }
                )
            End If

            ' web_search is added independently of the code interpreter; both may be present.
            If settings.WebTools Then
                tools.Add(New JObject From {{"type", "web_search"}})
            End If

            ' The tools key is omitted entirely when no tool is enabled, rather than sent as an
            ' empty array.
            If tools.Count > 0 Then
                reqObj("tools") = tools
            End If

            ' Logs both the total and the directly attached file counts, which differ whenever an
            ' extension falls outside the supported set.
            WriteAnalysisLog("ResponseStart", 11785, String.Format("Submitting analysis response request. model={0}; uploaded_file_count={1}; supported_input_file_count={2}; tool_count={3}; instruction_length={4}; compaction_threshold_tokens={5}", {
                model,
                fileIds.Count,
                supportedInputFileCount,
                tools.Count,
                finalInstructions.Length,
                BridgitCompactionSettings.GetThresholdTokens()
            }), "Info")

            ' Serialized without indentation before posting as UTF-8 JSON.
            Dim requestBody = reqObj.ToString(Newtonsoft.Json.Formatting.None)
            Using reqContent As New StringContent(requestBody, System.Text.Encoding.UTF8, "application/json")
                Using resp = Await http.PostAsync("v1/responses", reqContent, ct).ConfigureAwait(False)
                    Dim body = Await resp.Content.ReadAsStringAsync(ct).ConfigureAwait(False)

                    ' The response body is read before this check so the exception text includes
                    ' the server's error details.
                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception($"Responses failed ({CInt(resp.StatusCode)}): {body}")
                    End If

                    Dim json = JObject.Parse(body)

                    ' The top-level output_text field is preferred; when it is missing or blank,
                    ' the output array is searched.
                    Dim text = json("output_text")?.ToString()
                    If String.IsNullOrWhiteSpace(text) Then
                        text = ExtractOutputText(json)
                    End If

                    ' Log the completed analysis response so the BridgIT transcript includes the response summary.
                    WriteAnalysisLog("ResponseComplete", 11786, String.Format("Analysis response received. status_code={0}; response_id={1}; output_length={2}; api_logging={3}", {
                        CInt(resp.StatusCode),
                        json("id")?.ToString(),
                        If(text, String.Empty).Length,
                        settings.APILogging
                    }), "Info")

                    ' A blank result becomes a fixed placeholder, so callers always receive
                    ' non-empty text on success.
                    Return If(String.IsNullOrWhiteSpace(text), "[No response text returned]", text)
                End Using
            End Using
        Catch ex As Exception
            ' Logs the model and uploaded count with the exception details, then rethrows.
            WriteAnalysisLog("ResponseError", 11787, String.Format("Analysis response request failed. model={0}; uploaded_file_count={1}; details={2}", {
                model,
                fileIds.Count,
                GlobalVars.GetExceptionDetails(ex)
            }), "Error")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Generic variant of CreateResponseHtmlAsync: the user text is the caller's prompt, the
    ''' instructions are used without the system prompt or HTML rules, reasoning follows chatType,
    ''' and it can force the code interpreter, request schema-shaped output and return tool
    ''' metadata.
    ''' </summary>
    Private Async Function CreateResponseTextResultAsync(http As HttpClient,
                                                         model As String,
                                                         instructions As String,
                                                         prompt As String,
                                                         fileIds As List(Of (String, String)),
                                                         ct As CancellationToken,
                                                         settings As BridgeitSettings,
                                                         requireCodeInterpreter As Boolean,
                                                         responseJsonSchema As JObject,
                                                         chatType As BridgitChatType) As Task(Of BackendAIInMemoryTextResult)
        Try
            Dim content As New JArray
            content.Add(
                New JObject From {
                    {"type", "input_text"},
                    {"text", GlobalVars.NormalizePromptForChat(prompt)}
                }
            )

            ' Same case-insensitive extension filter as the HTML path; files outside it reach the
            ' model only through the code interpreter container.
            Dim supportedExt As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                ".pdf", ".txt", ".md", ".html", ".htm", ".json", ".csv", ".xml", ".yaml", ".yml"
            }

            Dim supportedInputFileCount As Integer = 0
            For Each file In fileIds
                Dim ext As String = Path.GetExtension(file.Item1)
                If supportedExt.Contains(ext) Then
                    supportedInputFileCount += 1
                    content.Add(New JObject From {
                        {"type", "input_file"},
                        {"file_id", file.Item2}
                    })
                End If
            Next

            Dim input As New JArray
            input.Add(
                New JObject From {
                    {"role", "user"},
                    {"content", content}
                }
            )

            Dim reqObj As New JObject From {
                {"model", model},
                {"instructions", GlobalVars.NormalizePromptForChat(instructions)},
                {"input", input}
            }
            ' Reasoning options follow the caller's chat type; both calls must finish before
            ' serialization.
            BridgitReasoningSettings.ApplyToJObject(reqObj, chatType)
            BridgitCompactionSettings.ApplyToJObject(reqObj)

            Dim tools As New JArray()
            ' The container receives every uploaded id, not only the supported-extension ones.
            If settings.CodeInterpreter Then
                tools.Add(
                    New JObject From {
                        {"type", "code_interpreter"},
                        {"container", New JObject From {
                                {"type", "auto"},
                                {"memory_limit", "4g"},
                                {"file_ids", New JArray(fileIds.Select(Function(x) x.Item2).ToArray())}
                    }}
                    }
                )
            End If

            If settings.WebTools Then
                tools.Add(New JObject From {{"type", "web_search"}})
            End If

            If tools.Count > 0 Then
                reqObj("tools") = tools
            End If

            ' Forcing needs both the request flag and the setting. With requireCodeInterpreter
            ' True but CodeInterpreter False, no tool_choice is sent, since it would name a tool
            ' absent from the request, and the log shows code_interpreter_required=False.
            Dim forceCodeInterpreter As Boolean = requireCodeInterpreter AndAlso settings.CodeInterpreter
            If forceCodeInterpreter Then
                reqObj("tool_choice") = New JObject From {{"type", "code_interpreter"}}
            End If

            ' When a schema is given, text.format asks for strict json_schema output under a fixed
            ' schema name. DeepClone keeps the caller's JObject from being attached to this
            ' request tree.
            If responseJsonSchema IsNot Nothing Then
                reqObj("text") = New JObject From {
                    {"format", New JObject From {
                        {"type", "json_schema"},
                        {"name", "report_viewer_artifact_inspection"},
                        {"strict", True},
                        {"schema", responseJsonSchema.DeepClone()}
                    }}
                }
            End If

            WriteAnalysisLog("InMemoryResponseStart", 11826, String.Format("Submitting in-memory analysis response request. model={0}; uploaded_file_count={1}; supported_input_file_count={2}; tool_count={3}; code_interpreter_required={4}; structured_output={5}; instruction_length={6}; compaction_threshold_tokens={7}", {
                model,
                fileIds.Count,
                supportedInputFileCount,
                tools.Count,
                forceCodeInterpreter,
                responseJsonSchema IsNot Nothing,
                If(instructions, String.Empty).Length,
                BridgitCompactionSettings.GetThresholdTokens()
            }), "Info")

            Dim requestBody = reqObj.ToString(Newtonsoft.Json.Formatting.None)
            Using reqContent As New StringContent(requestBody, System.Text.Encoding.UTF8, "application/json")
                Using resp = Await http.PostAsync("v1/responses", reqContent, ct).ConfigureAwait(False)
                    Dim body = Await resp.Content.ReadAsStringAsync(ct).ConfigureAwait(False)

                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception($"Responses failed ({CInt(resp.StatusCode)}): {body}")
                    End If

                    Dim json = JObject.Parse(body)

                    ' Text comes from output_text first, then from the first message text in the
                    ' output array.
                    Dim text = json("output_text")?.ToString()
                    If String.IsNullOrWhiteSpace(text) Then
                        text = ExtractOutputText(json)
                    End If

                    Dim outputItems = TryCast(json("output"), JArray)
                    ' Only the last code_interpreter_call item in the output is inspected, matched
                    ' case-insensitively. For output [message, code_interpreter_call with status
                    ' "completed", message], the flag is True and the status is "completed".
                    Dim lastCodeInterpreterCall = outputItems?.
                        OfType(Of JObject)().
                        LastOrDefault(Function(item) String.Equals(item("type")?.ToString(), "code_interpreter_call", StringComparison.OrdinalIgnoreCase))
                    ' No matching item, or no output array at all, gives False with empty status
                    ' and container id strings instead of Nothing.
                    Dim codeInterpreterUsed As Boolean = lastCodeInterpreterCall IsNot Nothing
                    Dim codeInterpreterStatus As String = If(lastCodeInterpreterCall?("status")?.ToString(), "")
                    Dim codeInterpreterContainerId As String = If(lastCodeInterpreterCall?("container_id")?.ToString(), "")

                    WriteAnalysisLog("InMemoryResponseComplete", 11827, String.Format("In-memory analysis response received. status_code={0}; response_id={1}; output_length={2}; code_interpreter_used={3}; code_interpreter_status={4}; api_logging={5}", {
                        CInt(resp.StatusCode),
                        json("id")?.ToString(),
                        If(text, String.Empty).Length,
                        codeInterpreterUsed,
                        codeInterpreterStatus,
                        settings.APILogging
                    }), "Info")

                    ' Text receives the same blank-to-placeholder substitution as the HTML path,
                    ' so Text is never empty on success.
                    Return New BackendAIInMemoryTextResult With {
                        .Text = If(String.IsNullOrWhiteSpace(text), "[No response text returned]", text),
                        .CodeInterpreterUsed = codeInterpreterUsed,
                        .CodeInterpreterStatus = codeInterpreterStatus,
                        .CodeInterpreterContainerId = codeInterpreterContainerId
                    }
                End Using
            End Using
        Catch ex As Exception
            WriteAnalysisLog("InMemoryResponseError", 11828, String.Format("In-memory analysis response request failed. model={0}; uploaded_file_count={1}; details={2}", {
                model,
                fileIds.Count,
                GlobalVars.GetExceptionDetails(ex)
            }), "Error")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fallback text reader: walks the output items of type message and returns the first non-blank
    ''' text from a content part typed output_text or text. It returns Nothing when the output array
    ''' is missing or has no such part.
    ''' </summary>
    Private Function ExtractOutputText(json As JObject) As String
        ' Responses output format often looks like:
        ' output: [ { type: "message", content: [ { type: "output_text", text: "..." } ] } ]
        Dim output = TryCast(json("output"), JArray)
        ' A response without an output array yields Nothing, which both callers turn into the
        ' placeholder text.
        If output Is Nothing Then Return Nothing

        For Each item In output.OfType(Of JObject)()
            Dim t = item("type")?.ToString()
            ' With Option Compare Text this comparison ignores case, and a missing type (Nothing)
            ' does not match.
            If t = "message" Then
                Dim content = TryCast(item("content"), JArray)
                ' A message whose content is not an array is skipped, and the search continues
                ' with the next item.
                If content Is Nothing Then Continue For

                For Each c In content.OfType(Of JObject)()
                    Dim ct = c("type")?.ToString()
                    ' Both part type names are accepted; parts with blank text are passed over, so
                    ' a later part can still supply the answer.
                    If ct = "output_text" OrElse ct = "text" Then
                        Dim txt = c("text")?.ToString()
                        If Not String.IsNullOrWhiteSpace(txt) Then Return txt
                    End If
                Next
            End If
        Next

        ' Reached when no message part had usable text.
        Return Nothing
    End Function

    ' Centralize BridgIT analysis diagnostics writes so failures include enough inputs to reproduce the request.
    Private Sub WriteAnalysisLog(stepName As String, eventId As Integer, message As String, logType As String)
        ' Any exception from writing the log is swallowed, so a logging failure cannot replace the
        ' exception the callers rethrow.
        Try
            ' Each entry's text is prefixed with the step name in brackets, such as "[UploadStart]
            ' ...", and written with the event id, the module's action tag and the currently
            ' selected connection.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GetAnalysisLogSource(), $"[{stepName}] {message}", False, AnalysisLogAction, logType, eventId, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        Catch
            ' Never allow diagnostic logging to interfere with report execution.
        End Try
    End Sub

    ' Record a friendly function name for analysis diagnostics so sproc calls do not fall back to unknown.
    Private Function GetAnalysisLogSource() As String
        ' Source preference: the scheduler job name when present and non-blank, otherwise the view
        ' name, otherwise an empty string.
        Try
            If GlobalVars.RunInfo IsNot Nothing Then
                ' Each level of the chain is null-checked so a run without scheduler data falls
                ' through to the view check.
                If GlobalVars.RunInfo.SchedulerJob IsNot Nothing AndAlso GlobalVars.RunInfo.SchedulerJob.Job IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(GlobalVars.RunInfo.SchedulerJob.Job.JobName) Then
                        Return GlobalVars.RunInfo.SchedulerJob.Job.JobName
                    End If
                End If

                ' Reached when there is no usable job name; a blank view name also falls through
                ' to the empty result.
                If GlobalVars.RunInfo.View IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(GlobalVars.RunInfo.View.ViewName) Then
                        Return GlobalVars.RunInfo.View.ViewName
                    End If
                End If
            End If
        Catch
            ' Fall back to empty source if run metadata is unavailable.
        End Try

        ' Also returned when reading the run metadata throws, since the Catch above discards the
        ' error.
        Return String.Empty
    End Function

    ' Keep analysis logs compact while preserving which files were sent to the AI service.
    Private Function SummarizeFilePaths(paths As IEnumerable(Of String)) As String
        ' A null sequence gives an empty summary rather than an exception inside the log format
        ' call.
        If paths Is Nothing Then Return String.Empty

        Dim fileNames As New List(Of String)()
        For Each filePath In paths
            ' Blank paths are dropped and directories are stripped, so {"C:\a\x.pdf", "", "y.csv"}
            ' becomes "x.pdf|y.csv".
            If Not String.IsNullOrWhiteSpace(filePath) Then
                fileNames.Add(Path.GetFileName(filePath))
            End If
        Next

        Return String.Join("|", fileNames)
    End Function

    ' Log the analyzed file size where available without changing the file handling flow.
    Private Function GetFileSize(filePath As String) As Long
        ' Returns the length in bytes when the file exists and can be read; -1 means the size is
        ' unknown.
        Try
            If File.Exists(filePath) Then
                Return New FileInfo(filePath).Length
            End If
        Catch
            ' The log still includes the path even if metadata cannot be read.
        End Try

        ' -1 is returned both for a missing file and for one whose metadata could not be read.
        Return -1
    End Function

    ' Produces a safe file name for in-memory upload parts.
    Private Function NormalizeUploadFileName(fileName As String) As String
        ' Null becomes "" and surrounding spaces are trimmed before the blank check.
        Dim safeFileName As String = If(fileName, "").Trim()
        ' Blank names get a fixed default so the multipart part always has a file name.
        If String.IsNullOrWhiteSpace(safeFileName) Then safeFileName = "finished-report-context.txt"
        Try
            ' Strips any directory part, e.g. "reports/summary.txt" becomes "summary.txt".
            safeFileName = Path.GetFileName(safeFileName)
        Catch
            ' Ignore names that cannot be normalized and keep a simple filename.
        End Try

        ' Each character the platform rejects in file names becomes an underscore; on Windows
        ' "report?.pdf" becomes "report_.pdf".
        For Each invalidChar In Path.GetInvalidFileNameChars()
            safeFileName = safeFileName.Replace(invalidChar, "_"c)
        Next

        ' Needed again because stripping directories can leave nothing, as with "reports/", which
        ' would otherwise be sent as an empty name.
        If String.IsNullOrWhiteSpace(safeFileName) Then safeFileName = "finished-report-context.txt"
        Return safeFileName
    End Function

End Module
