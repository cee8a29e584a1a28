' Plain property classes that Newtonsoft.Json maps to and from JSON: NQLParameter holds the
' settings sent with a text-generation request, while NQLResult, Logprobs and TopLogprob hold the
' reply data.
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Net.Http
Imports Newtonsoft.Json

Public Class NQLParameter
    Public Property model As String
    Public Property prompt As String
    Public Property user As String
    Public Property temperature As Decimal
    Public Property max_tokens As Integer
    Public Property top_p As Decimal
    Public Property frequency_penalty As Decimal
    Public Property presence_penalty As Decimal
    Public Property best_of As Integer
    Public Property n As Integer
    ''' <summary>
    ''' Stop is a Visual Basic keyword, so the property is named _stop and this attribute restores
    ''' the JSON key "stop"; only Newtonsoft.Json reads this attribute.
    ''' </summary>
    <JsonProperty(PropertyName:="stop")>
    Public Property _stop As List(Of String)
End Class

Public Class TopLogprob
    Public Property _1 As Double
    Public Property _2 As Double
    Public Property _00 As Double
    ''' <summary>
    ''' The mapped key begins with a space, which keeps it apart from the default key "_0".
    ''' </summary>
    <JsonProperty(PropertyName:=" 0")>
    Public Property _0 As Double
End Class


Public Class Logprobs
    Public Property tokens As List(Of String)
    Public Property token_logprobs As List(Of Double)
    Public Property top_logprobs As List(Of TopLogprob)
    Public Property text_offset As List(Of Integer)
End Class


Public Class NQLResult
    Public Property id As String
    <JsonProperty(PropertyName:="object")>
    Public Property _object As String
    Public Property created As String
    Public Property model As String
    Public Property choices As List(Of NQLChoices)
End Class
