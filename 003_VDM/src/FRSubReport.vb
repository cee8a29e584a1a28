''' <summary>
''' Pairs a name with an ArrayList that starts empty. The getter returns that same list, so callers
''' add entries in place, and the setter replaces it entirely.
''' </summary>
Public Class FRSubReport
    Private m_Name As String
    Private m_Report As New ArrayList

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Report() As ArrayList
        Get
            Return m_Report
        End Get
        Set(ByVal value As ArrayList)
            m_Report = value
        End Set
    End Property
End Class
