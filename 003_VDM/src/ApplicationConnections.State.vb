Partial Public Class ApplicationConnections

    ''' <summary>
    ''' State form of Closed, for the connection images of the tables tree: the state of the named
    ''' connection's database connection; web-service types that hold none count as Open, and an
    ''' unknown name as Closed.
    ''' </summary>
    Public Function Closed(ByVal Name As String, ByVal State As Boolean) As ConnectionState
        For Each connectionSchema As ConnectionSchema In Connections
            If connectionSchema.ConnectionName = Name Then
                Dim DbConnection = TryCast(connectionSchema.DConnection.Connection, IDbConnection)
                If DbConnection Is Nothing Then Return ConnectionState.Open
                Return DbConnection.State
            End If
        Next
        Return ConnectionState.Closed
    End Function

End Class
