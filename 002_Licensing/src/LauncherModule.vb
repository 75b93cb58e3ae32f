' Run reads the first command-line argument as a comma-separated list and finds a library file in
' the executable's folder. It clears cached registry values for the application, then calls
' LicenseManager2.Install with that file's version. The command field then picks a manual verify,
' a local license check or a default verify, and an exit code is sent back to the caller. The
' fields come in this order: command, action, return code, application ID, application name, an
' optional count N, then N pairs of option ID and function name.
Imports System.IO

Module LauncherModule

    <STAThread()>
    Public Sub Run()
        Dim ExeplaceZW As String = System.Reflection.Assembly.GetExecutingAssembly().Location.ToString()
        ' If the separator is absent, LastIndexOf gives -1, so the substring length is 0 and
        ' PlaceDir is empty.
        Dim PlaceDir As String = ExeplaceZW.Substring(0, ExeplaceZW.LastIndexOf(LicenseTexts.DirSeparator()) + 1) 'Name EXEC:\projet\SSCAC.exe -> C:\projet\
        Dim EVVAVOLnk As String = ""

        'Return Value
        Dim ReturnValue As Integer
        'Command Line
        Dim CmdArg() As String ' Contains the command line arguments
        Dim CmdParam() As String 'Contains the multiple params in the command line argument
        Dim ApplicationID As Integer
        Dim CmdFunction As String = ""


        'MultiModule
        Dim CmdLineNbrAddtionnalAPIFunctionToCall As Integer = 0
        ' Arrays are filled from index 1, so index 0 is never used.
        Dim CmdLineArAPIIDlst(0) As Integer
        Dim CmdLineArAPIFunctionNameLst(0) As String
        Dim inc As Integer = 0

        CmdArg = System.Environment.GetCommandLineArgs()
        ' Index 0 is the executable path, so a length of 1 means no arguments; only argument 1 is
        ' parsed.
        If CmdArg.Length <> 1 Then
            Dim OptionResult As Integer
            CmdParam = CmdArg(1).Split(","c)
            ' With fewer than five fields, Run returns without calling Exit.
            If CmdParam.Length < 5 Then
                'not enought params, no License
            Else
                Dim EVVAVOStr As String
                ' The first file whose full path contains the marker wins. GetFiles does not
                ' guarantee an order. When nothing matches, EVVAVOLnk stays empty, File.Exists is
                ' false, and nothing runs.
                For Each EVVAVOStr In Directory.GetFiles(PlaceDir)
                    If EVVAVOStr.Contains(LicenseTexts.LibraryFileMarker()) Then
                        EVVAVOLnk = EVVAVOStr
                        Exit For
                    End If
                Next
                If File.Exists(EVVAVOLnk) Then
                    'Acquire command line values
                    CmdFunction = CmdParam(inc)
                    inc = inc + 1
                    Dim Action As String = CmdParam(inc)
                    inc = inc + 1

                    Action = Action.ToLower

                    Dim ReturnCodeCmdLine As String = CmdParam(inc)
                    inc = inc + 1

                    'Convert application ID in integer
                    Integer.TryParse(CmdParam(inc), ApplicationID)
                    inc = inc + 1

                    'ApplicationName
                    AppSettings.ApplicationName = CmdParam(inc)
                    inc = inc + 1

                    ' The count field is optional; if it is missing or not a number, N stays 0.
                    ' inc is advanced either way, so pairs always start at index 6.
                    If CmdParam.Length > inc Then Integer.TryParse(CmdParam(inc), CmdLineNbrAddtionnalAPIFunctionToCall)
                    inc = inc + 1


                    If CmdLineNbrAddtionnalAPIFunctionToCall > 0 Then
                        ' For example, "c,a,3,7,App,2,11,F1,12,F2" gives N=2, IDs 11 and 12, and
                        ' names F1 and F2; the list must hold 6+2N fields.
                        ReDim CmdLineArAPIIDlst(CmdLineNbrAddtionnalAPIFunctionToCall)
                        ReDim CmdLineArAPIFunctionNameLst(CmdLineNbrAddtionnalAPIFunctionToCall)

                        For x As Integer = 1 To CmdLineNbrAddtionnalAPIFunctionToCall

                            Integer.TryParse(CmdParam(inc), CmdLineArAPIIDlst(x))
                            inc = inc + 1
                            CmdLineArAPIFunctionNameLst(x) = CmdParam(inc)
                            inc = inc + 1
                        Next
                    End If

                    'get app version
                    Dim Versioninfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(EVVAVOLnk)

                    Dim Requiredcode As String = ""
                    Dim optionnalinfo2 As String = ""
                    ' Cached values are blanked before Install runs.
                    PurgeAllCACValue(ApplicationID, Requiredcode, optionnalinfo2)
                    ' The library file's major, minor and private version parts are passed on.
                    ReturnValue = LicenseManager2.Install(CLng(ApplicationID), AppSettings.ApplicationName, Versioninfo.FileMajorPart, Versioninfo.FileMinorPart, Versioninfo.FilePrivatePart, False, PlaceDir, Requiredcode, optionnalinfo2, True)

                    ' -1 takes the licensed path; 2 shows LaunchDialog unless the action is
                    ' silent; any other value falls through to Exit(0).
                    If ReturnValue = -1 Then

                        'process App calls. 
                        If CmdLineNbrAddtionnalAPIFunctionToCall > 0 Then
                            For x As Integer = 1 To CmdLineNbrAddtionnalAPIFunctionToCall
                                LicenseManager2.Register(CLng(CmdLineArAPIIDlst(x)), CmdLineArAPIFunctionNameLst(x), 0)
                            Next
                        End If

                        If CmdFunction = LicenseTexts.ManualCheckCommand() Then 'ManualCheck
                            Dim ManualCheck As Boolean

                            ' In fallback mode, a -101 status after the first Verify triggers
                            ' exactly one retry.
                            If LicenseManager2.UseFallback Then
                                ManualCheck = LicenseManager2.Verify(False)
                                If (LicenseState._lastStatus = -101) Then
                                    ManualCheck = LicenseManager2.Verify(False)
                                End If
                            Else
                                ManualCheck = LicenseManager2.Verify(False)
                            End If

                            'Exit value management
                            If ManualCheck = True Then
                                Dim LocalRetStr As String
                                Dim LocalRet As Integer
                                ' This parses field 2, the same field as ReturnCodeCmdLine; if it
                                ' is not numeric, the block is skipped and Run reaches Exit(0).
                                ' Otherwise one digit per option is appended, 1 if CheckOption
                                ' passes and 0 if not. For example, code "3" with options passing
                                ' and failing gives "310", so the exit code is 310. If the joined
                                ' text does not parse as an Integer, LocalRet stays 0.
                                If Integer.TryParse(CmdParam(2), ReturnValue) Then
                                    LocalRetStr = ReturnCodeCmdLine.ToString
                                    Dim CmdLineArAPIFunctionName As Integer
                                    For CmdLineArAPIFunctionName = 1 To CmdLineNbrAddtionnalAPIFunctionToCall
                                        OptionResult = 1
                                        If LicenseManager2.CheckOption(CmdLineArAPIIDlst(CmdLineArAPIFunctionName), False) = False Then
                                            OptionResult = 0
                                        End If
                                        LocalRetStr = LocalRetStr & OptionResult.ToString
                                    Next

                                    Integer.TryParse(LocalRetStr, LocalRet)
                                    System.Environment.Exit(LocalRet)

                                End If
                            Else
                                ' -52 is the status the code treats as a user cancel.
                                If LicenseState._lastStatus = -52 Then
                                    'user canceled
                                    MessageBox.Show(LicenseTexts.UserCanceledMessage(), AppSettings.ApplicationName)
                                End If
                            End If
                        ElseIf CmdFunction = LicenseTexts.CheckLicCommand() Then 'LocalLicenseCheck
                            ' The version is packed as major*100+minor, so version 3.7 gives 307.
                            Dim AppVersion As Short = CShort(Versioninfo.FileMajorPart * 100 + Versioninfo.FileMinorPart)
                            ' Exit code 0 means the local check passed and 1 means it failed; the
                            ' Return statements after Exit are never reached.
                            If EVVAVOTools.Func.LocalLicenseCheck(CUShort(ApplicationID), AppVersion) Then
                                System.Environment.Exit(0)
                                Return
                            End If
                            System.Environment.Exit(1)
                            Return
                        Else
                            ' Outside fallback mode the default command does nothing after
                            ' Install.
                            If LicenseManager2.UseFallback Then
                                LicenseManager2.Verify(True)
                                ' VerifyLicense is skipped only when the status is -101 and the
                                ' action is silent.
                                If Not (LicenseState._lastStatus = -101 And Action = LicenseTexts.SilentAction()) Then
                                    LicenseState.VerifyLicense(False)
                                End If
                            End If
                        End If
                    ElseIf ReturnValue = 2 AndAlso Action <> LicenseTexts.SilentAction() Then
                        Dim form As New LaunchDialog()
                        form.ShowDialog()
                    End If

                    'else we simply quit. Only visual basic calling should be done
                    System.Environment.Exit(0)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Loops over versions 100 to 1200 in steps of 100 and opens each HKCU subkey as writable. Keys
    ''' that do not exist are skipped. Each of the two named values is set to an empty string only
    ''' if it is already present.
    ''' </summary>
    Private Sub PurgeAllCACValue(ByVal App_ID As Integer, ByVal Requiredcode As String, ByVal optionnalinfo2 As String)
        Dim ApplicationID As String = App_ID.ToString()
        Dim AppVersion As String
        Dim i As Integer

        For i = 1 To 12
            AppVersion = (i * 100).ToString
            Dim CACKey As Microsoft.Win32.RegistryKey

            CACKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(LicenseTexts.CacKeyPrefix() & ApplicationID.ToString & LicenseTexts.CacKeyVersionPart() & AppVersion, True)
            If Not (IsNothing(CACKey)) Then

                If Not (IsNothing(DirectCast(CACKey.GetValue(LicenseTexts.CacValueName1()), String))) Then
                    CACKey.SetValue(LicenseTexts.CacValueName1(), "")
                End If

                If Not (IsNothing(DirectCast(CACKey.GetValue(LicenseTexts.CacValueName2()), String))) Then
                    CACKey.SetValue(LicenseTexts.CacValueName2(), "")
                End If

                CACKey.Close()
                CACKey.Dispose()

            End If

        Next


    End Sub 'PurgeAllCACValue


End Module
