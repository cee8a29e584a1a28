' Manages the named connections in m_Connections: adding them from a saved profile, from explicit
' settings or as a ready object, checking whether one is open, closing one, and reading a profile
' file into a DatabaseConnection. OpenProfileCon reads a .vdmcp file under the profiles directory
' and decrypts most values with a key built from the machine name, a roaming seed or a
' service-account seed. It then rewrites legacy type names and splits a port out of the server.
' AddConnection by name uses it for the main profile and again for each linked profile listed in
' it. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Linq
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports DevExpress.XtraReports.UI
Imports VDMPOSIntegration
Imports System.Data.Common
Imports System.Diagnostics.Eventing
Imports System.Text.Json
Imports VDMReports

Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Backs the Connection property. Nothing in this file sets it except that property.
    ''' </summary>
    Private m_Connection As ConnectionSchema

    ''' <summary>
    ''' If OpenProfileCon throws, the outer Catch logs the error and nothing is added. Each linked
    ''' profile has its own Try, so a bad one is logged and the others still load.
    ''' </summary>
    Public Sub AddConnection(Name As String)
        Dim oConnection As New ConnectionSchema
        oConnection.ConnectionName = Name
        Try
            oConnection.DConnection = OpenProfileCon(Name)
            m_Connections.Add(oConnection)
            ' The connection is already in the list at this point. If InitializeCommands throws,
            ' it stays listed and its linked profiles are skipped.
            oConnection.InitializeCommands()
            'Get Additional Connections
            For X As Integer = 0 To oConnection.DConnection.Profiles.Count - 1
                Try
                    Dim oAdditional As New ConnectionSchema
                    oAdditional.ConnectionName = oConnection.DConnection.Profiles(X)
                    oAdditional.DConnection = OpenProfileCon(oAdditional.ConnectionName)
                    ' A linked profile whose name is already listed is not added again, so two
                    ' profiles that name each other do not create duplicates. The profile file is
                    ' still read before this check.
                    If Exists(oAdditional.ConnectionName) = False Then
                        m_Connections.Add(oAdditional)
                        oAdditional.InitializeCommands()
                        ' Linked connections are opened here. This method does not open the main
                        ' connection.
                        OpenConnection(oAdditional.ConnectionName)
                    End If
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error opening adding additional connection. " & ex.Message, False, "AddConnection", "Error", 4107, oConnection, Nothing)
                End Try
            Next
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error adding connection. " & ex.Message, False, "AddConnection", "Error", 10150, oConnection, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the object as given, with no profile read. If InitializeCommands fails, the error is
    ''' logged and the connection stays listed.
    ''' </summary>
    Public Sub AddConnection(con As ConnectionSchema)
        Try

            m_Connections.Add(con)
            con.InitializeCommands()
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error adding connection. " & ex.Message, False, "AddConnection", "Error", 10150, con, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the connection from explicit values, with no profile file, decryption or port
    ''' splitting. There is no Try, so an InitializeCommands failure reaches the caller after the
    ''' connection has been added.
    ''' </summary>
    Public Sub AddConnection(Name As String, Type As String, Database As String, Server As String, Username As String, Password As String, Trusted As Boolean, Port As String, DSN As String, SelectProduct As Boolean, SelectedProduct As String, PrefixSchema As Boolean)
        Dim oConnection As New ConnectionSchema
        oConnection.ConnectionName = Name
        Dim dbCon As New DatabaseConnection
        dbCon.Type = Type
        dbCon.Database = Database
        dbCon.Server = Server
        dbCon.UserName = Username
        dbCon.Password = Password
        dbCon.Trusted = Trusted
        dbCon.Port = Port
        dbCon.DSN = DSN
        dbCon.SelectProduct = SelectProduct
        dbCon.SelectedProduct = SelectedProduct
        dbCon.PrefixSchema = PrefixSchema
        oConnection.DConnection = dbCon
        m_Connections.Add(oConnection)
        oConnection.InitializeCommands()

    End Sub

    ''' <summary>
    ''' The answer depends on the type. The stateless types listed count as open once found, and so
    ''' does an entry named Database Files with an empty type. Data-service connections ask the
    ''' service, and all other types check the ADO connection state.
    ''' </summary>
    Public Function ConnectionOpen(Name As String) As Boolean
        'RevQ SaaS was not passing the test credentials when token expired. It would automatically refresh but would return false on connection open
        For Each Connection As ConnectionSchema In m_Connections
            If Connection.ConnectionName = Name Then
                If Connection.DConnection.Type = "RevQ SaaS" Then
                    Dim oCon As RevQCon = DirectCast(Connection.DConnection.Connection, RevQCon)
                    ' A status of 0 from the credential test means success. Any other status falls
                    ' through, so the loop goes on to later entries and finally returns False.
                    If oCon.TestCredentials(Connection.DConnection.UserName, Connection.DConnection.Password, Connection.DConnection.DSN).Status = 0 Then
                        Return True
                    End If
                ElseIf Connection.DConnection.Type = "Datasent" Then
                    Return True
                ElseIf Connection.DConnection.Type = "InterProse ACE" Then
                    Return True
                ElseIf Connection.DConnection.Type = "InterSystems DeepSee" Then
                    Return True
                ElseIf Connection.DConnection.Type = "InterSystems IRIS BI" Then
                    Return True
                ElseIf Connection.DConnection.Type = "QuaneVo" Then
                    Return True
                ElseIf Connection.DConnection.Type = "" And Connection.ConnectionName = "Database Files" Then
                    Return True
                Else
                    If Connection.DConnection.UseDataServiceConnector Then
                        Dim serviceResult As StandardQueryResult = GlobalVars.DataServiceConnectionOpen(Connection)
                        If serviceResult.Message = "Success" Then
                            Return True
                        End If
                    Else
                        If Not Connection.DConnection.Connection Is Nothing Then
                            ' Any state other than Closed counts as open, including Connecting and
                            ' Broken.
                            If Not Connection.DConnection.Connection.State = ConnectionState.Closed Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Reached when no entry has this name or none of the checks passed.
        Return False
    End Function

    ''' <summary>
    ''' Acts on every entry with the name, not just the first, and skips entries with no Connection
    ''' object. The credential-tested type is only logged as closed. The stateless types are left
    ''' untouched. All other types are closed only when their state is Open.
    ''' </summary>
    Public Sub CloseConnection(Name As String)
        For Each Connection As ConnectionSchema In m_Connections
            If Connection.ConnectionName = Name Then
                If Not Connection.DConnection.Connection Is Nothing Then
                    Try
                        If Connection.DConnection.Type = "RevQ SaaS" Then
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Closed Connection: " & Connection.ConnectionName & ".", False, "CloseConnection", "Info", 3, Connection, Nothing)
                            'IP-ACE and Deepsee connections are stateless, no need to close the underlying connection
                        ElseIf Connection.DConnection.Type = "InterProse ACE" OrElse Connection.DConnection.Type = "InterSystems DeepSee" OrElse Connection.DConnection.Type = "InterSystems IRIS BI" Then
                        ElseIf Connection.DConnection.Type = "Datasent" Then
                        Else
                            If Connection.DConnection.Connection.State = ConnectionState.Open Then
                                Connection.DConnection.Connection.Close()
                                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Closed Connection: " & Connection.ConnectionName & ".", False, "CloseConnection", "Info", 3, Connection, Nothing)
                            End If
                        End If
                    Catch ex As Exception
                        ' Close failures go to the event log and are not rethrown, so the loop
                        ' carries on.
                        GlobalVars.WriteEvent(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error closing connection: " & Connection.ConnectionName & ". " & ex.Message, False, "CloseConnection", EventLogEntryType.Error, 3, Connection)
                    End Try

                End If
            End If
        Next
    End Sub

#Region "Connection File Encryption"

    ''' <summary>
    ''' Decryption needs the same Password that EncodeItem used, so a value written under another
    ''' machine name cannot be read back here.
    ''' </summary>
    Private Function DecodeItem(CipherText As String, Password As String) As String
        Dim des As New Simple3Des(Password)
        Dim decryptedText As String = des.DecryptData(CipherText)
        Return decryptedText
    End Function

    Private Function EncodeItem(PlainText As String, Password As String)
        Dim des As New Simple3Des(Password)
        Return des.EncryptData(PlainText)
    End Function
#End Region

    ''' <summary>
    ''' Reads the profile file again on every call instead of looking in m_Connections.
    ''' </summary>
    Public Function ReturnDBConnection(Name As String) As DatabaseConnection
        Return OpenProfileCon(Name)
    End Function

    ''' <summary>
    ''' Uses the configured directory and company id and updates the global QuickLogon.
    ''' Service-account profiles are allowed only when running the API or when the setup setting
    ''' permits it.
    ''' </summary>
    Public Function OpenProfileCon(Name As String) As DatabaseConnection
        'Open Connection
        Return OpenProfileCon(Name, GlobalVars.VDMSettings.ProfilesDirectory, True, GlobalVars.VDMSettings.CompanyID, GlobalVars.RunningAPI OrElse GlobalVars.ServiceAccountOpenWithSetup)
    End Function

    ''' <summary>
    ''' Each line is split on "!!", with items(1) as the key and items(2) as the value. A line with
    ''' too few parts throws and the whole read fails. Unknown keys are ignored, and a missing file
    ''' throws to the caller.
    ''' </summary>
    Public Function OpenProfileCon(Name As String, profilesDirectory As String, updateQuickLogon As Boolean, companyId As String, allowServiceAccount As Boolean) As DatabaseConnection
        'This method is a temporary addition that extends the configurable dependencies for API-specific configurations on Open Connection (fixing bug VDM-7389)
        Dim oDBCon As New DatabaseConnection

        Dim textString() As String = IO.File.ReadAllLines(IO.Path.Combine(profilesDirectory, "Connections", Name & ".vdmcp"))
        Dim MachineName As String = System.Environment.MachineName
        Dim connectionVersion As New System.Version("0.0.0.0")

        ' Roaming profiles use a shared seed instead of the machine name as the key prefix, so
        ' they can be read on other machines.
        If GlobalVars.CheckRoaming(textString) Then
            MachineName = GlobalVars.GetRoamingSeed()
            oDBCon.Roaming = True
        End If

        For i As Integer = 0 To textString.Count - 1
            Dim items() As String = Split(textString(i), "!!")
            Select Case items(1)
                Case "Version"
                    Try
                        connectionVersion = New System.Version(items(2))
                    Catch ex As Exception
                    End Try
                Case "ServiceAccount"
                    ' The key changes when this line is read, so only the lines after it are
                    ' decrypted with the domain and company key. When service accounts are not
                    ' allowed, Exit For stops reading and every later value keeps its default.
                    If allowServiceAccount Then
                        MachineName = Environment.UserDomainName & companyId
                    Else
                        Exit For
                    End If

                Case "Server"
                    ' Each encrypted value uses the current MachineName plus a fixed suffix as its
                    ' key.
                    oDBCon.Server = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                Case "Database"
                    If items(2) = "" Then
                        oDBCon.Database = ""
                    Else
                        oDBCon.Database = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                    End If
                Case "DatabaseLoginUserName"
                    oDBCon.UserName = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                Case "DatabaseLoginPassword"
                    oDBCon.Password = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                Case "TrustedConnection"
                    oDBCon.Trusted = items(2)
                Case "ConnectionType"
                    oDBCon.Type = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                    ' Legacy type names are rewritten so that later code sees only the current
                    ' names.
                    If oDBCon.Type = "Cache Client" Or oDBCon.Type = "Cache" Then
                        oDBCon.Type = "InterSystems Caché"
                    End If
                    If oDBCon.Type = "DeepSee" Then
                        oDBCon.Type = "InterSystems DeepSee"
                    End If
                Case "TLSSSL"
                    oDBCon.TLSSSL = items(2)
                Case "Encrypted"
                    oDBCon.Encrypted = items(2)
                Case "TrustServerCertificate"
                    oDBCon.TrustServerCertificate = items(2)
                Case "UseDataServiceConnector"
                    oDBCon.UseDataServiceConnector = items(2)
                Case "DataServiceConnector"
                    Try
                        ' A connector value that cannot be decoded is skipped, and the property
                        ' keeps its default.
                        oDBCon.DataServiceConnector = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                    Catch ex As Exception
                    End Try
                Case "DSCXValue"
                    If items(2) <> "" Then
                        oDBCon.APIKey = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                    End If
                Case "DSN"
                    oDBCon.DSN = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                Case "SelectProduct"
                    Dim product As String = DecodeItem(items(2), MachineName & "-XrO0VtQa*$2")
                    ' An empty decoded product leaves SelectedProduct unchanged.
                    If Not product = "" Then
                        oDBCon.SelectedProduct = product
                    End If
                Case "PrefixSchema"
                    oDBCon.PrefixSchema = items(2)
                Case "QuickLogon"
                    ' When updateQuickLogon is False the global flag is left as it is.
                    If updateQuickLogon Then
                        GlobalVars.QuickLogon = items(2)
                    End If
                Case "Profile"
                    ' Profile lines may repeat. Each one adds a linked profile name, which
                    ' AddConnection then opens.
                    oDBCon.Profiles.Add(items(2))
                Case "Schema"
                    oDBCon.Schemas.Add(items(2))
            End Select
        Next
        If oDBCon.Type = "SQL Client" Then
            ' Profiles written before this version get encryption and server-certificate trust
            ' turned on, whatever their own lines said.
            If connectionVersion < New System.Version("2026.1.16.0") Then
                oDBCon.TrustServerCertificate = True
                oDBCon.Encrypted = True
            End If
        End If
        ' For types not in the list, a server written as host:port is split in two. For example,
        ' "db01:1433" gives Server db01 and Port 1433, and with "a:b:c" the part after the second
        ' colon is dropped.
        If oDBCon.Server.Contains(":") And Not oDBCon.Type = "RevQ SaaS" And Not oDBCon.Type = "InterSystems DeepSee" And Not oDBCon.Type = "InterSystems IRIS BI" And Not oDBCon.Type = "InterProse ACE" And Not oDBCon.Type = "QuaneVo" And Not oDBCon.Type = "Oracle" And Not oDBCon.Type = "Datasent" Then
            Dim serverPort() As String = Split(oDBCon.Server, ":")
            If serverPort.Count > 1 Then
                oDBCon.Server = serverPort(0)
                oDBCon.Port = serverPort(1)
            End If
        End If
        ' A "host, port" server is then split the same way, so "db01, 1433" gives db01 and 1433.
        ' "db01,1433" without the space is left whole.
        If oDBCon.Server.Contains(", ") And Not oDBCon.Type = "RevQ SaaS" And Not oDBCon.Type = "InterSystems DeepSee" And Not oDBCon.Type = "InterSystems IRIS BI" And Not oDBCon.Type = "InterProse ACE" And Not oDBCon.Type = "QuaneVo" And Not oDBCon.Type = "Oracle" And Not oDBCon.Type = "Datasent" Then
            Dim serverPort() As String = Split(oDBCon.Server, ", ")
            If serverPort.Count > 1 Then
                oDBCon.Server = serverPort(0)
                oDBCon.Port = serverPort(1)
            End If
        End If
        Return oDBCon
    End Function

    ''' <summary>
    ''' Returns the list itself, not a copy, so changes made through it affect this object.
    ''' </summary>
    Public Property Connections() As List(Of ConnectionSchema)
        Get
            Return m_Connections
        End Get
        Set(Value As List(Of ConnectionSchema))
            m_Connections = Value
        End Set
    End Property

    Public Property LogonConnection() As DatabaseConnection
        Get
            Return m_LogonConnection
        End Get
        Set(Value As DatabaseConnection)
            m_LogonConnection = Value
        End Set
    End Property

    Public Property Connection() As ConnectionSchema
        Get
            Return m_Connection
        End Get
        Set(Value As ConnectionSchema)
            m_Connection = Value
        End Set
    End Property

    Public Property SelectedConnection() As String
        Get
            Return m_SelectedConnection
        End Get
        Set(Value As String)
            m_SelectedConnection = Value
        End Set
    End Property
End Class
