Partial Public Class Settings
    ''' <summary>
    ''' When the Bridgit Home chat is closed, a new chat takes its place (True) or the selected
    ''' chat's saved history is shown again (False).
    ''' </summary>
    <System.ComponentModel.Category("Bridgit AI"), System.ComponentModel.DisplayName("Closed Chat Starts New Chat"), System.ComponentModel.DescriptionAttribute("When the Bridgit Home chat is closed, start a new chat instead of reopening the selected chat's history.")>
    Public Property ActiveChatDisappears As Boolean = True
End Class
