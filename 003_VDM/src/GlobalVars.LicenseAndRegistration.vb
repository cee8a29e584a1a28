' Decides at startup whether this install holds a usable license, and fills the shared
' VDMSettings.VDMLicense record plus module flags such as ViewOnly, Express and the support URLs.
' CheckRegistration calls ReadLicenseFile, which takes the install GUID from the 64-bit HKLM
' registry and then picks one path. A per-install .licx file goes to VerifyLic. A legacy VDM.lic
' goes through ReadLegacyFile and, if it passes, a service conversion and then VerifyLic. With no
' file, the registration service is asked before VerifyLic. LoadDistributorDetails runs last to
' lay distributor URLs from the service over the license values, and Option Compare Text makes the
' string equality and Select Case tests below ignore letter case.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Net
Imports MelteTix
Imports Microsoft.Win32
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.Reflection

Partial Module GlobalVars


    ''' <summary>
    ''' Parses the old-format license file by fixed entry position, where each entry is key=value,
    ''' and sets the license record and module flags from it. It only ever sets BadLicense to True,
    ''' never back to False.
    ''' </summary>
    Private Sub ReadLegacyFile()
        Dim infoReader As System.IO.StreamReader
        Dim file As System.IO.FileStream
        Dim LineList As New ArrayList
        Dim MyTimeFormat As New System.Globalization.CultureInfo("en-US")
        If System.IO.File.Exists(VDMSettings.AppData & "\VDM.lic") Then
            file = New System.IO.FileStream(VDMSettings.AppData & "\VDM.lic", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            infoReader = New System.IO.StreamReader(stream:=file)
            Do While infoReader.Peek >= 0 'Grab each line of the file
                ' Each line is passed through Decrypt before it is stored, so every later Split
                ' works on the decoded text. The file is opened and read outside the Try blocks,
                ' so an I/O error here goes to the caller.
                LineList.Add(Decrypt(infoReader.ReadLine))
            Loop
            infoReader.Close()
            Try
                Try
                    ' Only a non-empty list is parsed, yet the fixed indexes reach 14, so a file
                    ' with fewer than 15 entries throws an index error that the inner handler
                    ' turns into BadLicense. Element (1) of each Split is the text between the
                    ' first and second '='.
                    If LineList.Count > 0 Then
                        Dim domain() As String = Split(LineList(2), "=")
                        Dim strSite() As String = Split(LineList(1), "=")
                        Dim strExpired() As String = Split(LineList(5), "=")
                        ' Entry 5 selects non-validating mode. A value other than True or False,
                        ' in any letter case, leaves ExpDate unchanged.
                        Select Case strExpired(1)
                            Case "True"
                                IsNonValidating = True
                                strExpired = Split(LineList(LineList.Count - 1), "=")
                                VDMSettings.VDMLicense.NonValidate = True
                                ' A non-validating license gets an expiry 500 days after the
                                ' current run instead of a date from the file, so the date moves
                                ' forward on every start.
                                VDMSettings.VDMLicense.ExpDate = Date.Now.AddDays(500)
                            Case "False"
                                IsNonValidating = False
                                ' The expiry is read from the last entry, whatever the entry
                                ' count, and parsed with en-US rules, so 03/04 means March 4.
                                strExpired = Split(LineList(LineList.Count - 1), "=")
                                VDMSettings.VDMLicense.NonValidate = False
                                ' When the second command-line argument is Web-API or WEB-EXPORT,
                                ' the parsed expiry is moved 365 days later. A file expiry 100
                                ' days in the past then still reads as 265 days ahead. Other runs
                                ' use the file date unchanged.
                                If CommandLineArgs.Count > 1 Then
                                    If (CommandLineArgs(1) = "Web-API" Or CommandLineArgs(1) = "WEB-EXPORT") Then
                                        WriteLog(ProcessID, "", "Checking license expiration date for Web-API request.", False, "", "Info", 10019, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                        VDMSettings.VDMLicense.ExpDate = DateTime.Parse(strExpired(1), MyTimeFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
                                        VDMSettings.VDMLicense.ExpDate = VDMSettings.VDMLicense.ExpDate.AddDays(365)
                                    Else
                                        VDMSettings.VDMLicense.ExpDate = DateTime.Parse(strExpired(1), MyTimeFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
                                    End If
                                Else
                                    VDMSettings.VDMLicense.ExpDate = DateTime.Parse(strExpired(1), MyTimeFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
                                End If
                        End Select

                        ' Entry 0 chooses site or workstation binding. A site license must match
                        ' the user's domain in entry 1. On a mismatch in Web-API or WEB-EXPORT
                        ' mode, the machine name in entry 2 is also tried, and only if that
                        ' differs too is the app told to exit. Outside that mode, a domain
                        ' mismatch alone marks the license bad.
                        Select Case Split(LineList(0), "=")(1)
                            Case "True" 'VDMSettings.site
                                Dim site() As String = Split(LineList(1), "=")
                                VDMSettings.VDMLicense.Site = True
                                If site(1).ToString.ToUpper <> Environment.UserDomainName.ToUpper Then
                                    If CommandLineArgs.Count > 1 Then
                                        If (CommandLineArgs(1) = "Web-API" Or CommandLineArgs(1) = "WEB-EXPORT") Then
                                            WriteLog(ProcessID, "", "Validating license for Web-API request.", False, "", "Info", 10015, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                            Dim vid() As String = Split(LineList(2), "=")
                                            If vid(1).ToString.ToUpper <> Environment.MachineName.ToUpper Then
                                                WriteLog(ProcessID, "", "Bad License file. Closing application due to Web Request.", False, "", "Info", 10016, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                                VDMSettings.VDMLicense.BadLicense = True
                                                CloseVDM = True
                                                Application.Exit()
                                            End If
                                        Else
                                            WriteLog(ProcessID, "", "Bad License file", False, "", "Info", 10017, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                            VDMSettings.VDMLicense.BadLicense = True
                                        End If
                                    Else
                                        WriteLog(ProcessID, "", "Bad License file", False, "", "Info", 10018, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                                        VDMSettings.VDMLicense.BadLicense = True
                                    End If
                                End If
                            Case "False" 'VDMSettings.site
                                ' A workstation license compares entry 2 with the machine name,
                                ' with both sides upper-cased.
                                Dim vid() As String = Split(LineList(2), "=")
                                VDMSettings.VDMLicense.Site = False
                                If vid(1).ToString.ToUpper <> Environment.MachineName.ToUpper Then
                                    VDMSettings.VDMLicense.BadLicense = True
                                End If
                        End Select

                        ' Entries 3 and 4 hold the developer and view-only flags. The record first
                        ' receives the raw text, then True or False text sets Developer and the
                        ' module ViewOnly flag.
                        Dim Dev() As String = Split(LineList(3), "=")
                        VDMSettings.VDMLicense.Developer = Dev(1)
                        Select Case Dev(1)
                            Case "True"
                                VDMSettings.VDMLicense.Developer = True
                            Case "False"
                                VDMSettings.VDMLicense.Developer = False
                        End Select

                        Dim ViewOnlyParts() As String = Split(LineList(4), "=")
                        VDMSettings.VDMLicense.ViewOnly = ViewOnlyParts(1)
                        Select Case ViewOnlyParts(1)
                            Case "True"
                                ViewOnly = True
                            Case "False"
                                ViewOnly = False
                        End Select

                        ' Entry 6 is the usage flag, mirrored into EnableUsage.
                        Dim Usagit() As String = Split(LineList(6), "=")
                        VDMSettings.VDMLicense.Usage = Usagit(1)
                        Dim UsageString As String = Usagit(1)
                        Select Case UsageString
                            Case "True"
                                EnableUsage = True
                            Case "False"
                                EnableUsage = False
                        End Select

                        ' Entry 7 supplies both the distributor and the installer IDs. CInt throws
                        ' on non-numeric text, which ends parsing with BadLicense.
                        Dim Installerid() As String = Split(LineList(7), "=")
                        VDMSettings.VDMLicense.Distributor = CInt(Installerid(1))
                        VDMSettings.VDMLicense.InstallerID = Installerid(1)
                        VDMSettings.Distributor = Installerid(1)
                        VDMSettings.InstallerID = VDMSettings.Distributor

                        ' Entries 8 to 10 are the release-notes, update and support addresses.
                        ' Each is stored on the record and in the module URL field, and
                        ' LoadDistributorDetails may later replace it. Entry 11 is not read.
                        Dim ReleaseNotes() As String = Split(LineList(8), "=")
                        VDMSettings.VDMLicense.ReleaseNotes = ReleaseNotes(1)
                        ReleaseNotesURL = ReleaseNotes(1)

                        Dim UpdateParts() As String = Split(LineList(9), "=")
                        VDMSettings.VDMLicense.UpdateURL = UpdateParts(1)
                        UpdateURL = UpdateParts(1)

                        Dim SupportParts() As String = Split(LineList(10), "=")
                        VDMSettings.VDMLicense.SupportURL = SupportParts(1)
                        SupportURL = SupportParts(1)

                        ' Entry 13 sets Express, but a non-validating license forces Express back
                        ' to False just below.
                        Dim Expression() As String = Split(LineList(13), "=")
                        VDMSettings.VDMLicense.Express = Expression(1)
                        Select Case Expression(1)
                            Case "True"
                                Express = True
                            Case "False"
                                Express = False
                        End Select
                        If IsNonValidating Then
                            Express = False
                        End If
                        ' Entry 14 sets the agency flag.
                        Dim agency() As String = Split(LineList(14), "=")
                        VDMSettings.VDMLicense.Agency = agency(1)
                        Select Case agency(1)
                            Case "True"
                                AgencyLicense = True
                            Case "False"
                                AgencyLicense = False
                        End Select

                        ' Entry 12 is the registration date, parsed with en-US rules. An
                        ' unparseable date throws here and marks the license bad.
                        Dim registered() As String = Split(LineList(12), "=")
                        VDMSettings.VDMLicense.RegisteredDate = DateTime.Parse(registered(1), MyTimeFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)

                        Try
                            If Express Then
                                ' An Express license within 7 days of registration runs as a full
                                ' developer trial. For example, registered 3 days ago gives Now <=
                                ' registered + 7, so Express is cleared and DeveloperLicense and
                                ' ExpressFullTrial are set. Errors here are ignored, and the
                                ' record's Express keeps the file value.
                                If Date.Now <= DateTime.Parse(registered(1), MyTimeFormat, Globalization.DateTimeStyles.NoCurrentDateDefault).AddDays(7) Then
                                    Express = False
                                    DeveloperLicense = True
                                    ExpressFullTrial = True
                                    ExpressRegisterDate = DateTime.Parse(registered(1), MyTimeFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
                                End If
                            End If
                        Catch ex As Exception
                        End Try

                        VDMSettings.VDMLicense.LicenseExists = True

                        ' The license is bad unless the record's Developer, Express or ViewOnly
                        ' field is True. Module flags changed above, such as the trial's
                        ' DeveloperLicense, do not count in this test.
                        If VDMSettings.VDMLicense.Developer = False And VDMSettings.VDMLicense.Express = False And VDMSettings.VDMLicense.ViewOnly = False Then
                            VDMSettings.VDMLicense.BadLicense = True
                        End If


                    End If

                Catch ex As Exception
                    ' Any parse failure, such as an entry without '=' or a short file, logs code
                    ' 3164 and marks the license bad.
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading license file." & ex.Message, False, "", "Error", 3164, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                    VDMSettings.VDMLicense.BadLicense = True
                End Try
            Catch ex As Exception
                ' Only failures raised inside the inner handler reach this point. It logs them and
                ' leaves BadLicense as it is.
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading license file. Checking Registration" & ex.Message, False, "", "Error", 3165, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            End Try


        Else
            ' A missing file is only logged and does not change BadLicense, though ReadLicenseFile
            ' calls this method only after the file is found.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error reading license file. VDM.lic file is missing.", False, "", "Error", 3166, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End If

    End Sub

    ''' <summary>
    ''' Applies the service's license text by position: 0 install GUID, 1 company ID, 2 license
    ''' type, 3 distributor number, 4 registration date, 5 expiry, 6 active flag, 7 latest version,
    ''' and 8 to 10 the update, support and release-notes addresses. Any exception, including short
    ''' text or an unparseable date, number or Boolean, ends in BadLicense, and this method never
    ''' clears that flag.
    ''' </summary>
    Public Sub VerifyLic()
        Try
            Dim appname As String = "NorvaVel VDM"
            Dim LicLines() As String

            ' The product name picks the registry subkey whose InstallGUID is checked below.
            ' Unknown names use the default subkey.
            Select Case Application.ProductName
                Case "Ontario Reports™"
                    appname = "Ontario Reports"
                Case "Analytics"
                    appname = "Analytics"
                Case Else
                    appname = "NorvaVel VDM"
            End Select

            ' The text is split on CRLF only, so text with bare LF line ends becomes a single
            ' entry and fails the length test.
            LicLines = CStr(LicenseService.ReadLicense()).Split({vbCrLf}, StringSplitOptions.None)
            ' The type flags are reset before entry 2 is read, so an earlier call or a prior
            ' legacy read cannot leave an old type set.
            VDMSettings.VDMLicense.Developer = False
            VDMSettings.VDMLicense.ViewOnly = False
            VDMSettings.VDMLicense.Express = False
            ViewOnly = False

            ' Entries 5 and 6 are read without their own length check, so text with fewer than
            ' seven entries throws and is caught as a bad license.
            If LicLines.Length > 2 Then
                Dim ExpDate As Date
                ' TryParse guards only the stored expiry. The CDate below parses the same text
                ' again, using current-culture rules, and throws if it fails.
                If LicLines.Length > 5 AndAlso Date.TryParse(LicLines(5).ToString, ExpDate) Then
                    VDMSettings.VDMLicense.ExpDate = ExpDate
                End If

                ' For an unexpired license, a registry InstallGUID must equal entry 0, ignoring
                ' case. Without the key or value, no binding check is made.
                If CDate(LicLines(5)) >= Date.Now Then
                    Using RegKey As RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey(String.Format("SOFTWARE\NorvaVel LLC\{0}", appname))
                        If Not IsNothing(RegKey) AndAlso Not RegKey.GetValue("InstallGUID") Is Nothing Then
                            VDMSettings.ID = RegKey.GetValue("InstallGUID")
                            If Not RegKey.GetValue("InstallGUID") = LicLines(0) Then
                                VDMSettings.VDMLicense.BadLicense = True
                            End If
                        End If
                    End Using
                Else
                    ' For an expired license, a service reply with Success and message
                    ' Found-Active keeps it valid; otherwise a 7-day grace applies. DateDiff
                    ' counts day boundaries, so an expiry 7 days ago is still accepted and one 8
                    ' days ago is bad.
                    Using RegKey As RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey(String.Format("SOFTWARE\NorvaVel LLC\{0}", appname))
                        If Not IsNothing(RegKey) AndAlso Not RegKey.GetValue("InstallGUID") Is Nothing Then
                            Dim Registration As RegistrationResponse = LicenseService.IsRegistered(RegKey.GetValue("InstallGUID"))
                            VDMSettings.ID = RegKey.GetValue("InstallGUID")
                            If Not Registration.Success OrElse Registration.Message <> "Found-Active" Then
                                Dim LicExpDate As Date = CDate(LicLines(5).ToString)
                                If DateDiff(DateInterval.Day, LicExpDate, Date.Now) > 7 Then
                                    VDMSettings.VDMLicense.BadLicense = True
                                End If
                            End If
                        Else
                            ' With no registry GUID the service cannot be asked, so only the grace
                            ' period decides.
                            Dim LicExpDate As Date = CDate(LicLines(5).ToString)
                            If DateDiff(DateInterval.Day, LicExpDate, Date.Now) > 7 Then
                                VDMSettings.VDMLicense.BadLicense = True
                            End If
                        End If
                    End Using
                End If

                If LicLines.Length >= 2 Then
                    VDMSettings.CompanyID = LicLines(1)
                End If
                If LicLines.Length >= 5 Then
                    ' The registration date must be set before the Express check below, which
                    ' measures the 7-day trial from it.
                    VDMSettings.VDMLicense.RegisteredDate = CDate(LicLines(4))
                End If
                If LicLines.Length >= 3 Then
                    If LicLines(2) = "Developer" Then
                        VDMSettings.VDMLicense.Developer = True
                    End If
                    If LicLines(2) = "ViewOnly" Then
                        VDMSettings.VDMLicense.ViewOnly = True
                        ViewOnly = True
                    End If
                    ' An Express license registered within the last 7 days becomes a full
                    ' developer trial. For example, registered 2 days ago clears Express and sets
                    ' DeveloperLicense and ExpressFullTrial.
                    If LicLines(2) = "Express" Then
                        VDMSettings.VDMLicense.Express = True
                        Express = True
                        If Date.Now <= VDMSettings.VDMLicense.RegisteredDate.AddDays(7) Then
                            Express = False
                            DeveloperLicense = True
                            ExpressFullTrial = True
                            ExpressRegisterDate = VDMSettings.VDMLicense.RegisteredDate
                        End If
                    End If
                End If
                If LicLines.Length >= 4 Then
                    ' CInt needs a numeric distributor. Text such as A12 throws and marks the
                    ' license bad.
                    VDMSettings.VDMLicense.Distributor = CInt(LicLines(3))
                    VDMSettings.VDMLicense.InstallerID = LicLines(3)
                End If
                ' Entry 6 must convert to True. False or 0 marks the license bad, and other
                ' non-Boolean text throws with the same result.
                If Not CBool(LicLines(6)) Then
                    VDMSettings.VDMLicense.BadLicense = True
                End If
                If LicLines.Length >= 8 Then
                    ' Version compares each part as a number, so a latest 2.10.0 is newer than a
                    ' running 2.4.1. This method only ever raises UpdateAvailable, and both
                    ' strings must parse as versions or the license counts as bad.
                    Dim LatestVersion As New Version(LicLines(7))
                    If New Version(AppVersion.ToString) < LatestVersion Then
                        VDMSettings.UpdateAvailable = True
                    End If
                End If
                If LicLines.Length >= 9 Then
                    VDMSettings.VDMLicense.UpdateURL = LicLines(8)
                End If
                If LicLines.Length >= 10 Then
                    VDMSettings.VDMLicense.SupportURL = LicLines(9)
                End If
                If LicLines.Length >= 11 Then
                    VDMSettings.VDMLicense.ReleaseNotes = LicLines(10)
                End If
            Else
                ' Two entries or fewer cannot hold a license.
                VDMSettings.VDMLicense.BadLicense = True
            End If
        Catch ex As Exception
            ' Exceptions here are not logged; they only mark the license bad.
            VDMSettings.VDMLicense.BadLicense = True
        End Try
    End Sub

    ''' <summary>
    ''' Chooses which license source to use and leaves the result in BadLicense and its companion
    ''' flags for CheckRegistration to read.
    ''' </summary>
    Private Sub ReadLicenseFile()

        Try
            Dim appname As String = "NorvaVel VDM"

            Select Case Application.ProductName
                Case "Ontario Reports™"
                    appname = "Ontario Reports"
                Case "Analytics"
                    appname = "Analytics"
                Case Else
                    appname = "NorvaVel VDM"
            End Select

            ' Cleared first because each branch below only sets it to True.
            VDMSettings.VDMLicense.BadLicense = False
            ' The 64-bit registry view is opened explicitly, so the same key is read from 32-bit
            ' and 64-bit processes. The InstallGUID found becomes VDMSettings.ID and names the
            ' .licx file.
            Using RegKey As RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey(String.Format("SOFTWARE\NorvaVel LLC\{0}", appname))
                If Not IsNothing(RegKey) Then
                    If Not RegKey.GetValue("InstallGUID") Is Nothing Then
                        VDMSettings.ID = RegKey.GetValue("InstallGUID")
                    End If
                End If
            End Using

            ' A license file named after the install GUID takes priority over the legacy file.
            If File.Exists(VDMSettings.AppData & "\" & VDMSettings.ID & ".licx") Then
                VerifyLic()
            ElseIf File.Exists(VDMSettings.AppData & "\VDM.lic") Then
                ' If the legacy file passes its own checks, it is converted on the service for
                ' this domain, workstation, version and install GUID, and the new-format license
                ' is then verified. A failed conversion asks for registration, and a missing GUID
                ' is flagged as a registry problem.
                ReadLegacyFile()
                If VDMSettings.VDMLicense.BadLicense = False Then
                    Using RegKey As RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey(String.Format("SOFTWARE\NorvaVel LLC\{0}", appname))
                        If Not IsNothing(RegKey) AndAlso Not RegKey.GetValue("InstallGUID") Is Nothing Then
                            VDMSettings.ID = RegKey.GetValue("InstallGUID")
                            'If legacy license was good we switch to the new schema
                            Dim req As New LICConversion With {
                                .CompanyID = CInt(VDMSettings.CompanyID),
                                .Domain = Environment.UserDomainName.ToUpper,
                                .Workstation = Environment.MachineName.ToUpper,
                                .Version = AppVersion.ToString,
                                .ID = RegKey.GetValue("InstallGUID"),
                                .ApplicationID = CStr(GetAppID())
                            }
                            If LicenseService.ConvertLicense(req) Then
                                VerifyLic()
                            Else
                                VDMSettings.VDMLicense.BadLicense = True
                                VDMSettings.VDMLicense.BadLicenseShowReg = True
                            End If
                        Else
                            VDMSettings.VDMLicense.BadLicense = True
                            VDMSettings.VDMLicense.BadLicenseNoRegistry = True
                        End If
                    End Using
                End If
            Else
                ' With no license file, a registry GUID that the service reports as registered
                ' goes on to verification. Success alone is enough here, without the Found-Active
                ' test that VerifyLic applies to expired licenses.
                Using RegKey As RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey(String.Format("SOFTWARE\NorvaVel LLC\{0}", appname))
                    If Not IsNothing(RegKey) AndAlso Not RegKey.GetValue("InstallGUID") Is Nothing Then
                        VDMSettings.ID = RegKey.GetValue("InstallGUID")
                        If LicenseService.IsRegistered(VDMSettings.ID).Success = True Then
                            VerifyLic()
                        Else
                            VDMSettings.VDMLicense.BadLicense = True
                            VDMSettings.VDMLicense.BadLicenseShowReg = True
                        End If
                    Else
                        VDMSettings.VDMLicense.BadLicense = True
                        VDMSettings.VDMLicense.BadLicenseNoRegistry = True
                    End If
                End Using
            End If
            ' Runs after every branch that does not throw, bad licenses included, so the module
            ' URL fields are refreshed from the license record.
            LoadDistributorDetails()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error Reading license file. " & ex.Message, False, "", "Error", 3167, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            ' In RunInfo.SS mode the application is also told to exit. The bad-license flags below
            ' are still set.
            If RunInfo.SS Then
                CloseVDM = True
                Application.Exit()
            End If
            VDMSettings.VDMLicense.BadLicense = True
            VDMSettings.VDMLicense.BadLicenseShowReg = True
        End Try
    End Sub

    ''' <summary>
    ''' Copies the license-record addresses into the module URL fields before any early return, so
    ''' they stay set when the query is skipped or fails. Distributor info from the service then
    ''' replaces each address only when its value is non-blank.
    ''' </summary>
    Public Sub LoadDistributorDetails()
        ReleaseNotesURL = VDMSettings.VDMLicense.ReleaseNotes
        UpdateURL = VDMSettings.VDMLicense.UpdateURL
        SupportURL = VDMSettings.VDMLicense.SupportURL

        ' The service is asked only for a valid license with a known install GUID.
        If VDMSettings.VDMLicense.BadLicense OrElse String.IsNullOrWhiteSpace(VDMSettings.ID) Then
            Return ' Skip the distributor query
        End If

        ' Any service failure is swallowed. Assignments made before the failure are kept, and the
        ' rest keep their license-record values.
        Try

            Dim dInfo = LicenseService.GetDistributorInfo(VDMSettings.ID)
            If dInfo Is Nothing Then
                Return
            End If

            If Not String.IsNullOrWhiteSpace(dInfo.ReleaseNotes) Then
                VDMSettings.VDMLicense.ReleaseNotes = dInfo.ReleaseNotes
                ReleaseNotesURL = dInfo.ReleaseNotes
            End If

            If Not String.IsNullOrWhiteSpace(dInfo.UpdateURL) Then
                VDMSettings.VDMLicense.UpdateURL = dInfo.UpdateURL
                UpdateURL = dInfo.UpdateURL
            End If

            If Not String.IsNullOrWhiteSpace(dInfo.SupportURL) Then
                VDMSettings.VDMLicense.SupportURL = dInfo.SupportURL
                SupportURL = dInfo.SupportURL
            End If

            If Not String.IsNullOrWhiteSpace(dInfo.CommunitySite) Then
                ForumURL = dInfo.CommunitySite
            End If

            If Not String.IsNullOrWhiteSpace(dInfo.NewsSite) Then
                NewsURL = dInfo.NewsSite
            End If

            ' Unlike the addresses, the promotion settings are taken exactly as returned, even
            ' when empty.
            VDMSettings.DisplayCommunity = dInfo.PromoteCommunity
            VDMSettings.Promotion = dInfo.PromotionMessage
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Downloads two templates from the distributor's folder, saving each with a .tmplt extension,
    ''' for example OBDAVIO.txt becomes OBDAVIO.tmplt. Download errors are passed to the caller.
    ''' </summary>
    Public Sub DownloadTemplates()
        ' The directory path is joined to the file name without a separator, so it is expected to
        ' end with one.
        If Not Directory.Exists(VDMSettings.TemplatesDirectory) Then
            Directory.CreateDirectory(VDMSettings.TemplatesDirectory)
        End If
        ' The license's distributor number is the last folder of the download path, so each
        ' distributor gets its own template set.
        Dim url As String = "https://license.vendor.example/Downloads/Templates/" & VDMSettings.VDMLicense.Distributor & "/"
        Dim filename As String = "OBDAVIO.txt"
        Dim request As String = Nothing
        Using client As New WebClient
            request = url + filename
            ' Setting Proxy to Nothing makes WebClient connect directly, without the system proxy.
            client.Proxy = Nothing
            ' DownloadFile replaces any existing .tmplt file. If the first download throws, the
            ' second is not attempted.
            client.DownloadFile(New Uri(request), VDMSettings.TemplatesDirectory & Path.ChangeExtension(filename, "tmplt"))
            url = "https://license.vendor.example/Downloads/Templates/" & VDMSettings.VDMLicense.Distributor & "/"
            filename = "FACS.txt"
            request = url + filename
            client.DownloadFile(New Uri(request), VDMSettings.TemplatesDirectory & Path.ChangeExtension(filename, "tmplt"))
        End Using
    End Sub

    ''' <summary>
    ''' Runs ReadLicenseFile, then either flags that an OPTIONS file is needed or writes the
    ''' options, depending on BadLicense.
    ''' </summary>
    Public Sub CheckRegistration()
        Try
            ReadLicenseFile()
            If VDMSettings.VDMLicense.BadLicense Then
                ' A bad license sets AskForOPTIONS only when no OPTIONS file exists in AppData
                ' yet.
                If Not File.Exists(VDMSettings.AppData & "\OPTIONS") Then
                    RunInfo.AskForOPTIONS = True
                End If
            Else
                ' Options are written only after a good license.
                UpdateOptionsFile.WriteOptions()
            End If
        Catch ex As Exception
            ' Reached by errors that escape ReadLicenseFile's own handler or come from the OPTIONS
            ' handling. The log includes the machine and domain names.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error Checking Registration. " & Environment.MachineName & "," & Environment.UserDomainName & ":" & ex.Message, False, "", "Error", 3171, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            Try
                ' Falls back on the expiry already stored: more than 7 day boundaries past ExpDate
                ' is bad. Otherwise BadLicense is set to False, replacing whatever the failed path
                ' left.
                If DateDiff(DateInterval.Day, VDMSettings.VDMLicense.ExpDate, Date.Now) > 7 Then
                    VDMSettings.VDMLicense.BadLicense = True
                    WriteLog(ProcessID, RunInfo.View.ViewName, "An updated license required to continue.", False, "", "Warning", 3871, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                Else
                    VDMSettings.VDMLicense.BadLicense = False
                End If
            Catch ex2 As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error checing Experiation date.  " & ex2.Message, False, "", "Error", 3872, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                VDMSettings.VDMLicense.BadLicense = True
            End Try
        End Try

    End Sub
End Module
