' The MariaDB server that .ci/run starts for the tests of MySQL-type connections (user vdm, password vdm, 127.0.0.1:3306).
Friend Module MariaDb
    Public Const Server As String = "127.0.0.1"
    Public Const User As String = "vdm"
    Public Const Password As String = "vdm"

    ''' Makes database <paramref name="name"/> afresh and runs the statements in it.
    Public Sub CreateDatabase(name As String, ParamArray statements As String())
        Using con As New MySql.Data.MySqlClient.MySqlConnection($"Server={Server};Uid={User};Pwd={Password}")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = $"DROP DATABASE IF EXISTS `{name}`; CREATE DATABASE `{name}`; USE `{name}`;"
                cmd.ExecuteNonQuery()
                For Each statement In statements
                    cmd.CommandText = statement
                    cmd.ExecuteNonQuery()
                Next
            End Using
        End Using
    End Sub
End Module
