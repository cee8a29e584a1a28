' Produces JSON Schema documents as System.Text.Json.Nodes trees. Each one describes the
' structured object expected back from one step of a report and SQL building conversation: turn
' classification, plain answers, report discovery, query summaries, catalog grouping, schema
' lookup plans, query plans, generated SQL and two review steps. Every Friend builder returns a
' freshly built tree, and private helpers supply repeated fragments inline.
' BuildIntentRecoverySchema is the only builder that depends on another: it clones the intent
' schema and extends it. No state is kept between calls, so they may run in any order, and
' NormalizeSchemaName turns a free-form stage name into a lowercase underscore identifier.
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

''' <summary>
''' Holds only Shared members and no fields. At every object level of every schema here,
''' additionalProperties is False and each declared property is listed in required, so a conforming
''' reply carries exactly the declared keys. Because nothing is optional, a reply must also fill
''' fields that do not apply to it. The none members of many enums, and the plain string and array
''' types, give it values that still validate.
''' </summary>
Friend NotInheritable Class ReportBuilderAgentSchemaFactory

    ''' <summary>
    ''' The private constructor stops instances from being created; together with NotInheritable,
    ''' the class serves only as a holder for the Shared builder functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the schema for classifying the latest user turn as one flat object. It covers request
    ''' kind, SQL workflow, memory operations, pending decisions, saved-example handling, evidence
    ''' lists, schema lookup settings and conversation state. The enums fix each field's legal
    ''' values, but the schema has no conditional keywords tying fields together. Consistency
    ''' between requestKind, intent, queryAction and workflowPath, or between queryAction and
    ''' pendingUnboundedAction, is requested only in description text, so a validated reply can
    ''' still pair values that the descriptions rule out.
    ''' </summary>
    Friend Shared Function BuildIntentSchema() As JsonObject
        ' The description entries are JSON Schema annotations. They do not change what validates,
        ' but they travel in the tree to whatever consumes the schema, so rewording them changes
        ' what that reader is told without changing the shape. Only previewRowCount (0 to 1000)
        ' and stateConfidence (0 to 100) have numeric bounds, so a preview count of 5000 fails
        ' validation. Within schemaLookupTerms, the key named required is a boolean property of
        ' each term, not the required keyword that follows it. schemaColumnSelectionMode accepts
        ' an empty string as well as all and matching_terms.
        Dim root As New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"summary", New JsonObject From {
                    {"type", "string"},
                    {"description", "First state the result the user wants, before choosing a route. Distinguish a list of business information from a list of saved artifacts and from physical database metadata. Identify any explicit catalog/category or metadata request; otherwise explain whether a complete saved candidate supplies the desired result for review or which material outcome choice remains unresolved. Do not reinterpret the requested result as catalog browsing merely because saved examples are available."}
                }},
                {"requestKind", New JsonObject From {
                    {"type", "string"},
                    {"description", "The semantic surface selected after considering the user request and available evidence. business_data means the user clearly asks for actual rows, values, or a report result. knowledge_catalog means list/search saved items, including choosing a visible category or narrowing its topic, without selecting one individual report. Category browsing stays knowledge_catalog even when one candidate ranks highest. saved_report_review means select one displayed or named saved item without execution, and also applies when an otherwise ambiguous desired result has one clearly dominant candidate with hasReusableSql=True whose title, purpose, example request, output shape, and SQL provenance materially cover that result. saved_report_run means explicitly run/execute a stored item or return its result rows. schema_metadata is valid only when the user explicitly asks about database structure such as tables, fields, columns, joins, data types, schema, or metadata. Wording like 'a list of <business concept>' is initially ambiguous, but must not remain ambiguous_information solely because the user did not say report or query: inspect all available knowledge first and use saved_report_review when one complete saved pattern resolves the intended result. Keep ambiguous_information and ask one focused business clarification only when the evidence still leaves a material outcome choice. other is outside these distinctions."},
                    {"enum", New JsonArray("business_data", "knowledge_catalog", "saved_report_review", "saved_report_run", "schema_metadata", "ambiguous_information", "other")}
                }},
                {"intent", New JsonObject From {
                    {"type", "string"},
                    {"description", "Choose after requestKind and saved-evidence review. schema means the user asked about database structure; a request for a business list or information does not itself ask for metadata. Use query for saved-report retrieval as well as SQL construction. Keep this intent consistent with requestKind and workflowPath."},
                    {"enum", New JsonArray("answer", "schema", "query")}
                }},
                {"openedReportAction", New JsonObject From {
                    {"type", "string"},
                    {"description", "run requires a request for Bridgit to execute the report. The user's own run announcement or request to watch an active run is answer/status only with none; it does not authorize another execution."},
                    {"enum", New JsonArray("none", "run", "validate_schema")}
                }},
                {"queryAction", New JsonObject From {
                    {"type", "string"},
                    {"description", "The primary SQL workflow. Use modify_current whenever the latest request changes current SQL before any run, including removing or clearing filters. A simultaneous unfiltered/full-run approval does not change an edit into run_current_sql. Use run_current_sql only to execute already-prepared SQL without first changing it."},
                    {"enum", New JsonArray("none", "build_new", "modify_current", "retrieve_saved_example", "run_opened_report", "run_current_sql")}
                }},
                {"pendingUnboundedAction", New JsonObject From {
                    {"type", "string"},
                    {"description", "The user's decision for unbounded SQL. run_full may accompany queryAction=modify_current when the same turn removes filters and approves the resulting unfiltered SQL; it does not force queryAction=run_current_sql."},
                    {"enum", New JsonArray("none", "run_full", "preview_sample", "add_filters")}
                }},
                {"previewRowCount", New JsonObject From {
                    {"type", "integer"},
                    {"minimum", 0},
                    {"maximum", 1000}
                }},
                {"memoryAction", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "propose", "save", "update", "delete", "recall", "list")}
                }},
                {"memoryScope", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "user", "profile")}
                }},
                {"memoryKind", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "identity", "preference", "instruction", "schema_hint", "term_mapping", "note", "output")}
                }},
                {"memoryImportance", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "high", "normal", "low")}
                }},
                {"memoryContent", New JsonObject From {{"type", "string"}}},
                {"memoryDeleteAll", New JsonObject From {{"type", "boolean"}}},
                {"memoryTargetIds", BuildStringArraySchema()},
                {"successfulQueryFeedbackAction", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "accept", "decline")}
                }},
                {"rejectedQueryFeedbackAction", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "repair", "cancel")}
                }},
                {"pendingStateTarget", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "pending_unbounded_sql", "pending_query_clarification", "saved_example_selection", "prior_schema_results")}
                }},
                {"isReplyToPendingQuestion", New JsonObject From {{"type", "boolean"}}},
                {"requiresSchemaLookup", New JsonObject From {
                    {"type", "boolean"},
                    {"description", "True when downstream work must inspect live schema to answer, build, modify, validate, or ground physical objects. A new query based on user-supplied table or column names still requires live-schema grounding unless current SQL or an authoritative retrieved saved definition already grounds every required object."}
                }},
                {"userCorrectionTarget", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "schema_object", "current_sql", "saved_example", "parameter_value")}
                }},
                {"savedExampleReferenceKind", New JsonObject From {
                    {"type", "string"},
                    {"description", "How the latest turn refers to saved examples. numbered_selection includes a single displayed item identified by number, ordinal, exact title, or descriptive wording; collective_reference means multiple already displayed items; search_request means a new semantic search; none means no saved-example reference."},
                    {"enum", New JsonArray("none", "numbered_selection", "collective_reference", "search_request")}
                }},
                {"savedExampleDisposition", New JsonObject From {
                    {"type", "string"},
                    {"description", "What to do with a selected saved item. review_only retrieves its stored definition without execution; run_existing requires explicit user authorization to run/execute or return result rows; apply_sql loads it into the editor; adapt_as_guidance changes or builds from it."},
                    {"enum", New JsonArray("none", "review_only", "apply_sql", "adapt_as_guidance", "run_existing")}
                }},
                {"currentSqlEditKind", New JsonObject From {
                    {"type", "string"},
                    {"description", "The requested current-SQL edit. Use remove_filter when the latest request removes or clears existing WHERE predicates, including natural-language requests containing /nofilter. Use none only when no SQL edit is requested."},
                    {"enum", New JsonArray("none", "add_filter", "remove_filter", "add_column", "remove_column", "change_sort", "change_grouping", "format", "run_existing")}
                }},
                {"safetyDecisionIntent", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "preview_sample", "add_filters", "run_full", "decline")}
                }},
                {"followUpMode", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("standalone", "uses_prior_request", "accepts_assistant_offer")}
                }},
                {"latestTurnDisposition", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("action_request", "feedback_only", "promotion_response", "pending_decision", "clarification_response", "memory_request", "schema_question", "answer_request")}
                }},
                {"latestTurnActionEvidence", New JsonObject From {{"type", "string"}}},
                {"effectiveUserRequest", New JsonObject From {{"type", "string"}}},
                {"workflowPath", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("answer", "schema_lookup", "build_query", "modify_current_sql", "retrieve_saved_example", "run_current_sql", "run_opened_report", "memory_action", "clarify", "blocked")}
                }},
                {"userGoal", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("explore", "inspect", "build", "revise", "run", "compare", "explain", "recover", "remember", "unknown")}
                }},
                {"sourceReferences", New JsonObject From {
                    {"type", "array"},
                    {"description", "Sources actually relied on or explicitly required by the selected downstream workflow. Include live_schema for build_query or modify_current_sql when schema lookup is required to ground or validate physical objects. Do not use none merely because the user supplied plausible table or column names."},
                    {"items", New JsonObject From {
                        {"type", "string"},
                        {"enum", New JsonArray("current_report", "current_sql", "latest_visible_result", "saved_example", "live_schema", "schema_vocabulary", "successful_query", "profile_guidance", "prior_conversation", "user_memory", "none")}
                    }}
                }},
                {"blockingReason", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "missing_state", "ambiguous_target", "unsafe_run", "stale_context", "insufficient_schema", "conflicting_knowledge", "needs_clarification")}
                }},
                {"blockingAlternatives", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {{"type", "string"}}}
                }},
                {"stateAction", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("standalone", "continue_task", "answer_side_question", "resume_pending", "switch_task", "close_pending")}
                }},
                {"stateActiveObjective", New JsonObject From {{"type", "string"}}},
                {"stateTaskSummary", New JsonObject From {{"type", "string"}}},
                {"stateConstraints", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {{"type", "string"}}}
                }},
                {"stateUnresolvedAsks", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {{"type", "string"}}}
                }},
                {"stateConfidence", New JsonObject From {
                    {"type", "integer"},
                    {"minimum", 0},
                    {"maximum", 100}
                }},
                {"stateReason", New JsonObject From {{"type", "string"}}},
                {"parameterValues", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {
                        {"type", "object"},
                        {"additionalProperties", False},
                        {"properties", New JsonObject From {
                            {"parameterName", New JsonObject From {{"type", "string"}}},
                            {"values", New JsonObject From {
                                {"type", "array"},
                                {"items", New JsonObject From {{"type", "string"}}}
                            }}
                        }},
                        {"required", New JsonArray("parameterName", "values")}
                    }}
                }},
                {"schemaMappingActions", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {
                        {"type", "object"},
                        {"additionalProperties", False},
                        {"properties", New JsonObject From {
                            {"action", New JsonObject From {
                                {"type", "string"},
                                {"enum", New JsonArray("replace", "remove")}
                            }},
                            {"sourceLabel", New JsonObject From {{"type", "string"}}},
                            {"targetLabel", New JsonObject From {{"type", "string"}}},
                            {"targetTableKey", New JsonObject From {{"type", "string"}}},
                            {"targetColumnName", New JsonObject From {{"type", "string"}}},
                            {"reason", New JsonObject From {{"type", "string"}}}
                        }},
                        {"required", New JsonArray("action", "sourceLabel", "targetLabel", "targetTableKey", "targetColumnName", "reason")}
                    }}
                }},
                {"savedExampleMode", New JsonObject From {
                    {"type", "string"},
                    {"description", "Use list for broad catalog or availability requests with no topical criterion, with empty savedExampleSearchText. Generic catalog/source-type words are not a topic. Use search for a requested topic or a selected visible category; list its matching items rather than choosing one report. Use retrieve only for an individual named/numbered item selection or a saved definition that resolves a desired business result outside catalog browsing. A category number is not an individual item number."},
                    {"enum", New JsonArray("none", "list", "search", "retrieve")}
                }},
                {"savedExampleSourceKind", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("all", "example_report", "successful_query")}
                }},
                {"savedExampleSearchText", New JsonObject From {
                    {"type", "string"},
                    {"description", "For search, include only the meaningful criterion explicitly supplied by the latest user request. Never derive search text from current SQL, opened-report fields, prior business context, connection/profile wording, or a rewritten broad availability request. Leave empty for list; for retrieve, include only an explicitly named item when needed."}
                }},
                {"evidenceFields", BuildStringArraySchema()},
                {"evidenceTables", BuildStringArraySchema()},
                {"evidenceFilters", BuildStringArraySchema()},
                {"evidenceOutputs", BuildStringArraySchema()},
                {"evidenceJoins", BuildStringArraySchema()},
                {"evidenceCurrentSqlDependencies", BuildStringArraySchema()},
                {"evidenceSelectedExamples", BuildStringArraySchema()},
                {"evidenceRepairNeeds", BuildStringArraySchema()},
                {"savedExamplePrimaryReference", New JsonObject From {{"type", "string"}}},
                {"schemaRetrievalMode", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("concept", "table_inventory", "table_columns", "relationships", "table_and_relationships")}
                }},
                {"schemaRequestedResultKind", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("mixed", "table_names", "table_owners", "columns", "relationships")}
                }},
                {"schemaTableNames", BuildStringArraySchema()},
                {"schemaIncludeColumns", New JsonObject From {{"type", "boolean"}}},
                {"schemaIncludeRelationships", New JsonObject From {{"type", "boolean"}}},
                {"schemaColumnSelectionMode", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("", "all", "matching_terms")}
                }},
                {"schemaLookupTerms", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {
                        {"type", "object"},
                        {"additionalProperties", False},
                        {"properties", New JsonObject From {
                            {"term", New JsonObject From {{"type", "string"}}},
                            {"variants", BuildStringArraySchema()},
                            {"matchScope", New JsonObject From {
                                {"type", "string"},
                                {"enum", New JsonArray("any", "table_name", "column_name", "description")}
                            }},
                            {"required", New JsonObject From {{"type", "boolean"}}},
                            {"matchClass", New JsonObject From {
                                {"type", "string"},
                                {"enum", New JsonArray("exact", "alias", "semantic")}
                            }}
                        }},
                        {"required", New JsonArray("term", "variants", "matchScope", "required", "matchClass")}
                    }}
                }},
                {"openedReportEvidenceRequests", BuildOpenedReportEvidenceRequestArraySchema()},
                {"clarificationQuestion", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray(
                "intent", "summary", "openedReportAction", "queryAction", "pendingUnboundedAction", "previewRowCount", "memoryAction", "memoryScope", "memoryKind", "memoryImportance", "memoryContent", "memoryDeleteAll", "memoryTargetIds",
                "successfulQueryFeedbackAction", "rejectedQueryFeedbackAction", "pendingStateTarget", "isReplyToPendingQuestion", "requiresSchemaLookup", "userCorrectionTarget", "savedExampleReferenceKind", "savedExampleDisposition", "currentSqlEditKind", "safetyDecisionIntent", "followUpMode", "latestTurnDisposition",
                "latestTurnActionEvidence", "effectiveUserRequest", "requestKind", "workflowPath", "userGoal", "sourceReferences", "blockingReason", "blockingAlternatives",
                "stateAction", "stateActiveObjective", "stateTaskSummary", "stateConstraints", "stateUnresolvedAsks", "stateConfidence", "stateReason",
                "parameterValues", "schemaMappingActions", "savedExampleMode", "savedExampleSourceKind", "savedExampleSearchText", "evidenceFields", "evidenceTables", "evidenceFilters", "evidenceOutputs", "evidenceJoins", "evidenceCurrentSqlDependencies", "evidenceSelectedExamples", "evidenceRepairNeeds", "savedExamplePrimaryReference", "schemaRetrievalMode", "schemaRequestedResultKind", "schemaTableNames", "schemaIncludeColumns", "schemaIncludeRelationships", "schemaColumnSelectionMode", "schemaLookupTerms", "openedReportEvidenceRequests", "clarificationQuestion"
            )}
        }
        ' The required array above names every property once, in an order that JSON Schema
        ' ignores. A property added to properties without also being added there becomes the one
        ' optional field, while additionalProperties still rejects any key not declared. Nothing
        ' is cached: each call rebuilds the whole tree.
        Return root
    End Function

    ''' <summary>
    ''' Builds a fragment used by both the intent schema and the knowledge retrieval plan. It is an
    ''' array of at most four objects. Each object names one section of an opened report
    ''' (report_metadata, current_sql, parameters, selected_fields, mds_linked_fields or
    ''' embedded_expressions), the exact references wanted from that section, and a purpose. A fifth
    ''' entry fails validation, and there is no minimum, so an empty array passes.
    ''' </summary>
    Private Shared Function BuildOpenedReportEvidenceRequestArraySchema() As JsonObject
        ' A new tree is built on every call because a JsonNode can belong to only one parent.
        ' Handing one instance to both schemas, or attaching it twice, would throw
        ' InvalidOperationException when the second parent takes it.
        Return New JsonObject From {
            {"type", "array"},
            {"maxItems", 4},
            {"items", New JsonObject From {
                {"type", "object"},
                {"additionalProperties", False},
                {"properties", New JsonObject From {
                    {"section", New JsonObject From {
                        {"type", "string"},
                        {"enum", New JsonArray("report_metadata", "current_sql", "parameters", "selected_fields", "mds_linked_fields", "embedded_expressions")}
                    }},
                    {"exactReferences", BuildStringArraySchema()},
                    {"purpose", New JsonObject From {{"type", "string"}}}
                }},
                {"required", New JsonArray("section", "exactReferences", "purpose")}
            }}
        }
    End Function

    ''' <summary>
    ''' Builds the intent schema extended with four recovery fields. These are an action
    ''' (continue_original, use_recovered_intent, ask_clarification or answer_only), a reason, a 0
    ''' to 100 confidence, and text for the user. Every intent property keeps its name and type, so
    ''' a recovery reply is an intent reply plus these four fields.
    ''' </summary>
    Friend Shared Function BuildIntentRecoverySchema() As JsonObject
        ' DeepClone yields an independent copy, so the additions below touch only this result. The
        ' DirectCast calls hold because BuildIntentSchema always stores a JsonObject under
        ' properties and a JsonArray under required; if that shape changed, they would throw
        ' InvalidCastException.
        Dim root As JsonObject = DirectCast(BuildIntentSchema().DeepClone(), JsonObject)
        Dim properties As JsonObject = DirectCast(root("properties"), JsonObject)
        ' The JsonObject indexer adds a key when it is absent and replaces the value when it is
        ' present. An intent property that already had one of these four names would therefore be
        ' overwritten silently rather than raise an error.
        properties("recoveryAction") = New JsonObject From {
            {"type", "string"},
            {"enum", New JsonArray("continue_original", "use_recovered_intent", "ask_clarification", "answer_only")}
        }
        ' Free text; as with every string field in these schemas, an empty value still validates.
        properties("recoveryReason") = New JsonObject From {{"type", "string"}}
        ' Uses the same integer range as stateConfidence, so 101, -1 or a fractional value such as
        ' 50.5 fails validation.
        properties("recoveryConfidence") = New JsonObject From {
            {"type", "integer"},
            {"minimum", 0},
            {"maximum", 100}
        }
        ' This is the last of the four new properties. Each one is appended to required below, so
        ' the rule that every field is required still holds for the extended schema.
        properties("userFacingMessage") = New JsonObject From {{"type", "string"}}
        ' Appending keeps the existing intent names and adds the four new ones at the end. Leaving
        ' out any Add would make that field optional, while a key not declared anywhere would
        ' still be rejected.
        Dim required As JsonArray = DirectCast(root("required"), JsonArray)
        required.Add("recoveryAction")
        required.Add("recoveryReason")
        required.Add("recoveryConfidence")
        required.Add("userFacingMessage")
        ' The returned tree shares no nodes with any other call's result, so the caller may change
        ' or attach it freely.
        Return root
    End Function

    ''' <summary>
    ''' Builds the smallest schema here: a reply with an answer and an explanation, both strings and
    ''' both required. A reply with nothing to explain must still send explanation, for example as
    ''' an empty string.
    ''' </summary>
    Friend Shared Function BuildAnswerSchema() As JsonObject
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"answer", New JsonObject From {{"type", "string"}}},
                {"explanation", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("answer", "explanation")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for describing a report before any SQL exists. It holds the reply to show,
    ''' a restated request, the objective, a grain, and string lists for output fields, filters,
    ''' groupings, sorting, assumptions, unresolved questions and schema interests. It also holds a
    ''' suggested next step and a 0 to 100 confidence.
    ''' </summary>
    Friend Shared Function BuildReportDiscoverySchema() As JsonObject
        ' Every field is required, so reportGrain offers unknown and suggestedNextAction offers
        ' none as valid values when the request does not settle them yet. The seven list fields
        ' accept empty arrays.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"userFacingReply", New JsonObject From {{"type", "string"}}},
                {"effectiveUserRequest", New JsonObject From {{"type", "string"}}},
                {"reportObjective", New JsonObject From {{"type", "string"}}},
                {"reportGrain", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("unknown", "detail_rows", "summary_totals", "grouped_results", "comparison", "validation")}
                }},
                {"outputFields", BuildStringArraySchema()},
                {"filters", BuildStringArraySchema()},
                {"groupings", BuildStringArraySchema()},
                {"sorting", BuildStringArraySchema()},
                {"assumptions", BuildStringArraySchema()},
                {"unresolvedQuestions", BuildStringArraySchema()},
                {"schemaInterests", BuildStringArraySchema()},
                {"suggestedNextAction", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("none", "ask_clarification", "schema_lookup", "build_query", "answer_only")}
                }},
                {"confidence", New JsonObject From {
                    {"type", "integer"},
                    {"minimum", 0},
                    {"maximum", 100}
                }}
            }},
            {"required", New JsonArray(
                "userFacingReply", "effectiveUserRequest", "reportObjective", "reportGrain", "outputFields",
                "filters", "groupings", "sorting", "assumptions", "unresolvedQuestions", "schemaInterests",
                "suggestedNextAction", "confidence")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for a summary record of a query: a title, a description, search phrases,
    ''' and short output and filter summaries. maxItems 8 means a list of nine phrases fails
    ''' validation. There is no minimum, so an empty phrase list passes.
    ''' </summary>
    Friend Shared Function BuildSuccessfulQuerySummarySchema() As JsonObject
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"title", New JsonObject From {{"type", "string"}}},
                {"description", New JsonObject From {{"type", "string"}}},
                {"searchPhrases", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {{"type", "string"}}},
                    {"maxItems", 8}
                }},
                {"outputSummary", New JsonObject From {{"type", "string"}}},
                {"filterSummary", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("title", "description", "searchPhrases", "outputSummary", "filterSummary")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for arranging numbered saved-example candidates for display. It holds a
    ''' presentation mode, a reason from a fixed set, the selected candidate numbers, up to nine
    ''' categories, and a clarifying question. Each category has a label, a summary and its own
    ''' candidate numbers.
    ''' </summary>
    Friend Shared Function BuildSavedExampleCatalogClassificationSchema() As JsonObject
        ' Candidate numbers are integers with minimum 1, so numbering counts from one and 0 or -2
        ' fails. The schema sets no upper limit, and it does not stop a number from repeating
        ' within a list or across categories. It also does not compare numbers with the real
        ' candidate count.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"presentationMode", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("single_best_match", "direct_choices", "category_browse", "mixed", "clarify")}
                }},
                {"selectionReason", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("exact_title_match", "near_title_match", "topical_search", "broad_catalog", "ambiguous")}
                }},
                {"selectedCandidateNumbers", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {
                        {"type", "integer"},
                        {"minimum", 1}
                    }}
                }},
                {"categories", New JsonObject From {
                    {"type", "array"},
                    {"maxItems", 9},
                    {"items", New JsonObject From {
                        {"type", "object"},
                        {"additionalProperties", False},
                        {"properties", New JsonObject From {
                            {"label", New JsonObject From {{"type", "string"}}},
                            {"summary", New JsonObject From {{"type", "string"}}},
                            {"candidateNumbers", New JsonObject From {
                                {"type", "array"},
                                {"items", New JsonObject From {
                                    {"type", "integer"},
                                    {"minimum", 1}
                                }}
                            }}
                        }},
                        {"required", New JsonArray("label", "summary", "candidateNumbers")}
                    }}
                }},
                {"clarifyingQuestion", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("presentationMode", "selectionReason", "selectedCandidateNumbers", "categories", "clarifyingQuestion")}
        }
    End Function

    ''' <summary>
    ''' Returns a new array-of-strings fragment on every call. Each use site calls it again rather
    ''' than sharing one instance, because a JsonNode can have only one parent and a shared instance
    ''' would throw when attached a second time.
    ''' </summary>
    Private Shared Function BuildStringArraySchema() As JsonObject
        Return New JsonObject From {{"type", "array"}, {"items", New JsonObject From {{"type", "string"}}}}
    End Function

    ''' <summary>
    ''' Builds the schema for turning a request into a lookup concept: the concept, a summary, and a
    ''' list of terms. Each term carries spelling variants, a scope to match in (description,
    ''' column_name, table_name or any), a match class, and a required flag. All five term
    ''' properties must be present.
    ''' </summary>
    Friend Shared Function BuildSchemaLookupConceptSchema() As JsonObject
        ' Here matchClass takes exact, variant or related, a different set from the exact, alias
        ' and semantic of the intent schema's schemaLookupTerms. matchScope lists the same four
        ' scopes in another order. variants is written inline and has the same shape that
        ' BuildStringArraySchema produces.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"concept", New JsonObject From {{"type", "string"}}},
                {"terms", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {
                        {"type", "object"},
                        {"additionalProperties", False},
                        {"properties", New JsonObject From {
                            {"term", New JsonObject From {{"type", "string"}}},
                            {"variants", New JsonObject From {{"type", "array"}, {"items", New JsonObject From {{"type", "string"}}}}},
                            {"matchScope", New JsonObject From {
                                {"type", "string"},
                                {"enum", New JsonArray("description", "column_name", "table_name", "any")}
                            }},
                            {"matchClass", New JsonObject From {
                                {"type", "string"},
                                {"enum", New JsonArray("exact", "variant", "related")}
                            }},
                            {"required", New JsonObject From {{"type", "boolean"}}}
                        }},
                        {"required", New JsonArray("term", "variants", "matchScope", "matchClass", "required")}
                    }}
                }},
                {"summary", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("concept", "terms", "summary")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for planning which schema metadata to fetch: a retrieval mode, the kind of
    ''' result wanted, named tables, whether to include columns and relationships, how columns are
    ''' chosen, and a summary. retrievalMode and requestedResultKind use the same value sets as
    ''' schemaRetrievalMode and schemaRequestedResultKind in the intent schema.
    ''' </summary>
    Friend Shared Function BuildSchemaLookupRetrievalPlanSchema() As JsonObject
        ' columnSelectionMode here has no empty-string member, unlike the intent schema's
        ' schemaColumnSelectionMode. A plan must therefore choose all or matching_terms even when
        ' includeColumns is False, because the field is required either way.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"retrievalMode", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("concept", "table_inventory", "table_columns", "relationships", "table_and_relationships")}
                }},
                {"requestedResultKind", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("table_names", "table_owners", "columns", "relationships", "mixed")}
                }},
                {"tableNames", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {{"type", "string"}}}
                }},
                {"includeColumns", New JsonObject From {{"type", "boolean"}}},
                {"includeRelationships", New JsonObject From {{"type", "boolean"}}},
                {"columnSelectionMode", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("all", "matching_terms")}
                }},
                {"summary", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("retrievalMode", "requestedResultKind", "tableNames", "includeColumns", "includeRelationships", "columnSelectionMode", "summary")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for a query plan. It holds text strategies for joins, filters and output
    ''' shape, the same eight evidence lists that the intent schema carries, one decision per
    ''' existing output, and a clarification question.
    ''' </summary>
    Friend Shared Function BuildPlannerSchema() As JsonObject
        ' All seven properties of a currentOutputDecisions item are required whatever the action.
        ' An item whose action is retain or remove still supplies both the source and target table
        ' keys and column names, possibly as empty strings. Actions are limited to retain, group,
        ' aggregate, remove and replace.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"summary", New JsonObject From {{"type", "string"}}},
                {"joinStrategy", New JsonObject From {{"type", "string"}}},
                {"filterStrategy", New JsonObject From {{"type", "string"}}},
                {"outputShape", New JsonObject From {{"type", "string"}}},
                {"evidenceFields", BuildStringArraySchema()},
                {"evidenceTables", BuildStringArraySchema()},
                {"evidenceFilters", BuildStringArraySchema()},
                {"evidenceOutputs", BuildStringArraySchema()},
                {"evidenceJoins", BuildStringArraySchema()},
                {"evidenceCurrentSqlDependencies", BuildStringArraySchema()},
                {"evidenceSelectedExamples", BuildStringArraySchema()},
                {"evidenceRepairNeeds", BuildStringArraySchema()},
                {"currentOutputDecisions", New JsonObject From {
                    {"type", "array"},
                    {"items", New JsonObject From {
                        {"type", "object"},
                        {"additionalProperties", False},
                        {"properties", New JsonObject From {
                            {"outputName", New JsonObject From {{"type", "string"}}},
                            {"action", New JsonObject From {
                                {"type", "string"},
                                {"enum", New JsonArray("retain", "group", "aggregate", "remove", "replace")}
                            }},
                            {"sourceTableKey", New JsonObject From {{"type", "string"}}},
                            {"sourceColumnName", New JsonObject From {{"type", "string"}}},
                            {"targetTableKey", New JsonObject From {{"type", "string"}}},
                            {"targetColumnName", New JsonObject From {{"type", "string"}}},
                            {"latestTurnEvidence", New JsonObject From {{"type", "string"}}}
                        }},
                        {"required", New JsonArray("outputName", "action", "sourceTableKey", "sourceColumnName", "targetTableKey", "targetColumnName", "latestTurnEvidence")}
                    }}
                }},
                {"clarificationQuestion", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("summary", "joinStrategy", "filterStrategy", "outputShape", "evidenceFields", "evidenceTables", "evidenceFilters", "evidenceOutputs", "evidenceJoins", "evidenceCurrentSqlDependencies", "evidenceSelectedExamples", "evidenceRepairNeeds", "currentOutputDecisions", "clarificationQuestion")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for weighing saved knowledge against live schema. It holds a knowledge
    ''' role (primary, supporting or none), the knowledge references selected, a schema role
    ''' (primary, validate, expand or not_needed), and a reason.
    ''' </summary>
    Friend Shared Function BuildReportKnowledgeSchema() As JsonObject
        ' The schema sets no relation between the two roles, so knowledgeRole none with schemaRole
        ' not_needed validates, and so does primary for both. selectedKnowledgeReferences may be
        ' empty whatever the role.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"knowledgeRole", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("primary", "supporting", "none")}
                }},
                {"selectedKnowledgeReferences", BuildStringArraySchema()},
                {"schemaRole", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("primary", "validate", "expand", "not_needed")}
                }},
                {"reason", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("knowledgeRole", "selectedKnowledgeReferences", "schemaRole", "reason")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for planning knowledge lookups. It holds searches, opened-report evidence
    ''' requests, the same schemaRole values as BuildReportKnowledgeSchema, and a reason. Each
    ''' search names a lane, its text, the concepts it requires, and a purpose. The two lanes are
    ''' the savedExampleSourceKind values of the intent schema without all.
    ''' </summary>
    Friend Shared Function BuildReportKnowledgeRetrievalPlanSchema() As JsonObject
        ' searches and openedReportEvidenceRequests are each capped at four, independently, so one
        ' plan can hold up to eight lookups in total. Both lists may be empty.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"searches", New JsonObject From {
                    {"type", "array"},
                    {"maxItems", 4},
                    {"items", New JsonObject From {
                        {"type", "object"},
                        {"additionalProperties", False},
                        {"properties", New JsonObject From {
                            {"lane", New JsonObject From {
                                {"type", "string"},
                                {"enum", New JsonArray("example_report", "successful_query")}
                            }},
                            {"searchText", New JsonObject From {{"type", "string"}}},
                            {"requiredConcepts", BuildStringArraySchema()},
                            {"purpose", New JsonObject From {{"type", "string"}}}
                        }},
                        {"required", New JsonArray("lane", "searchText", "requiredConcepts", "purpose")}
                    }}
                }},
                {"openedReportEvidenceRequests", BuildOpenedReportEvidenceRequestArraySchema()},
                {"schemaRole", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("primary", "validate", "expand", "not_needed")}
                }},
                {"reason", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("searches", "openedReportEvidenceRequests", "schemaRole", "reason")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for generated SQL: the statement, an explanation and a clarification
    ''' question, all strings and all required. A reply that asks a question instead of building
    ''' still carries sql, and one that builds still carries clarificationQuestion; either may be
    ''' empty.
    ''' </summary>
    Friend Shared Function BuildSqlBuilderSchema() As JsonObject
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"sql", New JsonObject From {{"type", "string"}}},
                {"explanation", New JsonObject From {{"type", "string"}}},
                {"clarificationQuestion", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("sql", "explanation", "clarificationQuestion")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for checking a change against the outputs the user asked for. It holds a
    ''' decision of approve, revise or clarify, a flag for whether the requested outputs are
    ''' preserved, a list of unauthorized changes, revision instructions, a clarification for the
    ''' user, and a reason.
    ''' </summary>
    Friend Shared Function BuildCurrentOutputContinuitySchema() As JsonObject
        ' The schema does not tie decision to the other fields. approve together with a non-empty
        ' unauthorizedChanges list, or with preservesRequestedOutputs set to False, still
        ' validates.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"decision", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("approve", "revise", "clarify")}
                }},
                {"preservesRequestedOutputs", New JsonObject From {{"type", "boolean"}}},
                {"unauthorizedChanges", BuildStringArraySchema()},
                {"revisionInstructions", New JsonObject From {{"type", "string"}}},
                {"userFacingClarification", New JsonObject From {{"type", "string"}}},
                {"reason", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("decision", "preservesRequestedOutputs", "unauthorizedChanges", "revisionInstructions", "userFacingClarification", "reason")}
        }
    End Function

    ''' <summary>
    ''' Builds the schema for reviewing a refusal or block. It holds one of five classifications,
    ''' one of five follow-up actions, an answer, and a rationale.
    ''' </summary>
    Friend Shared Function BuildRefusalReviewSchema() As JsonObject
        ' classification and action are independent enums, so all twenty-five pairings validate,
        ' for example tool_or_runtime_failure with apply.
        Return New JsonObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"properties", New JsonObject From {
                {"classification", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("true_safety_boundary", "false_positive_guard", "needs_repair", "needs_user_choice", "tool_or_runtime_failure")}
                }},
                {"action", New JsonObject From {
                    {"type", "string"},
                    {"enum", New JsonArray("apply", "repair_again", "preview_only", "ask_clarification", "hard_block")}
                }},
                {"answer", New JsonObject From {{"type", "string"}}},
                {"rationale", New JsonObject From {{"type", "string"}}}
            }},
            {"required", New JsonArray("classification", "action", "answer", "rationale")}
        }
    End Function

    ''' <summary>
    ''' Derives a schema name from a stage name. The result contains only lowercase ASCII letters,
    ''' digits and single inner underscores, or is a fixed default.
    ''' </summary>
    Friend Shared Function NormalizeSchemaName(ByVal stageName As String) As String
        ' Null is replaced by stage. Each run of characters outside ASCII letters and digits,
        ' including existing underscores and non-ASCII letters, becomes one underscore; the ends
        ' are then trimmed of underscores and the result is lowercased. For example, SQL Builder
        ' (v2) becomes SQL_Builder_v2_ and then sql_builder_v2, a__b becomes a_b, and Über becomes
        ' ber.
        Dim normalized As String = Regex.Replace(If(stageName, "stage"), "[^a-zA-Z0-9]+", "_").Trim("_"c).ToLowerInvariant()
        ' Input with no ASCII letter or digit, such as *** or only spaces, reduces to nothing
        ' after the trim and falls back to report_builder_stage.
        If String.IsNullOrWhiteSpace(normalized) Then Return "report_builder_stage"
        Return normalized
    End Function

End Class
