' Render review result holding an approval flag, plus issues and observations that default to
' empty rather than null.
Imports System.Collections.Generic

Friend Class VisualizeDesignerRenderReviewContract
    Public Property approved As Boolean

    Public Property issues As List(Of String) = New List(Of String)

    Public Property observations As String = ""
End Class
