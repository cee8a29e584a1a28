' Holds the settings for one SQL Server connection: server, port, database, credentials, a display
' name, trust and encryption flags, a connection string and the connection object. Every member is
' a plain stored value with no validation. Nothing here derives ConnectionString from the other
' fields, so whoever fills the model must keep them consistent.
Imports Microsoft.Data.SqlClient

Public Class SchedulerConnectionModel

    ''' <summary>
    ''' Starts as a new, unopened SqlConnection, so Connection returns an object rather than Nothing
    ''' until a caller replaces it.
    ''' </summary>
    Private m_Connection As SqlConnection = New SqlConnection()
    Private m_Database As String = ""
    Private m_Server As String = ""
    Private m_UserName As String = ""
    Private m_Password As String = ""
    Private m_Trusted As Boolean = False
    Private m_ConnectionString As String = ""
    ''' <summary>
    ''' Defaults to an empty string and is never checked to be numeric.
    ''' </summary>
    Private m_Port As String = ""
    Private m_TLSSSL As Boolean
    ''' <summary>
    ''' Unlike the other string fields, m_Name has no initializer and starts as Nothing.
    ''' </summary>
    Private m_Name As String
    Public Property Encrypted As Boolean
    Public Property TrustServerCertificate As Boolean

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property

    Public Property TLSSSL As Boolean
        Get
            Return m_TLSSSL
        End Get
        Set(value As Boolean)
            m_TLSSSL = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Property Port As String
        Get
            Return m_Port
        End Get
        Set(value As String)
            m_Port = value
        End Set
    End Property

    Public Property ConnectionString As String
        Get
            Return m_ConnectionString
        End Get
        Set(value As String)
            m_ConnectionString = value
        End Set
    End Property

    Public Property Trusted As Boolean
        Get
            Return m_Trusted
        End Get
        Set(value As Boolean)
            m_Trusted = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return m_Password
        End Get
        Set(value As String)
            m_Password = value
        End Set
    End Property

    Public Property UserName As String
        Get
            Return m_UserName
        End Get
        Set(value As String)
            m_UserName = value
        End Set
    End Property

    Public Property Server As String
        Get
            Return m_Server
        End Get
        Set(value As String)
            m_Server = value
        End Set
    End Property

    Public Property Database As String
        Get
            Return m_Database
        End Get
        Set(value As String)
            m_Database = value
        End Set
    End Property

    ''' <summary>
    ''' The property is typed Object, but the setter stores the value into an SqlConnection field.
    ''' The value must therefore be an SqlConnection or Nothing; anything else fails with an invalid
    ''' cast at runtime.
    ''' </summary>
    Public Property Connection As Object
        Get
            Return m_Connection
        End Get
        Set(value As Object)
            m_Connection = value
        End Set
    End Property



End Class
