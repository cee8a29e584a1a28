''' <summary>
''' A search of the parameter library made by Bridgit's view-parameter tools for one view: the
''' text, what kind of entries and which area to search, how many to return, and whether their
''' content comes back too.
''' </summary>
Friend NotInheritable Class BridgitLibrarySearchRequest
    Friend Property ViewName As String
    Friend Property SearchText As String
    Friend Property SearchType As String
    Friend Property Area As String
    Friend Property Limit As Integer
    Friend Property IncludeContent As Boolean
End Class
