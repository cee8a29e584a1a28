' Builds SQL Server connection strings from profile connections that are looked up by name, and a
' snapshot file of encrypted login values. The Set methods each take a DatabaseConnection from
' OpenProfileCon, give it a new SqlConnection, and write the connection string to the shared
' Common.Application.connectionstring before copying it onto the connection, so whichever of them
' runs last leaves its string there. CreateSnapShotConnection replaces
' Common.Application.WindowsCfgFile, fills it through EncryptConnValueandSave, then has
' SaveSnapShotFile write it to the profiles directory. Option Compare Text makes every string
' comparison here case-insensitive, including the Select Case tests on product and property names.
Option Compare Text

Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.Xml
Imports System.ServiceProcess
Imports System.Security.AccessControl
Imports System.Drawing.Printing
Imports DevExpress.XtraVerticalGrid
Imports System.Deployment
Imports System.Data.SqlTypes
Imports DevExpress.Utils
Imports System.Windows.Forms
Imports System.ComponentModel.LicenseException
Imports VDM.Common
Imports Oracle.ManagedDataAccess.Client
Imports U2.Data.Client
Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports VDMCore.Common
Imports System.Runtime.CompilerServices


Namespace VDM
Partial Public Class ApplicationConnections


#Region "Properties"

    ''' <summary>
    ''' Assigned only by SetMDSConnection, and only when the profile names a SQL database; until
    ''' then it stays Nothing.
    ''' </summary>
    Dim _MDSCon As SqlConnection
    Dim _DatabaseCon As DatabaseConnection

#End Region

#Region "Subs"

    ''' <summary>
    ''' Uses the profile's SQLDatabase entry as the profile connection name. With an empty name
    ''' nothing runs, so both fields keep their earlier values.
    ''' </summary>
    Public Sub SetMDSConnection()
        Dim _Connection As DatabaseConnection
        If Common.Application.Profile.SQLDatabase <> "" Then
            _Connection = OpenProfileCon(Common.Application.Profile.SQLDatabase)


            ' The string built below has no catalog, so the connection uses the login's default
            ' database on that server.
            _Connection.Connection = New SqlClient.SqlConnection
            If _Connection.Trusted = True Then
                Common.Application.connectionstring = "Data Source=" & _Connection.Server & ";Integrated Security=SSPI;"
            Else
                Common.Application.connectionstring = "UID=" & _Connection.UserName & ";PWD=" & _Connection.Password & ";Data Source=" & _Connection.Server & ";"
            End If
            _Connection.ConnectionString = Common.Application.connectionstring
            _Connection.Connection.ConnectionString = Common.Application.connectionstring
            _MDSCon = _Connection.Connection
            _DatabaseCon = _Connection
        End If
    End Sub

#End Region
#Region "Functions"

    ''' <summary>
    ''' Unlike SetMDSConnection, the connection is only returned to the caller and is not stored in
    ''' a field, though the shared connection string is still overwritten.
    ''' </summary>
    Public Function SetDWConnection(ByVal Name As String) As SqlConnection
        Dim _Connection As DatabaseConnection

        _Connection = OpenProfileCon(Name)
        _Connection.Connection = New SqlClient.SqlConnection
        If _Connection.Trusted = True Then
            ' The trusted branch uses "Database=" and the other branch uses "Initial Catalog=";
            ' SqlClient accepts both keywords for the same setting.
            Common.Application.connectionstring = "Database=" & _Connection.Database & ";Data Source=" & _Connection.Server & ";Integrated Security=SSPI;"
        Else
            Common.Application.connectionstring = "UID=" & _Connection.UserName & ";PWD=" & _Connection.Password & ";Initial Catalog=" & _Connection.Database & ";Data Source=" & _Connection.Server & ";"
        End If
        _Connection.ConnectionString = Common.Application.connectionstring

        _Connection.Connection.ConnectionString = Common.Application.connectionstring

        Return _Connection.Connection

    End Function

    ''' <summary>
    ''' Keeps the most recent connection built by SetMDSDBFileConnection, even after a later call
    ''' replaces it.
    ''' </summary>
    Private _MDSDBFileCon As SqlConnection
    Private _MDSDBFileConSchema As ConnectionSchema

    ''' <summary>
    ''' Unlike SetMDSConnection, it does not test the SQLDatabase entry for an empty value before
    ''' looking it up.
    ''' </summary>
    Public Sub SetMDSDBFileConnection()
        Dim _Connection As DatabaseConnection

        _Connection = OpenProfileCon(Common.Application.Profile.SQLDatabase)

        _Connection.Connection = New SqlClient.SqlConnection
        Dim _Database As String = ""
        ' The catalog comes from the running product name, compared without regard to case:
        ' "EnterpriseMoney" gives "EnterpriseMoneySystem", and any unmatched name gives
        ' "EnterpriseSystem".
        Select Case System.Windows.Forms.Application.ProductName
            Case "EnterpriseVendor"
                _Database = "EnterpriseVendorSystem"


            Case "EnterpriseMoney"
                _Database = "EnterpriseMoneySystem"

            Case Else
                _Database = "EnterpriseSystem"


        End Select

        If _Connection.Trusted = True Then
            Common.Application.connectionstring = "Data Source=" & _Connection.Server & ";Initial Catalog=" & _Database & ";Integrated Security=SSPI;"
        Else
            Common.Application.connectionstring = "UID=" & _Connection.UserName & ";PWD=" & _Connection.Password & ";Data Source=" & _Connection.Server & ";Initial Catalog=" & _Database & ";"
        End If
        _Connection.Database = _Database
        _Connection.ConnectionString = Common.Application.connectionstring
        _Connection.Connection.ConnectionString = Common.Application.connectionstring
        ' Switched off for this connection whatever the profile held.
        _Connection.PrefixSchema = False


        _MDSDBFileCon = _Connection.Connection
        ' Registers the connection under "MDSDBFile" only once. On later calls _MDSDBFileCon is
        ' updated, but the registered schema keeps the DatabaseConnection from the first call.
        If Common.Application.Connections.Exists("MDSDBFile") = False Then
            _MDSDBFileConSchema = New ConnectionSchema
            _MDSDBFileConSchema.DConnection = _Connection
            _MDSDBFileConSchema.ConnectionName = "MDSDBFile"
            Common.Application.Connections.AddConnection(_MDSDBFileConSchema)
        End If


    End Sub




    ''' <summary>
    ''' Uses the same server and credentials as the MDS profile but picks the catalog without the
    ''' "System" suffix, so "EnterpriseVendor" maps to "EnterpriseVendor".
    ''' </summary>
    Public Sub CreateSnapShotConnection()
        Dim _Connection As DatabaseConnection
        _Connection = OpenProfileCon(Common.Application.Profile.SQLDatabase)


        Dim _Database As String = ""
        Select Case System.Windows.Forms.Application.ProductName
            Case "EnterpriseVendor"
                _Database = "EnterpriseVendor"


            Case "EnterpriseMoney"
                _Database = "EnterpriseMoney"

            Case Else
                _Database = "Enterprise"


        End Select
        ' A new profile object is created, so no login value from an earlier snapshot carries into
        ' this one.
        Common.Application.WindowsCfgFile = New ConnectionProfile
        'Encrypt the values for the SnapShot
        EncryptConnValueandSave(CStr(Server(_Connection.Server, "", _Connection.Port)), Environment.MachineName + "13042005", "LoginServer")
        EncryptConnValueandSave(_Database, Environment.MachineName + "13042005", "LoginDatabase")
        EncryptConnValueandSave(_Connection.UserName, Environment.MachineName + "13042005", "LoginUserName")
        EncryptConnValueandSave(_Connection.Password, Environment.MachineName + "13042005", "LoginPassword")
        EncryptConnValueandSave(_Connection.Trusted.ToString, Environment.MachineName + "13042005", "LoginTrustedConnection")
        EncryptConnValueandSave(_Connection.Type, Environment.MachineName + "13042005", "LoginConnectionType")
        EncryptConnValueandSave(_Connection.DSN, Environment.MachineName + "13042005", "LoginDSN")
        EncryptConnValueandSave(_Connection.SelectedProduct, Environment.MachineName + "13042005", "LoginSelectProduct")
        EncryptConnValueandSave(_Connection.PrefixSchema, Environment.MachineName + "13042005", "LoginPrefixSchema")
        ' Every snapshot is written with quick logon set to True.
        EncryptConnValueandSave("True", Environment.MachineName + "13042005", "LoginQuickLogon")
        SaveSnapShotFile("LoginSnap")

    End Sub
    ''' <summary>
    ''' Each value is encrypted with a key made from the machine name, so decrypting it needs the
    ''' same machine name. A property name that matches no case is ignored.
    ''' </summary>
    Private Sub EncryptConnValueandSave(ByVal ValueFromConnectionProp As String, ByVal KeyForEncrypt As String, ByVal ConnectionProfileProp As String)
        Try
            ' Here we use the machine name for the key
            Dim alg As New Simple3Des(KeyForEncrypt)

            ' Encrypt the value
            Dim EncValue As String = alg.EncryptData(ValueFromConnectionProp)

            Select Case ConnectionProfileProp
                Case "LoginServer"
                    Common.Application.WindowsCfgFile.LoginServer = EncValue
                Case "LoginDatabase"
                    Common.Application.WindowsCfgFile.LoginDatabase = EncValue
                Case "LoginUserName"
                    Common.Application.WindowsCfgFile.LoginUserName = EncValue
                Case "LoginPassword"
                    Common.Application.WindowsCfgFile.LoginPassword = EncValue
                Case "LoginTrustedConnection"
                    ' The three Boolean targets store CBool of the plain input, not the encrypted
                    ' text. A value that CBool can't convert raises an exception, which the Catch
                    ' absorbs, leaving that property unchanged.
                    Common.Application.WindowsCfgFile.LoginTrustedConnection = CBool(ValueFromConnectionProp)
                Case "LoginConnectionType"
                    Common.Application.WindowsCfgFile.LoginConnectionType = EncValue
                Case "LoginDSN"
                    Common.Application.WindowsCfgFile.LoginDSN = EncValue
                Case "LoginSelectProduct"
                    Common.Application.WindowsCfgFile.LoginSelectProduct = EncValue
                Case "LoginPrefixSchema"
                    Common.Application.WindowsCfgFile.LoginPrefixSchema = CBool(ValueFromConnectionProp)
                Case "LoginQuickLogon"
                    Common.Application.WindowsCfgFile.LoginQuickLogon = CBool(ValueFromConnectionProp)
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Joins only the non-empty parts with commas. For example, "SQL01", "" and "" gives just
    ''' "SQL01", while all three filled gives "server,port,type".
    ''' </summary>
    Private Function Server(ByVal loginserver As String, ByVal loginport As String, ByVal LoginConnectionType As String) As Object
        Dim ServerSwap As String = ""
        If loginport = "" And LoginConnectionType = "" Then
            ServerSwap = loginserver
        ElseIf loginport <> "" And LoginConnectionType <> "" Then
            ServerSwap = loginserver & "," & loginport & "," & LoginConnectionType
        ElseIf loginport <> "" And LoginConnectionType = "" Then
            ServerSwap = loginserver & "," & loginport
        ElseIf loginport = "" And LoginConnectionType <> "" Then
            ServerSwap = loginserver & "," & LoginConnectionType
        End If
        Return ServerSwap
    End Function
    ''' <summary>
    ''' Builds the path as ProfilesDirectory\FileName.xml, and StreamWriter replaces any existing
    ''' file of that name. The content is a "[Login]" section of "key = value" lines, not XML.
    ''' </summary>
    Private Sub SaveSnapShotFile(ByVal FileName As String)
        Try
            Try
                FileName = Common.Application.Profile.ProfilesDirectory & "\" & FileName & ".xml"
                Dim sw As New StreamWriter(FileName)
                ' Lines end with Chr(13), a carriage return with no line feed. Boolean properties
                ' are concatenated as "True" or "False".
                sw.Write("[Login]" & Chr(13) & "LoginServer = " & Common.Application.WindowsCfgFile.LoginServer & Chr(13))
                sw.Write("LoginDatabase = " & Common.Application.WindowsCfgFile.LoginDatabase & Chr(13))
                sw.Write("LoginUserName = " & Common.Application.WindowsCfgFile.LoginUserName & Chr(13))
                sw.Write("LoginPassword = " & Common.Application.WindowsCfgFile.LoginPassword & Chr(13))
                sw.Write("LoginTrustedConnection = " & Common.Application.WindowsCfgFile.LoginTrustedConnection & Chr(13))
                sw.Write("LoginConnectionType = " & Common.Application.WindowsCfgFile.LoginConnectionType & Chr(13))
                sw.Write("LoginDSN = " & Common.Application.WindowsCfgFile.LoginDSN & Chr(13))
                sw.Write("LoginSelectProduct = " & Common.Application.WindowsCfgFile.LoginSelectProduct & Chr(13))
                sw.Write("LoginPrefixSchema = " & Common.Application.WindowsCfgFile.LoginPrefixSchema & Chr(13))
                sw.Write("LoginQuickLogon = " & Common.Application.WindowsCfgFile.LoginQuickLogon & Chr(13))
                sw.Close()
            Catch exp20 As Exception
                ' If writing fails, the error is logged against the currently selected connection.
                ' The outer Try absorbs any exception raised while logging, so the caller never
                ' sees a failure.
                Common.Application.WriteToLogs(Common.Application.Log, Common.Application.MainForm.View.ViewName, "Application.Session - Error  = " & exp20.Message, False, "", "ApplicationConnections", 19567, Common.Application.Connections.ReturnConnection(Common.Application.Connections.SelectedConnection))
            End Try
        Catch ex As Exception
        End Try
    End Sub


#End Region

End Class

End Namespace
