Imports System.Text.Json.Serialization

Partial Public Class VisualizeDesignerAssistantContract

    ''' <summary>The data sources whose rows the request rests on; none means all of them.</summary>
    Public Property Sources As List(Of String) = New List(Of String)()

    ''' <summary>The fields the request needs read from those sources; none means every column.</summary>
    Public Property RequiredFieldNames As List(Of String) = New List(Of String)()

    ''' <summary>The conditions the result must meet, one a line, as a preview carries them.</summary>
    <JsonIgnore>
    Public ReadOnly Property Instructions As String
        Get
            Return String.Join(vbCrLf, If(postconditions, New List(Of String)()))
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property HasOperations As Boolean
        Get
            Return operations IsNot Nothing AndAlso operations.Count > 0
        End Get
    End Property

End Class
