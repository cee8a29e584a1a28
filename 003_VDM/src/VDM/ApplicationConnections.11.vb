' Loads, registers, checks and closes the named connections held in the shared Connections list. A
' profile is read from its profile.vdp file and its encrypted fields are decrypted into a
' DatabaseConnection. That connection is wrapped in a ConnectionSchema, appended to Connections,
' and then has InitializeCommands called. Adding by name also loads every sub-profile the profile
' lists. ConnectionOpen and CloseConnection find entries by ConnectionName and branch on the
' connection type. Option Compare Text makes every = and <> string test here case-insensitive,
' including type and name matches.
Option Compare Text

Imports DevExpress.XtraEditors
Imports System.Security.Principal
Imports System.IO
Imports DevExpress.XtraPrinting
Imports VDM.RevQService

Namespace VDM
Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Loads the named profile, then each profile named in its Profiles list. A failing sub-profile
    ''' is logged with code 4107 and the loop moves on. A failure on the outer profile is logged
    ''' with 10150.
    ''' </summary>
    Sub AddConnection(ByVal Name As String)
        Dim Con As New ConnectionSchema

        Con.ConnectionName = Name
        Try
            ' OpenProfileCon throws when the profile file is missing, so control jumps to the
            ' outer Catch and nothing is added.
            Con.DConnection = OpenProfileCon(Name)

            ' The entry is appended before InitializeCommands runs, so it stays in Connections
            ' even if that call throws.
            Connections.Add(Con)
            Con.InitializeCommands()

            For x As Integer = 0 To Con.DConnection.Profiles.Count - 1
                Try

                    Dim NewCon As New ConnectionSchema
                    NewCon.ConnectionName = Con.DConnection.Profiles(x)
                    ' The sub-profile file is read before the duplicate check, so an unreadable
                    ' file is logged even when that name is already registered.
                    NewCon.DConnection = OpenProfileCon(NewCon.ConnectionName)
                    ' Names already present are skipped, so only new sub-profiles are appended and
                    ' opened.
                    If Exists(NewCon.ConnectionName) = False Then

                        Connections.Add(NewCon)
                        NewCon.InitializeCommands()

                        Dim Err = OpenConnection(NewCon.ConnectionName)

                    End If
                Catch ex As Exception

                    LogEvent(Current, CurrentUser, "Unable to add connection: " & ex.Message, False, "Connection", "1", 4107, Con)

                End Try
            Next
        Catch ex As Exception

            LogEvent(Current, CurrentUser, "Unable to add connection: " & ex.Message, False, "Connection", "1", 10150, Con)

        End Try
    End Sub
    ''' <summary>
    ''' Appends a ready-built schema with no duplicate check; an InitializeCommands failure is
    ''' logged, but the entry remains in the list.
    ''' </summary>
    Sub AddConnection(ByVal con As ConnectionSchema)
        Try

            Connections.Add(con)
            con.InitializeCommands()

        Catch ex As Exception
            LogEvent(Current, CurrentUser, "Unable to add connection: " & ex.Message, False, "Connection", "1", 10150, con)

        End Try

    End Sub
    ''' <summary>
    ''' Builds the connection from explicit values without reading or decrypting a profile; there is
    ''' no duplicate check and no Try, so exceptions reach the caller.
    ''' </summary>
    Sub AddConnection(ByVal Name As String, ByVal Type As String, ByVal Database As String, ByVal Server As String, ByVal Username As String, ByVal Password As String, ByVal Trusted As Boolean, ByVal Port As String, ByVal DSN As String, ByVal SelectProduct As Boolean, ByVal SelectedProduct As String, ByVal PrefixSchema As Boolean)
        Dim Con As New ConnectionSchema

        Con.ConnectionName = Name
        Con.DConnection = New DatabaseConnection With {.Type = Type, .Database = Database, .Server = Server, .UserName = Username, .Password = Password, .Trusted = Trusted, .Port = Port, .DSN = DSN, .SelectProduct = SelectProduct, .SelectedProduct = SelectedProduct, .PrefixSchema = PrefixSchema}
        Connections.Add(Con)
        Con.InitializeCommands()

    End Sub
    ''' <summary>
    ''' Checks every entry with a matching name; if none returns True, the function ends without a
    ''' Return and so yields the Boolean default, False.
    ''' </summary>
    Function ConnectionOpen(ByVal Name As String) As Boolean
        For Each con In Connections
            If con.ConnectionName = Name Then

                If con.DConnection.Type = "REVQWEBSERVICE" Then
                    Dim web As RevQWebService = con.DConnection.Connection
                    ' A web-service entry counts as open only when its stored credentials pass the
                    ' test; otherwise the loop continues.
                    Dim response As WebServiceResponse = web.TestCredentials(con.DConnection.UserName, con.DConnection.Password, con.DConnection.DSN)
                    If response.Status = StatusCode.Success Then
                        Return True
                    End If
                ElseIf con.DConnection.Type = "ROCKET" Then
                    ' The ROCKET, POSTGRESQL, ACCESS, FILE and SQLITE types are reported open
                    ' without any check.
                    Return True
                ElseIf con.DConnection.Type = "POSTGRESQL" Then
                    Return True
                ElseIf con.DConnection.Type = "ACCESS" Then
                    Return True
                ElseIf con.DConnection.Type = "FILE" Then
                    Return True
                ElseIf con.DConnection.Type = "SQLITE" Then
                    Return True
                Else

                    ' An entry named TEMP with an empty type is treated as open.
                    If con.DConnection.Type = "" And con.ConnectionName = "TEMP" Then Return True
                    If con.DConnection.UseDataServiceConnector = True Then
                        Dim result = GetDataFromDataService(con)
                        ' A data-service connection counts as open only when the service returns
                        ' the message "No Data".
                        If result.Message = "No Data" Then Return True
                    ElseIf con.DConnection.Connection IsNot Nothing Then
                        ' Any state other than Closed, such as Open or Connecting, counts as open.
                        If con.DConnection.Connection.State <> ConnectionState.Closed Then
                            Return True
                        End If

                    End If


                End If

            End If
        Next

    End Function
    ''' <summary>
    ''' Entries whose Connection is Nothing are skipped. A web service is only logged, and the
    ''' POSTGRESQL, ACCESS, FILE and ROCKET types are left untouched. Every other type, SQLITE
    ''' included, is closed only when its state is Open.
    ''' </summary>
    Sub CloseConnection(ByVal Name As String)
        For Each con In Connections
            If con.ConnectionName = Name Then
                If con.DConnection.Connection IsNot Nothing Then
                    Try
                        If con.DConnection.Type = "REVQWEBSERVICE" Then
                            LogEvent(Current, CurrentUser, "Closing connection: " & con.ConnectionName & "...", False, "Database", "4", 3, con)
                        ElseIf con.DConnection.Type = "POSTGRESQL" Then

                        ElseIf con.DConnection.Type = "ACCESS" Then

                        ElseIf con.DConnection.Type = "FILE" Then

                        ElseIf con.DConnection.Type = "ROCKET" Then

                        ElseIf con.DConnection.Connection.State = ConnectionState.Open Then
                            con.DConnection.Connection.Close()
                            LogEvent(Current, CurrentUser, "Closing connection: " & con.ConnectionName & "...", False, "Database", "4", 3, con)
                        End If
                    Catch ex As Exception
                        ' A failed close is logged, and the loop goes on to any further entries
                        ' with the same name.
                        LogErr(Current, CurrentUser, "Unable to close connection: " & con.ConnectionName & " " & ex.Message, False, "Database", "1", 3, con)


                    End Try
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Decrypt and Encrypt both key Simple3Des with pwd, so reading a value needs the same pwd that
    ''' was used to write it.
    ''' </summary>
    Private Function Decrypt(ByVal text As String, ByVal pwd As String) As String
        Dim tdes = New Simple3Des(pwd)
        Dim eText As String = tdes.DecryptData(text)
        Return eText
    End Function
    Private Function Encrypt(ByVal text As String, ByVal pwd As String)
        Dim tdes = New Simple3Des(pwd)
        Dim eText As String = tdes.EncryptData(text)
        Return eText
    End Function
    Function ReturnDBConnection(ByVal Name As String) As DatabaseConnection
        Return OpenProfileCon(Name)
    End Function

    ''' <summary>
    ''' Each line is split on "|": field 1 is the tag and field 2 the value. Encrypted values use
    ''' the key User &amp; "SS". User starts as the machine name, becomes the account domain SID for
    ''' roaming profiles, and becomes the domain name plus CompanyID after an AD line.
    ''' </summary>
    Function OpenProfileCon(ByVal Name As String) As DatabaseConnection
        Dim DCon As New DatabaseConnection
        ' A missing profile file throws here; the AddConnection overloads catch it and log it.
        Dim Lines() As String = System.IO.File.ReadAllLines(Resources.ProfilesDirectory & "\" & Name & "\profile.vdp")
        Dim User As String = Environment.MachineName

        If IsRoamingProfile(Lines) Then

            Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim val As String = identity.User.AccountDomainSid.ToString()
            User = val

            DCon.Roaming = True
        End If
        For x As Integer = 0 To Lines.Count - 1
            Dim L() As String = Split(Lines(x), "|")
            ' Every line must have at least two "|"-separated fields or this index throws. Lines
            ' are handled in file order, so an AD line changes the key only for the lines after
            ' it.
            Select Case L(1)
                Case "AD"
                    ' When the user is neither admin nor on an AD server, reading stops at the AD
                    ' line, and all later fields keep their defaults.
                    If IsAdmin = False And ADServer = False Then
                        Exit For
                    Else
                        User = Environment.UserDomainName + Resources.CompanyID
                    End If
                Case "Serv"
                    DCon.Server = Decrypt(L(2), User & "SS")
                Case "Data"
                    If L(2) = "" Then
                        DCon.Database = ""
                    Else
                        DCon.Database = Decrypt(L(2), User & "SS")
                    End If
                Case "Usr"
                    DCon.UserName = Decrypt(L(2), User & "SS")
                Case "Psw"
                    DCon.Password = Decrypt(L(2), User & "SS")
                Case "Trs"
                    ' The string value is implicitly converted, so it must read as a Boolean such
                    ' as "True" or "False".
                    DCon.Trusted = L(2)
                Case "Typ"
                    DCon.Type = Decrypt(L(2), User & "SS")
                    ' Maps the two provider class names to MSSQL and System.Data.OleDb to ACCESS,
                    ' so the type checks elsewhere see the short names.
                    If DCon.Type = "DevExpress.XtraReports.Native.LocalData.SqlDataSourceConnectionProvider" Or DCon.Type = "SqlDataSourceConnectionProvider" Then DCon.Type = "MSSQL"
                    If DCon.Type = "System.Data.OleDb" Then DCon.Type = "ACCESS"
                Case "TSL"
                    DCon.TLSSSL = L(2)
                Case "Enc"
                    DCon.Encrypted = L(2)
                Case "Cer"
                    DCon.TrustServerCertificate = L(2)
                Case "DSC"
                    DCon.UseDataServiceConnector = L(2)

                Case "Data Service Connector"
                    ' A decryption failure is ignored, and DataServiceConnector keeps its default.
                    Try
                        DCon.DataServiceConnector = Decrypt(L(2), User & "SS")
                    Catch ex As Exception
                    End Try

                Case "APIK"
                    ' An empty APIK value is skipped rather than decrypted.
                    If L(2) <> "" Then DCon.APIKey = Decrypt(L(2), User & "SS")
                Case "DSN"
                    DCon.DSN = Decrypt(L(2), User & "SS")
                Case "Prod"
                    Dim DC = Decrypt(L(2), User & "SS")
                    ' An empty decrypted product leaves SelectedProduct at its default.
                    If DC <> "" Then DCon.SelectedProduct = DC
                Case "PSch"
                    DCon.PrefixSchema = L(2)
                Case "USS"
                    ' Sets the shared UseServerSide setting rather than a per-connection field, so
                    ' the most recently loaded profile decides it.
                    UseServerSide = L(2)

                Case "Prfl"
                    DCon.Profiles.Add(L(2))
                Case "Schm"
                    DCon.Schemas.Add(L(2))
            End Select
        Next
        ' For server-style types, a "host:port" value is split apart: "db01:1433" gives Server
        ' "db01" and Port "1433". Only the first two parts are used, so "a:b:c" gives Server "a"
        ' and Port "b".
        If DCon.Server.Contains(":") = True And DCon.Type <> "REVQWEBSERVICE" And DCon.Type <> "SCHEDULER" And DCon.Type <> "ROCKET" And DCon.Type <> "SQLITE" And DCon.Type <> "FILE" And DCon.Type <> "POSTGRESQL" And DCon.Type <> "ACCESS" Then

            Dim ServerData() As String = Split(DCon.Server, ":")
            If ServerData.Count > 1 Then
                DCon.Server = ServerData(0)
                DCon.Port = ServerData(1)
            End If
        End If
        ' Applies the same split on ";" after the colon split: "db01;5000" gives Server "db01" and
        ' Port "5000".
        If DCon.Server.Contains(";") = True And DCon.Type <> "REVQWEBSERVICE" And DCon.Type <> "SCHEDULER" And DCon.Type <> "ROCKET" And DCon.Type <> "SQLITE" And DCon.Type <> "FILE" And DCon.Type <> "POSTGRESQL" And DCon.Type <> "ACCESS" Then

            Dim ServerData() As String = Split(DCon.Server, ";")
            If ServerData.Count > 1 Then
                DCon.Server = ServerData(0)
                DCon.Port = ServerData(1)
            End If
        End If


        Return DCon
    End Function

End Class
End Namespace
