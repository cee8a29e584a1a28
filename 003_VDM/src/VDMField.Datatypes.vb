Partial Public Class VDMField
    ''' <summary>Field kinds by their DataTypeIndex image (1 text, 2 date, 3 number, 6 date/time, 7 yes/no).</summary>
    Public Enum Datatypes
        DBString = 1
        DBDate = 2
        DBNumber = 3
        DBDateTime = 6
        DBBoolean = 7
    End Enum
End Class
