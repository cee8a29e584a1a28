''' <summary>
''' Holds a revision string, an XML document, and a row list that starts empty, each row being a
''' name-to-value dictionary.
''' </summary>
Friend NotInheritable Class VdmMcpCalendarSnapshot
	Friend Revision As String
	Friend Xml As XDocument
	Friend Rows As New List(Of Dictionary(Of String, Object))()
End Class
