Partial Public Class CurrentInfo

    Private m_HtmlTextID As Integer

    ''' <summary>
    ''' Draws the next id (1, 2, ...) for a script injected into a viewer's HTML, so no two
    ''' injections share one.
    ''' </summary>
    Public Function IncrementHtmlTextID() As Integer
        Return Threading.Interlocked.Increment(m_HtmlTextID)
    End Function

End Class
