' Defines the shapes that Newtonsoft.Json maps to and from JSON for text-completion requests and
' their results. NQLContentFilterParameter and NQLParameter are sent as requests.
' NQLContentFilterResult reads replies through Choice, Logprobs and TopLogprob, while NQLResult
' reads them through NQLChoices. JsonProperty attributes bind JSON keys that can't be written as
' these identifiers.
Imports Newtonsoft.Json

Namespace VDM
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
    ''' The attribute binds the JSON key "object" to _object.
    ''' </summary>
    <JsonProperty(PropertyName:="object")>
    Public Property _object As String
    ''' <summary>
    ''' Must fit in an Int32, unlike NQLResult.created, which takes the value as a string.
    ''' </summary>
    Public Property created As Integer
    Public Property model As String
    Public Property choices As List(Of Choice)
End Class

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
    <JsonProperty(PropertyName:="stop")>
    Public Property _stop As List(Of String)
End Class

Public Class Choice
    Public Property text As String
    Public Property index As Integer
    Public Property logprobs As Logprobs
    Public Property finish_reason As String
End Class

Public Class Logprobs
    Public Property tokens As List(Of String)
    Public Property token_logprobs As List(Of Double)
    Public Property top_logprobs As List(Of TopLogprob)
    Public Property text_offset As List(Of Integer)
End Class

Public Class TopLogprob
    ''' <summary>
    ''' With no attribute, _1, _2 and _00 bind to keys of exactly those names; only _0 is remapped,
    ''' to a key that starts with a space.
    ''' </summary>
    Public Property _1 As Double
    Public Property _2 As Double
    Public Property _00 As Double
    <JsonProperty(PropertyName:=" 0")>
    Public Property _0 As Double
End Class

Public Class NQLResult
    Public Property id As String
    <JsonProperty(PropertyName:="object")>
    Public Property _object As String
    ''' <summary>
    ''' Newtonsoft.Json converts a numeric "created" value into its text form here.
    ''' </summary>
    Public Property created As String
    Public Property model As String
    Public Property choices As List(Of NQLChoices)
End Class
Public Class NQLChoices
    Public Property text As String
    Public Property index As Integer
    ''' <summary>
    ''' With no attribute, this binds to a "longprobs" key and keeps its value as a plain string.
    ''' </summary>
    Public Property longprobs As String
    Public Property finish_reason As String
End Class


End Namespace
