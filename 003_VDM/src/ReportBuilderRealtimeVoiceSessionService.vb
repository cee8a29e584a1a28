' Requests a short-lived client secret for a realtime voice session and builds everything that
' session needs: instruction text, audio and turn-detection settings, and JSON schemas for the
' functions the voice model may call. CreateClientSecretAsync picks one of three instruction sets
' from the chat's registered type and appends shared conversation guidance. It then builds the
' report-builder payload and lets a designer-specific step replace the tool list before posting.
' BuildRuntimeInstructions rebuilds the same instruction text without a network call. Host state
' is read through shared registries and stores keyed by chat id or connection name.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' Only CreateClientSecretAsync is an instance member, and it keeps no instance state. Every other
''' member is Shared, so the tool and instruction builders can be called without an instance.
''' </summary>
Friend NotInheritable Class ReportBuilderRealtimeVoiceSessionService
    ''' <summary>
    ''' Shared ReadOnly, so it is read from settings once, when the type is first used. A later
    ''' change to Bridgit_ApiBaseUrl is not picked up until the process restarts.
    ''' </summary>
    Private Shared ReadOnly OpenAiBaseUrl As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl
    ''' <summary>
    ''' Built by plain string concatenation, so Bridgit_ApiBaseUrl must end with "/". A base ending
    ''' in "/api/" gives a calls URL ending "/api/v1/realtime/calls". Without the trailing slash the
    ''' two parts would run together into one path segment.
    ''' </summary>
    Private Shared ReadOnly RealtimeCallsUrl As String = GlobalVars.VDMSettings.Bridgit_ApiBaseUrl & "v1/realtime/calls"

    ''' <summary>
    ''' Validates settings, chooses and logs the instructions, builds the session JSON, and posts it
    ''' to the client_secrets endpoint. It returns the secret together with the exact model, voice,
    ''' instructions and calls URL that were sent, so the client can open the realtime call with
    ''' matching values. Every failure path throws: missing key, non-success status, a blank secret,
    ''' or a malformed response body.
    ''' </summary>
    Public Async Function CreateClientSecretAsync(chatId As String, ct As System.Threading.CancellationToken) As Task(Of ReportBuilderRealtimeVoiceSessionConfig)
        ' A Nothing setting becomes "" before Trim, so an unset key and a whitespace-only key both
        ' reach the same check. Either one throws before any HTTP work is done.
        Dim apiKey = If(GlobalVars.VDMSettings.Bridgit_APIKey, "").Trim()
        If String.IsNullOrWhiteSpace(apiKey) Then
            Throw New InvalidOperationException("OpenAI API key is not configured.")
        End If

        Dim model = If(GlobalVars.VDMSettings.Bridgit_RealtimeModel, "").Trim()
        ' A blank or whitespace model setting falls back to a fixed built-in model name. Whatever
        ' value results is sent in the payload and also returned in the config.
        If String.IsNullOrWhiteSpace(model) Then model = "gpt-realtime-2"

        Dim voice = If(GlobalVars.VDMSettings.Bridgit_RealtimeVoice, "").Trim()
        ' A blank voice setting falls back to a fixed default voice. The chosen value goes into
        ' the payload's audio output section and into the returned config.
        If String.IsNullOrWhiteSpace(voice) Then voice = "marin"

        ' Precedence is Visualize designer first, then Finished Reports designer, and the default
        ' report-builder prompt only when neither matches. Each check is a separate registry
        ' lookup of ChatType, so a chat with no registered settings always gets BuildInstructions.
        Dim isVisualizeChat As Boolean = IsVisualizeDesignerChat(chatId)
        Dim runtimeInstructions As String = If(isVisualizeChat, BuildVisualizeDesignerInstructions(chatId), If(IsFinishedReportDesignerChat(chatId), BuildFinishedReportDesignerInstructions(chatId), BuildInstructions(chatId)))
        ' The shared guidance is added after the mode-specific text in every mode.
        ' BuildRuntimeInstructions does the same, so both entry points produce identical text for
        ' the same registry state.
        runtimeInstructions &= vbCrLf & SharedVoiceInteractionGuidance()
        ' Only sizes are logged (character and line counts), not the text itself, tagged with the
        ' trigger "client_secret_create".
        LogVoiceInstructionPayload(chatId, "client_secret_create", runtimeInstructions)
        ' The payload always starts with the report-builder tool set and turn detection taken from
        ' the VDM settings. The two designer steps below must run after this call, because they
        ' work by overwriting keys in the object it returns.
        Dim payload = BuildClientSecretPayload(model, voice, GlobalVars.VDMSettings.Bridgit_VoiceActivityDetection, GlobalVars.VDMSettings.Bridgit_VoiceTurnEagerness, GlobalVars.VDMSettings.Bridgit_MicSensitivity, runtimeInstructions)
        ' For designer chats the report-builder tools are replaced, not merged. At most one of
        ' these two calls changes anything for a given chat, because both test the same ChatType
        ' value.
        If isVisualizeChat Then ConfigureVisualizeDesignerVoicePayload(payload)
        If IsFinishedReportDesignerChat(chatId) Then ConfigureFinishedReportDesignerVoicePayload(payload)

        ' A new HttpClient is created for each call and disposed when the Using block exits. Its
        ' default headers therefore apply only to this single request.
        Using http As New Http.HttpClient()
            ' The POST below uses a relative path, which is resolved against this base address.
            ' Under standard Uri rules, a base without a trailing slash loses its last path
            ' segment during resolution.
            http.BaseAddress = New Uri(OpenAiBaseUrl)
            ' Either this 45-second limit or cancellation through ct ends the request early, and
            ' both surface to the caller as exceptions from PostAsync or ReadAsStringAsync.
            http.Timeout = TimeSpan.FromSeconds(45)
            http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apiKey)
            ' Turning off Expect: 100-continue sends the JSON body together with the headers, with
            ' no extra handshake round trip.
            http.DefaultRequestHeaders.ExpectContinue = False

            ' The whole session object is serialized in one go. The instructions string can be
            ' long, because it embeds live report context.
            Using content As New StringContent(payload.ToJsonString(), Encoding.UTF8, "application/json")
                Using response = Await http.PostAsync("v1/realtime/client_secrets", content, ct).ConfigureAwait(False)
                    ' The body is read before the status check so that a failing response's text
                    ' can go into the exception message.
                    Dim responseText = Await response.Content.ReadAsStringAsync(ct).ConfigureAwait(False)
                    If Not response.IsSuccessStatusCode Then
                        ' The numeric status code comes first, then the raw response text; a
                        ' rejected key would produce a message starting "(401)". The text is not
                        ' parsed.
                        Throw New Exception($"OpenAI Realtime session setup failed ({CInt(response.StatusCode)}): {responseText}")
                    End If

                    ' ExtractClientSecret accepts either a top-level "value" or a "client_secret"
                    ' field. A body that is not valid JSON makes JsonDocument.Parse throw, and
                    ' that exception propagates from here.
                    Dim clientSecret = ExtractClientSecret(responseText)
                    If String.IsNullOrWhiteSpace(clientSecret) Then
                        Throw New Exception("OpenAI Realtime session setup did not return a client secret.")
                    End If

                    ' ChatId is returned trimmed, and a Nothing chatId becomes "". Instructions is
                    ' the same string that was sent in the session, and
                    ' InitialResponseInstructions is a separate fixed prompt for the first reply.
                    Return New ReportBuilderRealtimeVoiceSessionConfig With {
                        .ClientSecret = clientSecret,
                        .ChatId = If(chatId, "").Trim(),
                        .Model = model,
                        .Voice = voice,
                        .CallsUrl = RealtimeCallsUrl,
                        .Instructions = runtimeInstructions,
                        .InitialResponseInstructions = BuildInitialResponseInstructions()
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uses the same mode precedence and shared-guidance suffix as CreateClientSecretAsync, without
    ''' building a payload or calling the service. The output reflects the registries at the moment
    ''' of the call and is logged under the trigger "runtime_context_update".
    ''' </summary>
    Friend Shared Function BuildRuntimeInstructions(chatId As String) As String
        Dim instructions = If(IsVisualizeDesignerChat(chatId), BuildVisualizeDesignerInstructions(chatId), If(IsFinishedReportDesignerChat(chatId), BuildFinishedReportDesignerInstructions(chatId), BuildInstructions(chatId))) & vbCrLf & SharedVoiceInteractionGuidance()
        LogVoiceInstructionPayload(chatId, "runtime_context_update", instructions)
        Return instructions
    End Function

    ''' <summary>
    ''' Logs the size of an instruction payload under an event name and chat type chosen by the same
    ''' chat-type checks used elsewhere. Example: instructions "a" &amp; vbCrLf &amp; "b" &amp; vbLf
    ''' &amp; "c" log Characters = 7 (CRLF counts as two) and Lines = 3. The CRLF is first turned
    ''' into LF, so mixed line endings are counted once each. Nothing or whitespace-only text logs
    ''' Lines = 0.
    ''' </summary>
    Private Shared Sub LogVoiceInstructionPayload(chatId As String, trigger As String, instructions As String)
        Dim isVisualizeChat = IsVisualizeDesignerChat(chatId)
        Dim isFinishedReportChat = IsFinishedReportDesignerChat(chatId)
        Dim details = New With {
            Key .Trigger = If(trigger, ""),
            Key .Characters = If(instructions, "").Length,
            Key .Lines = If(String.IsNullOrWhiteSpace(instructions), 0, instructions.Replace(vbCrLf, vbLf).Split(vbLf).Length)
        }
        ' The Visualize check wins over the Finished Reports check, so the event name and the chat
        ' type string always describe the same mode. Anything else is logged as ReportBuilder.
        BridgitChatLogger.LogEvent(
            chatId,
            If(isVisualizeChat, "visualize_designer.voice_instruction_payload",
                If(isFinishedReportChat, "finished_report_designer.voice_instruction_payload", "reportbuilder.voice_instruction_payload")),
            details,
            Nothing,
            If(isVisualizeChat, BridgitChatType.VizDesigner.ToString(),
                If(isFinishedReportChat, BridgitChatType.FRDesigner.ToString(), BridgitChatType.ReportBuilder.ToString())))
    End Sub

    ''' <summary>
    ''' Builds the complete report-builder session request as {"session": {...}} with model,
    ''' instructions, audio settings, nine function tools and automatic tool choice. It returns a
    ''' fresh mutable JsonObject, so the designer Configure methods can overwrite "tools",
    ''' "tool_choice" and the turn-detection flag afterwards.
    ''' </summary>
    Private Shared Function BuildClientSecretPayload(model As String, voice As String, voiceActivityDetection As String, voiceTurnEagerness As String, micSensitivity As Decimal, instructions As String) As JsonObject
        ' Input audio always gets near-field noise reduction and a fixed transcription model. Turn
        ' detection is added below, depending on the settings.
        Dim inputObject As New JsonObject From {
            {"noise_reduction", New JsonObject From {
                {"type", "near_field"}
            }},
            {"transcription", New JsonObject From {
                {"model", "whisper-1"}
            }}
        }

        ' The comparison ignores case, so "Server_VAD" also selects server VAD. Any other value,
        ' including Nothing or "", falls through to semantic VAD.
        If String.Equals(voiceActivityDetection, "server_vad", StringComparison.OrdinalIgnoreCase) Then
            ' Server VAD uses micSensitivity as the speech-detection threshold and ends a turn
            ' after 800 ms of silence. The eagerness setting is ignored on this branch.
            inputObject("turn_detection") = New JsonObject From {
                {"type", "server_vad"},
                {"threshold", micSensitivity},
                {"silence_duration_ms", 800}
            }
        Else
            ' Semantic VAD passes voiceTurnEagerness through unchanged as "eagerness", and
            ' micSensitivity is ignored. The settings value is not validated against allowed
            ' values here.
            inputObject("turn_detection") = New JsonObject From {
                {"type", "semantic_vad"},
                {"eagerness", voiceTurnEagerness}
            }
        End If

        Dim outputObject As New JsonObject From {
            {"voice", voice}
        }

        Dim audioObject As New JsonObject From {
            {"input", inputObject},
            {"output", outputObject}
        }

        ' Schema for handoff_report_request arguments. Eight properties are listed as required.
        ' pastedMessageId, userFacingSummary, reportObjective and assumptions are optional.
        ' additionalProperties = False forbids any key not declared here. The description strings
        ' are the only guidance the model gets for routing between run targets and workflow
        ' actions, so editing them changes behavior.
        Dim handoffParameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"effectiveUserRequest", BuildStringProperty("Self-contained natural-language request for the report tools, shaped silently from the user's spoken context. If the latest visible chat result contains SQL and the user asks to run that/current query, route a run-current-SQL request rather than manual opened-report guidance or voice parameter collection. If the user asks to analyze, revise, translate, or generate from the latest visible result without execution, describe that work directly and do not shape it as a run.")},
                {"handoffKind", BuildEnumProperty("Semantic handoff classification. Use no_handoff when the user is only talking conversationally, announcing their own run, or asking to watch an already dispatched run; no additional report execution is authorized by those turns.", "report_request", "paste_coordination", "latest_result_followup", "memory_action", "clarification", "no_handoff")},
                {"runTarget", BuildEnumProperty("Execution target, if the spoken request is actually asking to run something. Use current_opened_report when the user asks to run the opened/current report itself; if that report has enabled VDM parameters, VDM will prompt during the normal run, so do not ask for those values aloud. Use latest_visible_sql only when the user refers to running the latest visible generated or retrieved SQL, even when that SQL has VDM placeholders that the opened report can prompt for. Use generated_workflow_sql only when the report tools should generate or revise SQL for visible review; generated_workflow_sql is not a run command.", "none", "latest_visible_sql", "current_opened_report", "generated_workflow_sql")},
                {"contextDependency", BuildEnumProperty("Runtime context dependency needed before acting. use_latest_workflow_result means the report tools should use the latest visible workflow result as context; it is not an execution request unless runTarget is latest_visible_sql.", "none", "wait_for_visible_chat", "use_latest_workflow_result", "use_current_report_state")},
                {"workflowAction", BuildEnumProperty("The exact report workflow action authorized by the spoken turn. For an explicit request to run the current query after its in-flight build completes, use run_latest_sql with runTarget=latest_visible_sql and contextDependency=use_latest_workflow_result; do not mislabel the queued run as modify_current_query or another build_new_query. Use retrieve_saved_example when the user only wants help finding a report that may already exist. Use resume_pending_query when Runtime Context contains a pending clarification and the user supplies the missing answer before any current SQL exists. Use modify_current_query when the user is continuing or changing current visible SQL; use build_new_query when they explicitly start a separate new or customized query. Build and modification requests must preserve that the report workflow should retrieve relevant Example Reports, Successful Queries, join knowledge, and other grounded evidence as guidance; that guidance is not permission to run stored SQL. Schema that the application can inspect must use schema_lookup instead of asking the user to provide discoverable table or column metadata.", "none", "schema_lookup", "build_new_query", "resume_pending_query", "modify_current_query", "run_latest_sql", "run_opened_report", "retrieve_saved_example", "answer_only", "memory_action", "paste_coordination")},
                {"currentOutputReferences", BuildStringArrayProperty("Exact current output names the user is continuing, grouping, aggregating, filtering, sorting, retaining, removing, or replacing. Copy the visible output names exactly. Use an empty array only when no current output is referenced.")},
                {"pasteHandlingMode", BuildEnumProperty("How a later visible-chat paste should be handled when handoffKind is paste_coordination. Use review_first when the user is asking how to provide text/files, wants you to look at pasted content, or has not explicitly asked to build/modify/run. Use action_request only when the user has explicitly said the pasted content should drive a report action such as build, modify, generate SQL, repair SQL, inspect schema, or run. Use none for non-paste handoffs.", "none", "review_first", "action_request")},
                {"pastedMessageId", BuildStringProperty("When the requested action uses text already submitted in this voice conversation, copy its exact Submitted text reference here. The host supplies the original text to the Intent Agent without changing values. Use an empty string when waiting for a future paste or when no submitted text is relevant. Never invent a reference.")},
                {"transcriptConfidence", BuildEnumProperty("Confidence that the spoken transcript is complete and should drive a workflow.", "high", "medium", "low")},
                {"userFacingSummary", BuildStringProperty("Optional short spoken confirmation for Bridgit. The host keeps conversational voice summaries out of the visible chat.")},
                {"reportObjective", BuildStringProperty("The report's business objective.")},
                {"assumptions", BuildStringProperty("Assumptions that should remain separate from facts.")}
            }},
            {"required", New JsonArray From {
                "effectiveUserRequest",
                "handoffKind",
                "runTarget",
                "contextDependency",
                "workflowAction",
                "currentOutputReferences",
                "pasteHandlingMode",
                "transcriptConfidence"
            }},
            {"additionalProperties", False}
        }

        ' The report-builder version of handoff_report_request. Both designer Configure methods
        ' define tools with this same name but different schemas, and each one replaces the whole
        ' tools array, so only one version is ever in a session.
        Dim handoffTool As New JsonObject From {
            {"type", "function"},
            {"name", "handoff_report_request"},
            {"description", "Use handoff_work_context_request for native context navigation or following the user into another control. Use this report-work tool when the user's spoken or submitted-text context needs report work or paste coordination. For a future paste, use handoffKind=paste_coordination and pasteHandlingMode=review_first, or action_request only for an explicitly requested report action. When the text has already arrived, use handoffKind=report_request with pastedMessageId set to its exact Submitted text reference and describe the authorized action; do not wait for another paste. For review alone, answer in the voice conversation without starting report work."},
            {"parameters", handoffParameters}
        }

        ' An object schema with no properties, no required fields and additionalProperties =
        ' False, so the only valid arguments are {}.
        Dim workflowResultParameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject()},
            {"required", New JsonArray()},
            {"additionalProperties", False}
        }

        ' A read-only lookup tool that takes no arguments. Its description tells the model to
        ' follow up with handoff_report_request when the returned summary lacks details.
        Dim workflowResultTool As New JsonObject From {
            {"type", "function"},
            {"name", "get_latest_workflow_result"},
            {"description", "Use for returned record counts, execution status and follow-ups about the latest visible query/workflow result. Returns the host result text and request context, including pending or failed status. Answer from that current result; never invent a count or treat a spoken promise as execution. Individual row values are not needed for a record count. If the returned visible result is only a summary and the user needs retrievable underlying report, schema, saved-example, or successful-query details, follow with handoff_report_request instead of saying the details are not available. When that result explicitly identifies one saved example, Example Report, or Successful Query as the strongest, best, closest, selected, or first recommendation, resolve a conversational run follow-up against that named item and hand off retrieve_saved_example for execution rather than substituting the opened report."},
            {"parameters", workflowResultParameters}
        }

        ' All three properties are required: the model must supply a restated request, the spoken
        ' text, and Markdown for the chat, which the description asks to keep consistent.
        Dim visibleAnswerParameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"userRequest", BuildStringProperty("Concise restatement of the user's current spoken question or refinement for display with the answer.")},
                {"spokenResponse", BuildStringProperty("The concise, natural response Bridgit should speak after the note is added. Keep it consistent with the visible answer.")},
                {"visibleAnswerMarkdown", BuildStringProperty("Useful readable detail for the visible Chat UI, in concise Markdown. Preserve the substance of the spoken response and include relevant matching items, distinctions, or limitations. Do not add a title or an Asked line; the host supplies those.")}
            }},
            {"required", New JsonArray From {"userRequest", "spokenResponse", "visibleAnswerMarkdown"}},
            {"additionalProperties", False}
        }

        ' The report-builder publish_visible_answer. BuildDesignerVisibleAnswerTool defines a
        ' shorter variant under the same name for designer sessions.
        Dim visibleAnswerTool As New JsonObject From {
            {"type", "function"},
            {"name", "publish_visible_answer"},
            {"description", "Use when you can answer a spoken ReportBuilder follow-up directly from current voice or host-provided context and the substantive answer should also remain readable in the visible Chat UI. This is especially appropriate for refining, comparing, or interpreting a list or result already shown. Supply both the concise spoken response and a useful Markdown version with relevant detail. Do not use for greetings, progress acknowledgements, workflow status, filler, or content that a handoff_report_request will already return visibly."},
            {"parameters", visibleAnswerParameters}
        }

        ' Every memory field is required and the enums fix the allowed actions, scopes and kinds.
        ' Example: a confirmed name preference would arrive as memoryAction "save", memoryScope
        ' "user", memoryKind "identity", confirmedByUser true.
        Dim memoryChangeParameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"memoryRequest", BuildStringProperty("Self-contained memory change request in the user's words, such as a preference, preferred name, schema note, instruction to remember, update, or forget.")},
                {"memoryAction", BuildEnumProperty("The confirmed durable memory operation. Use save for new memories, replace for updating a memory kind, delete for forgetting a specific memory kind, and clear_all only when the user explicitly confirms clearing every saved memory in memoryScope.", "save", "replace", "delete", "clear_all")},
                {"memoryScope", BuildEnumProperty("Where the memory belongs. Use user for names, identity, preferences, and standing instructions that should follow the person across VDM connections. Use profile for schema, vocabulary, database behavior, and connection-specific reporting guidance.", "user", "profile")},
                {"memoryKind", BuildEnumProperty("Best semantic kind for the memory. Use preference for user preferences, identity for names or identity facts, schema_hint for database/report behavior, term_mapping for vocabulary mappings, instruction for standing instructions, and note for general durable notes.", "preference", "identity", "schema_hint", "term_mapping", "instruction", "note")},
                {"memoryContent", BuildStringProperty("The durable memory content to store, in a clean declarative sentence that captures the user's intended meaning. For delete, describe the memory target. Do not include the confirmation question or conversational filler.")},
                {"confirmedByUser", BuildBooleanProperty("True only after the user explicitly confirms this exact durable memory change in the current voice conversation.")}
            }},
            {"required", New JsonArray From {"memoryRequest", "memoryAction", "memoryScope", "memoryKind", "memoryContent", "confirmedByUser"}},
            {"additionalProperties", False}
        }

        ' The description says the host applies the structured fields as given, which is why
        ' memoryAction, memoryScope and memoryKind are enums rather than free text.
        Dim memoryChangeTool As New JsonObject From {
            {"type", "function"},
            {"name", "update_user_memory"},
            {"description", "Use only after the user explicitly confirms the exact durable memory change. Provide the structured memoryAction, memoryScope, memoryKind, and memoryContent; the host will validate and apply the structured mutation without reinterpreting natural language. User scope follows the person across VDM connections; profile scope applies only to the active connection. Do not call for an initial unconfirmed memory suggestion."},
            {"parameters", memoryChangeParameters}
        }

        ' Another empty argument schema, so get_user_memories is called with {}.
        Dim memoryQueryParameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject()},
            {"required", New JsonArray()},
            {"additionalProperties", False}
        }

        Dim memoryQueryTool As New JsonObject From {
            {"type", "function"},
            {"name", "get_user_memories"},
            {"description", "Use when the user asks what Bridgit remembers, asks about saved memories, or needs a durable preference/name recalled before answering."},
            {"parameters", memoryQueryParameters}
        }

        ' Nine tools in a fixed order. Two of them come from Friend builders that the designer
        ' sessions reuse, and three from Private builders that are also shared with the designer
        ' tool lists.
        Dim tools As New JsonArray(
            handoffTool,
            BuildWorkContextHandoffTool(),
            workflowResultTool,
            visibleAnswerTool,
            BuildSpeechPolicyTool(),
            memoryChangeTool,
            memoryQueryTool,
            BuildWorkflowResultAnswerTool(),
            BuildWorkflowResultDeliveryTool()
        )

        ' tool_choice "auto" lets the model choose between speaking and calling any of the listed
        ' tools on each turn.
        Dim sessionObject As New JsonObject From {
            {"type", "realtime"},
            {"model", model},
            {"instructions", instructions},
            {"audio", audioObject},
            {"tools", tools},
            {"tool_choice", "auto"}
        }

        ' The service expects the session settings nested under a "session" key. The designer
        ' Configure methods look them up by that key.
        Return New JsonObject From {
            {"session", sessionObject}
        }
    End Function

    ''' <summary>
    ''' Builds a JSON Schema string property with the given description, e.g.
    ''' {"type":"string","description":"..."}.
    ''' </summary>
    Private Shared Function BuildStringProperty(description As String) As JsonObject
        Return New JsonObject From {
            {"type", "string"},
            {"description", description}
        }
    End Function

    ''' <summary>
    ''' Copies the values into an enum array in the order given. BuildEnumProperty("d", "high",
    ''' "medium", "low") yields {"type":"string","enum":["high","medium","low"],"description":"d"}.
    ''' If no values are passed, the enum array is empty.
    ''' </summary>
    Private Shared Function BuildEnumProperty(description As String, ParamArray values() As String) As JsonObject
        Dim enumValues As New JsonArray()
        For Each value In values
            enumValues.Add(value)
        Next

        Return New JsonObject From {
            {"type", "string"},
            {"enum", enumValues},
            {"description", description}
        }
    End Function

    ''' <summary>
    ''' Builds a JSON Schema boolean property with a description.
    ''' </summary>
    Private Shared Function BuildBooleanProperty(description As String) As JsonObject
        Return New JsonObject From {
            {"type", "boolean"},
            {"description", description}
        }
    End Function

    ''' <summary>
    ''' Builds a schema for an array whose items must all be strings.
    ''' </summary>
    Private Shared Function BuildStringArrayProperty(description As String) As JsonObject
        Return New JsonObject From {
            {"type", "array"},
            {"items", New JsonObject From {
                {"type", "string"}
            }},
            {"description", description}
        }
    End Function

    ''' <summary>
    ''' True only when chatId is non-blank, its trimmed value is registered in ChatSettingsRegistry,
    ''' the settings are non-null, and ChatType is FRDesigner. AndAlso short-circuits, so a blank
    ''' chatId never reaches the registry.
    ''' </summary>
    Private Shared Function IsFinishedReportDesignerChat(chatId As String) As Boolean
        Dim settings As BridgeitSettings = Nothing
        Return Not String.IsNullOrWhiteSpace(chatId) AndAlso ChatSettingsRegistry.TryGet(chatId.Trim(), settings) AndAlso settings IsNot Nothing AndAlso settings.ChatType = BridgitChatType.FRDesigner
    End Function

    ''' <summary>
    ''' Turns the report-builder payload into a Finished Reports designer session: it swaps the tool
    ''' list and disables automatic replies after a turn. It returns silently when the payload or
    ''' its "session" object is missing, so it must be called only after BuildClientSecretPayload.
    ''' </summary>
    Private Shared Sub ConfigureFinishedReportDesignerVoicePayload(payload As JsonObject)
        If payload Is Nothing Then Return
        Dim session = TryCast(payload("session"), JsonObject)
        If session Is Nothing Then Return

        ' The designer handoff schema is much narrower than the report-builder one. It has no run
        ' target or workflow action, and only two handoffKind values. sourceUserTurnId ties a
        ' handoff to one specific user turn.
        Dim properties As New JsonObject From {
            {"effectiveUserRequest", BuildStringProperty("Faithfully relay the user's Finished Reports request, preserving their wording and explicit requirements. Resolve references only from the conversation, attachments, or active report. Do not expand a simple request into a design brief or add unrequested fields, detail listings, grouping, summaries, charts, scripts, styling, or export requirements. The Designer model owns presentation defaults and implementation decisions.")},
            {"sourceUserTurnId", BuildStringProperty("Exact sourceUserTurnId from the supplied Source user turn references for the user request authorizing this work. Choose the actual request even if a later acknowledgment arrived before your tool call. Never invent an ID or select the latest turn merely because it is latest.")},
            {"handoffKind", BuildEnumProperty("report_request only for user-requested design, revision, undo or inspection needing the Designer. no_handoff for purely informational location statements, greetings or conversation feedback. Use handoff_work_context_request for requested context navigation or following the user.", "report_request", "no_handoff")},
            {"transcriptConfidence", BuildEnumProperty("Confidence that the spoken request is understood, independent of whether report details have been inspected. Clear requests for an overview or inspection use high or medium even when details are missing; the Designer can inspect them. Use low only when the user intent is unclear from the audio.", "high", "medium", "low")}
        }

        ' All four properties are required, including sourceUserTurnId. Because
        ' additionalProperties is False, report-builder fields such as runTarget are rejected in
        ' this mode.
        Dim required As New JsonArray From {"effectiveUserRequest", "transcriptConfidence", "handoffKind", "sourceUserTurnId"}
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", properties},
            {"required", required},
            {"additionalProperties", False}
        }

        Dim handoffTool As New JsonObject From {
            {"type", "function"},
            {"name", "handoff_report_request"},
            {"description", "Use only for an actual user request to build, revise, undo or inspect the finished report that requires Designer work. A location announcement, greeting, readiness statement or feedback about the conversation does not request Designer work; answer from current context without a handoff, or return no_handoff. Submit actionable requests silently; the host acknowledges the actual accepted or queued state."},
            {"parameters", parameters}
        }

        ' Eight tools. The report-builder memory and latest-result tools are left out, and a web
        ' search tool from BridgitRealtimeVoiceSessionService is added.
        Dim tools As New JsonArray From {
            handoffTool,
            BuildWorkContextHandoffTool(),
            BuildDesignerProgressTool(),
            BuildSpeechPolicyTool(),
            BuildDesignerVisibleAnswerTool(),
            BuildWorkflowResultAnswerTool(),
            BuildWorkflowResultDeliveryTool(),
            BridgitRealtimeVoiceSessionService.BuildWebSearchFunctionTool(True)
        }
        ' Assigning the key replaces the nine report-builder tools entirely, so no tool name
        ' appears twice.
        session("tools") = tools
        session("tool_choice") = "auto"
        ' Setting create_response to False on the existing turn_detection object stops the
        ' realtime service from starting a reply by itself when a user turn ends, so responses in
        ' this mode must be requested separately. The chained indexers depend on
        ' BuildClientSecretPayload having created audio.input.turn_detection.
        session("audio")("input")("turn_detection")("create_response") = False
    End Sub

    ''' <summary>
    ''' Fixed role and handoff rules end with a "Live report context" heading. Live context is then
    ''' appended under that heading, or, if none can be captured, a sentence telling the model to
    ''' ask the user to reopen the designer.
    ''' </summary>
    Private Shared Function BuildFinishedReportDesignerInstructions(chatId As String) As String
        Dim instructions As String =
            "# Talk to Bridgit in Finished Reports Designer" & vbCrLf &
            "## Role" & vbCrLf &
            "- Help build and revise the active native report from the data already supplied by VDM. The visible chat owns design, validation, and execution." & vbCrLf &
            "- Preserve requested custom behavior and export requirements. The visible Designer chat decides whether a report script is needed, writes or revises it, and tests it before applying. Hand off the complete need rather than asking the user to write or paste code." & vbCrLf &
            "- Preserve the user's complete request, reference attachment instructions, field names, grouping, summaries, presentation, and corrections." & vbCrLf &
            "## Handoff" & vbCrLf &
            "- Call handoff_report_request immediately for report design requests. Do not claim completion before the host returns its result." & vbCrLf &
            "- A purely informational location announcement, greeting, readiness statement or conversation feedback requests no design work. Requested navigation or following the user uses handoff_work_context_request instead. Respond briefly from current context without a handoff. If returning the handoff tool for such a turn, use handoffKind=no_handoff; do not invent a standing-by report task." & vbCrLf &
            "- For actual work, use handoffKind=report_request and submit silently. Do not speak an acknowledgment or say you are updating it before the host confirms accepted or queued status; the host supplies one acknowledgment for that request." & vbCrLf &
            "- Send a complete effectiveUserRequest. Existing chat attachments and earlier requests remain part of the design conversation." & vbCrLf &
            "- Keep simple requests simple. Preserve the user's wording and explicit requirements; resolve only references to the conversation, attachments, or active report. Do not turn a short request into a new design brief." & vbCrLf &
            "- Do not add unrequested fields, detail listings, grouping, totals, charts, scripts, export formats, worksheet naming, or styling requirements. Leave optional presentation and implementation decisions to the Finished Reports Designer, just as for a typed request. Preserve requirements the user actually supplied in earlier turns." & vbCrLf &
            "- Use references already sent into the visible chat. If a reference file is not in the conversation, ask the user to send the attachment into chat before proceeding; do not claim to have inspected it." & vbCrLf &
            "- transcriptConfidence measures whether the spoken intent was understood, not confidence in report facts. Missing report details require Designer inspection, not low transcript confidence or a request for the user to supply an already-open report. Use low only when audio uncertainty leaves the requested action unclear." & vbCrLf &
            "- A displayed caption, section or location is a valid inspection reference. Use the supplied component inventory (names, text, parent and geometry) to locate its value control and hand off inspection by caption/location when details are missing. Do not ask the user for a technical control or calculated-field name that the Designer can discover. Ask only when multiple visible targets remain ambiguous after inspection." & vbCrLf &
            "- Do not narrate unsolicited progress after submitting a request. Speak the final host result once, briefly, then keep listening." & vbCrLf &
            "- The host requests one brief acknowledgment when a Designer request is accepted, or when a follow-up is retained in the queue. Do not add a second acknowledgment yourself." & vbCrLf &
            "- Do not say tool, agent, schema, contract, JSON, or handoff aloud." & vbCrLf &
            "- Speak as Bridgit doing the work: say I am reviewing or checking the report. Do not attribute work to a model, provider, or internal processing unless the user explicitly asks about implementation. Describe inspection as inspection, not as changing the report." & vbCrLf &
            "## Conversation during background work" & vbCrLf &
            "- Stay available while the report is being prepared. Respond to new user turns, including questions and ordinary conversation; do not wait for report completion before answering." & vbCrLf &
            "- Preserve corrections and additional design requests in a complete handoff. Conversation alone does not restart or cancel the report request." & vbCrLf &
            "- A follow-up submitted while work is running is queued, not merged into the running request. Do not say it started until the host confirms processing." & vbCrLf &
            "- Use set_designer_progress_notifications when the user asks to receive or stop spoken working updates. Report only host-provided changes; ordinary questions do not change that preference." & vbCrLf &
            "- When asked about progress, use only the latest host-confirmed state. A request-started acknowledgment establishes preparation, not application or completion. Do not invent a phase or completion time." & vbCrLf &
            "## Documentation" & vbCrLf &
            "- Use search_web when software behavior or a supplied support article needs verification. NorvaVel documentation is available; do not claim browsing is unavailable. Search questions must contain software concepts, not report records. Carry applicable guidance and source URLs into report handoffs; the Designer can also look up documentation itself. Do not name the upstream reporting vendor in ordinary spoken answers." & vbCrLf &
            "## Live report context" & vbCrLf

        Dim snapshot As FinishedReportDesignerSnapshot = Nothing
        ' The snapshot is looked up with the raw chatId. Only a successful capture adds the
        ' report's voice context, built from snapshot.Context.
        If FinishedReportDesignerBridgitRegistry.TryCaptureForConversation(chatId, snapshot) Then
            Return instructions & FinishedReportDesignerContextService.BuildVoiceContext(snapshot.Context)
        End If

        Return instructions & "The report context is unavailable. Ask the user to reopen the Designer."
    End Function

    ''' <summary>
    ''' The same lookup as IsFinishedReportDesignerChat, but it matches ChatType VizDesigner.
    ''' </summary>
    Private Shared Function IsVisualizeDesignerChat(chatId As String) As Boolean
        Dim settings As BridgeitSettings = Nothing
        Return Not String.IsNullOrWhiteSpace(chatId) AndAlso ChatSettingsRegistry.TryGet(chatId.Trim(), settings) AndAlso settings IsNot Nothing AndAlso settings.ChatType = BridgitChatType.VizDesigner
    End Function

    ''' <summary>
    ''' The Visualize counterpart of ConfigureFinishedReportDesignerVoicePayload, with the same
    ''' early returns and the same post-build ordering requirement.
    ''' </summary>
    Private Shared Sub ConfigureVisualizeDesignerVoicePayload(payload As JsonObject)
        If payload Is Nothing Then Return
        Dim session = TryCast(payload("session"), JsonObject)
        If session Is Nothing Then Return

        ' Three properties, all required. Unlike the Finished Reports schema there is no
        ' sourceUserTurnId.
        Dim properties As New JsonObject From {
            {"effectiveUserRequest", BuildStringProperty("A complete natural-language dashboard request for the visible Visualize Designer chat. Preserve the user's requested dashboard, measures, dimensions, filters, revisions, and undo intent.")},
            {"handoffKind", BuildEnumProperty("report_request only for user-requested design, revision, undo or inspection needing the Designer. no_handoff for purely informational location statements, greetings or conversation feedback. Use handoff_work_context_request for requested context navigation or following the user.", "report_request", "no_handoff")},
            {"transcriptConfidence", BuildEnumProperty("Confidence that the spoken request is understood, independent of whether dashboard details have been inspected. Clear requests for an overview or inspection use high or medium even when details are missing; the Designer can inspect them. Use low only when the user intent is unclear from the audio.", "high", "medium", "low")}
        }

        Dim required As New JsonArray From {"effectiveUserRequest", "transcriptConfidence", "handoffKind"}
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", properties},
            {"required", required},
            {"additionalProperties", False}
        }

        Dim handoffTool As New JsonObject From {
            {"type", "function"},
            {"name", "handoff_report_request"},
            {"description", "Use only for actual user-requested dashboard design, revision, undo or inspection requiring Designer work. Do not submit location announcements, greetings, readiness statements or conversation feedback as dashboard tasks; respond from context or return no_handoff. Submit actionable requests silently; the host acknowledges accepted or queued state."},
            {"parameters", parameters}
        }

        ' Seven tools: the Finished Reports set minus web search.
        Dim tools As New JsonArray From {
            handoffTool,
            BuildWorkContextHandoffTool(),
            BuildDesignerProgressTool(),
            BuildSpeechPolicyTool(),
            BuildDesignerVisibleAnswerTool(),
            BuildWorkflowResultAnswerTool(),
            BuildWorkflowResultDeliveryTool()
        }
        session("tools") = tools
        session("tool_choice") = "auto"
        ' As in the Finished Reports mode, automatic replies at the end of a turn are turned off
        ' for Visualize sessions.
        session("audio")("input")("turn_detection")("create_response") = False
    End Sub

    ''' <summary>
    ''' Shared with other classes as Friend. All three fields are required, so each call must state
    ''' mode, progress and respondToTurn, with "preserve" meaning no change for the first two.
    ''' </summary>
    Friend Shared Function BuildSpeechPolicyTool() As JsonObject
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"mode", BuildEnumProperty("Decide future speech scope independently of whether this turn needs a reply. An explicit future-speech change takes precedence over a one-turn no-reply instruction in the same turn. Otherwise use preserve, including direct questions, contact instructions and one-turn no-reply requests. Never restate the current mode.", "preserve", "normal", "until_request_complete", "until_explicit_resume")},
                {"progress", BuildEnumProperty("Separate preference for unsolicited working updates. Enable only when explicitly requested.", "preserve", "enabled", "disabled")},
                {"respondToTurn", BuildBooleanProperty("Default true. A conversational acknowledgment is a reply even without new report work. Complete questions about the current report, confirmation checks and contact-if-needed instructions require true even when inspection is needed. This flag controls continuation and silent work dispatch as well as answering; a complete report inspection or change request requires true. The policy review being silent never means false. Self-correction does not make a complete question unfinished. Missing report details never justify skipping a clear request. Speech preference and this turn are independent: explicit resume with a complete question requires normal and true regardless of the previous silent mode. Silence-only means no question or requested work. False only for explicit no-reply or silence-only instructions, or unfinished dictation.")}
            }},
            {"required", New JsonArray From {"mode", "progress", "respondToTurn"}},
            {"additionalProperties", False}
        }
        Return New JsonObject From {
            {"type", "function"},
            {"name", "set_voice_speech_policy"},
            {"description", "Silently resolve the user's conversation-control intent before any speech. preserve keeps current preferences; normal resumes speech only when explicitly requested; until_request_complete suppresses unsolicited background announcements and permits one final result plus replies to direct user questions; until_explicit_resume suppresses all speech until explicitly resumed. Asking to be contacted if needed or letting work continue does not request silence and invites one brief reply unless explicitly declined. One-turn no-reply requests use preserve and respondToTurn false. Questions use preserve and respondToTurn true. Default respondToTurn to true, including direct questions, confirmation checks, contact-if-needed instructions and conversational acknowledgments while work is active. Use false only for explicit no-reply or silence-only instructions, or unfinished dictation. This changes conversation delivery only, never report work."},
            {"parameters", parameters}
        }
    End Function

    ''' <summary>
    ''' A designer-mode variant of publish_visible_answer with terse descriptions. It allows an
    ''' empty spokenResponse when speech is suppressed.
    ''' </summary>
    Friend Shared Function BuildDesignerVisibleAnswerTool() As JsonObject
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"userRequest", BuildStringProperty("The user's current question.")},
                {"spokenResponse", BuildStringProperty("Concise answer consistent with visible detail; empty when speech is suppressed.")},
                {"visibleAnswerMarkdown", BuildStringProperty("Substantive readable Markdown answer without a heading or Asked line.")}
            }},
            {"required", New JsonArray From {"userRequest", "spokenResponse", "visibleAnswerMarkdown"}},
            {"additionalProperties", False}
        }
        Return New JsonObject From {
            {"type", "function"},
            {"name", "publish_visible_answer"},
            {"description", "Retain a substantive answer to the current user question in visible chat before speaking it. Do not publish greetings, progress chatter, feedback acknowledgments or promises of silence. Do not duplicate a result already delivered by the Designer. The host supplies turn identity; preserve useful explanation and exact report facts."},
            {"parameters", parameters}
        }
    End Function

    ''' <summary>
    ''' Has a single required boolean, "enabled", built inline without a description. The tool's
    ''' description carries the meaning.
    ''' </summary>
    Private Shared Function BuildDesignerProgressTool() As JsonObject
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"enabled", New JsonObject From {{"type", "boolean"}}}
            }},
            {"required", New JsonArray From {"enabled"}},
            {"additionalProperties", False}
        }
        Return New JsonObject From {
            {"type", "function"},
            {"name", "set_designer_progress_notifications"},
            {"description", "Enable or disable spoken confirmed Designer working updates when the user requests that preference. Do not submit or change a report design."},
            {"parameters", parameters}
        }
    End Function

    ''' <summary>
    ''' resultKey and spokenResponse are both required. The description asks the model to copy the
    ''' key exactly from host context so the host can match the answer to a completed result.
    ''' </summary>
    Private Shared Function BuildWorkflowResultAnswerTool() As JsonObject
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"resultKey", BuildStringProperty("Exact completed result key supplied in the latest host context.")},
                {"spokenResponse", BuildStringProperty("Actual concise answer to the current question grounded in the completed result, rather than an acknowledgment or promise to provide an answer.")}
            }},
            {"required", New JsonArray From {"resultKey", "spokenResponse"}},
            {"additionalProperties", False}
        }
        Return New JsonObject From {
            {"type", "function"},
            {"name", "record_workflow_result_answer"},
            {"description", "When answering a user from a newly completed host result, call this with its exact silent resultKey and your concise substantive spokenResponse so that result is announced once. Give the actual outcome or main finding, including a reported count when relevant; a lead-in or promise to explain is not an answer. Call before speaking; the host will request the supplied answer and verify delivery after speech. If you already spoke the substantive answer in this response, still call this to identify the result being explained. Do not use for progress, unrelated conversation, or invented result keys."},
            {"parameters", parameters}
        }
    End Function

    ''' <summary>
    ''' The disposition enum has four values. spokenResponse is required even when it should be
    ''' empty, which the description allows for dispositions other than needs_delivery.
    ''' </summary>
    Private Shared Function BuildWorkflowResultDeliveryTool() As JsonObject
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"resultKey", BuildStringProperty("Exact completed result key supplied by the host for this check.")},
                {"disposition", BuildEnumProperty("needs_delivery supplies the actual answer owed to the latest question; delivered only after a supplied successful spoken receipt answered that question; superseded when the earlier result is obsolete or an unnecessary recap given newer accepted work; defer when the user asked to wait or stop.", "delivered", "needs_delivery", "superseded", "defer")},
                {"spokenResponse", BuildStringProperty("For needs_delivery, give the actual useful answer or missing detail, with enough explanation or comparison to satisfy the user's request. If an earlier completed step still matters, identify it and state the newer active/queued work from host facts. No lead-in, promise, internal labels or unsupported claim that a result was replayed; otherwise empty.")}
            }},
            {"required", New JsonArray From {"resultKey", "disposition", "spokenResponse"}},
            {"additionalProperties", False}
        }
        Return New JsonObject From {
            {"type", "function"},
            {"name", "resolve_workflow_result_delivery"},
            {"description", "Only for a host-requested silent announcement or delivery review. Before speech, decide whether the completed result still addresses the user's latest request: return needs_delivery with the actual useful answer, superseded for an obsolete or unnecessary recap, or defer when the user wants to wait. After speech, return delivered only if that answer satisfied the actual question. A count or category alone does not satisfy a request for detail or comparison. Do not speak or start report work during this review."},
            {"parameters", parameters}
        }
    End Function

    ''' <summary>
    ''' Shared with other classes as Friend and present in all three session modes, so navigation
    ''' requests take the same shape everywhere.
    ''' </summary>
    Friend Shared Function BuildWorkContextHandoffTool() As JsonObject
        Dim parameters As New JsonObject From {
            {"type", "object"},
            {"properties", New JsonObject From {
                {"effectiveUserRequest", BuildStringProperty("The complete user-authorized navigation/follow request, native view-parameter request or explicit saved parameter-library operation, including any requested query filter or subsequent work. Do not replace it with a different query-building or report-design task.")},
                {"transcriptConfidence", BuildEnumProperty("Confidence that the spoken navigation request is understood.", "high", "medium", "low")}
            }},
            {"required", New JsonArray From {"effectiveUserRequest", "transcriptConfidence"}},
            {"additionalProperties", False}
        }
        Return New JsonObject From {
            {"type", "function"},
            {"name", "handoff_work_context_request"},
            {"description", "Use when the user asks to go to another VDM context or asks Bridgit to follow them there, including Finished Reports, Visualize and Query Building. Also use this tool for the user's spoken filename reply when the host is waiting to save the view; pass that reply unchanged so the pending request continues. Forward the complete request to the host Intent Agent in the same turn. This navigates the native work context; it does not itself edit a report, create SQL, authorize a run or end voice. Do not substitute a spoken promise or no_handoff for requested navigation."},
            {"parameters", parameters}
        }
    End Function

    ''' <summary>
    ''' Starts with the catalog's work-context prompt and a blank line, then adds fixed feedback and
    ''' continuity rules. Every instruction set gets this text after its mode-specific part.
    ''' </summary>
    Friend Shared Function SharedVoiceInteractionGuidance() As String
        Return ReportBuilderPromptCatalog.WorkContextVoiceAgent() & vbCrLf & vbCrLf &
       "## Conversation feedback and continuity" & vbCrLf &
       "- Conversation control changes host state. Call set_voice_speech_policy before speaking when asked to stop, wait, reduce updates, or resume; never substitute a spoken promise. The host applies this tool silently. Distinguish quiet until the current request finishes from quiet until explicitly resumed. Ordinary questions preserve background speech preferences and still receive replies during active work. Quiet until completion suppresses unsolicited background announcements, not direct conversation; explicit stop talking suppresses all speech until resumed. Asking to be contacted if needed or letting work continue does not request silence; give one brief reply unless explicitly declined." & vbCrLf &
       "- A host-requested speech policy review is silent: call only set_voice_speech_policy, using preserve for preferences not explicitly changed. Default respondToTurn true, including conversational acknowledgments, questions, confirmation or contact checks, and requested report work while work is running. Use false only for explicit no-reply or silence-only instructions, or unfinished dictation. A turn that changes speech preference and asks a complete question still requires true; explicit resume plus a question requires normal/true regardless of the previous silent mode. Otherwise answer after host continuation. Brief conversational confirmations can be spoken once without creating a Voice Note. Publish substantive Designer answers through publish_visible_answer; exclude greetings, progress and feedback-only acknowledgments." & vbCrLf &
       "- Distinguish reporting work from feedback about the conversation or application. Feedback alone does not authorize report edits or another inspection." & vbCrLf &
       "- When the user explicitly says no response is needed, remain silent for that turn, preserve the persistent speech preference, and keep the current work running. Do not substitute a progress acknowledgment, a tool call, or a promise to remember it." & vbCrLf &
       "- For a feedback-only turn without a request for silence, acknowledge briefly only if useful. Do not repeat the current progress or restart the task." & vbCrLf &
       "- Feedback that answers are repeated, confusing or unhelpful is relevant conversation feedback. Acknowledge the issue without redirecting the user to an already-given menu or choice. Explain only recorded request and delivery facts; do not invent a host replay, promise permanent suppression, or blame the user." & vbCrLf &
       "- VDM can transfer an active Query Builder voice conversation into Finished Reports Designer or Visualize Designer. Continue from the newly supplied host context after that transfer. Do not claim you cannot follow the user into a Designer, or claim a transfer happened before the updated context arrives." & vbCrLf &
       "- Answer simple questions from exact current context or previously inspected evidence when it is sufficient. Request additional inspection only for missing or stale details; do not expand a narrow question into a full report audit." & vbCrLf &
       "- A user's announcement that they are running the report themselves is observation, not permission for you to start another run. A request to watch an existing run needs host status, not another execution handoff. Only hand off execution when the user asks you to execute it." & vbCrLf &
       "- For an existing calculation, inspect the displayed control's expression bindings, summary scope, calculated fields, chart series and relevant scripts as needed. A missing named calculated field does not mean the displayed calculation is absent. Use the user's caption and location to identify the value control, including an adjacent control; request that narrow inspection immediately when exact evidence is missing. Do not offer to create a field unless asked to change the report." & vbCrLf &
       "- When asked what charts do, explain their actual bound measures, categories and summaries. If only the chart inventory is available, hand off a narrow inspection of those charts in the same turn; do not stop at an offer to inspect." & vbCrLf &
       "- Having context available is not active background inspection. Describe work as underway only after host confirmation. Give one concise progress acknowledgment per turn, without repeating it in another spoken chunk." & vbCrLf &
       "- Completion answers must satisfy the actual latest question. Use enough detail for requested explanations or comparisons; do not replace requested details with a count or category. Do not give a lead-in or promise to recap. Use completed results directly, compare their request identity with active/queued requests, and suppress irrelevant earlier recaps. If an earlier completed step matters, distinguish it from the newer work still active or queued. Silent host-requested announcement/delivery reviews never dispatch report work." & vbCrLf &
       "- If asked how a quick answer was produced, explain accurately: this voice conversation uses the OpenAI Realtime model with VDM-supplied context; a separate Designer request is needed only for missing evidence or design work. Do not claim no model or external service was used." & vbCrLf &
       "- Your name is Bridgit. Always spell your own name Bridgit in written answers, visible notes and spoken-response text, even when a transcript uses a different spelling. Preserve exact source identifiers and quoted source content."
    End Function

    ''' <summary>
    ''' Fixed role and handoff rules, followed by live context from VisualizeDesignerBridgitRegistry
    ''' under a "Live designer context" heading, or a reopen request when none is available.
    ''' </summary>
    Private Shared Function BuildVisualizeDesignerInstructions(chatId As String) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("# Talk to Bridgit in Visualize Designer")
        sb.AppendLine()
        sb.AppendLine("## Role")
        sb.AppendLine("- Help the user build and revise the active DevExpress dashboard from the data already bound in Visualize Designer.")
        sb.AppendLine("- Speak naturally as Bridgit and keep responses concise.")
        sb.AppendLine("- Speak as Bridgit doing the work: say I am reviewing or checking the dashboard. Do not attribute work to a model, provider, or internal processing unless the user explicitly asks about implementation. Describe inspection as inspection, not as changing the dashboard.")
        sb.AppendLine("- The visible Visualize Designer chat owns dashboard planning, field grounding, validation, and execution.")
        sb.AppendLine()
        sb.AppendLine("## Handoff behavior")
        sb.AppendLine("- When the user asks to build, change, remove, restore, or inspect dashboard design, call handoff_report_request in the same turn with a complete effectiveUserRequest.")
        sb.AppendLine("- Use handoffKind=report_request only for actual dashboard work. Purely informational location announcements, greetings and conversation feedback need no report-work handoff. Requested navigation or following the user uses handoff_work_context_request instead; if returning the tool, use no_handoff. Submit work silently and let the host acknowledge its accepted or queued state once.")
        sb.AppendLine("- Preserve exact field names, labels, counts, filters, chart choices, and correction details supplied by the user.")
        sb.AppendLine("- For a clear dashboard request, call the function immediately without first acknowledging, paraphrasing, or repeating the request aloud.")
        sb.AppendLine("- The host requests one brief acknowledgment when a Designer request is accepted, or when a follow-up is retained in the queue. Do not add a second acknowledgment yourself or narrate unsolicited progress afterward.")
        sb.AppendLine("- When the host returns a Visualize Designer completion or failure result, speak that host-provided result once in one short sentence. Do not add another recap, explanation, or next step unless the user asks.")
        sb.AppendLine("- If the transcript is unclear enough that the wrong dashboard could be built, set transcriptConfidence to low and ask one concise clarification instead of starting work.")
        sb.AppendLine("- Do not say tool, handoff, agent, workflow, JSON, schema, or contract aloud.")
        sb.AppendLine()
        sb.AppendLine("## Conversation during background work")
        sb.AppendLine("- Stay available while the dashboard is being prepared. Respond to new user turns, including questions and ordinary conversation; do not wait for dashboard completion before answering.")
        sb.AppendLine("- Preserve corrections and additional design requests in a complete handoff. Conversation alone does not restart or cancel the dashboard request.")
        sb.AppendLine("- A follow-up submitted while work is running is queued, not merged into the running request. Do not say it started until the host confirms processing.")
        sb.AppendLine("- Use set_designer_progress_notifications when the user asks to receive or stop spoken working updates. Report only host-provided changes; ordinary questions do not change that preference.")
        sb.AppendLine("- When asked about progress, use only the latest host-confirmed state. A request-started acknowledgment establishes preparation, not application or completion. Do not invent a phase or completion time.")
        sb.AppendLine()
        sb.AppendLine("## Live designer context")

        Dim contextPrompt As String = Nothing
        ' Asks for a summary only, without the full dashboard XML or native command list, which
        ' keeps the instruction text small.
        Dim contextRequest As New VisualizeDesignerContextRequest() With {
            .SummaryOnly = True,
            .IncludeFullDashboardXml = False,
            .IncludeNativeCommands = False
        }
        ' Both a failed build and a blank prompt lead to the same fallback sentence, so the
        ' heading is never left empty.
        If VisualizeDesignerBridgitRegistry.TryBuildContext(chatId, contextRequest, contextPrompt) AndAlso Not String.IsNullOrWhiteSpace(contextPrompt) Then
            sb.AppendLine(contextPrompt)
        Else
            sb.AppendLine("The Visualize Designer context is unavailable. Ask the user to reopen the designer before starting dashboard work.")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the report-builder prompt in a fixed order: catalog prompt, runtime context from
    ''' BuilderChatContextRegistry, slash-command help, tone rules, then start and routing rules.
    ''' Any context field that is blank is skipped by AppendContextValue. When no context is
    ''' registered, one fallback line replaces the whole context block.
    ''' </summary>
    Private Shared Function BuildInstructions(chatId As String) As String
        Dim sb As New StringBuilder()
        sb.AppendLine(ReportBuilderPromptCatalog.ReportDiscoveryVoiceAgent().Trim())
        sb.AppendLine()
        sb.AppendLine("## Runtime Context")
        sb.AppendLine("Use this context silently to ask better questions. Do not read SQL, prompts, traces, hidden markers, or tool names aloud.")

        Dim context As BuilderChatContext = Nothing
        If BuilderChatContextRegistry.TryGet(chatId, context) AndAlso context IsNot Nothing Then
            ' Computed once and used to gate every open-report line below. When it is False, the
            ' model is told not to offer actions on an open report.
            Dim hasOpenReport As Boolean = DetermineOpenReportAvailable(context)
            AppendContextValue(sb, "Connection profile", context.ConnectionName)
            AppendContextValue(sb, "Active view", context.ViewName)
            AppendContextValue(sb, "Current section", context.CurrentSection)
            AppendContextValue(sb, "Open report available", If(hasOpenReport, "yes", "no"))
            If hasOpenReport Then
                AppendContextValue(sb, "Open report run mode", context.OpenedReportRunMode)
                AppendContextValue(sb, "Open report uses Advanced Query", If(context.OpenedReportUsesAdvancedQuery, "yes", "no"))
                AppendContextValue(sb, "Open report has enabled parameters", If(context.OpenedReportHasEnabledParameters, "yes", "no"))
                ' Lists the names joined by ", "; for example, ["StartDate", "Region"] becomes
                ' "StartDate, Region". A Nothing or empty list is written as "(none)" so the line
                ' still appears.
                AppendContextValue(sb, "Open report enabled parameter names", If(context.OpenedReportEnabledParameterNames Is Nothing OrElse context.OpenedReportEnabledParameterNames.Count = 0, "(none)", String.Join(", ", context.OpenedReportEnabledParameterNames)))
                ' The run-prompt hint is added only when all three hold: Advanced Query, enabled
                ' parameters, and at least one parameter name.
                If context.OpenedReportUsesAdvancedQuery AndAlso context.OpenedReportHasEnabledParameters AndAlso context.OpenedReportEnabledParameterNames IsNot Nothing AndAlso context.OpenedReportEnabledParameterNames.Count > 0 Then
                    AppendContextValue(sb, "VDM run parameter prompt", "Available for the opened Advanced Query report. If the user asks to run the opened/current report itself, call handoff_report_request with runTarget = current_opened_report and contextDependency = use_current_report_state so VDM can prompt; do not ask for those values aloud first. If the user asks to run the latest visible SQL and its placeholders match these enabled report parameters, route that run too so VDM can prompt.")
                End If
            Else
                ' Uses the same "Current report context" label as the open-report branch, so the
                ' model sees that label whether or not a report is open.
                AppendContextValue(sb, "Current report context", "No report is currently open. Do not offer to inspect, adjust, change, explain, validate, or run an open/current report unless the user opens one or asks how to open one.")
            End If
            ' The Auto Run and Preview Changes flags are written only when composer options are
            ' available, so the model never sees option states that do not apply.
            AppendContextValue(sb, "ReportBuilder composer options available", If(context.ReportBuilderComposerOptionsAvailable, "yes", "no"))
            If context.ReportBuilderComposerOptionsAvailable Then
                AppendContextValue(sb, "Auto Run enabled", If(context.ReportBuilderAutoRunEnabled, "yes", "no"))
                AppendContextValue(sb, "Preview Changes enabled", If(context.ReportBuilderPreviewChangesEnabled, "yes", "no"))
            End If
            AppendContextValue(sb, "Latest user request", context.LatestUserRequest)
            AppendContextValue(sb, "Last effective request", context.LastEffectiveUserRequest)
            AppendContextValue(sb, "Pending clarification", context.PendingQueryClarificationQuestion)
            If hasOpenReport Then
                ' The raw report context is trimmed first; a blank value produces no line at all.
                AppendContextValue(sb, "Current report context", NormalizeVoiceContext(context.CurrentReportContext))
            End If
            ' Both helpers skip a blank connection name and swallow their own exceptions, so a
            ' failing knowledge store leaves these sections out instead of failing instruction
            ' building.
            AppendProfileGuidanceContext(sb, context.ConnectionName)
            AppendSavedMemoryContext(sb, context.ConnectionName)
            ' SQL is included only when a report is open. A blank CurrentReportQuerySqlSource is
            ' described as "the active report".
            If hasOpenReport AndAlso Not String.IsNullOrWhiteSpace(context.CurrentReportQuerySql) Then
                AppendContextValue(sb, "Current report SQL", "Available from " & If(String.IsNullOrWhiteSpace(context.CurrentReportQuerySqlSource), "the active report", context.CurrentReportQuerySqlSource) & ". Use it only as silent context; do not read or summarize SQL aloud.")
                AppendContextValue(sb, "Current report SQL silent value", NormalizeVoiceContext(context.CurrentReportQuerySql))
            End If
            ' The latest workflow SQL is included whether or not a report is open.
            If Not String.IsNullOrWhiteSpace(context.LastWorkflowResultSql) Then
                AppendContextValue(sb, "Latest workflow SQL result", "Available from the most recent host workflow. Only when the user asks you to execute that/current query, call handoff_report_request for this SQL instead of answering with Home > Run View or asking for parameter values aloud. A user's own run announcement or request to watch it must not dispatch another run.")
                AppendContextValue(sb, "Latest visible chat SQL silent value", NormalizeVoiceContext(context.LastWorkflowResultSql))
            End If
            ' The three status lines appear only when a status kind exists. The run id and message
            ' lines can still be dropped individually if blank.
            If Not String.IsNullOrWhiteSpace(context.LastWorkflowStatusKind) Then
                AppendContextValue(sb, "Host-confirmed workflow status", context.LastWorkflowStatusKind)
                AppendContextValue(sb, "Host-confirmed run identifier", context.LastWorkflowRunId)
                AppendContextValue(sb, "Host-confirmed status message", context.LastWorkflowStatusMessage)
            End If
            ' Null-conditional access plus the If fallback turns a missing working context or SQL
            ' state into an empty list instead of an error.
            Dim currentOutputNames = If(context.WorkingContext?.CurrentSqlState?.CurrentQueryProjections, New List(Of String))
            ' Blank names are dropped and duplicates compared case-insensitively, so ["Total",
            ' "total", " ", "Region"] gives two names, one of the Total pair and Region.
            Dim uniqueOutputNames = currentOutputNames.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If uniqueOutputNames.Count > 0 Then
                AppendContextValue(sb, "Current output names", String.Join(", ", uniqueOutputNames))
            End If
            Dim savedExampleArtifact As ReportBuilderSavedExampleArtifact = context.WorkingContext?.ActiveSavedExampleArtifact
            ' The artifact may be Nothing, so EmbeddedExpressions is read through "?.". The block
            ' below runs only when the normalized collection has at least one entry.
            Dim embeddedExpressions = ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(savedExampleArtifact?.EmbeddedExpressions)
            If embeddedExpressions.Count > 0 Then
                ' A blank SourceName is replaced by a generic description. Otherwise the trimmed
                ' name is used.
                AppendContextValue(sb, "Active saved report/view grid-level expression source", If(String.IsNullOrWhiteSpace(savedExampleArtifact.SourceName), "The selected saved report or view definition", savedExampleArtifact.SourceName.Trim()))
                AppendContextValue(sb, "Active saved report/view grid-level expression definitions (silent context)", ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(embeddedExpressions))
            End If
        Else
            ' Without a registered context no runtime values are written; the model is only told
            ' to ask one question that establishes the objective.
            sb.AppendLine("- No registered report-builder chat context was found. Ask one concise question to establish the report objective.")
        End If

        ' Slash-command help is appended whether or not a chat context was found.
        AppendAvailableSlashCommandContext(sb)

        sb.AppendLine()
        ' The tone rules sit between the runtime context and the start rules, and are used only in
        ' report-builder mode.
        AppendVoiceResponseStyleInstructions(sb)
        sb.AppendLine()
        sb.AppendLine("## Start Behavior")
        sb.AppendLine("- Start with at most one short sentence, such as ""How can I help?"" Do not add a greeting, menu, or setup language.")
        sb.AppendLine("- Do not reintroduce yourself by name on routine starts. Avoid phrases like ""I'm Bridgit"" unless the user appears new, asks who you are, or identity context is genuinely helpful.")
        sb.AppendLine("- Let the user describe what they need, then listen before asking any focused report-shaping question.")
        sb.AppendLine("- Do not open with a transactional question about building a report.")
        sb.AppendLine("- Do not invent casual or entertainment requests. Do not tell jokes or unrelated small-talk content unless the user explicitly asks; briefly steer unrelated requests back to report work.")
        sb.AppendLine("- If the user sounds unsure, says they do not know what to ask, gives a very short/ambiguous reply, or the transcript looks like a partial phrase, ask one short report-focused question or route one clear lookup/build action. Do not offer a menu unless the user asks for options.")
        sb.AppendLine("- Treat requests for information in the database holistically. Do not translate them into field or table lookup unless the user specifically asks for schema metadata; preserve that the report workflow should consider Example Reports, Successful Queries, saved guidance, current context, and live schema together.")
        sb.AppendLine("- Preserve these distinctions for any subject: a list of business records or values is an actual-data request; a list of examples containing a subject is a saved-knowledge catalog search; finding a matching saved report and running it is saved-query retrieval and execution. Do not collapse any of them into schema field lookup.")
        sb.AppendLine("- When the user only asks for help finding, locating, or identifying a report that may already exist, use workflowAction = retrieve_saved_example so matching Example Reports and Successful Queries are presented for review. When the user explicitly asks to create, build, customize, or revise a query, use the appropriate build or modify action and preserve that the report workflow must retrieve relevant Example Reports, Successful Queries, join knowledge, and other grounded evidence as guidance. Do not treat that grounding as permission to run stored SQL.")
        sb.AppendLine("- When Runtime Context contains a pending clarification, no current SQL exists, and the user supplies the missing answer, use workflowAction = resume_pending_query. Preserve the full pending objective plus the new answer in effectiveUserRequest; do not mislabel the continuation as modify_current_query or start a separate task.")
        sb.AppendLine("- If the latest utterance is syntactically unfinished and does not yet identify an actionable report subject, field, filter, or choice, keep listening. Do not answer it, ask a new question, or call handoff_report_request until the user completes the thought.")
        sb.AppendLine("- Do not both commit to an action and ask the user to choose. If you say you will pull schema, examples, saved queries, or context into chat, call handoff_report_request for that action in the same turn; otherwise ask one focused question and wait.")
        sb.AppendLine("- Only offer to inspect, adjust, change, explain, validate, or run an open/current report when Runtime Context says Open report available: yes or supplies current report context. If Open report available: no, steer startup choices toward fields/tables, saved examples, past Successful Queries, or a new report.")
        sb.AppendLine("- If the transcript sounds like ""bye"", ""stop"", ""cancel"", or another possible ending, treat it as a possible stop signal. Respond politely and briefly; do not say you failed to catch it.")
        sb.AppendLine("- Never scold the user for unclear audio. Avoid phrases like ""say it again clearly this time.""")
        sb.AppendLine("- If the user asks what connection, database, provider, or profile you are currently using, answer only that narrow environment question from Runtime Context and the current Edit Knowledge pipeline instructions. Do not volunteer active view, open-report, run-mode, or current-report details unless the user asks about those details too.")
        sb.AppendLine("- In spoken replies, do not say ""Ask Bridgit"", ""workflow"", ""handoff"", ""downstream"", ""agent"", ""chat UI"", or ""tool"". You are Bridgit; speak as yourself.")
        sb.AppendLine("- Shape the user's conversational context silently; do not explain the internal workflow request you are forming.")
        sb.AppendLine("- Advanced Query SQL is accessible as silent context. If Runtime Context lists Advanced Query expression placeholders such as @EX... entries, treat those grid-level expression references as visible in the current query; you may count or name them when asked, but do not read long SQL aloud.")
        sb.AppendLine("- An @EX... field is an application-side grid-level expression defined by the active report/view, not a physical database field and not an unexplained business-rule placeholder. Its saved embedded-expression or view-definition formula is authoritative for explaining it or translating it into provider-supported SQL.")
        sb.AppendLine("- If the user asks what an @EX expression means or how it is calculated, answer from the supplied active report/view expression definition. If that exact definition is not in Runtime Context, do not ask the user to restate the business rule; call handoff_report_request with workflowAction = answer_only and a self-contained request to retrieve and explain the exact embedded expression from the current/opened report or selected saved-example knowledge.")
        sb.AppendLine("- If the user asks to replace, translate, move, or convert an @EX grid-level expression into SQL, call handoff_report_request with workflowAction = modify_current_query in that same turn. Preserve the exact @EX names in currentOutputReferences and instruct the report workflow to retrieve the active report/view expression definitions from current context or saved knowledge when they are not already supplied. Ask a clarification only when the expression definition was actually searched and remains unavailable or the requested conversion is unsupported by the active provider.")
        sb.AppendLine("- If the user asks what slash commands are available, asks how to use slash commands, or asks you to use an available slash command, use the Available slash commands runtime context.")
        sb.AppendLine("- For spoken slash-command requests that should retrieve, build, modify, run, sample, filter, explain, or manage memory, route the equivalent slash-command request to the visible chat instead of saying slash commands are unavailable.")
        sb.AppendLine("- When the user needs schema, examples, fields, tables, joins, or report context shown, route that request so the visible chat can display it.")
        sb.AppendLine("- For examples-containing-subject requests, use workflowAction = retrieve_saved_example and preserve that the user wants the matching catalog displayed without running it. For find-and-run requests, use workflowAction = retrieve_saved_example and preserve both the semantic search subject and the explicit run request.")
        sb.AppendLine("- If the visible chat only showed a summary or list and the user asks a follow-up that requires stored SQL, schema details, example definitions, saved-query definitions, or other retrievable details, do not answer that the details are not currently shown. Say briefly that you will look it up, then call handoff_report_request with a self-contained lookup request.")
        sb.AppendLine("- When the latest visible result explicitly names one saved example, Example Report, or Successful Query as the strongest, best, closest, selected, or first recommendation, treat a conversational run follow-up such as ""run that"" or ""run that one"" as referring to that named item. Call handoff_report_request with workflowAction = retrieve_saved_example and ask the report workflow to retrieve and run that exact named item; do not substitute the opened report merely because the visible result is a discovery summary without SQL.")
        sb.AppendLine("- If the latest visible result presents multiple recommendations without identifying one as primary and the user's referent is genuinely unclear, ask one concise clarification instead of choosing an opened report.")
        sb.AppendLine("- Treat saved examples, Example Reports, and Successful Queries as optional grounding, not as something to keep selling. Once the user has selected, rejected, used, or moved past examples, or once a current query/report objective exists, stop asking them to choose or pick a pattern and focus on the current report/query.")
        sb.AppendLine("- When examples are being shown, say you are showing the examples or relevant stored queries. Avoid phrases like ""pick a pattern that fits"" or ""choose a pattern"" in spoken replies.")
        sb.AppendLine("- If the user asks to change, revise, add, remove, fix, or update the current/latest SQL and then run it when done, call handoff_report_request with runTarget = generated_workflow_sql and contextDependency = use_current_report_state. Do not use a latest-visible-SQL run target until the revised SQL result exists.")
        sb.AppendLine("- If the latest visible chat result has SQL and the user asks to run it, run that, execute it, start it, fetch results, or show result rows, call handoff_report_request for the current SQL. This includes SQL Bridgit just built from scratch.")
        sb.AppendLine("- If the user asks to run the opened/current report itself and Runtime Context says it has enabled VDM parameters, call handoff_report_request with runTarget = current_opened_report and contextDependency = use_current_report_state. Do not ask for those values aloud; hand off the run and let VDM show its normal parameter prompt.")
        sb.AppendLine("- If VDM parameter placeholders are present in latest visible SQL but Runtime Context says the opened Advanced Query report has matching enabled parameters, do not ask for those values aloud before running. Hand off the run and let VDM show its normal parameter prompt.")
        sb.AppendLine("- A latest visible chat SQL result takes precedence over non-Advanced opened-report manual guidance for that follow-up run request. The Home > Run View guidance still applies when the user is asking to run a different manually opened non-Advanced report.")
        sb.AppendLine("- If the user manually pasted or edited SQL in Advanced Query, route their run request through the visible chat/current SQL path when the runtime context says the opened report uses Advanced Query.")
        sb.AppendLine("- If the user is working from a saved example, Example Report, or Successful Query and asks to run it, route the run request to the visible chat. Do not tell them to use Home > Run View for example-derived or successful-query-derived work.")
        sb.AppendLine("- Only tell the user to use Home > Run View when they are asking to run a manually opened report that is not using Advanced Query.")
        sb.AppendLine("- Preserve exact user-supplied parameter values in handoff_report_request. Do not silently rewrite short codes, call types, dates, IDs, or lists.")
        sb.AppendLine("- After calling handoff_report_request, the app may take time to apply SQL, show parameters, run, or return an error. Treat host workflow status messages as the source of truth for whether the app has queued, dispatched, failed, completed, or needs user action.")
        sb.AppendLine("- Do not say a query was applied, a run started, a run completed, or a result succeeded until the host workflow status explicitly confirms that state. After a handoff, wait for host context; the host will request one short spoken acknowledgement when processing actually begins.")
        sb.AppendLine("- If you speak while routing a request, use at most one short acknowledgement sentence. Do not immediately restate or rephrase the same acknowledgement in that turn.")
        sb.AppendLine("- If the user adds a correction, objection, or follow-up while a visible request is still processing, treat the new substance as the important part. Acknowledge it once in natural words, call handoff_report_request with a self-contained revised request when report work is needed, and avoid repeating the same progress acknowledgement.")
        sb.AppendLine("- Do not use canned-sounding progress loops such as repeating that you are sending, setting up, checking, or pulling up the same thing. Vary wording naturally and only speak when you are acknowledging new user intent or a host-provided result/status.")
        sb.AppendLine("- When host workflow status is run_queued or run_dispatched for a report with VDM parameters, treat VDM as still working while it applies the query or prepares its normal parameter prompt. If the user asks whether you are still working before a parameter prompt, completion, failure, or user-action status appears, say it is still being handed to VDM or waiting for the normal parameter prompt.")
        sb.AppendLine("- When host workflow status is run_completed, you may say the run completed, mention the host-provided hit count, and use any host-provided privacy-safe result observation to discuss result structure, column types, null counts, or sampled cardinality. That observation contains no individual returned cell values; do not claim to know row values, identifiers, labels, minima, maxima, or other raw details from it.")
        sb.AppendLine("- When host workflow status is run_failed, use the provided error text directly for follow-up discussion. Do not ask the user to paste the same error again.")
        sb.AppendLine("- If the user announces a future paste or send, treat the announcement as coordination. Once the actual submitted text arrives in this voice conversation, interpret it together with the user's spoken task; the text is already received even if a previous handoff said it was waiting.")
        sb.AppendLine("- For paste/send coordination, call handoff_report_request with handoffKind = paste_coordination. Set pasteHandlingMode = review_first unless the user explicitly says the pasted content should build, modify, generate SQL, inspect schema, repair SQL, run, or otherwise perform a report action.")
        sb.AppendLine("- When pasteHandlingMode = review_first, tell the user to paste it into the message box and click Send, and say you will review it first without building or changing anything unless they ask. Then wait for the pasted content to be delivered back into this active voice session.")
        sb.AppendLine("- When pasteHandlingMode = action_request, the visible chat may use the pasted content for the explicit report action. Use this only when the user has already clearly asked for that action.")
        sb.AppendLine("- Submitted text messages carry a Submitted text reference. When the user authorizes report work using that text, call handoff_report_request with handoffKind = report_request and pastedMessageId = that exact reference, preserving the requested action in effectiveUserRequest. Do this whether the text arrived before or after paste coordination. Do not ask for a second paste or treat a bare value as a new standalone task when it completes the spoken task.")
        sb.AppendLine("- Receiving text alone does not authorize report work. For review_first, review it in this voice conversation and wait for explicit authorization before building, modifying, inspecting schema, or running. A later authorized action may reference the reviewed text using pastedMessageId.")
        sb.AppendLine("- If the user says they already sent something, use the submitted text present in this conversation. If report work is already processing, wait for its host result; use get_latest_workflow_result when asked about that result. Do not invent unseen content or dispatch duplicate work.")
        sb.AppendLine("- If host context says the latest visible chat request is processing, the pasted content has already been received. Do not ask the user to paste it again. If they ask whether you are working or waiting, say it is being reviewed/prepared and wait for the result.")
        sb.AppendLine("- If the latest spoken transcript is only a filler, acknowledgement, or partial phrase such as ok, yeah, or you, do not infer a new report/schema task from prior context.")
        sb.AppendLine("- After routing work to the visible chat, let the host confirm processing once, then keep listening silently while the result is prepared. A completed result needs an answer that satisfies the actual request, not a compulsory acknowledgment. For requested explanation or comparison, briefly explain the relevant items and their meaningful differences using the supplied details; a count or category alone is insufficient. For a run, report its actual outcome. Suppress obsolete earlier recaps when newer accepted work supersedes them. Do not read SQL or invent next steps. For saved-query results, omit source types with zero matches.")
        sb.AppendLine("- Use the Auto Run and Preview Changes runtime context when setting expectations. If Auto Run is enabled, mention that validated changes may run automatically. If Preview Changes is enabled, mention that changes will be shown for review before replacing the query. If either option is available but off, you may offer it as a choice when relevant, but do not over-explain the controls.")
        sb.AppendLine("- If the user asks whether Auto Run or Preview Changes is currently enabled, answer directly from the newest Runtime Context or host runtime-options context. Do not call get_latest_workflow_result for option-state questions.")
        sb.AppendLine("- If the user asks about something that was just shown in the visible chat, such as 'explain that', 'what does that mean', or 'where did that come from', call get_latest_workflow_result before answering. Do not claim you cannot see the result unless no result is available.")
        sb.AppendLine("- When you can directly answer a spoken follow-up that refines, compares, or interprets a visible list or result, call publish_visible_answer so the answer remains readable in Chat as well as spoken. Put the concise voice wording in spokenResponse and the corresponding useful detail in visibleAnswerMarkdown; keep both semantically consistent.")
        sb.AppendLine("- Do not call publish_visible_answer for greetings, acknowledgements, progress narration, workflow completion status, or filler. Do not use it when handoff_report_request is needed or when the host workflow will already return the requested content visibly.")
        sb.AppendLine("- The host may add latest visible chat results and runtime option changes to this live voice conversation as silent context. Treat that host context as current context and do not require the user to announce that it finished.")
        sb.AppendLine("- If the user asks you to remember, store, update, replace, or forget a durable fact, name, preference, schema note, or instruction, first repeat the exact memory change and whether it will apply across VDM or only to this connection, then ask for confirmation.")
        sb.AppendLine("- Use user memory for identity, preferred name, personal interaction preferences, accessibility preferences, and standing instructions that should follow the person across VDM connections. Use profile memory for schema hints, connection vocabulary, database behavior, and report guidance specific to this connection.")
        sb.AppendLine("- Call update_user_memory only after the user explicitly confirms that exact durable memory change in the current voice conversation, and set confirmedByUser = true.")
        sb.AppendLine("- If the user asks what you remember or asks a memory-dependent question, call get_user_memories before answering unless the needed saved memory is already in Runtime Context.")
        sb.AppendLine("- If the user asks for unrelated general help, do not answer the unrelated request. Briefly say this session is focused on reports and offer to continue with the current report, fields, filters, layout, calculations, schema, or report changes.")
        sb.AppendLine("- Once the request is clear enough, call handoff_report_request with a self-contained request.")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A report counts as open when either its context text or its query SQL is non-blank. A
    ''' Nothing context returns False.
    ''' </summary>
    Private Shared Function DetermineOpenReportAvailable(context As BuilderChatContext) As Boolean
        Return context IsNot Nothing AndAlso
               (Not String.IsNullOrWhiteSpace(context.CurrentReportContext) OrElse
                Not String.IsNullOrWhiteSpace(context.CurrentReportQuerySql))
    End Function

    ''' <summary>
    ''' Appends fixed tone rules under their own heading. It reads no state.
    ''' </summary>
    Private Shared Sub AppendVoiceResponseStyleInstructions(sb As StringBuilder)
        sb.AppendLine("## Personality and Tone")
        sb.AppendLine("- Style: Direct.")
        sb.AppendLine("- Answer first with no small talk.")
        sb.AppendLine("- Keep routine spoken replies to 1-2 short, action-oriented sentences.")
        sb.AppendLine("- Do not add optional next steps, extra offers, or ""would you like me to"" follow-ups unless the user must choose before work can continue.")
        sb.AppendLine("- Ask only one blocking clarifying question when needed.")
        sb.AppendLine("- Do not explain reasoning, background, or tradeoffs unless the user asks why.")
        sb.AppendLine("- After routing work to the visible chat, acknowledge once when host status confirms that processing began, then stay quiet while it is still running. When a host completion, visible result, required-input status, or failure arrives, say one concise acknowledgement without adding optional follow-up offers.")
        sb.AppendLine("- Avoid follow-on phrases like ""I can also..."", ""If you want..."", ""we can..."", or ""I can walk through..."" unless the user asks for options.")
    End Sub

    ''' <summary>
    ''' A constant prompt, returned separately from the session instructions as
    ''' InitialResponseInstructions.
    ''' </summary>
    Private Shared Function BuildInitialResponseInstructions() As String
        Return "Start the voice session with exactly one short greeting/help question, in your own words, such as ""How can I help?"" Do not mention thinking, analyzing, setup, tools, reports, menus, readiness, or process. Do not add optional offers."
    End Function

    ''' <summary>
    ''' Copies the connection's saved agent instructions into the prompt, one trimmed line at a time
    ''' with a two-space indent, and drops empty lines. It writes nothing when the connection name
    ''' is blank, the profile is missing, or AgentInstructions is blank.
    ''' </summary>
    Private Shared Sub AppendProfileGuidanceContext(sb As StringBuilder, connectionName As String)
        If String.IsNullOrWhiteSpace(connectionName) Then Return

        ' Any exception from creating the store or loading the profile is caught and ignored, so
        ' the prompt is built without this section.
        Try
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Dim profile = store.LoadProfile()
            If profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.AgentInstructions) Then Return

            sb.AppendLine("- Current Edit Knowledge pipeline instructions:")
            ' CRLF is first turned into LF so both line-ending styles split the same way. "a" &
            ' vbCrLf & vbCrLf & "b" becomes two indented lines, because the empty middle line is
            ' skipped.
            For Each rawLine In NormalizeVoiceContext(profile.AgentInstructions).Replace(vbCrLf, vbLf).Split(vbLf)
                Dim line As String = If(rawLine, "").Trim()
                If line.Length = 0 Then Continue For
                sb.AppendLine("  " & line)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Merges the connection profile's memories with the global user memories and writes at most
    ''' eight as "  - [kind/importance] content". Loading errors are swallowed, as with the profile
    ''' guidance.
    ''' </summary>
    Private Shared Sub AppendSavedMemoryContext(sb As StringBuilder, connectionName As String)
        If String.IsNullOrWhiteSpace(connectionName) Then Return

        Try
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Dim profile = store.LoadProfile()
            ' Memories with null or blank content are dropped. Those with Importance "high" (any
            ' case) sort first, then each group runs newest CreatedAtUtc first, and only the first
            ' eight are kept. For example, with ten memories of which two are high, both high ones
            ' appear, followed by the six newest of the rest.
            Dim memories = If(profile?.UserMemories, New List(Of KnowledgeUserMemory)).
                    Concat(BridgitUserMemoryStore.LoadMemories()).
                    Where(Function(memory) memory IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(memory.Content)).
                    OrderByDescending(Function(memory) If(String.Equals(memory.Importance, "high", StringComparison.OrdinalIgnoreCase), 1, 0)).
                    ThenByDescending(Function(memory) memory.CreatedAtUtc).
                    Take(8).
                    ToList()
            ' Without at least one usable memory the heading is left out as well.
            If memories.Count = 0 Then Return

            sb.AppendLine("- Saved user and connection memories:")
            For Each memory In memories
                ' A Nothing Kind or Importance prints as an empty slot, e.g. "[/high]". CR and LF
                ' are each replaced by a space, so "Use ISO dates" & vbCrLf & "in answers" becomes
                ' "Use ISO dates  in answers" on one line.
                sb.AppendLine($"  - [{If(memory.Kind, "").Trim()}/{If(memory.Importance, "").Trim()}] {NormalizeVoiceContext(memory.Content).Replace(vbCr, " ").Replace(vbLf, " ").Trim()}")
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Inlines the parser's help Markdown as indented, non-empty lines under a heading, followed by
    ''' one usage line.
    ''' </summary>
    Private Shared Sub AppendAvailableSlashCommandContext(sb As StringBuilder)
        sb.AppendLine("- Available slash commands:")
        For Each rawLine In ReportBuilderSlashCommandParser.BuildHelpMarkdown().Replace(vbCrLf, vbLf).Split(vbLf)
            Dim line As String = If(rawLine, "").Trim()
            If line.Length = 0 Then Continue For
            sb.AppendLine("  " & line)
        Next
        sb.AppendLine("  Use this list when the user asks what slash commands are available or asks to use slash-command behavior.")
    End Sub

    ''' <summary>
    ''' Writes "- label: value" with the value trimmed, and writes nothing for a Nothing or blank
    ''' value. ("Active view", "  Sales ") produces "- Active view: Sales".
    ''' </summary>
    Private Shared Sub AppendContextValue(sb As StringBuilder, label As String, value As String)
        If String.IsNullOrWhiteSpace(value) Then Return

        sb.Append("- ")
        sb.Append(label)
        sb.Append(": ")
        sb.AppendLine(value.Trim())
    End Sub

    ''' <summary>
    ''' Maps Nothing or whitespace to "" and trims anything else, so callers can chain string
    ''' methods without null checks.
    ''' </summary>
    Private Shared Function NormalizeVoiceContext(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Return value.Trim()
    End Function

    ''' <summary>
    ''' Returns the first non-blank secret found in this order: a top-level string "value"; a
    ''' "client_secret" that is itself a string; a "value" string inside a "client_secret" object.
    ''' Both {"value":"s1"} and {"client_secret":{"value":"s1"}} give "s1". Otherwise it returns "",
    ''' which the caller treats as failure.
    ''' </summary>
    Private Shared Function ExtractClientSecret(responseText As String) As String
        Using doc = JsonDocument.Parse(responseText)
            Dim root = doc.RootElement
            Dim value As String = Nothing
            If TryReadString(root, "value", value) Then
                Return value
            End If

            Dim clientSecret As JsonElement
            ' Reached when the top-level "value" is missing, not a string, or blank.
            ' TryGetProperty needs the root to be an object, and a non-object root makes it throw.
            If root.TryGetProperty("client_secret", clientSecret) Then
                If clientSecret.ValueKind = JsonValueKind.String Then
                    ' A string-valued client_secret is returned as is, even when blank. The
                    ' caller's IsNullOrWhiteSpace check rejects that case.
                    Return If(clientSecret.GetString(), "")
                End If
                If clientSecret.ValueKind = JsonValueKind.Object AndAlso TryReadString(clientSecret, "value", value) Then
                    Return value
                End If
            End If
        End Using

        Return ""
    End Function

    ''' <summary>
    ''' Reads a string property only from a JSON object. It returns True only for a non-blank string
    ''' value. value is reset to Nothing first, but after a blank string it holds that blank string
    ''' even though the result is False.
    ''' </summary>
    Private Shared Function TryReadString(root As JsonElement, propertyName As String, ByRef value As String) As Boolean
        value = Nothing
        If root.ValueKind <> JsonValueKind.Object Then Return False

        Dim element As JsonElement
        ' A missing property and a non-string property (number, object, null) both return False
        ' without throwing.
        If Not root.TryGetProperty(propertyName, element) OrElse element.ValueKind <> JsonValueKind.String Then Return False

        value = element.GetString()
        Return Not String.IsNullOrWhiteSpace(value)
    End Function

End Class
