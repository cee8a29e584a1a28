''' <summary>
''' Pairs a Name string with an Integer Datatype through plain properties. Name starts as Nothing
''' and Datatype as 0 until set, and neither is validated.
''' </summary>
Public Class ViewMeasures
    Private m_Name As String
    Private m_Datatype As Integer

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Datatype() As Integer
        Get
            Return m_Datatype
        End Get
        Set(ByVal value As Integer)
            m_Datatype = value
        End Set
    End Property
End Class
