Imports System.Net.Http

''' <summary>The outcome of a health issue's action: a status message, or the item to open.</summary>
Public NotInheritable Class ReportBuilderKnowledgeSelectionResult
    Public Property Message As String = ""
    Public Property ShouldOpenItem As Boolean
End Class
