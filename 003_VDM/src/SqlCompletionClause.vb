''' <summary>
''' Names the SQL clause a completion point falls in; Unknown is the default.
''' </summary>
Public Enum SqlCompletionClause
    Unknown
    SelectList
    FromSource
    Expression
End Enum
