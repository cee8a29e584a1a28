' Keeps a machine's license state in settable properties and registers this installation with a
' license server. Register sends the company, key, password, machine name, user domain, product
' version and contact details to the server through GlobalProcedures.VB6DB, then branches on the
' exact text of the reply. On an accepted reply it fetches the license text and stores it line by
' line in LICINFO.TXT under the session's AppData folder. It then records the company and
' installer IDs on the session and calls SaveRegistry, Config and VDMMain.EnableContents in that
' order. Every other reply is written to the error log with its own code from 8001 to 8006. Option
' Compare Text makes the Select Case string matches in Register ignore case.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.OleDb
Imports DevExpress.XtraLayout
Imports DevExpress.XtraSplashScreen
Imports System.Xml.Serialization

Namespace VDM
    Public Class License
        ''' <summary>
        ''' _PC and _Domain start as empty strings rather than Nothing, so PC and Domain return an
        ''' empty string until a caller sets them.
        ''' </summary>
        Private _PC As String = ""
        Private _Domain As String = ""
        Private _NonValidate As Boolean = False
        Private _Site As Boolean = False
        Private _Developer As Boolean = False
        Private _viewonly As Boolean = False
        Private _Usage As Boolean = False
        ''' <summary>
        ''' _Distributor starts at 100, not 0, so Distributor reads 100 until a caller sets it.
        ''' </summary>
        Private _Distributor As Integer = 100
        Private _InstallerID As String = ""
        Private _ReleaseNotes As String = ""
        Private _UpdateURL As String = ""
        Private _SupportURL As String = ""
        Private _Express As Boolean = False
        Private _Agency As Boolean = False
        ''' <summary>
        ''' _RegisteredDate, _ExpressRegisterDate and _ExpDate have no initializer, so they hold the
        ''' Date default of 1 January of year 1 until set.
        ''' </summary>
        Private _RegisteredDate As Date
        Private _ExpressFullTrial As Boolean = False
        Private _ExpressRegisterDate As Date
        Private _LicenseExists As Boolean = False
        Private _BadLicense As Boolean = False
        Private _ExpDate As Date
        ''' <summary>
        ''' Starts at 0 and is only changed through the CheckRegistrationCount setter; nothing in
        ''' this class increments it.
        ''' </summary>
        Private _CheckRegistrationCount As Integer = 0
        Private _Message As String = ""
        Private _CurrentVersion As Version
        Private _NewVersion As Version
#Region "Properties"
        ''' <summary>
        ''' Each property in this region only returns or stores its backing field, with no
        ''' validation or side effects, and Register neither reads nor writes any of them, so their
        ''' values are entirely up to callers.
        ''' </summary>
        Public Property Message() As String
            Get
                Return _Message
            End Get
            Set(value As String)
                _Message = value
            End Set
        End Property
        Public Property CheckRegistrationCount() As Integer
            Get
                Return _CheckRegistrationCount
            End Get
            Set(value As Integer)
                _CheckRegistrationCount = value
            End Set
        End Property
        Public Property ExpDate() As Date
            Get
                Return _ExpDate
            End Get
            Set(value As Date)
                _ExpDate = value
            End Set
        End Property
        Public Property PC() As String
            Get
                Return _PC
            End Get
            Set(value As String)
                _PC = value
            End Set
        End Property
        Public Property Domain() As String
            Get
                Return _Domain
            End Get
            Set(value As String)
                _Domain = value
            End Set
        End Property
        Public Property NonValidate() As Boolean
            Get
                Return _NonValidate
            End Get
            Set(value As Boolean)
                _NonValidate = value
            End Set
        End Property
        Public Property Site() As Boolean
            Get
                Return _Site
            End Get
            Set(value As Boolean)
                _Site = value
            End Set
        End Property
        Public Property Developer() As Boolean
            Get
                Return _Developer
            End Get
            Set(value As Boolean)
                _Developer = value
            End Set
        End Property
        Public Property ViewOnly() As Boolean
            Get
                Return _viewonly
            End Get
            Set(value As Boolean)
                _viewonly = value
            End Set
        End Property
        Public Property Usage() As Boolean
            Get
                Return _Usage
            End Get
            Set(value As Boolean)
                _Usage = value
            End Set
        End Property
        Public Property Distributor() As Integer
            Get
                Return _Distributor
            End Get
            Set(value As Integer)
                _Distributor = value
            End Set
        End Property
        Public Property InstallerID() As String
            Get
                Return _InstallerID
            End Get
            Set(value As String)
                _InstallerID = value
            End Set
        End Property
        Public Property ReleaseNotes() As String
            Get
                Return _ReleaseNotes
            End Get
            Set(value As String)
                _ReleaseNotes = value
            End Set
        End Property
        Public Property UpdateURL() As String
            Get
                Return _UpdateURL
            End Get
            Set(value As String)
                _UpdateURL = value
            End Set
        End Property
        Public Property SupportURL() As String
            Get
                Return _SupportURL
            End Get
            Set(value As String)
                _SupportURL = value
            End Set
        End Property
        Public Property Express() As Boolean
            Get
                Return _Express
            End Get
            Set(value As Boolean)
                _Express = value
            End Set
        End Property
        Public Property Agency() As Boolean
            Get
                Return _Agency
            End Get
            Set(value As Boolean)
                _Agency = value
            End Set
        End Property
        Public Property RegisteredDate() As Date
            Get
                Return _RegisteredDate
            End Get
            Set(value As Date)
                _RegisteredDate = value
            End Set
        End Property
        Public Property ExpressFullTrial() As Boolean
            Get
                Return _ExpressFullTrial
            End Get
            Set(value As Boolean)
                _ExpressFullTrial = value
            End Set
        End Property
        Public Property ExpressRegisterDate() As Date
            Get
                Return _ExpressRegisterDate
            End Get
            Set(value As Date)
                _ExpressRegisterDate = value
            End Set
        End Property
        Public Property LicenseExists() As Boolean
            Get
                Return _LicenseExists
            End Get
            Set(value As Boolean)
                _LicenseExists = value
            End Set
        End Property
        Public Property BadLicense() As Boolean
            Get
                Return _BadLicense
            End Get
            Set(value As Boolean)
                _BadLicense = value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Returns nothing, so callers learn the outcome only from the session state, the files
        ''' written or the error log. LicType only chooses the agency key sent to the server; the
        ''' other arguments are passed straight through to RegisterVDM.
        ''' </summary>
        Public Sub Register(LicType As String, CompanyID As String, RegistrationPassword As String, LicKey As String, Email As String, FirstName As String, LastName As String, Phone As String, Country As String)
            Dim AgencyKey As Integer = 0
            Dim ret As String
            ' Only LicType "Express" sends AgencyKey 1, in any letter case because of Option
            ' Compare Text; every other value sends 0.
            Select Case LicType
                Case "Express"
                    AgencyKey = 1
                Case Else
                    AgencyKey = 0
            End Select
            ' The reply is matched below as whole text, so any change in the server's wording
            ' falls through to Case Else and is logged with code 8006 instead of being treated as
            ' a success.
            ret = CStr(GlobalProcedures.VB6DB.RegisterVDM(CompanyID, LicKey, RegistrationPassword, Environment.MachineName, Environment.UserDomainName, Application.ProductVersion, FirstName, LastName, Email, AgencyKey, Country, Phone, "", GlobalProcedures.LicenseServer))
            ' Because Option Compare Text is on, a reply such as "SUCCESS" still matches the
            ' "Success" case.
            Select Case ret
                Case "Success"
                    ' CreateLicense is asked with the same company, machine, domain, version and
                    ' server. A reply containing "overwritten" is silently ignored, so no file is
                    ' written and no session state changes. That test is String.Contains, which is
                    ' case-sensitive and not affected by Option Compare Text.
                    Dim license As String = CStr(GlobalProcedures.VB6DB.CreateLicense(CompanyID, Environment.MachineName, Environment.UserDomainName, Application.ProductVersion, GlobalProcedures.LicenseServer))
                    If license.Contains("overwritten") Then
                    Else
                        ' Splitting on vbLf alone leaves any carriage return at the end of each
                        ' piece, and WriteLine adds its own line terminator. The file therefore
                        ' gets one line per piece, and a trailing vbLf in the reply yields a final
                        ' empty line.
                        Dim lic() As String = Split(license, vbLf)
                        Try
                            Dim sw As StreamWriter
                            ' The append argument is False, so an existing LICINFO.TXT is replaced
                            ' rather than added to.
                            sw = New StreamWriter(GlobalProcedures.AppSession.AppData & "\LICINFO.TXT", False)
                            Dim i As Integer
                            For i = 0 To lic.Count - 1
                                Dim newline As String
                                newline = lic(i)
                                sw.WriteLine(lic(i))
                            Next
                            sw.Close()
                            ' The session's CompanyID is set first because GetDistributor is
                            ' passed that session value to look up the InstallerID.
                            GlobalProcedures.AppSession.CompanyID = CompanyID
                            GlobalProcedures.AppSession.InstallerID = CStr(GlobalProcedures.VB6DB.GetDistributor(GlobalProcedures.AppSession.CompanyID))

                            ' AuditCheck.DAT is created empty only when it is missing; an existing
                            ' file is left untouched.
                            If File.Exists(GlobalProcedures.AppSession.AppData & "\AuditCheck.DAT") Then
                            Else
                                Dim objWriter2 As New System.IO.StreamWriter(GlobalProcedures.AppSession.AppData & "\AuditCheck.DAT")
                                objWriter2.Close()
                            End If
                            ' These steps run only after the license file and the session IDs are
                            ' in place. An exception from any of them is caught below and logged,
                            ' and whatever was already written stays as it is.
                            GlobalProcedures.AppSession.ImpliedandOption = True
                            SaveRegistry()
                            Config()
                            VDMMain.EnableContents()
                        Catch ex As Exception
                            ' Logged with code 8009. The otherwise identical handler in the
                            ' "Expiration: 0" branch uses 8000, which is the only difference
                            ' between the two branches.
                            GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, "License File Error: " & ex.Message, False, "", "", 8009, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
                        End Try
                    End If
                ' An "Expiration: 0" reply goes through exactly the same steps as "Success",
                ' including the "overwritten" check and the file write.
                Case "Expiration: 0"
                    Dim license As String = CStr(GlobalProcedures.VB6DB.CreateLicense(CompanyID, Environment.MachineName, Environment.UserDomainName, Application.ProductVersion, GlobalProcedures.LicenseServer))
                    If license.Contains("overwritten") Then
                    Else
                        Dim lic() As String = Split(license, vbLf)
                        Try
                            Dim sw As StreamWriter
                            sw = New StreamWriter(GlobalProcedures.AppSession.AppData & "\LICINFO.TXT", False)
                            Dim i As Integer
                            For i = 0 To lic.Count - 1
                                Dim newline As String
                                newline = lic(i)
                                sw.WriteLine(lic(i))
                            Next
                            sw.Close()
                            GlobalProcedures.AppSession.CompanyID = CompanyID
                            GlobalProcedures.AppSession.InstallerID = CStr(GlobalProcedures.VB6DB.GetDistributor(GlobalProcedures.AppSession.CompanyID))

                            If File.Exists(GlobalProcedures.AppSession.AppData & "\AuditCheck.DAT") Then
                            Else
                                Dim objWriter2 As New System.IO.StreamWriter(GlobalProcedures.AppSession.AppData & "\AuditCheck.DAT")
                                objWriter2.Close()
                            End If
                            GlobalProcedures.AppSession.ImpliedandOption = True
                            SaveRegistry()
                            Config()
                            VDMMain.EnableContents()
                        Catch ex As Exception
                            GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, "License File Error: " & ex.Message, False, "", "", 8000, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
                        End Try
                    End If
                ' Each recognised failure reply is logged word for word with its own code, 8001
                ' through 8004, and nothing else happens. No file is written and the session is
                ' left unchanged.
                Case "Expired: License expired!"
                    GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, "Expired: License expired!", False, "", "", 8001, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
                Case "Expired: Activation period expired before registration!"
                    GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, "Expired: Activation period expired before registration!", False, "", "", 8002, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
                Case "Expired: Lic Expired"
                    GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, "Expired: Lic Expired", False, "", "", 8003, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
                Case "Company already registered!"
                    GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, "Company already registered!", False, "", "", 8004, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
                ' Code 8005 logs a reworded message that names the CompanyID passed in, instead of
                ' repeating the server's text.
                Case "Error: There was an error registering CompanyID."
                    GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, "Error: There was an error registering CompanyID: " & CompanyID & ".  The CompanyID could be already LICENSED.", False, "", "", 8005, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
                Case Else
                    ' Any unrecognised reply is logged with code 8006, with each CRLF replaced by
                    ' a space so the entry stays on one line; a bare LF is left as it is.
                    GlobalProcedures.Error_Log_Write(GlobalProcedures.CurrentUser, GlobalProcedures.CurrentView.View.ViewName, ret.Replace(vbCrLf, " "), False, "", "", 8006, GlobalProcedures.Connections.ReturnConnection(GlobalProcedures.Connections.SelectedConnection))
            End Select
        End Sub
    End Class
End Namespace
