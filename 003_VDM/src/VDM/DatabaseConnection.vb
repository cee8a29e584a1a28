' Holds the settings for one database connection: server, port, DSN, credentials, type, flags such
' as TLS, encryption and roaming, lists of schemas and profiles, and a live connection object.
' Every property simply passes through to its private field without validation, so any value,
' including Nothing, can be stored. ReturnType is the only logic, and it chooses which type name
' to report. Option Compare Text makes its string comparisons ignore case, so "remote server" also
' matches.
Option Compare Text

Namespace VDM
Public Class DatabaseConnection
    Private bRoaming As Boolean

    Public Property Roaming As Boolean
        Get
            Return bRoaming
        End Get
        Set(value As Boolean)
            bRoaming = value
        End Set
    End Property
    Private bEncrypted As Boolean

    Public Property Encrypted As Boolean
        Get
            Return bEncrypted
        End Get
        Set(value As Boolean)
            bEncrypted = value
        End Set
    End Property
    ''' <summary>
    ''' This field is stored as Object although the property is Boolean, so the getter converts it;
    ''' an unset field is Nothing, which converts to False.
    ''' </summary>
    Private oTrustServerCertificate As Object

    Public Property TrustServerCertificate As Boolean
        Get
            Return oTrustServerCertificate
        End Get
        Set(value As Boolean)
            oTrustServerCertificate = value
        End Set
    End Property
    Private bPostgreSQL As Boolean

    Public Property PostgreSQL As Boolean
        Get
            Return bPostgreSQL
        End Get
        Set(value As Boolean)
            bPostgreSQL = value
        End Set
    End Property
    Private sWRType As String

    Public Property WRType As String
        Get
            Return sWRType
        End Get
        Set(value As String)
            sWRType = value
        End Set
    End Property
    Private sAPIKey As String

    Public Property APIKey As String
        Get
            Return sAPIKey
        End Get
        Set(value As String)
            sAPIKey = value
        End Set
    End Property
    Private sDSC As String

    Public Property DataServiceConnector As String
        Get
            Return sDSC
        End Get
        Set(value As String)
            sDSC = value
        End Set
    End Property
    Private bUseDSC As Boolean

    Public Property UseDataServiceConnector As Boolean
        Get
            Return bUseDSC
        End Get
        Set(value As Boolean)
            bUseDSC = value
        End Set
    End Property
    Private bTLSSSL As Boolean

    Public Property TLSSSL As Boolean
        Get
            Return bTLSSSL
        End Get
        Set(value As Boolean)
            bTLSSSL = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, and the getter hands out this same instance, so
    ''' callers that add to it change this object's schemas directly.
    ''' </summary>
    Private lSchemas As List(Of String) = New List(Of String)

    Public Property Schemas As List(Of String)
        Get
            Return lSchemas
        End Get
        Set(value As List(Of String))
            lSchemas = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as Schemas: an empty list at start, shared by reference with
    ''' callers.
    ''' </summary>
    Private lProfiles As List(Of String) = New List(Of String)

    Public Property Profiles As List(Of String)
        Get
            Return lProfiles
        End Get
        Set(value As List(Of String))
            lProfiles = value
        End Set
    End Property

    ''' <summary>
    ''' Has no declared return type, so it returns Object. For Type "Remote Server" with WRType ""
    ''' it returns "Remote Server", and with WRType "X" it returns "X". Any other Type is returned
    ''' as it is, and WRType is ignored.
    ''' </summary>
    Public Function ReturnType()
        If Type = "Remote Server" Then

            ' An unset WRType (Nothing) compares equal to "" here, so it also falls back to Type.
            If WRType = "" Then
                Return Type
            Else
                Return WRType
            End If
        Else
            Return Type
        End If
    End Function
    Private bPrefixSchema As Boolean = False

    Public Property PrefixSchema As Boolean
        Get
            Return bPrefixSchema
        End Get
        Set(value As Boolean)
            bPrefixSchema = value
        End Set
    End Property
    Private bSelectProduct As Boolean = False

    Public Property SelectProduct As Boolean
        Get
            Return bSelectProduct
        End Get
        Set(value As Boolean)
            bSelectProduct = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as a bare Object instance, not Nothing, so a Nothing check on Connection cannot tell
    ''' whether a real connection has been assigned.
    ''' </summary>
    Private oConnection As Object = New Object

    Public Property Connection As Object
        Get
            Return oConnection
        End Get
        Set(value As Object)
            oConnection = value
        End Set
    End Property
    Private sDatabase As String = ""

    Public Property Database As String
        Get
            Return sDatabase
        End Get
        Set(value As String)
            sDatabase = value
        End Set
    End Property
    Private sServer As String = ""

    Public Property Server As String
        Get
            Return sServer
        End Get
        Set(value As String)
            sServer = value
        End Set
    End Property
    Private sUserName As String = ""

    Public Property UserName As String
        Get
            Return sUserName
        End Get
        Set(value As String)
            sUserName = value
        End Set
    End Property
    Private sTrusted As Boolean = False

    Public Property Trusted As Boolean
        Get
            Return sTrusted
        End Get
        Set(value As Boolean)
            sTrusted = value
        End Set
    End Property
    Private sPassword As String = ""

    Public Property Password As String
        Get
            Return sPassword
        End Get
        Set(value As String)
            sPassword = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as given; nothing in this class builds it from Server, Database, Port or the
    ''' credentials, so it can disagree with them.
    ''' </summary>
    Private sConnectionString As String = ""

    Public Property ConnectionString As String
        Get
            Return sConnectionString
        End Get
        Set(value As String)
            sConnectionString = value
        End Set
    End Property
    Private sSelectedProduct As String = ""

    Public Property SelectedProduct As String
        Get
            Return sSelectedProduct
        End Get
        Set(value As String)
            sSelectedProduct = value
        End Set
    End Property
    Private sPort As String = ""

    Public Property Port As String
        Get
            Return sPort
        End Get
        Set(value As String)
            sPort = value
        End Set
    End Property
    ''' <summary>
    ''' Dim at class level makes this field private, like the others.
    ''' </summary>
    Dim sDSN As String = ""

    Public Property DSN As String
        Get
            Return sDSN
        End Get
        Set(value As String)
            sDSN = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "", so ReturnType on a new instance yields an empty string.
    ''' </summary>
    Private sType As String = ""

    Public Property Type As String
        Get
            Return sType
        End Get
        Set(value As String)
            sType = value
        End Set
    End Property

End Class
End Namespace
