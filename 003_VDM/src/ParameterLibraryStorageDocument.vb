Imports Newtonsoft.Json

''' <summary>
''' The parameter library file as VDMMain reads and writes it: the category paths and, per category
''' path, its parameters. The revision belongs to the store snapshot and is not written to the JSON.
''' </summary>
Friend NotInheritable Class ParameterLibraryStorageDocument
    Public Property Categories As List(Of String)
    Public Property Parameters As Dictionary(Of String, List(Of ViewParameter))
    <JsonIgnore>
    Public Property Revision As String
End Class
