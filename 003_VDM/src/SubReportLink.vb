''' <summary>
''' Holds two strings, SubReport and Report, through plain get/set properties with no checks. Both
''' stay Nothing until assigned.
''' </summary>
Public Class SubReportLink
    Private m_SubReport As String
    Private m_Report As String

    Public Property SubReport() As String
        Get
            Return m_SubReport
        End Get
        Set(ByVal value As String)
            m_SubReport = value
        End Set
    End Property

    Public Property Report() As String
        Get
            Return m_Report
        End Get
        Set(ByVal value As String)
            m_Report = value
        End Set
    End Property
End Class
