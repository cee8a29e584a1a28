''' <summary>
''' Plain property classes that DataContractJsonSerializer fills from the query reply: QueryResult
''' holds the query, the top intent, all intents and the entity list, and each Entity carries a
''' Resolution whose Values list holds resolved strings. NoSQL reads TopScoringIntent.Intent,
''' Entity.Type and Resolution.Values(0). No attributes mark data members, so the serializer maps
''' public properties by name, and a property with no matching JSON key stays Nothing or zero.
''' </summary>
Public Class QueryResult
    Private m_Query As String
    Private m_topScoringIntent As Intent
    Private m_Intents As List(Of Intent)
    Private m_Entities As List(Of Entity)

    ''' <summary>
    ''' Parameterless and empty; every field starts as Nothing.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Property Query() As String
        Get
            Return m_Query
        End Get
        Set(value As String)
            m_Query = value
        End Set
    End Property
    Public Property TopScoringIntent() As Intent
        Get
            Return m_topScoringIntent
        End Get
        Set(value As Intent)
            m_topScoringIntent = value
        End Set
    End Property
    Public Property Intents() As List(Of Intent)
        Get
            Return m_Intents
        End Get
        Set(value As List(Of Intent))
            m_Intents = value
        End Set
    End Property
    ''' <summary>
    ''' The order of this list matters to AddFields: the type of the last entity and the value of
    ''' entity 0 steer what it does.
    ''' </summary>
    Public Property Entities() As List(Of Entity)
        Get
            Return m_Entities
        End Get
        Set(value As List(Of Entity))
            m_Entities = value
        End Set
    End Property
End Class
Public Class Intent
    Private m_intent As String
    ''' <summary>
    ''' Score is kept as text, and nothing here parses it as a number.
    ''' </summary>
    Private m_score As String
    Public Property Intent() As String
        Get
            Return m_intent
        End Get
        Set(value As String)
            m_intent = value
        End Set
    End Property
    Public Property Score() As String
        Get
            Return m_score
        End Get
        Set(value As String)
            m_score = value
        End Set
    End Property
End Class
Public Class Entity
    Private m_entity As String
    Private m_type As String
    Private m_startindex As Integer
    ''' <summary>
    ''' Stays Nothing when the reply gives no resolution; AddFields checks for that before it reads
    ''' Values(0).
    ''' </summary>
    Private m_resolution As Values
    Public Property Entity() As String
        Get
            Return m_entity
        End Get
        Set(value As String)
            m_entity = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return m_type
        End Get
        Set(value As String)
            m_type = value
        End Set
    End Property
    Public Property Startindex() As Integer
        Get
            Return m_startindex
        End Get
        Set(value As Integer)
            m_startindex = value
        End Set
    End Property
    Public Property Resolution() As Values
        Get
            Return m_resolution
        End Get
        Set(value As Values)
            m_resolution = value
        End Set
    End Property
End Class
''' <summary>
''' Wrapper around a list of resolved strings; AddFields only ever reads the first element.
''' </summary>
Public Class Values
    Private m_values As List(Of String)
    Public Property Values() As List(Of String)
        Get
            Return m_values
        End Get
        Set(value As List(Of String))
            m_values = value
        End Set
    End Property
End Class
