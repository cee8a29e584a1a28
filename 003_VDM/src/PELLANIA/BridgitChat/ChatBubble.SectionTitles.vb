Namespace PELLANIA.BridgitChat
Partial Public Class ChatBubble

    ''' <summary>
    ''' Section titles an assistant reply starts its lines with: the Markdown heading of a section,
    ''' and the bold label a sub-process writes when its output is passed on.
    ''' </summary>
    Private Const ChatThoughtsTitle As String = "### Thoughts"
    Private Const ChatThoughtsTitleSubProcessOut As String = "**Thoughts:**"
    Private Const ChatReferencesTitle As String = "### References"
    Private Const ChatReferencesTitleSubProcessOut As String = "**References:**"
    Private Const ChatSuggestionsTitle As String = "### Suggestions"
    Private Const ChatSuggestionsTitleSubProcessOut As String = "**Suggestions:**"
    Private Const ChatDataTitle As String = "### Data"
    Private Const ChatDataTitleSubProcessOut As String = "**Data:**"

End Class
End Namespace
