' Declares two data holders for intent override policy entries: a definition keyed by a reason
' code, and a flat audit row that mirrors it but holds the kind as text and adds two coverage
' flags. Neither class contains logic.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' String properties start as empty strings rather than Nothing. IsRegistered starts True, so a new
''' definition counts as registered unless it is set to False.
''' </summary>
Friend NotInheritable Class ReportBuilderIntentOverrideDefinition
    Friend Property ReasonCode As String = ""
    Friend Property Kind As ReportBuilderIntentOverrideKind
    Friend Property Description As String = ""
    ''' <summary>
    ''' Each instance gets its own list, so adding fields to one definition never changes another.
    ''' </summary>
    Friend Property AllowedPayloadFields As New List(Of String)
    Friend Property RequiredContextState As String = ""
    Friend Property EvalCoverageTag As String = ""
    Friend Property OwnerCategory As String = ""
    Friend Property PlannedRemovalCondition As String = ""
    Friend Property IsRegistered As Boolean = True
    Friend Property ExpectedPendingStateTarget As String = ""
    ''' <summary>
    ''' Nothing here means no expectation is set, which is distinct from False.
    ''' </summary>
    Friend Property ExpectedIsReplyToPendingQuestion As Boolean?
    Friend Property ExpectedRequiresSchemaLookup As Boolean?
    Friend Property ExpectedUserCorrectionTarget As String = ""
    Friend Property ExpectedSavedExampleReferenceKind As String = ""
    Friend Property ExpectedCurrentSqlEditKind As String = ""
    Friend Property ExpectedSafetyDecisionIntent As String = ""
End Class

''' <summary>
''' Unlike the definition, this row has no IsRegistered property.
''' </summary>
Friend NotInheritable Class ReportBuilderIntentOverrideAuditRow
    Public Property ReasonCode As String = ""
    Public Property Kind As String = ""
    Public Property Description As String = ""
    Public Property AllowedPayloadFields As New List(Of String)
    Public Property RequiredContextState As String = ""
    Public Property EvalCoverageTag As String = ""
    Public Property OwnerCategory As String = ""
    Public Property PlannedRemovalCondition As String = ""
    ''' <summary>
    ''' Both flags default to False, and nothing in this class derives them from EvalCoverageTag.
    ''' </summary>
    Public Property HasCoverageTag As Boolean
    Public Property RequiresCoverage As Boolean
    Public Property ExpectedPendingStateTarget As String = ""
    Public Property ExpectedIsReplyToPendingQuestion As Boolean?
    Public Property ExpectedRequiresSchemaLookup As Boolean?
    Public Property ExpectedUserCorrectionTarget As String = ""
    Public Property ExpectedSavedExampleReferenceKind As String = ""
    Public Property ExpectedCurrentSqlEditKind As String = ""
    Public Property ExpectedSafetyDecisionIntent As String = ""
End Class
