''' <summary>
''' Tests LicenseManager against its registry store under Root in HKEY_CURRENT_USER, using the
''' cipher IV and key and the sample data that StoreTestBase provides. Most tests save the sample
''' and then build a new manager from the same IV and key, so a passing test shows that the value
''' went through the registry and was not just kept in memory. Applications hold licences and
''' licences hold options, each at its own subkey. The tests cover loading, moving a LocalMachine
''' tree, user validation, queries, maintenance limits, per-licence and window settings, and
''' removal.
''' </summary>
Public Class LicenseManagerTests
    Inherits StoreTestBase

    <Fact>
    Public Sub NewManagerLoadsTheSavedStoreBack()
        ' The user, licence and option below are all read back from the registry, not from the
        ' object that saved them.
        Dim manager As LicenseManager = SaveAndReload()
        Assert.Equal("USER0001", manager.UserID)
        Assert.Equal("user0001.long", manager.UserLongID)
        Assert.Equal("pass1234", manager.Password)
        Assert.Equal("Sample User", manager.UserName)
        Dim license = manager.FindLicense(5, 100)
        Assert.Equal("Sample App", license.ApplicationName)
        Assert.Equal("C:\Sample", license.InstallationDir)
        Assert.Equal(CShort(2), license.Revision)
        Assert.True(license.AvailableFlag)
        Assert.Equal(77, license.UsingLicenseId)
        Assert.Equal(New Date(2030, 12, 31), license.LicenseExpirationDate)
        ' A date that was never set reads back as Date.MinValue.
        Assert.Equal(Date.MinValue, license.RendExpirationDate)
        Assert.Equal(New Date(2026, 1, 15), license.LicenseRegistrationDate)
        Assert.Equal(3, license.MaxRevision)
        Dim opt = license.FindOption(1)
        Assert.Equal("Export", opt.OptionName)
        Assert.True(opt.Status)
        Dim config As String = manager.BuildConfigString()
        Assert.Contains("USER0001", config)
        Assert.Contains("Sample App", config)
        Assert.Contains("Export", config)
        ' The PC code bytes 1 to 6 appear in the configuration text as dash-joined hex pairs.
        Assert.Contains("01-02-03-04-05-06", config)
        ' Each load reports that it loaded.
        Assert.True(manager.LoadUserData())
        Assert.True(license.LoadLicense())
        Assert.True(opt.LoadOption())
        Assert.True(manager.FindApplication(5).LoadEntry())
        Assert.True(manager.FindApplication(5).LoadLicenses())
        Assert.True(manager.LoadApplications())
    End Sub

    <Fact>
    Public Sub LocalMachineTreeMovesToCurrentUser()
        ' Creates a tree at Root under LocalMachine, as an older store would have.
        Using legacy As RegistryKey = Registry.LocalMachine.CreateSubKey(Root & "\9")
            legacy.SetValue("Old", "value")
        End Using
        ' Building the manager moves the LocalMachine tree to CurrentUser and deletes it from
        ' LocalMachine.
        Dim manager As New LicenseManager(CipherIv, CipherKey)
        Using moved As RegistryKey = Registry.CurrentUser.OpenSubKey(Root & "\9")
            Assert.Equal("value", moved.GetValue("Old"))
        End Using
        Assert.Null(Registry.LocalMachine.OpenSubKey(Root))
    End Sub

    <Fact>
    Public Sub ValidateUserPicksTheIdFormAndChecksThePassword()
        SaveAndReload()
        Dim manager As New LicenseManager(CipherIv, CipherKey)
        Dim mismatch As Boolean
        ' The long ID is accepted with the right password, and it becomes the active ID that a
        ' later manager also sees.
        Assert.True(manager.ValidateUser("user0001.long", "pass1234", mismatch))
        Assert.False(mismatch)
        Assert.Equal("user0001.long", New LicenseManager(CipherIv, CipherKey).GetActiveUserId())
        ' The short ID with a wrong password fails and sets mismatch, but it still becomes this
        ' manager's active ID.
        Assert.False(manager.ValidateUser("USER0001", "wrong", mismatch))
        Assert.True(mismatch)
        Assert.Equal("USER0001", manager.GetActiveUserId())
        mismatch = False
        ' An unknown user fails without setting mismatch, so mismatch tells a wrong password apart
        ' from a wrong user.
        Assert.False(manager.ValidateUser("nobody", "pass1234", mismatch))
        Assert.False(mismatch)
        ' Persists the default ID form, so a new manager starts from it.
        manager.UpdateUserIdDefDisp("user0001.long")
        Assert.Equal("user0001.long", New LicenseManager(CipherIv, CipherKey).GetActiveUserId())
    End Sub

    <Fact>
    Public Sub ResetCredentialsKeepsTheLongIdAndDropsApplications()
        Dim manager As LicenseManager = SaveAndReload()
        Assert.True(manager.HasCredentials())
        ' Only the long ID survives the reset; the short ID, the password and the applications are
        ' cleared.
        manager.ResetCredentials()
        Assert.False(manager.HasCredentials())
        Assert.Equal("user0001.long", manager.UserLongID)
        Assert.Empty(manager.Applications)
    End Sub

    <Fact>
    Public Sub OnlyAnEightCharacterIdIsSaved()
        Dim manager As LicenseManager = NewSample()
        ' A five-character ID is not saved, so a reloaded manager has no credentials.
        manager.UserID = "SHORT"
        manager.SaveUserData()
        Assert.False(New LicenseManager(CipherIv, CipherKey).HasCredentials())
    End Sub

    <Fact>
    Public Sub SaveUserDataHandsANewPasswordOnlyToApplicationsOfTheSameUser()
        Dim manager As LicenseManager = SaveAndReload()
        Using other As RegistryKey = Registry.CurrentUser.CreateSubKey(Root & "\6")
            ' Application 6 gets a block for another user, encrypted the way the store keeps it.
            Dim block As Byte() = manager.BuildLicenseBlock("OTHER001", "other", "otherpw1", New Byte() {9, 9, 9, 9, 9, 9})
            other.SetValue(PayloadStrings.DecodeStringAt2270Len14(), Cipher().EncryptBytes(block))
        End Using
        manager.Password = "newpass1"
        ' Saving hands the new password only to application 5, whose block has the same user;
        ' application 6 keeps its own ID and password.
        manager.SaveUserData()
        Dim reloaded As New LicenseManager(CipherIv, CipherKey)
        Assert.Equal("newpass1", reloaded.FindApplication(5).Password)
        Assert.Equal("OTHER001", reloaded.FindApplication(6).UserID)
        Assert.Equal("otherpw1", reloaded.FindApplication(6).Password)
    End Sub

    <Fact>
    Public Sub QueriesFindTheSavedApplicationAndLicence()
        Dim manager As LicenseManager = SaveAndReload()
        Dim app As LicenseManager.ApplicationEntry = Nothing
        Assert.True(manager.TryGetApplication(5, app))
        Assert.Same(app, manager.FindApplication(5))
        ' An unknown ID answers False here, and FindLicense answers Nothing for an unknown
        ' version.
        Assert.False(manager.TryGetApplication(9, app))
        Assert.Null(manager.FindLicense(5, 101))
        Dim appId As UShort
        ' A name lookup returns the same object as FindLicense and reports the application ID
        ' through the ByRef argument.
        Assert.Same(manager.FindLicense(5, 100), manager.FindLicenseByName("Sample App", appId))
        Assert.Equal(CUShort(5), appId)
        Assert.Equal(77, manager.GetUsingLicenseId(5, 100))
        ' An unknown licence gives the using-licence ID 0.
        Assert.Equal(0, manager.GetUsingLicenseId(5, 101))
        Assert.False(manager.HasAgencyLicense())
        ' Changing one licence's form to Agency is enough for HasAgencyLicense to answer True.
        manager.FindLicense(5, 100).LicenseForm = BelneDex.Enums.LicenseFormEnum.Agency
        Assert.True(manager.HasAgencyLicense())
        Dim exported As New List(Of BelneDex.ServerIfCommon.BDLicenseInfo)
        ' The list is filled with one entry for each licence, each carrying its options.
        manager.ExportLicenses(exported)
        Assert.Equal("Sample App", exported.Single().ApplicationName)
        Assert.Equal("Export", exported.Single().Options.Single().OptionName)
    End Sub

    <Theory>
    <InlineData(-1, 3, 4, -1)>
    <InlineData(-1, 3, 3, 0)>
    <InlineData(1, 3, 4, 0)>
    <InlineData(-1, -1, 4, 0)>
    Public Sub CheckMaintenanceRefusesOnlyWhenEndedCappedAndAbove(endInYears As Integer, maxRevision As Integer, revision As Short, expected As Integer)
        Dim manager As LicenseManager = NewSample()
        Dim license = manager.FindLicense(5, 100)
        license.MaintenanceEndDate = Now.AddYears(endInYears)
        license.MaxRevision = maxRevision
        Dim reported As Integer = 99
        Assert.Equal(expected, manager.CheckMaintenance(5, 100, revision, reported))
        ' The cap is reported through the ByRef argument whatever the answer.
        Assert.Equal(maxRevision, reported)
        reported = 99
        ' An unknown application answers 0 and leaves the reported value untouched at 99.
        Assert.Equal(0, manager.CheckMaintenance(9, 100, revision, reported))
        Assert.Equal(99, reported)
    End Sub

    <Fact>
    Public Sub PerLicenceValuesAreKeptAndSizesClamped()
        Dim manager As LicenseManager = SaveAndReload()
        ' The comma-separated text is stored as bytes, one byte for each number.
        manager.SetEntryData(5, 100, "1,2,255")
        Assert.Equal(New Byte() {1, 2, 255}, manager.GetEntryBytes(5, 100))
        Assert.Null(manager.GetEntryBytes(5, 101))
        Dim width, height As Integer
        manager.SetEntryWindowSize("Main", 5, 100, 300, 900)
        ' The saved width 300 is below the default 640, so the default is read; the height 900 is
        ' above 480 and is kept.
        manager.GetEntryWindowSize("Main", 5, 100, 640, 480, width, height)
        Assert.Equal({640, 900}, {width, height})
        ' An unknown licence gives the defaults as they are.
        manager.GetEntryWindowSize("Main", 5, 101, 640, 480, width, height)
        Assert.Equal({640, 480}, {width, height})
        Dim value As Integer
        manager.SetEntryValue("Count", 5, 100, 42)
        manager.GetEntryValue("Count", 5, 100, value)
        Assert.Equal(42, value)
        manager.SetEntryRunning(5, 100, True)
        ' The running flag is stored at once, so a new manager reads it without SaveAll.
        Assert.True(New LicenseManager(CipherIv, CipherKey).FindLicense(5, 100).Running)
        manager.FindLicense(5, 100).RunDate = "2026-12-15"
        Assert.Equal("2026-12-15", manager.FindLicense(5, 100).RunDate)
    End Sub

    <Fact>
    Public Sub WindowSettingsAreKeptOnTheRoot()
        Dim manager As New LicenseManager(CipherIv, CipherKey)
        Dim width, height As Integer
        ' Index 0 keeps only sizes at or above the defaults: the width 300 falls back to 640,
        ' while the height 700 is kept.
        manager.SetMainFormSize(0, 300, 700)
        manager.GetMainFormSize(0, 640, 480, width, height)
        Assert.Equal({640, 700}, {width, height})
        ' Here index 1 gives back the defaults, 640 by 480, not the 900 by 900 that was set.
        manager.SetMainFormSize(1, 900, 900)
        manager.GetMainFormSize(1, 640, 480, width, height)
        Assert.Equal({640, 480}, {width, height})
        Dim widths As Integer() = Nothing
        ' The widths are given as text and read back as numbers; index 1, never set, answers
        ' False.
        manager.SetAppListColumnWidths(0, {"10", "20"})
        Assert.True(manager.GetAppListColumnWidths(0, widths))
        Assert.Equal({10, 20}, widths)
        Assert.False(manager.GetAppListColumnWidths(1, widths))
        manager.ULAMainPanelSplitter = 120
        manager.ULASubPanel1Splitter = 80
        manager.UserLicenseAdministerRunning = True
        manager.UserAppRunning = True
        manager.UsingUserName = "Sample User"
        ' The splitters, running flags and user name are all read back by a new manager.
        Dim reloaded As New LicenseManager(CipherIv, CipherKey)
        Assert.Equal({120, 80}, {reloaded.ULAMainPanelSplitter, reloaded.ULASubPanel1Splitter})
        Assert.True(reloaded.UserLicenseAdministerRunning AndAlso reloaded.UserAppRunning)
        Assert.Equal("Sample User", reloaded.UsingUserName)
    End Sub

    <Fact>
    Public Sub RemovedLicencesOptionsAndApplicationsStayRemoved()
        Dim manager As LicenseManager = SaveAndReload()
        Dim license = manager.FindLicense(5, 100)
        ' Clearing the option statuses takes effect in the store only after SaveAll.
        license.ResetOptionStatuses()
        manager.SaveAll()
        Assert.False(New LicenseManager(CipherIv, CipherKey).FindLicense(5, 100).FindOption(1).Status)
        ' Each removal is visible at once to a new manager, with no SaveAll needed.
        license.RemoveLicenseKey("1")
        Assert.Empty(New LicenseManager(CipherIv, CipherKey).FindLicense(5, 100).Options)
        manager.FindApplication(5).RemoveLicense(100)
        Assert.Null(New LicenseManager(CipherIv, CipherKey).FindLicense(5, 100))
        ' Clearing the applications keeps the user data; RemoveKey(Root) then deletes the whole
        ' store.
        manager.ClearApplications()
        Dim reloaded As New LicenseManager(CipherIv, CipherKey)
        Assert.Empty(reloaded.Applications)
        Assert.Equal("USER0001", reloaded.UserID)
        manager.RemoveKey(Root)
        Assert.Null(Registry.CurrentUser.OpenSubKey(Root))
    End Sub
End Class
