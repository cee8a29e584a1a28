''' <summary>
''' The variable filter library file as VDMMain reads and writes it: the category paths and, per
''' category path, its filters.
''' </summary>
Friend NotInheritable Class VariableFilterLibraryStorageDocument
    Public Property Categories As List(Of String)
    Public Property Filters As Dictionary(Of String, List(Of VDMVariableFilter))
End Class
