' Holds the settings for one named database profile together with the SqlConnection built from
' them; SchedulerModel fills these fields from a profile file and then writes the composed
' connection string back into ConnectionString.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports DevExpress.XtraScheduler
Imports System.Runtime.Serialization.Formatters.Binary

Namespace AutoScheduler
Public Class SchedulerConnectionModel
    Private _DB As New SqlConnection
    ''' <summary>
    ''' Exposed as Object, but the setter always stores a SqlConnection, so assigning any other type
    ''' throws InvalidCastException at the cast.
    ''' </summary>
    Public Property Connection() As Object
        Get
            Return _DB
        End Get
        Set(value As Object)
            _DB = DirectCast(value, SqlConnection)
        End Set
    End Property
    Public Property Database() As String = ""
    Public Property Server() As String = ""
    Public Property UserName() As String = ""
    Public Property Password() As String = ""
    Public Property Trusted() As Boolean = False
    Public Property ConnectionString() As String = ""
    Public Property Port() As String = ""
    Public Property TLSSSL() As Boolean
    Public Property Name() As String
    Public Property Encrypted() As Boolean
    Public Property TrustServerCertificate() As Boolean
End Class
End Namespace
