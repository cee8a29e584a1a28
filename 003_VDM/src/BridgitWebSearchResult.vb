''' <summary>
''' Hold a web-search answer and its list of titled source links in read-only properties that are
''' set only by the constructors.
''' </summary>
Friend NotInheritable Class BridgitWebSearchSource

	Friend ReadOnly Property Title As String
	Friend ReadOnly Property Url As String

	Friend Sub New(title As String, url As String)
		_Title = title
		_Url = url
	End Sub
End Class

Friend NotInheritable Class BridgitWebSearchResult

	Friend ReadOnly Property Answer As String
	Friend ReadOnly Property Sources As IReadOnlyList(Of BridgitWebSearchSource)

	Friend Sub New(answer As String, sources As IReadOnlyList(Of BridgitWebSearchSource))
		_Answer = answer
		_Sources = sources
	End Sub
End Class
