''' <summary>
''' Tests parts of the launcher inside the test process, with no separate launcher run. LaunchDialog
''' takes its title from AppSettings.ApplicationName and lays out its two buttons as one centred
''' block. LicenseManager2 answers fixed defaults until something installs it. LicenseState must be
''' configured before entries are added or a licence is checked, so its test class configures it in
''' its constructor. LicenseManager is exercised with no key attached, where every check fails.
''' </summary>
Public Class LaunchDialogTests
    <Fact>
    Public Sub ButtonsAreCentredAndBothClose()
        ' The dialog reads the title when it is built, so the name is set before the constructor
        ' runs.
        AppSettings.ApplicationName = "App"
        Using dialog As New LaunchDialog()
            dialog.Show()
            Assert.Equal("App", dialog.Text)
            ' The two buttons and the 5-pixel gap between them form one block; for example, with a
            ' client width of 300 and two 75-pixel buttons the block is 155 wide and the Open
            ' button's left is CInt(150 - 77.5), which is 72.
            Dim blockWidth As Integer = dialog.btOpen.Width + 5 + dialog.btEnd.Width
            Assert.Equal(CInt(dialog.ClientSize.Width / 2 - blockWidth / 2), dialog.btOpen.Left)
            Assert.Equal(dialog.btOpen.Right + 5, dialog.btEnd.Left)
            ' The End button hides the dialog.
            dialog.btEnd.PerformClick()
            Assert.False(dialog.Visible)
        End Using
        ' A fresh dialog, because the first one is already closed.
        Using dialog As New LaunchDialog()
            dialog.Show()
            ' The Open button also closes the dialog.
            dialog.btOpen.PerformClick()
            Assert.False(dialog.Visible)
        End Using
    End Sub
End Class

''' <summary>Nothing in this test process calls LicenseManager2.Install.</summary>
Public Class LicenseManager2DefaultsTests
    <Fact>
    Public Sub BeforeInstallEachCallAnswersItsDefault()
        ' Every call answers without throwing; a check answers False, the user name is empty and
        ' the expiration date is Date.MinValue.
        Assert.False(LicenseManager2.Verify())
        Assert.False(LicenseManager2.VerifyAll())
        Assert.False(LicenseManager2.CheckOption(11))
        Assert.False(LicenseManager2.Register(11, "Mod1"))
        Assert.Equal("", LicenseManager2.GetUserName())
        Assert.Equal(Date.MinValue, LicenseManager2.GetExpirationDate())
        ' Before install, both edition queries answer True, unlike the checks above.
        Assert.True(LicenseManager2.IsStandard())
        Assert.True(LicenseManager2.IsEnterprise())
        Assert.False(LicenseManager2.CheckStatus(11))
        Assert.False(LicenseManager2.CheckOptionValue(11))
    End Sub
End Class

Public Class LicenseStateTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with this configuration,
    ''' which must succeed.
    ''' </summary>
    Public Sub New()
        Assert.True(LicenseState.Configure(5, "App", 3, 2, 0, False, "."))
    End Sub

    <Fact>
    Public Sub EachEntryIdRegistersOnce()
        Assert.True(LicenseState.AddEntry(11, "Mod1"))
        ' A second registration under an ID already taken is refused, whatever its name.
        Assert.False(LicenseState.AddEntry(11, "Again"))
        Assert.True(LicenseState.AddEntry(12, "Mod2"))
        ' Entry 0 comes first, ahead of the entries added in registration order.
        Assert.Equal({0L, 11L, 12L}, LicenseState.ProductEntries.Select(Function(e) e.EntryId))
    End Sub

    <Fact>
    Public Sub ARefusingClientLeavesNoLicence()
        LicenseState.AddEntry(11, "Mod1")
        ' With no client to authenticate against, the check fails and records NotAuthenticated as
        ' the last status.
        Assert.False(LicenseState.CheckLicense(True))
        Assert.Equal(ClientDll.ClientDllIf.NotAuthenticated, LicenseState._lastStatus)
        ' After the failed check, each query answers its empty or negative value.
        Assert.Equal("", LicenseState.GetUserName())
        Assert.False(LicenseState.IsStandardLicense())
        Assert.False(LicenseState.VerifyLicense(True))
        Assert.Equal(0, LicenseState.QueryOptionStatus(11))
    End Sub

    <Fact>
    Public Sub IsOptionAvailableSearchesSlotsOneToTheCount()
        ' Slot 0 holds the ID 0, but the search starts at slot 1, so 0 is never found.
        LicenseState.OptionIds = {0, 10, 20}
        LicenseState.OptionCount = 2
        Assert.True(LicenseState.IsOptionAvailable(20))
        Assert.True(LicenseState.IsOptionAvailable(10))
        Assert.False(LicenseState.IsOptionAvailable(0))
        Assert.False(LicenseState.IsOptionAvailable(5))
        ' With the count lowered to 1, only slot 1 (ID 10) is searched, so 20 is missed.
        LicenseState.OptionCount = 1
        Assert.False(LicenseState.IsOptionAvailable(20))
    End Sub
End Class

Public Class DongleLicenseTests
    <Fact>
    Public Sub WithNoKeyAttachedValidationFailsAndNothingIsAllowed()
        ' The session uses the same application ID and parameters as LicenseStateTests.
        Assert.True(LicenseManager.StartSession(5, "App", 3, 2, 0, False, "."))
        Assert.True(LicenseManager.RegisterClient(11, "Mod1"))
        Assert.False(LicenseManager.RegisterClient(11, "Again"))
        Assert.False(LicenseManager.ValidateLicense(True))
        Assert.False(LicenseManager.IsValueAllowed(11))
        ' Here the display name is Nothing, where LicenseState.GetUserName answers an empty
        ' string.
        Assert.Null(LicenseManager.GetDisplayName())
        Assert.False(LicenseManager.IsStandardEdition())
    End Sub
End Class
