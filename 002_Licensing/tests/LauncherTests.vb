''' <summary>
''' Runs the launcher as its users do, with Mono, from its folder beside the library file, and reads
''' its exit code. Each test keeps its registry keys and files to itself and removes them.
''' </summary>
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' The launcher executable and the library file lie in the folder of the assembly that holds
    ''' LicenseManager2.
    ''' </summary>
    Private Shared ReadOnly Folder As String = IO.Path.GetDirectoryName(GetType(LicenseManager2).Assembly.Location)
    ''' <summary>
    ''' The key file the launcher looks for is the application ID 5, as given in each command line,
    ''' followed by the ending from Π().
    ''' </summary>
    Private ReadOnly KeyFile As String = IO.Path.Combine(Folder, "5" & LicenseTexts.Π())
    ''' <summary>
    ''' A subkey of the installed-program list, named after this class so that no other program's
    ''' entry is touched.
    ''' </summary>
    Private ReadOnly ClientKey As String = LicenseTexts.Έ() & "\" & NameOf(LauncherTests)
    ''' <summary>
    ''' Set only when the constructor itself creates the list, so Dispose removes the list only in
    ''' that case.
    ''' </summary>
    Private ReadOnly CreatedClientList As Boolean

    Public Sub New()
        ' The list of installed programs that the client check scans always exists on Windows.
        CreatedClientList = Registry.LocalMachine.OpenSubKey(LicenseTexts.Έ()) Is Nothing
        ' Makes sure the list exists, as it does on Windows.
        Registry.LocalMachine.CreateSubKey(LicenseTexts.Έ()).Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete does nothing when the file is absent, so tests that never write the key file
        ' still clean up.
        IO.File.Delete(KeyFile)
        ' The False argument lets the deletion pass silently when the client was never registered.
        Registry.LocalMachine.DeleteSubKeyTree(ClientKey, False)
        If CreatedClientList Then Registry.LocalMachine.DeleteSubKeyTree(LicenseTexts.Έ(), False)
        ' The three versions set by SetCacValues are each removed, whether or not the test used
        ' them.
        For Each version As String In {"100", "1200", "1300"}
            Registry.CurrentUser.DeleteSubKeyTree(CacKey(version), False)
        Next
    End Sub

    Private Shared Function Run(arguments As String) As Integer
        Dim exe As String = IO.Path.Combine(Folder, "Licensing.exe")
        ' The whole comma-separated list is quoted as one argument, so the launcher receives it in
        ' one piece; Nothing starts it with no argument at all.
        Dim line As String = """" & exe & """" & If(arguments Is Nothing, "", " """ & arguments & """")
        Using launcher As Process = Process.Start(New ProcessStartInfo("mono", line) With {.UseShellExecute = False})
            ' A launcher that does not end within 60 seconds fails the test instead of leaving its
            ' exit code unread.
            Assert.True(launcher.WaitForExit(60000))
            Return launcher.ExitCode
        End Using
    End Function

    Private Sub RegisterClient()
        Using client As RegistryKey = Registry.LocalMachine.CreateSubKey(ClientKey)
            ' The launcher compares upper-cased registry text with gt(), so writing the lower-case
            ' form shows that case does not matter.
            client.SetValue(LicenseTexts.gs(), LicenseTexts.gt().ToLower())
            ' Flushing makes the value visible to the launcher process before it starts.
            client.Flush()
        End Using
    End Sub

    Private Shared Function CacKey(version As String) As String
        ' For example, version "1200" gives CacKeyPrefix() & "5" & CacKeyVersionPart() & "1200",
        ' under the same application ID 5.
        Return LicenseTexts.CacKeyPrefix() & "5" & LicenseTexts.CacKeyVersionPart() & version
    End Function

    Private Shared Sub SetCacValues(version As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(CacKey(version))
            key.SetValue(LicenseTexts.CacValueName1(), "one")
            key.SetValue(LicenseTexts.CacValueName2(), "two")
            key.Flush()
        End Using
    End Sub

    Private Shared Function CacValues(version As String) As String
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(CacKey(version))
            ' CStr of an absent value gives an empty string, so emptied values read back as "" and
            ' untouched ones as "onetwo".
            Return CStr(key.GetValue(LicenseTexts.CacValueName1())) & CStr(key.GetValue(LicenseTexts.CacValueName2()))
        End Using
    End Function

    <Fact>
    Public Sub WithoutFiveParametersOrTheLibraryFileNothingRuns()
        SetCacValues("100")
        Assert.Equal(0, Run(Nothing))
        ' Only four parts: the application name is missing.
        Assert.Equal(0, Run("Other,SilentAction,7,5"))
        Dim library As String = IO.Path.Combine(Folder, LicenseTexts.LibraryFileMarker() & ".txt")
        Dim aside As String = IO.Path.Combine(IO.Path.GetTempPath(), NameOf(LauncherTests))
        ' The library file is moved to the temporary folder for one run; the Finally block puts it
        ' back so that the other tests still find it.
        IO.File.Move(library, aside)
        Try
            Assert.Equal(0, Run("Other,SilentAction,7,5,App,0"))
        Finally
            IO.File.Move(aside, library)
        End Try
        ' The values are still there, so no run got as far as the step that empties them.
        Assert.Equal("onetwo", CacValues("100"))
    End Sub

    <Fact>
    Public Sub BeforeInstallTheCacValuesOfVersions100To1200AreEmptied()
        For Each version As String In {"100", "1200", "1300"}
            SetCacValues(version)
        Next
        Assert.Equal(0, Run("Other,SilentAction,7,5,App,0"))
        ' Versions 100 and 1200 are emptied but 1300 is kept, so 1200 is the highest version
        ' cleared.
        Assert.Equal("", CacValues("100"))
        Assert.Equal("", CacValues("1200"))
        Assert.Equal("onetwo", CacValues("1300"))
        ' Five parts are enough: the module count may be left off.
        SetCacValues("100")
        Assert.Equal(0, Run("Other,SilentAction,7,5,App"))
        Assert.Equal("", CacValues("100"))
    End Sub

    <Fact>
    Public Sub CheckLicRunsOnlyWhenInstallFindsAKeyFileOrTheClient()
        ' Two modules follow the application name, each as an ID and a name.
        Const line As String = "CheckLicCommand,SilentAction,7,5,App,2,11,Mod1,12,Mod2"
        Assert.Equal(0, Run(line))
        ' An empty key file is enough for the launcher to go on to the licence check, which then
        ' ends with 1.
        IO.File.WriteAllBytes(KeyFile, New Byte() {})
        Assert.Equal(1, Run(line))
        IO.File.Delete(KeyFile)
        ' With the key file gone, a registered client alone leads to the same result.
        RegisterClient()
        Assert.Equal(1, Run(line))
    End Sub

    <Fact>
    Public Sub ManualCheckRefusedByTheClientEndsWithZero()
        RegisterClient()
        ' The client refuses, and the manual check still ends with 0.
        Assert.Equal(0, Run("ManualCheckCommand,SilentAction,7,5,App,2,11,Mod1,12,Mod2"))
    End Sub

    <Fact>
    Public Sub AnyOtherFunctionReauthenticatesAndEndsWithZero()
        RegisterClient()
        ' "Open" is a different action from SilentAction, and the run still ends with 0.
        Assert.Equal(0, Run("Other,Open,7,5,App,1,11,Mod1"))
    End Sub
End Class
