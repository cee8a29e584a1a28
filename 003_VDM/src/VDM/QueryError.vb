' Pairs a connection value with an error message; both properties simply read and write private
' backing fields, with no checks or defaults beyond Nothing.
Namespace VDM
Public Class QueryError
    Private _connection As String
    Private _errorMessage As String
    Public Property _Error As String
        Get
            Return _errorMessage
        End Get
        Set(ByVal value As String)
            _errorMessage = value
        End Set
    End Property
    Public Property Connection As String
        Get
            Return _connection
        End Get
        Set(ByVal value As String)
            _connection = value
        End Set
    End Property
End Class
End Namespace
