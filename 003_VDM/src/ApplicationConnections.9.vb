' Keeps the application's list of named connections and builds each DatabaseConnection from a
' profile file of "!!"-separated key and value lines, most values decrypted with a key made from a
' seed. The AddConnection overloads add a ConnectionSchema to m_Connections and then call
' InitializeCommands on it. The name-based overload also loads every sub-profile named by the
' profile's Profile lines. ConnectionOpen and CloseConnection find entries by name and handle each
' connection type differently. Option Compare Text makes the = and Select Case string comparisons
' here case-insensitive, so name lookups and the key matching in OpenProfileCon ignore case.
Option Compare Text

Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography

Imports VDMLibrary.RevQ

Partial Public Class ApplicationConnections

    Public Sub AddConnection(ByVal Name As String)

        Dim con As New ConnectionSchema

        con.ConnectionName = Name

        Try
            ' If the profile can't be read or parsed, nothing is added and the outer Catch logs
            ' the error.
            con.DConnection = OpenProfileCon(Name)

            ' The schema is added before InitializeCommands runs, so if that call throws, the
            ' entry stays in the list.
            Me.m_Connections.Add(con)

            con.InitializeCommands()

            ' Profiles holds the values of the file's Profile lines in file order, so an empty
            ' list adds nothing more.
            For prof As Integer = 0 To con.DConnection.Profiles.Count - 1
                Try
                    Dim conP As New ConnectionSchema

                    conP.ConnectionName = con.DConnection.Profiles.Item(prof)
                    conP.DConnection = OpenProfileCon(conP.ConnectionName)

                    ' Each sub-profile file is read before this check, but it is added and opened
                    ' only when no entry with that name exists yet. The parent itself is added
                    ' without this check.
                    If Not Exists(conP.ConnectionName) Then
                        Me.m_Connections.Add(conP)
                        conP.InitializeCommands()
                        OpenConnection(conP.ConnectionName)
                    End If

                Catch ex As Exception

                    ' A failing sub-profile is logged and the loop moves on to the next one.
                    WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening adding additional connection. " & ex.Message, False, "AddConnection", "Error", 4107, con, Nothing)
                End Try

            Next

        Catch ex As Exception

            WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error adding connection. " & ex.Message, False, "AddConnection", "Error", 10150, con, Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' The schema is added as given, with no duplicate-name check.
    ''' </summary>
    Public Sub AddConnection(con As ConnectionSchema)
        Try
            Me.m_Connections.Add(con)

            con.InitializeCommands()

        Catch ex As Exception

            WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error adding connection. " & ex.Message, False, "AddConnection", "Error", 10150, con, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the connection from the given values without reading a profile file. Fields not
    ''' listed, such as Roaming or TLSSSL, keep their defaults, and an exception from
    ''' InitializeCommands reaches the caller because there is no Catch here.
    ''' </summary>
    Public Sub AddConnection(ByVal Name As String, ByVal Type As String, ByVal Database As String, ByVal Server As String, ByVal Username As String, ByVal Password As String, ByVal Trusted As Boolean, ByVal Port As String, ByVal DSN As String, ByVal SelectProduct As Boolean, ByVal SelectedProduct As String, ByVal PrefixSchema As Boolean)

        Dim con As New ConnectionSchema

        con.ConnectionName = Name
        con.DConnection = New DatabaseConnection

        With con.DConnection
            .Type = Type
            .Database = Database
            .Server = Server
            .UserName = Username
            .Password = Password
            .Trusted = Trusted
            .Port = Port
            .DSN = DSN
            .SelectProduct = SelectProduct
            .SelectedProduct = SelectedProduct
            .PrefixSchema = PrefixSchema
        End With

        Me.m_Connections.Add(con)

        con.InitializeCommands()

    End Sub

    Public Function ConnectionOpen(ByVal Name As String) As Boolean

        ' Several entries may share a name. The first one that passes its type's check returns
        ' True, and a failed check moves on to the next entry.
        For Each conn As ConnectionSchema In m_Connections
            If conn.ConnectionName = Name Then
                If conn.DConnection.Type = "RevQ SaaS" Then
                    Dim Rconn As RevQCon = conn.DConnection.Connection
                    ' Credentials are checked against the service using the stored user name,
                    ' password and DSN instead of a connection state.
                    Dim status As TestCredentialsObj = Rconn.TestCredentials(conn.DConnection.UserName, conn.DConnection.Password, conn.DConnection.DSN)
                    If status.Status = RetCode.SUCCESS Then
                        Return True
                    Else
                        Continue For
                    End If
                ElseIf conn.DConnection.Type = "Datasent" Then
                    ' These types count as open without any check.
                    Return True
                ElseIf conn.DConnection.Type = "InterProse ACE" Then
                    Return True
                ElseIf conn.DConnection.Type = "InterSystems DeepSee" Then
                    Return True
                ElseIf conn.DConnection.Type = "InterSystems IRIS BI" Then
                    Return True
                ElseIf conn.DConnection.Type = "QuaneVo" Then
                    Return True
                ElseIf conn.DConnection.Type = "" And conn.ConnectionName = "Database Files" Then
                    Return True
                ElseIf conn.DConnection.UseDataServiceConnector Then
                    ' Open only when the returned Message text equals "Success".
                    If GlobalVars.DataServiceConnectionOpen(conn).Message = "Success" Then
                        Return True
                    Else
                        Continue For
                    End If
                ElseIf conn.DConnection.Connection IsNot Nothing Then
                    ' Any state other than Closed returns True, not only Open.
                    If conn.DConnection.Connection.State <> ConnectionState.Closed Then
                        Return True
                    End If
                End If
            End If
        Next

        ' Reached when no entry has the name or none passed its check.
        Return False

    End Function

    Public Sub CloseConnection(ByVal Name As String)

        ' Every entry with the name is handled, and entries whose Connection is Nothing are
        ' skipped.
        For Each con As ConnectionSchema In Connections
            If con.ConnectionName = Name Then
                If con.DConnection.Connection IsNot Nothing Then
                    Try
                        ' One service type only writes the log entry, and the other listed types
                        ' do nothing. Close is called only for the remaining types.
                        If con.DConnection.Type = "RevQ SaaS" Then
                            WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Closed Connection: " & con.ConnectionName & ".", False, "CloseConnection", "Info", 3, con, Nothing)
                        ElseIf con.DConnection.Type = "InterProse ACE" Then
                        ElseIf con.DConnection.Type = "InterSystems DeepSee" Then
                        ElseIf con.DConnection.Type = "InterSystems IRIS BI" Then
                        ElseIf con.DConnection.Type = "Datasent" Then
                        Else
                            ' A connection in any state other than Open is left as it is and not
                            ' logged.
                            If con.DConnection.Connection.State = ConnectionState.Open Then
                                con.DConnection.Connection.Close()
                                WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Closed Connection: " & con.ConnectionName & ".", False, "CloseConnection", "Info", 3, con, Nothing)
                            End If
                        End If
                    Catch ex As Exception
                        ' Errors go to the event log through WriteEvent, and the loop carries on
                        ' with the next entry.
                        WriteEvent(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error closing connection: " & con.ConnectionName & ". " & ex.Message, False, "CloseConnection", EventLogEntryType.Error, 3, con)
                    End Try
                End If
            End If
        Next

    End Sub

    Private Function DecodeItem(ByVal CipherText As String, ByVal Password As String) As String

        ' Each call builds a new Simple3Des from the given password, so the seed chosen in
        ' OpenProfileCon decides the key.
        Dim decode As New Simple3Des(Password)

        Return decode.DecryptData(CipherText)

    End Function

    ''' <summary>
    ''' With no return type declared, the result comes back as Object.
    ''' </summary>
    Private Function EncodeItem(ByVal PlainText As String, ByVal Password As String)

        Dim coder As New Simple3Des(Password)

        Return coder.EncryptData(PlainText)

    End Function

    Public Function ReturnDBConnection(ByVal Name As String) As DatabaseConnection
        ' Reads the profile with the default settings and does not add it to the list.
        Return OpenProfileCon(Name)
    End Function

    Public Function OpenProfileCon(ByVal Name As String) As DatabaseConnection

        ' Service-account profiles are allowed only when running the API or when
        ' ServiceAccountOpenWithSetup is set.
        Return OpenProfileCon(Name, GlobalVars.VDMSettings.ProfilesDirectory, updateQuickLogon:=True, companyId:=GlobalVars.VDMSettings.CompanyID, allowServiceAccount:=GlobalVars.RunningAPI OrElse GlobalVars.ServiceAccountOpenWithSetup)

    End Function

    Public Function OpenProfileCon(ByVal Name As String, profilesDirectory As String, updateQuickLogon As Boolean, companyId As String, allowServiceAccount As Boolean) As DatabaseConnection

        Dim con As New DatabaseConnection
        ' For Name "Sales", the file read is <profilesDirectory>\Connections\Sales.vdmcp. A
        ' missing file throws to the caller.
        Dim strconn() As String = File.ReadAllLines(Path.Combine(profilesDirectory, "Connections", Name & ".vdmcp"))
        ' The seed starts as the machine name. A roaming profile or a ServiceAccount line replaces
        ' it.
        Dim Seed As String = System.Environment.MachineName
        Dim fileVersion As New Version("0.0.0.0")

        If GlobalVars.CheckRoaming(strconn) Then
            Seed = GlobalVars.GetRoamingSeed
            con.Roaming = True
        End If

        For i As Integer = 0 To strconn.Count - 1
            ' The key is field 1 and the value is field 2, and field 0 is unused. A line with no
            ' "!!" throws at Line(1).
            Dim Line As String() = Split(strconn(i), "!!")
            Select Case Line(1)
                Case "Version"
                    Try
                        ' A version that can't be parsed leaves fileVersion at 0.0.0.0.
                        fileVersion = New Version(Line(2))
                    Catch ex As Exception

                    End Try
                Case "ServiceAccount"
                    If Not allowServiceAccount Then
                        ' Parsing stops here, so every later line is ignored and a partly filled
                        ' connection is returned.
                        Exit For
                    End If
                    ' The new seed applies only to lines after this one, so encrypted lines before
                    ' it are decoded with the earlier seed.
                    Seed = Environment.UserDomainName & companyId
                Case "Server"
                    con.Server = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                Case "Database"
                    ' An empty value is kept empty and not decrypted.
                    If Line(2) = "" Then
                        con.Database = ""
                    Else
                        con.Database = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                    End If
                Case "DatabaseLoginUserName"
                    con.UserName = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                Case "DatabaseLoginPassword"
                    con.Password = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                Case "TrustedConnection"
                    ' Text is converted to Boolean implicitly, so a value that is not Boolean text
                    ' throws and ends the whole parse.
                    con.Trusted = Line(2)
                Case "ConnectionType"
                    con.Type = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                    ' Older type names are mapped to the current ones so that later type checks
                    ' match.
                    If con.Type = "Cache Client" Or con.Type = "Cache" Then
                        con.Type = "InterSystems Caché"
                    End If
                    If con.Type = "DeepSee" Then
                        con.Type = "InterSystems DeepSee"
                    End If
                Case "TLSSSL"
                    con.TLSSSL = Line(2)
                Case "Encrypted"
                    con.Encrypted = Line(2)
                Case "TrustServerCertificate"
                    con.TrustServerCertificate = Line(2)
                Case "UseDataServiceConnector"
                    con.UseDataServiceConnector = Line(2)
                Case "DataServiceConnector"
                    Try
                        ' A decode failure is ignored, and DataServiceConnector keeps its earlier
                        ' value.
                        con.DataServiceConnector = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                    Catch ex2 As Exception

                    End Try
                Case "DSCXValue"
                    ' An empty value leaves APIKey unchanged.
                    If Line(2) <> "" Then
                        con.APIKey = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                    End If
                Case "DSN"
                    con.DSN = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                Case "SelectProduct"
                    Dim selProduct As String = DecodeItem(Line(2), Seed & "-PROFILE-KEY-PLACEHOLDER")
                    ' An empty decoded value leaves SelectedProduct as it was.
                    If selProduct <> "" Then
                        con.SelectedProduct = selProduct
                    End If
                Case "PrefixSchema"
                    con.PrefixSchema = Line(2)
                Case "QuickLogon"
                    If updateQuickLogon Then
                        ' This changes a global setting, so callers of the full overload can pass
                        ' False to avoid it.
                        GlobalVars.QuickLogon = Line(2)
                    End If
                Case "Profile"
                    con.Profiles.Add(Line(2))
                Case "Schema"
                    con.Schemas.Add(Line(2))
            End Select
        Next

        If con.Type = "SQL Client" AndAlso fileVersion < New Version("2026.1.16.0") Then
            con.TrustServerCertificate = True
            con.Encrypted = True
        End If

        If con.Server.Contains(":") And con.Type <> "RevQ SaaS" And con.Type <> "InterSystems DeepSee" And con.Type <> "InterSystems IRIS BI" And con.Type <> "InterProse ACE" And con.Type <> "QuaneVo" And con.Type <> "Oracle" And con.Type <> "Datasent" Then
            ' For example, "dbhost:1433" gives Server "dbhost" and Port "1433". In "a:b:c", the
            ' part "c" is dropped.
            Dim ServerArray As String() = Split(con.Server, ":")
            If ServerArray.Count > 1 Then
                con.Server = ServerArray(0)
                con.Port = ServerArray(1)
            End If
        End If

        If con.Server.Contains(", ") And con.Type <> "RevQ SaaS" And con.Type <> "InterSystems DeepSee" And con.Type <> "InterSystems IRIS BI" And con.Type <> "InterProse ACE" And con.Type <> "QuaneVo" And con.Type <> "Oracle" And con.Type <> "Datasent" Then
            ' This runs after the colon split, so "dbhost, 1433" gives Server "dbhost" and Port
            ' "1433".
            Dim ServerArray As String() = Split(con.Server, ", ")
            If ServerArray.Count > 1 Then
                con.Server = ServerArray(0)
                con.Port = ServerArray(1)
            End If
        End If

        Return con

    End Function

    ''' <summary>
    ''' This is the same list the Add methods fill and CloseConnection walks, so setting it replaces
    ''' their shared state.
    ''' </summary>
    Public Property Connections As List(Of ConnectionSchema)
        Set(ByVal value As List(Of ConnectionSchema))
            m_Connections = value
        End Set
        Get
            Return m_Connections
        End Get
    End Property

    Public Property LogonConnection As DatabaseConnection
        Set(ByVal value As DatabaseConnection)
            m_LogonConnection = value
        End Set
        Get
            Return m_LogonConnection
        End Get
    End Property

    Public Property Connection() As ConnectionSchema
        Set(ByVal value As ConnectionSchema)
            m_Connection = value
        End Set
        Get
            Return m_Connection
        End Get
    End Property

    Public Property SelectedConnection() As String
        Set(ByVal value As String)
            m_SelectedConnection = value
        End Set
        Get
            Return m_SelectedConnection
        End Get
    End Property

End Class
