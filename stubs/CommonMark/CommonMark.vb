' Stands in for CommonMark.NET's CommonMarkConverter (not served): Markdig turns the Markdown into HTML.
Namespace CommonMark
    Public NotInheritable Class CommonMarkConverter
        Public Shared Function Convert(source As String) As String
            Return Markdig.Markdown.ToHtml(source)
        End Function
    End Class
End Namespace
