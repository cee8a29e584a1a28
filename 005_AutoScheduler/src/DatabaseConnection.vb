' Holds the settings for one database connection as a mutable bag of values: server, credentials,
' port, DSN, connection string, flags, two string lists and an untyped connection object. Nothing
' here opens, builds or checks a connection. Each property reads or writes its own backing field
' with no side effects. Only ReturnType derives a value, by combining Type and WRType, so callers
' may set properties in any order.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace AutoScheduler
Public Class DatabaseConnection

    ''' <summary>
    ''' Starts as a bare Object rather than Nothing, so reading Connection before any assignment
    ''' returns a non-null placeholder; callers must test its runtime type before using it as a real
    ''' connection.
    ''' </summary>
    Private _connection As Object = New Object
    Private _database As String = ""
    Private _server As String = ""
    Private _username As String = ""
    Private _password As String = ""
    Private _trusted As Boolean = False
    Private _connectionstring As String = ""
    Private _port As String = ""
    Private _dsn As String = ""
    Private _selectproduct As Boolean = False
    Private _selectedproduct As String = ""
    Private _type As String = ""
    Private _prefixschema As Boolean = False
    Private _profiles As New List(Of String)
    Private _schemas As New List(Of String)
    ''' <summary>
    ''' These fields have no initializer, so they start as False or Nothing rather than the ""
    ''' defaults used above.
    ''' </summary>
    Private _tlsssl As Boolean
    Private _usedataserviceconnector As Boolean
    Private _dataserviceconnector As String
    Private _apikey As String
    Private _wrtype As String
    Public Property WRType() As String
        Get
            Return _wrtype
        End Get
        Set(ByVal value As String)
            _wrtype = value
        End Set
    End Property
    Public Property APIKey() As String
        Get
            Return _apikey
        End Get
        Set(ByVal value As String)
            _apikey = value
        End Set
    End Property

    Public Property DataServiceConnector() As String
        Get
            Return _dataserviceconnector
        End Get
        Set(ByVal value As String)
            _dataserviceconnector = value
        End Set
    End Property


    Public Property UseDataServiceConnector() As Boolean
        Get
            Return _usedataserviceconnector
        End Get
        Set(ByVal value As Boolean)
            _usedataserviceconnector = value
        End Set
    End Property


    Public Property TLSSSL() As Boolean
        Get
            Return _tlsssl
        End Get
        Set(ByVal value As Boolean)
            _tlsssl = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the live list, so items a caller adds or removes change this object's
    ''' state; the setter swaps in the caller's list reference.
    ''' </summary>
    Public Property Schemas() As List(Of String)
        Get
            Return _schemas
        End Get
        Set(ByVal value As List(Of String))
            _schemas = value
        End Set
    End Property

    ''' <summary>
    ''' Same sharing as Schemas: edits made through the returned list are visible to every holder of
    ''' this object.
    ''' </summary>
    Public Property Profiles() As List(Of String)
        Get
            Return _profiles
        End Get
        Set(ByVal value As List(Of String))
            _profiles = value
        End Set
    End Property

    ''' <summary>
    ''' Only an exact, case-sensitive Type of "DB2" consults WRType. For example, Type "DB2" with
    ''' WRType "X" returns "X", and Type "DB2" with WRType unset returns "DB2". Any other Type, such
    ''' as "ABC", is returned as-is whatever WRType holds. The declared type is Object, but the
    ''' result is always one of the two strings.
    ''' </summary>
    Public Function ReturnType() As Object
        If _type = "DB2" Then
            ' VB's string = treats Nothing as equal to "", so a WRType that was never assigned
            ' also falls back to Type.
            If _wrtype = "" Then
                Return _type
            Else
                Return _wrtype
            End If
        End If
        Return _type
    End Function
    Public Property PrefixSchema() As Boolean
        Get
            Return _prefixschema
        End Get
        Set(ByVal value As Boolean)
            _prefixschema = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return _type
        End Get
        Set(ByVal value As String)
            _type = value
        End Set
    End Property
    Public Property SelectedProduct() As String
        Get
            Return _selectedproduct
        End Get
        Set(ByVal value As String)
            _selectedproduct = value
        End Set
    End Property

    Public Property SelectProduct() As Boolean
        Get
            Return _selectproduct
        End Get
        Set(ByVal value As Boolean)
            _selectproduct = value
        End Set
    End Property
    Public Property DSN() As String
        Get
            Return _dsn
        End Get
        Set(ByVal value As String)
            _dsn = value
        End Set
    End Property
    Public Property Port() As String
        Get
            Return _port
        End Get
        Set(ByVal value As String)
            _port = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given and not derived from Server, Port, Database or the credentials, so changing
    ''' those properties does not update this string.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _connectionstring
        End Get
        Set(ByVal value As String)
            _connectionstring = value
        End Set
    End Property

    Public Property Trusted() As Boolean
        Get
            Return _trusted
        End Get
        Set(ByVal value As Boolean)
            _trusted = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal value As String)
            _server = value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return _database
        End Get
        Set(ByVal value As String)
            _database = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any object; whatever was assigned is returned unchanged, with no disposal or type
    ''' check here.
    ''' </summary>
    Public Property Connection() As Object
        Get
            Return _connection
        End Get
        Set(ByVal value As Object)
            _connection = value
        End Set
    End Property


End Class
End Namespace
