''' <summary>
''' Immutable representation of a tokenized SQL fragment.
''' </summary>
Friend Structure SqlTextToken
    ''' <summary>
    ''' Start is relative to the tokenized paragraph text, not to the whole document.
    ''' </summary>
    Public ReadOnly Start As Integer
    Public ReadOnly Length As Integer
    Public ReadOnly Kind As SqlTokenKind

    Public Sub New(start As Integer, length As Integer, kind As SqlTokenKind)
        Me.Start = start
        Me.Length = length
        Me.Kind = kind
    End Sub
End Structure
