' Newtonsoft.Json shapes for three responses, covering cubes, dimension filters and measures. Each
' has an Info block, a Result holding an array, and a class string.
Imports Newtonsoft.Json

Module SeeCubes
    Public Class Info
        ''' <summary>
        ''' JsonProperty binds the JSON key "Error" to _Error, and the key "class" is bound to
        ''' _class the same way further down.
        ''' </summary>
        <JsonProperty("Error")>
        Public Property _Error As String
        Public Property Type As String
        Public Property BaseCube As String
    End Class

    Public Class Cube
        Public Property name As String
        Public Property displayName As String
        ''' <summary>
        ''' lastModified stays as raw text; nothing here parses it into a date.
        ''' </summary>
        Public Property lastModified As String
        Public Property type As String
    End Class

    Public Class Result
        Public Property Cubes As Cube()
    End Class

    Public Class Cubes
        Public Property Info As Info
        Public Property Result As Result
        <JsonProperty("class")>
        Public Property _class As String
    End Class
End Module

Module SeeDimensions
    Public Class Info
        <JsonProperty("Error")>
        Public Property _Error As String
        Public Property DataSource As String
        Public Property DataSourceType As String
    End Class

    Public Class Filter
        Public Property caption As String
        Public Property value As String
        Public Property type As String
    End Class

    Public Class Result
        ''' <summary>
        ''' Filters holds caption, value and type triples as plain strings.
        ''' </summary>
        Public Property Filters As Filter()
    End Class

    Public Class Dimensions
        Public Property Info As Info
        Public Property Result As Result
        <JsonProperty("class")>
        Public Property _class As String
    End Class
End Module

''' <summary>
''' A NotInheritable class rather than a module, so its nested types are reached as
''' SeeMeasures.Measure and the like.
''' </summary>
NotInheritable Class SeeMeasures
    Public Class Info
        <JsonProperty("Error")>
        Public Property _Error As String
        Public Property BaseCube As String
        ''' <summary>
        ''' SkipCalculated, like hidden below, is an Integer, so the JSON must carry a number there.
        ''' </summary>
        Public Property SkipCalculated As Integer
    End Class

    Public Class Measure
        Public Property name As String
        Public Property caption As String
        Public Property type As String
        Public Property hidden As Integer
        Public Property factName As String
    End Class

    Public Class Result
        Public Property Measures As Measure()
    End Class

    Public Class Measures
        Public Property Info As Info
        Public Property Result As Result
        <JsonProperty("class")>
        Public Property _class As String
    End Class
End Class
