' Declares two Friend types inside the ReportBuilderService module that carry data for intent
' normalization. The first is a holder of eight delegates plus a feature-flags object. Each of its
' properties only stores and returns what a caller assigns, so the holder runs no logic itself.
' Any delegate left unset stays Nothing, and a caller must assign it before invoking it. The
' second type is a result record of string fields with fixed defaults. A new instance therefore
' describes a request that resolved to "answer" with no routing override recorded.
Namespace VDM.Modules.ReportBuilder
Partial Public Module ReportBuilderService

    ''' <summary>
    ''' Packages the operations as replaceable delegates rather than direct calls, so whoever builds
    ''' this object decides what each step does. Being Friend and NotInheritable, it can only be
    ''' created inside this assembly and cannot be subclassed to change how the properties store
    ''' values.
    ''' </summary>
    Friend NotInheritable Class ReportBuilderIntentNormalizationCallbacks
        ''' <summary>
        ''' These two Boolean-returning delegates and the String-returning slash-command one below
        ''' all take the same (context, payload) pair. That lets all three be evaluated against one
        ''' request without any extra arguments.
        ''' </summary>
        Private _NormalizeSavedExampleNumberReferenceRouting As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
        Private _NormalizeLatestTurnFilterRouting As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
        ''' <summary>
        ''' Unlike its neighbours, this field holds a plain object rather than a delegate; it
        ''' remains Nothing until a caller assigns it.
        ''' </summary>
        Private _FeatureFlags As ReportBuilderFeatureFlags
        Private _NormalizeSlashCommandRouting As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, String)
        ''' <summary>
        ''' This delegate and the next both take the context plus a string and return a string.
        ''' Because the shapes match, the output of one can be passed straight in as the input of
        ''' the other.
        ''' </summary>
        Private _NormalizeIntent As System.Func(Of ReportBuilderRequestContext, String, String)
        Private _NormalizeEffectiveUserRequest As System.Func(Of ReportBuilderRequestContext, String, String)
        ''' <summary>
        ''' Accepts any sequence but returns a concrete List, so a caller may pass an array or a
        ''' query and get back something it can index or add to.
        ''' </summary>
        Private _NormalizeVdmParameterValues As System.Func(Of System.Collections.Generic.IEnumerable(Of VdmParameterValuePayload), System.Collections.Generic.List(Of VdmParameterValuePayload))
        ''' <summary>
        ''' The only delegate here that receives no request context; it maps one string to another
        ''' in isolation.
        ''' </summary>
        Private _NormalizeSavedExampleMode As System.Func(Of String, String)
        ''' <summary>
        ''' An Action returns nothing, so any effect it has can only come through the context object
        ''' it is handed.
        ''' </summary>
        Private _ClearPendingAssistantOffer As System.Action(Of ReportBuilderRequestContext)

        Friend Property NormalizeSavedExampleNumberReferenceRouting As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
            Get
                Return _NormalizeSavedExampleNumberReferenceRouting
            End Get
            Set(value As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean))
                _NormalizeSavedExampleNumberReferenceRouting = value
            End Set
        End Property

        Friend Property NormalizeLatestTurnFilterRouting As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean)
            Get
                Return _NormalizeLatestTurnFilterRouting
            End Get
            Set(value As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, Boolean))
                _NormalizeLatestTurnFilterRouting = value
            End Set
        End Property

        Friend Property FeatureFlags As ReportBuilderFeatureFlags
            Get
                Return _FeatureFlags
            End Get
            Set(value As ReportBuilderFeatureFlags)
                _FeatureFlags = value
            End Set
        End Property

        Friend Property NormalizeSlashCommandRouting As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, String)
            Get
                Return _NormalizeSlashCommandRouting
            End Get
            Set(value As System.Func(Of ReportBuilderRequestContext, IntentAgentPayload, String))
                _NormalizeSlashCommandRouting = value
            End Set
        End Property

        Friend Property NormalizeIntent As System.Func(Of ReportBuilderRequestContext, String, String)
            Get
                Return _NormalizeIntent
            End Get
            Set(value As System.Func(Of ReportBuilderRequestContext, String, String))
                _NormalizeIntent = value
            End Set
        End Property

        Friend Property NormalizeEffectiveUserRequest As System.Func(Of ReportBuilderRequestContext, String, String)
            Get
                Return _NormalizeEffectiveUserRequest
            End Get
            Set(value As System.Func(Of ReportBuilderRequestContext, String, String))
                _NormalizeEffectiveUserRequest = value
            End Set
        End Property

        Friend Property NormalizeVdmParameterValues As System.Func(Of System.Collections.Generic.IEnumerable(Of VdmParameterValuePayload), System.Collections.Generic.List(Of VdmParameterValuePayload))
            Get
                Return _NormalizeVdmParameterValues
            End Get
            Set(value As System.Func(Of System.Collections.Generic.IEnumerable(Of VdmParameterValuePayload), System.Collections.Generic.List(Of VdmParameterValuePayload)))
                _NormalizeVdmParameterValues = value
            End Set
        End Property

        Friend Property NormalizeSavedExampleMode As System.Func(Of String, String)
            Get
                Return _NormalizeSavedExampleMode
            End Get
            Set(value As System.Func(Of String, String))
                _NormalizeSavedExampleMode = value
            End Set
        End Property

        Friend Property ClearPendingAssistantOffer As System.Action(Of ReportBuilderRequestContext)
            Get
                Return _ClearPendingAssistantOffer
            End Get
            Set(value As System.Action(Of ReportBuilderRequestContext))
                _ClearPendingAssistantOffer = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Each override field starts as an empty string rather than Nothing, so readers can compare or
    ''' measure it without first guarding against null.
    ''' </summary>
    Friend NotInheritable Class ReportBuilderIntentNormalizationResult
        Friend Property RoutingOverrideReason As String = ""
        Friend Property RoutingOverrideKind As String = ""
        Friend Property RoutingOverrideCoverageTag As String = ""
        Friend Property SuppressedModelFallbackReasonCode As String = ""
        ''' <summary>
        ''' With nothing overwritten, the intent defaults to "answer". For example, a freshly
        ''' created instance reports intent "answer" and four empty strings.
        ''' </summary>
        Friend Property ResolvedIntent As String = "answer"
    End Class

End Module
End Namespace
