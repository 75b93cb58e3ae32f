''' <summary>
''' Uses the library as a caller would: saves a user, an application with a licence and an option
''' under the store's root, then reads it all back through a new LicenseManager.
''' </summary>
Module Program
    ' TripleDES: a 24-byte key and an 8-byte IV, written as the cipher keeps them.
    Private Const CipherKey As String = "10-32-54-76-98-BA-DC-FE-01-23-45-67-89-AB-CD-EF-F0-E1-D2-C3-B4-A5-96-87"
    Private Const CipherIv As String = "01-23-45-67-89-AB-CD-EF"

    Sub Main()
        Dim manager As New LicenseManager(CipherIv, CipherKey)
        manager.ClearApplications()
        manager.UserID = "USER0001"
        manager.UserLongID = "user0001.long"
        manager.Password = "pass1234"
        manager.PcUniqueCode = New Byte() {1, 2, 3, 4, 5, 6}
        manager.UserName = "Example User"

        Dim app As New LicenseManager.ApplicationEntry(manager.RegistryKey, "5", CipherIv, CipherKey)
        app.ApplicationID = 5
        Dim license As New LicenseManager.ApplicationEntry.LicenseEntry(app.RegistryKey, "100", CipherIv, CipherKey)
        license.Version = 100
        license.Revision = 2
        license.ApplicationName = "Example App"
        license.InstallationDir = "C:\Example"
        license.AvailableFlag = True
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
        manager.SaveAll()

        Dim reloaded As New LicenseManager(CipherIv, CipherKey)
        Console.WriteLine(reloaded.BuildConfigString())
        Console.WriteLine("User name: " & reloaded.UserName)
        Dim found = reloaded.FindLicense(5, 100)
        Console.WriteLine("FindLicense(5, 100): " & found.ApplicationName & " in " & found.InstallationDir)
        Dim maxRevision As Integer
        Console.WriteLine("CheckMaintenance(5, 100, revision 4): " & reloaded.CheckMaintenance(5, 100, 4, maxRevision) & " (max revision " & maxRevision & ")")
    End Sub
End Module
