' Signals a designer provider failure, carrying an optional inner exception and optional error
' code.
Imports System

Friend Class DesignerProviderException
    Inherits InvalidOperationException

    Friend ReadOnly Property ErrorCode As String

    Friend Sub New(message As String, Optional cause As Exception = Nothing, Optional errorCode As String = Nothing)
        MyBase.New(message, cause)
        Me.ErrorCode = errorCode
    End Sub

End Class
