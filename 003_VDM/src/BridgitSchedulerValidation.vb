' Holds a scheduler validation result: readiness, needed input, issues, warnings, and three flags
' that start False for SQL execution, email and scheduling.
Option Strict On
Option Explicit On
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitSchedulerValidation
Public Property JobId As String
Public Property ExpectedRevision As String
Public Property ReadyToSave As Boolean
Public Property NeedsInput As Boolean
Public Property Issues As New List(Of Object)()
Public Property Warnings As New List(Of String)()
Public Property SqlExecuted As Boolean = False
Public Property EmailSent As Boolean = False
Public Property Scheduled As Boolean = False
End Class
