' Holds the settings for one database connection in a single mutable object: where to connect
' (server, database, port, DSN), how to sign in (user name, password, trusted login, API key),
' which transport options apply, and the schema and profile lists tied to it. Every property is a
' plain get/set over its backing field with no checks, so callers may set values in any order. The
' constructor gives most text fields an empty string and the lists fresh instances, and ReturnType
' then reads Type and WRType to pick a type name. Option Compare Text makes every string
' comparison here ignore case.
Option Compare Text

Public Class DatabaseConnection
    Private m_Roaming As Boolean

    Public Property Roaming() As Boolean
        Get
            Return Me.m_Roaming
        End Get
        Set(ByVal value As Boolean)
            Me.m_Roaming = value
        End Set
    End Property
    Private m_Encrypted As Boolean
    Public Property Encrypted As Boolean
        Get
            Return m_Encrypted
        End Get
        Set(value As Boolean)
            m_Encrypted = value
        End Set
    End Property
    Private m_TrustServerCertificate
    Public Property TrustServerCertificate As Boolean
        Get
            Return m_TrustServerCertificate
        End Get
        Set(value As Boolean)
            m_TrustServerCertificate = value
        End Set
    End Property
    Private m_PostgreSQL As Boolean
    Public Property PostgreSQL As Boolean
        Get
            Return m_PostgreSQL
        End Get
        Set(value As Boolean)
            m_PostgreSQL = value
        End Set
    End Property
    Private m_WRType As String
    Public Property WRType As String
        Get
            Return m_WRType
        End Get
        Set(value As String)
            m_WRType = value
        End Set
    End Property
    Private m_APIKey As String
    Public Property APIKey As String
        Get
            Return m_APIKey
        End Get
        Set(value As String)
            m_APIKey = value
        End Set
    End Property

    Private m_DataServiceConnector As String
    Public Property DataServiceConnector As String
        Get
            Return m_DataServiceConnector
        End Get
        Set(value As String)
            m_DataServiceConnector = value
        End Set
    End Property
    Private m_UseDataServiceConnector As Boolean
    Public Property UseDataServiceConnector As Boolean
        Get
            Return m_UseDataServiceConnector
        End Get
        Set(value As Boolean)
            m_UseDataServiceConnector = value
        End Set
    End Property
    Private m_TLSSSL As Boolean
    Public Property TLSSSL As Boolean
        Get
            Return m_TLSSSL
        End Get
        Set(value As Boolean)
            Me.m_TLSSSL = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the stored list itself, so a caller that adds to Schemas changes this
    ''' object's list, and the setter may replace it with Nothing.
    ''' </summary>
    Private m_Schemas As List(Of String)
    Public Property Schemas() As List(Of String)
        Get
            Return m_Schemas
        End Get
        Set(ByVal value As List(Of String))
            m_Schemas = value
        End Set
    End Property
    ''' <summary>
    ''' Profiles shares its list the same way as Schemas: the returned list is the stored instance.
    ''' </summary>
    Private m_Profiles As List(Of String)
    Public Property Profiles() As List(Of String)
        Get
            Return m_Profiles
        End Get
        Set(ByVal value As List(Of String))
            m_Profiles = value
        End Set
    End Property
    ''' <summary>
    ''' Most text fields start as empty strings so callers can compare or concatenate without a null
    ''' check; WRType, APIKey and DataServiceConnector are not set here and start as Nothing.
    ''' </summary>
    Public Sub New()
        ' Connection starts as a bare Object rather than Nothing, so it is not null until a caller
        ' assigns Nothing.
        m_Connection = New Object
        m_Database = ""
        m_Server = ""
        m_UserName = ""
        m_Password = ""
        m_Trusted = False
        m_ConnectionString = ""
        ' Port is held as text, so its starting value is an empty string rather than zero.
        m_Port = ""
        m_DSN = ""
        m_SelectProduct = False
        m_SelectedProduct = ""

        m_Type = ""
        ' Both lists start empty, so Schemas.Add or Profiles.Add works on a new object without
        ' first assigning a list.
        m_Profiles = New List(Of String)
        m_Schemas = New List(Of String)
    End Sub
    ''' <summary>
    ''' Picks between Type and WRType; only the one Type value tested below lets WRType take over,
    ''' and any other Type, including an empty one, is returned unchanged.
    ''' </summary>
    Public Function ReturnType()
        Dim ReturnVal
        ' Because comparison ignores case, "quanevo" also matches. For this type a non-empty
        ' WRType wins, otherwise Type is returned. Example: Type "QuaneVo" with WRType "X"
        ' returns "X".
        If m_Type = "QuaneVo" Then
            ' An unset WRType is Nothing, and VB treats Nothing as equal to an empty string in
            ' this comparison, so that Type with no WRType set returns the Type itself.
            If m_WRType = "" Then
                ReturnVal = m_Type
            Else
                ReturnVal = m_WRType
            End If
        Else
            ReturnVal = m_Type
        End If
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Starts False; the constructor does not touch this field.
    ''' </summary>
    Private m_PrefixSchema As Boolean = False
    Public Property PrefixSchema() As Boolean
        Get
            Return Me.m_PrefixSchema
        End Get
        Set(ByVal value As Boolean)
            Me.m_PrefixSchema = value
        End Set
    End Property
    Private m_Type As String
    Public Property Type() As String
        Get
            Return Me.m_Type
        End Get
        Set(ByVal value As String)
            Me.m_Type = value
        End Set
    End Property
    Private m_SelectedProduct As String
    Public Property SelectedProduct() As String
        Get
            Return Me.m_SelectedProduct
        End Get
        Set(ByVal value As String)
            Me.m_SelectedProduct = value
        End Set
    End Property
    Private m_SelectProduct As Boolean

    Public Property SelectProduct() As Boolean
        Get
            Return Me.m_SelectProduct
        End Get
        Set(ByVal value As Boolean)
            Me.m_SelectProduct = value
        End Set
    End Property
    Private m_DSN As String
    Public Property DSN() As String
        Get
            Return Me.m_DSN
        End Get
        Set(ByVal value As String)
            Me.m_DSN = value
        End Set
    End Property

    Private m_Port As String
    Public Property Port() As String
        Get
            Return Me.m_Port
        End Get
        Set(ByVal value As String)
            Me.m_Port = value
        End Set
    End Property

    ''' <summary>
    ''' ConnectionString is stored as given and is not built from Server, Database or the other
    ''' fields, so changing those does not update it.
    ''' </summary>
    Private m_ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return Me.m_ConnectionString
        End Get
        Set(ByVal value As String)
            Me.m_ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Trusted starts False from the constructor; it is stored on its own and nothing here clears
    ''' UserName or Password when it is set.
    ''' </summary>
    Private m_Trusted As Boolean
    Public Property Trusted() As Boolean
        Get
            Return Me.m_Trusted
        End Get
        Set(ByVal value As Boolean)
            Me.m_Trusted = value
        End Set
    End Property

    Private m_Password As String
    Public Property Password() As String
        Get
            Return Me.m_Password
        End Get
        Set(ByVal value As String)
            Me.m_Password = value
        End Set
    End Property
    Private m_UserName As String
    Public Property UserName() As String
        Get
            Return Me.m_UserName
        End Get
        Set(ByVal value As String)
            Me.m_UserName = value
        End Set
    End Property
    Private m_Server As String
    Public Property Server() As String
        Get
            Return Me.m_Server
        End Get
        Set(ByVal value As String)
            Me.m_Server = value
        End Set
    End Property
    Private m_Database As String
    Public Property Database() As String
        Get
            Return Me.m_Database
        End Get
        Set(ByVal value As String)
            Me.m_Database = value
        End Set
    End Property
    ''' <summary>
    ''' Typed as Object, so any connection class fits and the compiler checks nothing about what is
    ''' stored.
    ''' </summary>
    Private m_Connection As Object
    Public Property Connection() As Object
        Get
            Return Me.m_Connection
        End Get
        Set(ByVal value As Object)
            Me.m_Connection = value
        End Set
    End Property

End Class
