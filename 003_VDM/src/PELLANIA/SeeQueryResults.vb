' Plain data classes that Newtonsoft.Json fills from a JSON MDX query response, with no logic of
' their own. MDXQueryResult is the root: Info carries the query's status and metadata, AxesInfo
' lists the axes, and Result holds the axes with their tuples and members, plus the cell values.
Imports Newtonsoft.Json

Namespace PELLANIA
Public Class SeeQueryResults

    Public Class Info

        ''' <summary>
        ''' The attribute binds the JSON key "Error" to the underscore-prefixed property, so the
        ''' JSON name and the property name differ.
        ''' </summary>
        <JsonProperty("Error")>
        Public Property _Error As String
        Public Property TimeStamp As String
        Public Property ResultsComplete As Integer
        Public Property PendingResults As Integer
        Public Property MDXText As String
        Public Property QueryKey As String
        Public Property CubeKey As String
        Public Property QueryID As String
        Public Property Cube As String
        Public Property Pivot As String
        Public Property QueryType As String
        Public Property ListingSource As String
        Public Property ColCount As Integer
        Public Property RowCount As Integer
    End Class

    Public Class AxesInfo
        ''' <summary>
        ''' There is no JsonProperty attribute here, so this property binds by its own name "_ID",
        ''' not to the "%ID" key that the other classes map.
        ''' </summary>
        Public Property _ID As String
        Public Property Text As String
    End Class

    Public Class Member
        ''' <summary>
        ''' A "%ID" key cannot be spelled as a VB identifier, so the attribute maps it onto _ID.
        ''' </summary>
        <JsonProperty("%ID")>
        Public Property _ID As String
        Public Property Name As String
    End Class

    Public Class MemberInfo
        <JsonProperty("%ID")>
        Public Property _ID As String
        ''' <summary>
        ''' Lower-case names such as nodeNo still bind, because Newtonsoft matches property names
        ''' without regard to case when deserializing.
        ''' </summary>
        Public Property nodeNo As Integer
        Public Property text As String
        Public Property dimName As String
        Public Property hierName As String
        Public Property levelName As String
        Public Property memberKey As String
        Public Property dimNo As String
        Public Property hierNo As String
        Public Property levelNo As String
        Public Property aggregate As String
        Public Property orSpec As String
    End Class

    Public Class Tuple
        <JsonProperty("%ID")>
        Public Property _ID As String
        Public Property Members As Member()
        Public Property MemberInfo As MemberInfo()
    End Class

    Public Class TupleInfo
        <JsonProperty("%ID")>
        Public Property _ID As String
        Public Property childSpec As String
    End Class

    Public Class Axis
        <JsonProperty("%ID")>
        Public Property _ID As String
        Public Property Tuples As Tuple()
        Public Property TupleInfo As TupleInfo()
    End Class

    Public Class CellData
        <JsonProperty("%ID")>
        Public Property _ID As String
        Public Property ValueLogical As String
        Public Property Format As String
        Public Property ValueFormatted As String

    End Class

    Public Class Result
        Public Property Axes As Axis()
        Public Property CellData As CellData()
    End Class

    Public Class MDXQueryResult
        Public Property Info As Info
        Public Property AxesInfo As AxesInfo()
        Public Property Result As Result
    End Class

End Class
End Namespace
