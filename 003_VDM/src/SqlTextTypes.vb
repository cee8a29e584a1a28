''' <summary>
''' Token kinds for SQL text, and tokenizer states: Normal plus one for each delimited construct
''' that is still open.
''' </summary>
Friend Enum SqlTokenKind
    PlainText
    Keyword
    DataType
    [Function]
    [Operator]
    Number
    StringLiteral
    Identifier
    Comment
    Parameter
    VdmToken
End Enum

Friend Enum SqlTokenizerState
    Normal
    BlockComment
    SingleQuotedString
    DoubleQuotedIdentifier
    AccessDateLiteral
End Enum
