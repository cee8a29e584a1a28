' Borrowed by dx3 (stands in for DevExpress types owned by another helper; dropped when the owner's version lands).
Namespace DevExpress.Utils
    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum
End Namespace
