Partial Module GlobalVars

    ''' <summary>
    ''' Quotes the values of a "Key=Value;" connection string that the driver would misread (a ';',
    ''' quote or brace inside, or spaces around). A piece ends only at a ';' that a "Key=" follows,
    ''' so a password holding ';' stays one value. Braces: ODBC {value} form, else "value".
    ''' </summary>
    Public Function EscapeConnectionString(ByVal ConnectionString As String, ByVal Braces As Boolean) As String
        Dim Parts = System.Text.RegularExpressions.Regex.Split(If(ConnectionString, ""), ";(?=\s*[A-Za-z][A-Za-z0-9 _]*=)")
        Dim Result As New System.Text.StringBuilder()
        For Each Part In Parts
            Dim Eq As Integer = Part.IndexOf("="c)
            If Eq < 0 Then
                If Part.Trim() <> "" Then Result.Append(Part)
                Continue For
            End If
            Dim Key As String = Part.Substring(0, Eq).Trim()
            Dim Value As String = Part.Substring(Eq + 1)
            If Value.EndsWith(";") Then Value = Value.Substring(0, Value.Length - 1)
            Value = Value.Trim()
            If Value.IndexOfAny(New Char() {";"c, """"c, "'"c, "{"c, "}"c}) >= 0 Then
                If Braces Then
                    Value = "{" & Value.Replace("}", "}}") & "}"
                Else
                    Value = """" & Value.Replace("""", """""") & """"
                End If
            End If
            Result.Append(Key).Append("=").Append(Value).Append(";")
        Next
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' A SQL Server login: user, password, server and, unless it is Nothing, database, with packet
    ''' size 4096 and a 30 s timeout. The builder quotes a value holding ';' or '='.
    ''' </summary>
    Public Function SqlLoginConnectionString(UserName As String, Password As String, Server As String, Database As String) As String
        Dim csb As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {.PersistSecurityInfo = False, .UserID = UserName, .Password = Password, .DataSource = Server, .PacketSize = 4096, .ConnectTimeout = 30}
        If Database IsNot Nothing Then csb.InitialCatalog = Database
        Return csb.ConnectionString
    End Function

End Module
