' Plain data holders for a maintenance pass: a report carries a changed flag and a list of issues,
' and each issue names an area, an item, a reason code, detail text and a suggested action.
Imports System.Collections.Generic

Friend NotInheritable Class KnowledgeMaintenanceReport

    Public Property Changed As Boolean

    Public Property Issues As New List(Of KnowledgeMaintenanceIssue)()

End Class

Friend NotInheritable Class KnowledgeMaintenanceIssue

    Public Property Area As String = ""

    Public Property ItemId As String = ""

    Public Property ItemName As String = ""

    Public Property ReasonCode As String = ""

    Public Property Detail As String = ""

    Public Property SuggestedAction As String = "open_item"

    Public Property IsDefinitive As Boolean

End Class
