' Nested classes describe the JSON shape of an MDX query result for Newtonsoft.Json.
' MDXQueryResult is the root: it holds one Info header, an AxesInfo array and one Result. Result
' carries the Axes, each made of Tuple entries with their Member and MemberInfo arrays, plus a
' flat CellData array. None of the classes has logic; values bind by property name, or by a
' JsonProperty name where one is set.
Namespace PELLANIA.DeepSea
Public Class SeeQueryResults
#Region "Info"
    Class Info
        ''' <summary>
        ''' Error is a reserved word in Visual Basic, so the property is named _Error and the
        ''' attribute binds it to the JSON key "Error".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("Error")>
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
    Class AxesInfo
        ''' <summary>
        ''' Unlike the other _ID properties, this one has no "%ID" attribute, so Newtonsoft's
        ''' default name matching binds it to a key named "_ID".
        ''' </summary>
        Public Property _ID As String
        Public Property Text As String
    End Class
#End Region

#Region "Members"
    Class Member
        ''' <summary>
        ''' A key starting with "%" cannot be a Visual Basic identifier, so JsonProperty maps "%ID"
        ''' onto _ID; the tuple and cell classes below repeat this mapping.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("%ID")>
        Public Property _ID As String
        Public Property Name As String
    End Class

#End Region

#Region "Tuples"
    Class MemberInfo
        <Newtonsoft.Json.JsonProperty("%ID")>
        Public Property _ID As String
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
    Class Tuple
        <Newtonsoft.Json.JsonProperty("%ID")>
        Public Property _ID As String
        Public Property Members As Member()
        Public Property MemberInfo As MemberInfo()
    End Class

    Class TupleInfo
        <Newtonsoft.Json.JsonProperty("%ID")>
        Public Property _ID As String
        Public Property childSpec As String
    End Class

    Class Axis
        <Newtonsoft.Json.JsonProperty("%ID")>
        Public Property _ID As String

        Public Property Tuples As Tuple()
        Public Property TupleInfo As TupleInfo()
    End Class

    Class CellData
        <Newtonsoft.Json.JsonProperty("%ID")>
        Public Property _ID As String

        Public Property ValueLogical As String
        Public Property Format As String
        Public Property ValueFormatted As String
    End Class
#End Region

#Region "Result"
    Class Result
        Public Property Axes As Axis()
        Public Property CellData As CellData()
    End Class

#End Region

    Class MDXQueryResult
        Public Property Info As Info
        Public Property AxesInfo As AxesInfo()
        Public Property Result As Result
    End Class
End Class
End Namespace
