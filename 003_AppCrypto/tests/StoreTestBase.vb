''' <summary>
''' Points the store's root at a key of the tests' own and removes it, under both hives, afterwards.
''' </summary>
Public MustInherit Class StoreTestBase
    Implements IDisposable

    ''' <summary>
    ''' The key is 24 dash-separated bytes, the three-key TripleDES key length, and the IV is 8
    ''' bytes, its block size. Cipher() and every LicenseManager here use this pair.
    ''' </summary>
    Protected Const CipherKey As String = "10-32-54-76-98-BA-DC-FE-01-23-45-67-89-AB-CD-EF-F0-E1-D2-C3-B4-A5-96-87"
    Protected Const CipherIv As String = "01-23-45-67-89-AB-CD-EF"
    Protected Const Root As String = "AppCryptoTests"

    Protected Sub New()
        AppInfo.m = Root
        ' Clearing first removes keys left by an earlier run that failed before disposing, so each
        ' test starts with no stored data. The False argument keeps a missing key from throwing.
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(Root, False)
        Registry.LocalMachine.DeleteSubKeyTree(Root, False)
    End Sub

    ''' <summary>A user and application 5 with licence 100 (max revision 3) and option 1, in memory.</summary>
    Friend Function NewSample() As LicenseManager
        Dim manager As New LicenseManager(CipherIv, CipherKey)
        manager.UserID = "USER0001"
        manager.UserLongID = "user0001.long"
        manager.Password = "pass1234"
        manager.PcUniqueCode = New Byte() {1, 2, 3, 4, 5, 6}
        manager.UserName = "Sample User"
        ' Each child entry is built under its parent's RegistryKey and joins the tree only through
        ' the Add calls at the end.
        Dim app As New LicenseManager.ApplicationEntry(manager.RegistryKey, "5", CipherIv, CipherKey)
        app.ApplicationID = 5
        Dim license As New LicenseManager.ApplicationEntry.LicenseEntry(app.RegistryKey, "100", CipherIv, CipherKey)
        license.Version = 100
        license.Revision = 2
        license.ApplicationName = "Sample App"
        license.InstallationDir = "C:\Sample"
        license.AvailableFlag = True
        license.UsingLicenseId = 77
        license.LicenseExpirationDate = New Date(2030, 12, 31)
        license.LicenseRegistrationDate = New Date(2026, 1, 15)
        license.MaxRevision = 3
        Dim opt As New LicenseManager.ApplicationEntry.LicenseOption(license.RegistryKey, "1", CipherIv, CipherKey)
        opt.OptionId = 1
        opt.OptionName = "Export"
        opt.Status = True
        license.Options.Add(opt)
        app.Licenses.Add(license)
        manager.Applications.Add(app)
        Return manager
    End Function

    ''' <summary>Saves the sample and returns a new LicenseManager that loaded it back.</summary>
    Friend Function SaveAndReload() As LicenseManager
        NewSample().SaveAll()
        ' The reload gets the same IV and key that the sample was saved with.
        Return New LicenseManager(CipherIv, CipherKey)
    End Function

    ''' <summary>
    ''' A fresh instance on each call lets tests encrypt with one and decrypt with another, so only
    ''' Key and IV carry over.
    ''' </summary>
    Friend Function Cipher() As RegistryCipher
        Return New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES) With {.Key = CipherKey, .IV = CipherIv}
    End Function
End Class
