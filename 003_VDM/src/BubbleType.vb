''' <summary>
''' Marks a chat bubble as written by the user or by the AI.
''' </summary>
Public Enum BubbleType
    User
    AI
End Enum
