' Property classes for a request and its reply, mapped to JSON by Newtonsoft.Json; the request
' adds a logprobs count.
Imports System.Text.Json
Imports System.Net.Http
Imports Newtonsoft.Json

Public Class NQLContentFilterParameter
    Public Property model As String
    Public Property prompt As String
    Public Property user As String
    Public Property temperature As Decimal
    Public Property max_tokens As Integer
    Public Property top_p As Decimal
    Public Property logprobs As Integer
End Class

Public Class NQLContentFilterResult
    Public Property id As String
    ''' <summary>
    ''' Object is a Visual Basic keyword, hence _object mapped back to "object".
    ''' </summary>
    <JsonProperty(PropertyName:="object")>
    Public Property _object As String
    Public Property created As Integer
    Public Property model As String
    Public Property choices As List(Of Choice)
End Class
