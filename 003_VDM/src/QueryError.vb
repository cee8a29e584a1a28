''' <summary>
''' Holds one failed query's error text and the name of the connection it ran against, plus a
''' friend-only ReportBuilderDatabaseFailure detail.
''' </summary>
Public Class QueryError
    Private m_Connection As String
    Private m_Error As String

    Friend Property DatabaseFailure As ReportBuilderDatabaseFailure

    Public Property _Error As String
        Get
            Return m_Error
        End Get
        Set(ByVal value As String)
            m_Error = value
        End Set
    End Property

    Public Property Connection As String
        Get
            Return m_Connection
        End Get
        Set(ByVal value As String)
            m_Connection = value
        End Set
    End Property
End Class
