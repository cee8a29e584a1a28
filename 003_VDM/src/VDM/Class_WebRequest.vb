' Serializable data classes that only hold string values and run no logic of their own.
' OpenCompletedParameter carries two identifiers, while OpenCompletedResult and TableResult each
' carry a Message alongside other text fields.
Namespace VDM
<Serializable()> Public Class OpenCompletedParameter

    Public Property viewID As String
    Public Property completedID As String

End Class

<Serializable()> Public Class OpenCompletedResult

    Public Property Message As String
    Public Property View As String
    Public Property Output As String
    Public Property Parameters As String

End Class

<Serializable()> Public Class TableResult

    ''' <summary>
    ''' Explicit backing fields behind TableResult's properties; each starts as Nothing, and the
    ''' properties read and write them with no checks.
    ''' </summary>
    Private m_ConnectionType As String
    Private m_Result As String
    Private m_Message As String

    Public Property ConnectionType As String
        Get
            Return m_ConnectionType
        End Get
        Set(value As String)
            m_ConnectionType = value
        End Set
    End Property

    Public Property Result As String
        Get
            Return m_Result
        End Get
        Set(value As String)
            m_Result = value
        End Set
    End Property

    Public Property Message As String
        Get
            Return m_Message
        End Get
        Set(value As String)
            m_Message = value
        End Set
    End Property

End Class
End Namespace
