''' <summary>
''' Holds one set of connection settings as independent get/set properties, with no validation or
''' logic linking them. The string login fields start as empty strings. View, VoVConnection,
''' DataServiceConnector and APIKey start as Nothing, so readers must handle both empty and Nothing.
''' Profiles begins as a new empty list, and its getter returns that same list, so adding names
''' changes the profile in place. m_TrustServerCertificate has no declared type, so it holds Nothing
''' until set; the Boolean property then reads it back as False. All Boolean settings default to
''' False.
''' </summary>
Public Class ConnectionProfile
    Private m_LoginServer As String = ""
    Private m_LoginDatabase As String = ""
    Private m_LoginUsername As String = ""
    Private m_LoginPassword As String = ""
    Private m_LoginTrustedConnection As Boolean
    Private m_LoginConnectionType As String = ""
    Private m_LoginDSN As String = ""
    Private m_LoginSelectProduct As String = ""
    Private m_LoginPrefixSchema As Boolean
    Private m_LoginQuickLogon As Boolean
    Private m_View As String
    Private m_VoVConnection As String
    Private m_Profiles As System.Collections.Generic.List(Of String) = New List(Of String)
    Private m_TLSSSL As Boolean
    Private m_UseDataServiceConnector As Boolean

    Private m_DataServiceConnector As String

    Private m_APIKey As String

    Private m_Encrypted As Boolean
    Public Property Encrypted() As Boolean
        Get
            Return m_Encrypted
        End Get
        Set(ByVal Value As Boolean)
            m_Encrypted = Value
        End Set
    End Property

    Private m_TrustServerCertificate
    Public Property TrustServerCertificate() As Boolean
        Get
            Return m_TrustServerCertificate
        End Get
        Set(ByVal Value As Boolean)
            m_TrustServerCertificate = Value
        End Set
    End Property

    Public Property APIKey() As String
        Get
            Return m_APIKey
        End Get
        Set(ByVal Value As String)
            m_APIKey = Value
        End Set
    End Property

    Public Property DataServiceConnector() As String
        Get
            Return m_DataServiceConnector
        End Get
        Set(ByVal Value As String)
            m_DataServiceConnector = Value
        End Set
    End Property

    Public Property UseDataServiceConnector() As Boolean
        Get
            Return m_UseDataServiceConnector
        End Get
        Set(ByVal Value As Boolean)
            m_UseDataServiceConnector = Value
        End Set
    End Property

    Public Property TLSSSL() As Boolean
        Get
            Return m_TLSSSL
        End Get
        Set(ByVal Value As Boolean)
            m_TLSSSL = Value
        End Set
    End Property

    Public Property Profiles() As System.Collections.Generic.List(Of String)
        Get
            Return m_Profiles
        End Get
        Set(ByVal Value As System.Collections.Generic.List(Of String))
            m_Profiles = Value
        End Set
    End Property

    Public Property VoVConnection() As String
        Get
            Return m_VoVConnection
        End Get
        Set(ByVal Value As String)
            m_VoVConnection = Value
        End Set
    End Property

    Public Property LoginQuickLogon() As Boolean
        Get
            Return m_LoginQuickLogon
        End Get
        Set(ByVal Value As Boolean)
            m_LoginQuickLogon = Value
        End Set
    End Property

    Public Property LoginPrefixSchema() As Boolean
        Get
            Return m_LoginPrefixSchema
        End Get
        Set(ByVal Value As Boolean)
            m_LoginPrefixSchema = Value
        End Set
    End Property

    Public Property LoginSelectProduct() As String
        Get
            Return m_LoginSelectProduct
        End Get
        Set(ByVal Value As String)
            m_LoginSelectProduct = Value
        End Set
    End Property

    Public Property LoginDSN() As String
        Get
            Return m_LoginDSN
        End Get
        Set(ByVal Value As String)
            m_LoginDSN = Value
        End Set
    End Property

    Public Property LoginConnectionType() As String
        Get
            Return m_LoginConnectionType
        End Get
        Set(ByVal Value As String)
            m_LoginConnectionType = Value
        End Set
    End Property

    Public Property LoginTrustedConnection() As Boolean
        Get
            Return m_LoginTrustedConnection
        End Get
        Set(ByVal Value As Boolean)
            m_LoginTrustedConnection = Value
        End Set
    End Property

    Public Property LoginPassword() As String
        Get
            Return m_LoginPassword
        End Get
        Set(ByVal Value As String)
            m_LoginPassword = Value
        End Set
    End Property

    Public Property LoginUserName() As String
        Get
            Return m_LoginUsername
        End Get
        Set(ByVal Value As String)
            m_LoginUsername = Value
        End Set
    End Property

    Public Property LoginDatabase() As String
        Get
            Return m_LoginDatabase
        End Get
        Set(ByVal Value As String)
            m_LoginDatabase = Value
        End Set
    End Property

    Public Property LoginServer() As String
        Get
            Return m_LoginServer
        End Get
        Set(ByVal Value As String)
            m_LoginServer = Value
        End Set
    End Property

    Public Property View() As String
        Get
            Return m_View
        End Get
        Set(value As String)
            m_View = value
        End Set
    End Property
End Class
