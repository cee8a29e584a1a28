''' <summary>
''' One progress report of a schema prewarm (loading the catalog and seeding its joins): the text
''' to show and, when IsWeighted, Progress as the finished fraction from 0 to 1.
''' </summary>
Friend NotInheritable Class SchemaPrewarmStatus

    Public Property Message As String = ""

    Public Property IsWeighted As Boolean

    Public Property Progress As Double

End Class
