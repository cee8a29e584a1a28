''' <summary>The product a traced piece of work is recorded under.</summary>
Friend Enum Product
    Bridgit
End Enum
