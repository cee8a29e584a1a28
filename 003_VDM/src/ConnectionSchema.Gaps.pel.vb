Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Database: a provider connection, reopened by name. CoV: a connection read from view files
    ''' in a folder (SharedFolder when others use that folder too), reopened its own way.
    ''' </summary>
    Public Enum ConnectionTypeEnum
        Database
        CoV
    End Enum

    Public Property ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.Database

    Public Property SharedFolder As Boolean

End Class
