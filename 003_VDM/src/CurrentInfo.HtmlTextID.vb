Partial Public Class CurrentInfo
    Private m_HtmlTextID As Integer

    ''' <summary>
    ''' The next number for a script injected into a chat page, so no two injected scripts share a
    ''' key. Safe to call from any thread.
    ''' </summary>
    Public Function IncrementHtmlTextID() As Integer
        Return Threading.Interlocked.Increment(m_HtmlTextID)
    End Function
End Class
