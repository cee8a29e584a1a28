' The start of 003 up to the licence gate: the OPTIONS file is read, then the licence, which the
' refusing licence server's client never grants.
Public Class StartTests
    Implements IDisposable

    Private ReadOnly configHome As String = Path.Combine(Path.GetTempPath(), "vdm-start-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Settings.AppData is under the user's application data folder; each test gets its own.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", configHome)
        Directory.CreateDirectory(configHome)
        ' Mono's registry for these tests is an empty one: no installer has written an install ID.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "vdm-tests-registry"))
        ' As MainFormLoading does before it reads the options: no command-line arguments.
        GlobalVars.SetProcessID()
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.VDMSettings = New Settings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        Try
            Directory.Delete(configHome, True)
        Catch ex As IOException
            ' Left in the temp folder: work an earlier test class started may still be writing into the settings' folder.
        End Try
    End Sub

    Private Sub WriteAppDataFile(name As String, ParamArray lines As String())
        Dim file = GlobalVars.VDMSettings.AppData & "\" & name
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, lines)
    End Sub

    <Fact>
    Public Sub StartReadsTheOptionsAndTheLicenceServerLeavesTheLicenceBad()
        WriteAppDataFile("OPTIONS", "VDM Options", "!!CompanyID!!4711", "!!maxlistsize!!250")
        ' A licence file named after the install ID makes the start ask the licence server for the licence.
        WriteAppDataFile(GlobalVars.VDMSettings.ID & ".licx", "licence")

        GlobalVars.GetVDMOptions()
        GlobalVars.LaunchInitialize()

        Assert.Equal("4711", GlobalVars.VDMSettings.CompanyID)
        Assert.Equal(250, GlobalVars.VDMSettings.MaxListSize)
        Assert.True(GlobalVars.VDMSettings.VDMLicense.BadLicense)
    End Sub

    ' The Bridgit Privacy rows of the settings grids are written to OPTIONS (UpdateOptionsFile) and read back at the next
    ' start, from the user file and from a global or service file.
    <Fact>
    Public Sub TheBridgitPrivacySettingsAreReadBackFromOptions()
        WriteAppDataFile("OPTIONS", "VDM Options", "!!Bridgit_ResultObservationEnabled!!False", "!!Bridgit_ResultCardinalityEnabled!!True", "!!Bridgit_ResultProfileMaxRows!!250")
        GlobalVars.GetVDMOptions()
        Assert.False(GlobalVars.VDMSettings.Bridgit_ResultObservationEnabled)
        Assert.True(GlobalVars.VDMSettings.Bridgit_ResultCardinalityEnabled)
        Assert.Equal(250, GlobalVars.VDMSettings.Bridgit_ResultProfileMaxRows)

        Dim service As New Settings()
        GetType(GlobalVars).GetMethod("LoadOptions", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {service, GlobalVars.VDMSettings.AppData & "\OPTIONS"})
        Assert.True(service.Bridgit_ResultCardinalityEnabled)
        Assert.Equal(250, service.Bridgit_ResultProfileMaxRows)
    End Sub

    ' The start loads the service's AutoScheduler.exe.config when it exists; one without the scheduler's settings section is passed over.
    <Fact>
    Public Sub AServiceConfigWithoutTheSchedulerSectionIsSavedAndLoadedWithoutError()
        Dim file = Path.Combine(configHome, "AutoScheduler.exe.config")
        IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?><configuration />")
        Dim service As New ServiceSettings() With {.OPTIONSLocationRaw = "OPTIONS"}
        service.Save(file)
        service.Load(file)
        Assert.Equal("OPTIONS", service.OPTIONSLocationRaw)
    End Sub

    <Fact>
    Public Sub WithoutOptionsFileTheDefaultsHoldAndWithoutLicenceTheRegistrationIsMissing()
        GlobalVars.GetVDMOptions()
        GlobalVars.LaunchInitialize()

        Assert.Equal(1000, GlobalVars.VDMSettings.MaxListSize)
        Assert.True(GlobalVars.VDMSettings.ImpliedandOption)
        Assert.True(GlobalVars.VDMSettings.VDMLicense.BadLicense)
        Assert.True(GlobalVars.VDMSettings.VDMLicense.BadLicenseNoRegistry)
    End Sub

    <Fact>
    Public Sub ALegacyLicenceFileThatCannotBeReadAsksForRegistration()
        WriteAppDataFile("VDM.lic", "Site=False")

        GlobalVars.LaunchInitialize()

        Assert.True(GlobalVars.VDMSettings.VDMLicense.BadLicense)
        Assert.True(GlobalVars.VDMSettings.VDMLicense.BadLicenseShowReg)
    End Sub

    <Fact>
    Public Sub ImportingAnOptionsFileOrAnExpiredLicenceLeavesTheLicenceBad()
        ' As the OPTIONS import at first start does: the file is copied in, read, and the registration checked.
        WriteAppDataFile("OPTIONS", "VDM Options", "!!CompanyID!!4711")
        GlobalVars.GetVDMOptions()
        GlobalVars.LaunchInitialize()
        GlobalVars.CheckRegistration()
        Assert.True(GlobalVars.VDMSettings.VDMLicense.BadLicense)

        ' A licence whose expiry date has passed is checked again, and the refusing licence server keeps it bad.
        GlobalVars.VDMSettings.VDMLicense.BadLicense = False
        GlobalVars.VDMSettings.VDMLicense.ExpDate = Date.Now.AddDays(-30)
        GlobalVars.CheckRegistration()
        Assert.True(GlobalVars.VDMSettings.VDMLicense.BadLicense)
    End Sub

    ' The ribbon's update pages (Release Notes) show only when the options say that an update is available.
    <Fact>
    Public Sub TheUpdatePagesShowOnlyWhenAnUpdateIsAvailable()
        Using main As New VDMMain()
            Dim prepare = Sub() GetType(VDMMain).GetMethod("PrepForm", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, Nothing)
            prepare()
            Assert.False(main.UpdateCategory.Visible)
            GlobalVars.VDMSettings.UpdateAvailable = True
            prepare()
            Assert.True(main.UpdateCategory.Visible)
        End Using
    End Sub

    ' A folder typed into User Settings is kept with its closing backslash, as file names are joined straight onto it,
    ' and a Profiles folder gets its Email and Connections folders.
    <Fact>
    Public Sub AFolderTypedIntoUserSettingsEndsInABackslashAndProfilesGetTheirFolders()
        Dim main = ViewRunTests.DefaultMain()
        main.PropertyGridSettings.SelectedObject = GlobalVars.VDMSettings
        Dim handler = GetType(VDMMain).GetMethod("PropertyGridSettings_CellValueChanged", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim type = Sub(field As String, value As String) handler.Invoke(main, {main.PropertyGridSettings, New DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs(main.PropertyGridSettings.GetRowByFieldName(field), value)})
        Dim folder = Path.Combine(configHome, "tables"), profiles = Path.Combine(configHome, "profiles")
        type("CommandTablesDirectoryRaw", folder)
        type("ProfilesDirectoryRaw", profiles)
        Assert.Equal(folder & "\", GlobalVars.VDMSettings.CommandTablesDirectoryRaw)
        Assert.True(Directory.Exists(Path.Combine(profiles, "Email")) AndAlso Directory.Exists(Path.Combine(profiles, "Connections")))
    End Sub

    ' In User Settings the grid stands above its description, which covered the grid's last row: a row scrolled to
    ' (Best Fit On Search) or the last one took no clicks, so a True/False row could not be switched.
    <Fact>
    Public Sub TheUserSettingsGridStandsAboveItsDescription()
        Dim main = ViewRunTests.DefaultMain()
        main.nbiOptions.Links(0).PerformClick()
        ViewRunTests.MakeWindows(main.PropertyGridSettings)
        Dim grid = ViewRunTests.OnScreen(main.PropertyGridSettings), description = ViewRunTests.OnScreen(main.PropertyDescriptionSettings)
        Assert.True(grid.Height > 0 AndAlso grid.Bottom <= description.Top, $"grid {grid}, description {description}")
    End Sub

    ' Settings (VDMOptions) shows Global Options and Service Options beside Options: the Settings group is the one shown there.
    <Fact>
    Public Sub SettingsShowsGlobalAndServiceOptions()
        Dim main = ViewRunTests.DefaultMain()
        main.NavBarMain.SelectedItem = main.NavBarItemView
        main.NavBarMain.SelectedItem = main.NavBarItemVDMOptions
        Dim shown = main.NavBarControlMain.Groups.Cast(Of DevExpress.XtraNavBar.NavBarGroup)().Where(Function(g) g.Visible).SelectMany(Function(g) g.ItemLinks.Cast(Of DevExpress.XtraNavBar.NavBarItemLink)()).Select(Function(l) l.Item)
        Assert.Contains(main.NbiGlobalOptions, shown)
        Assert.Contains(main.NbiServiceOptions, shown)
    End Sub

    ' Profiles > Email shows its Send Test Email button at the 142 x 30 its setup gives it, so it can be clicked.
    <Fact>
    Public Sub TheSendTestEmailButtonOfTheEmailProfileKeepsItsWidth()
        Dim main = ViewRunTests.DefaultMain()
        main.nbiProfiles.Links(0).PerformClick()
        ViewRunTests.MakeWindows(main.btnSendTestEmail)
        Assert.Equal(142, ViewRunTests.OnScreen(main.btnSendTestEmail).Width)
    End Sub

    ' Settings > Options > View Licenses asks for the registration password in a box whose question label follows its
    ' text in height (vertical auto-size); held at its designer height the label was too low for one line and showed nothing.
    <Fact>
    Public Sub TheViewLicensesPasswordBoxShowsItsQuestion()
        Dim main = ViewRunTests.DefaultMain()
        Dim question As String = Nothing, room As Integer, needed As Integer
        Using person As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler person.Tick, Sub()
                                        Dim box = Application.OpenForms.OfType(Of VDMInputBox)().FirstOrDefault(Function(x) x.Visible)
                                        If box Is Nothing Then Return
                                        person.Stop()
                                        question = box.lblInputQuestion.Text
                                        room = box.lblInputQuestion.Height
                                        needed = TextRenderer.MeasureText(question, box.lblInputQuestion.Font).Height
                                        box.btnCancel.PerformClick()
                                    End Sub
            GetType(VDMMain).GetMethod("BtnViewLicenses_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {main.BtnViewLicenses, EventArgs.Empty})
        End Using
        Assert.Equal("Please Enter your Registration Password", question)
        Assert.True(room >= needed, $"label {room} px high, its text needs {needed}")
    End Sub

End Class
