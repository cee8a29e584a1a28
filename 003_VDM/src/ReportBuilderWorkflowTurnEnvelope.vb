Option Strict Off
Option Explicit On

' Public workflow-turn envelope consumed by model-facing turn directives.
' Revision-owning actions such as edit_model replace OriginalUserText,
' advance UserRequestRevision, and should normally leave EffectiveUserRequest
' empty. Continuation actions such as run_report and alter_output keep
' OriginalUserText stable and put the current normalized instruction in
' EffectiveUserRequest.
Friend NotInheritable Class ReportBuilderWorkflowTurnEnvelope

    ' Entry channel for the user instruction.
    ' "typed" means a normal Reports-tab turn. "voice" means a voice handoff
    ' into the Reports tab and may affect phrasing around input/output, but
    ' it does not change whether edit_model or run_report/alter_output should
    ' own the turn.
    Public Property InteractionMode As String = "typed"

    ' Transport shape of the turn.
    ' "user_message" is a normal conversational instruction.
    ' "prune_reference" implements a prompt that references model elements by
    ' quoted name and instructs the LLM to call the corresponding remove/prune tools or edit the current report
    ' Keep this field separate from workflow action. The action says what the
    ' workflow wants to do; the input kind says what shape the turn takes.
    ' "simulated_prompt" implements action to make changes to the report builder model
    ' using tool calls within a context-aware LLM session
    Public Property InputKind As String = "user_message"

    ' Stable user-facing wording for this conversation phase.
    ' First edit_model turn seeds this with the current user message.
    ' Later revision-owning edit_model turns replace this value with the
    ' revised user request. Low-risk continuation actions such as run_report
    ' and alter_output normally keep OriginalUserText stable across internal
    ' phases and instead place the current normalized instruction into
    ' EffectiveUserRequest.
    Public Property OriginalUserText As String = ""

    ' Deterministic effective instruction for the internal turn.
    ' For edit_model continuation this usually carries the latest revised
    ' request text. For run_report/alter_output this usually carries the
    ' current report instruction, correction, or low-risk report request.
    Public Property EffectiveUserRequest As String = ""

    ' Original utterance for voice-originated turns only.
    ' Typed turns leave this empty or absent.
    ' This should preserve the literal spoken text when the voice flow
    ' handed work off into the Reports tab so coordinator-side phrasing can
    ' react to the fact that the intent originated by voice, while the actual
    ' semantic request is still carried in OriginalUserText/EffectiveUserRequest.
    Public Property OriginalSpokenUserRequest As String = ""

    ' Monotonic revision counter for OriginalUserText within this workflow
    ' conversation scope. Increment it only when the user's original/root
    ' request has truly changed. Continuation actions such as run_report and
    ' alter_output should not increase revision merely because the current
    ' model changed.
    Public Property UserRequestRevision As Long

    ' Explicit availability flags for the built/current model side.
    ' CurrentReportAvailable means the current branch still has a report that
    ' can be altered further through alter_output.
    ' LatestVisibleResultAvailable distinguishes visible user-result stability
    ' from current build/editing state.
    Public Property CurrentReportAvailable As Boolean

    ''' <summary>
    ''' Both flags default to False, so a new envelope reports no current report and no visible
    ''' result until the caller sets them. They are separate properties, so one can be True while
    ''' the other is False.
    ''' </summary>
    Public Property LatestVisibleResultAvailable As Boolean

    ' Boundary metadata of the turn.
    ' HandoffKind identifies how this turn reached its current target and is
    ' only meaningful when present; empty string means no explicit handoff kind.
    ' RunTarget identifies where the active work should execute.
    ' ContextDependency identifies whether the turn depends on root/current
    ' semantics and what kind of confirmation or anchoring is needed.
    ' WorkflowAction remains the coordinator decision: edit_model, run_report,
    ' alter_output, answer, ask_clarify, or none.
    Public Property HandoffKind As String = ""

    ''' <summary>
    ''' Defaults to empty, like HandoffKind. Nothing here checks the value against a fixed set of
    ''' targets.
    ''' </summary>
    Public Property RunTarget As String = ""

    ''' <summary>
    ''' Starts empty and is not validated here, so an unset dependency and a deliberately empty one
    ''' look the same.
    ''' </summary>
    Public Property ContextDependency As String = ""

    ''' <summary>
    ''' Starts as "none", so an envelope whose action is never assigned asks for no workflow work.
    ''' The string is not checked against the listed actions, so a misspelt action passes through
    ''' unchanged.
    ''' </summary>
    Public Property WorkflowAction As String = "none"

    ' Thin current-output reference list.
    ' This is how low-risk continuation turns should discover what visible or
    ' built output items exist now. The values are logical all-available refs,
    ' not just the subset currently visible in the grid, so hidden-but-current
    ' outputs remain referenceable.
    Public Property CurrentOutputReferences As List(Of String) = New List(Of String)

End Class
