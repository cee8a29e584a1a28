' Two immutable result holders: a web search answer with its list of sources, and a source made of
' a title and URL. Constructors store their arguments as given, including Nothing, with no checks.
Imports System.ComponentModel
Imports Microsoft.Extensions.AI
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitWebSearchSource
    Friend ReadOnly Property Title As String
    Friend ReadOnly Property Url As String
    Friend Sub New(title As String, url As String)
        Me.Title = title
        Me.Url = url
    End Sub
End Class

Friend NotInheritable Class BridgitWebSearchResult
    Friend ReadOnly Property Answer As String
    Friend ReadOnly Property Sources As IReadOnlyList(Of BridgitWebSearchSource)
    Friend Sub New(answer As String, sources As IReadOnlyList(Of BridgitWebSearchSource))
        Me.Answer = answer
        Me.Sources = sources
    End Sub
End Class
