''' <summary>
''' ライセンス認証クラス（ClientDllIf使用）を操作するクラス
''' </summary>
Friend Class LicenseState
    ''' <summary>
    ''' Holds a copy of the arguments given to Configure; every client call reads its application
    ''' data from the shared _appInfo.
    ''' </summary>
    Friend Structure AppInfo
        '' ライセンス認証で必要なアプリケーション情報構造体
        Friend AppId As Long
        Friend AppName As String
        Friend AppVersion As Integer
        Friend AppRevision As Integer
        Friend OptionExists As Boolean
        Friend InstallDir As String
        Friend ProductName As String
        Friend AssemblyName As String
        Friend Silent As Boolean
    End Structure
    Private Shared _appInfo As AppInfo
    Private Shared _userName As String
    Private Shared _expirationDate As Date
    ''' <summary>
    ''' Raw form code from client.LicenseForm; it is compared numerically with 2 and 4, the values
    ''' of LicenseFormKind.Standard and Enterprise.
    ''' </summary>
    Private Shared _licenseForm As Byte

    Private Enum LicenseFormKind As Byte
        Unknown = 0
        Trial = 1
        Standard = 2
        Professional = 3
        Enterprise = 4
    End Enum

    '' オプションコード出力項目構造体
    Friend Structure ProductEntry
        Friend EntryId As Long
        Friend EntryName As String
        Friend Priority As Integer
    End Structure

    ''' <summary> オプション数 </summary>
    Friend Shared OptionCount As Integer
    ''' <summary> オプションID </summary>
    Friend Shared OptionIds() As Long
    ''' <summary> オプション名称 </summary>
    Friend Shared ProductEntries() As ProductEntry
    ''' <summary>
    ''' Set to 1 at the start of each AuthenticateLicense call and replaced by the status the core
    ''' call returns; if an exception occurs before that, it stays 1.
    ''' </summary>
    Public Shared _lastStatus As Integer

    ''' <summary>
    ''' アプリケーション情報設定
    ''' </summary>
    Friend Shared Function Configure(ByVal appId As Long, ByVal appName As String, _
                       ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal revision As Integer, ByVal optionExists As Boolean, ByVal installDir As String, _
                       Optional ByVal productName As String = "", _
                       Optional ByVal assemblyName As String = "", _
                       Optional ByVal silent As Boolean = False) As Boolean

        Configure = True

        _appInfo.AppId = appId
        ' The display name combines appName with the major version (empty format string) and the
        ' minor version formatted with LicenseTexts.Γ().
        _appInfo.AppName = appName & LicenseTexts.Α() & Format(majorVersion, "") & LicenseTexts.Β() & Format(minorVersion, LicenseTexts.Γ())
        ' Packs the version as major*100+minor, e.g. major 2 and minor 5 give 205.
        _appInfo.AppVersion = (majorVersion * 100) + minorVersion
        _appInfo.AppRevision = revision
        _appInfo.OptionExists = optionExists
        _appInfo.InstallDir = installDir
        ' Empty arguments fall back to the running application's own ProductName and AssemblyName
        ' (the latter with LicenseTexts.Δ() appended).
        If productName = "" Then
            _appInfo.ProductName = My.Application.Info.ProductName
        Else
            _appInfo.ProductName = productName
        End If
        If assemblyName = "" Then
            _appInfo.AssemblyName = My.Application.Info.AssemblyName & LicenseTexts.Δ()
        Else
            _appInfo.AssemblyName = assemblyName
        End If
        ' On failure the message is shown and False returned, with _appInfo already partly
        ' overwritten while Silent and the option arrays keep their previous values.
        If _appInfo.ProductName = "" Or _appInfo.AssemblyName = "" Then
            MessageBox.Show(LicenseTexts.Ε(), _
                            _appInfo.AppName, _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            Return False
        End If
        _appInfo.Silent = silent

        '' オプション情報初期化
        OptionCount = 0
        ' Index 0 of both arrays is a placeholder: option ids live at 1..OptionCount and added
        ' entries from index 1, so reconfiguring discards all earlier options and entries.
        ReDim OptionIds(OptionCount)
        ReDim ProductEntries(0)

        Return Configure
    End Function

    ''' <summary>
    ''' 追加オプションコード出力項目設定
    ''' </summary>
    Friend Shared Function AddEntry(ByVal entryId As Long, ByVal entryName As String, _
                       Optional ByVal priority As Integer = 0) As Boolean
        ' Configure must have run first so ProductEntries exists; the duplicate search starts at 1
        ' to skip the placeholder, and a repeated id returns False without changing anything.
        AddEntry = False
        For index = 1 To ProductEntries.Length - 1
            If ProductEntries(index).EntryId = entryId Then
                Exit Function
            End If
        Next index
        ' Grows the array by one, e.g. Length 1 becomes ReDim(1), Length 2, and the new entry
        ' lands at index 1.
        ReDim Preserve ProductEntries(ProductEntries.Length)
        ProductEntries(ProductEntries.Length - 1).EntryId = entryId
        ProductEntries(ProductEntries.Length - 1).EntryName = entryName
        ProductEntries(ProductEntries.Length - 1).Priority = priority
        AddEntry = True
    End Function

    ''' <summary>
    ''' ライセンス閲覧（モーダル）
    ''' </summary>
    Friend Shared Function CheckLicense(Optional ByVal silent As Boolean = False) As Boolean
        ' Any exception escaping AuthenticateLicense is shown in a message box and the result
        ' becomes False.
        Try
            Return AuthenticateLicense(silent)
        Catch ex As Exception
            CheckLicense = False
            MessageBox.Show(ex.Message, _
                            _appInfo.AppName, _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' ライセンス認証
    ''' </summary>
    Private Shared Function AuthenticateLicense(Optional ByVal silent As Boolean = False) As Boolean
        Dim status As Integer
        AuthenticateLicense = False
        Try
            _lastStatus = 1
            ' A fresh client object is built for every call and filled from _appInfo; SilentOption
            ' takes the argument, while the core call below passes _appInfo.Silent.
            Dim client As New ClientDll.ClientDllIf
            '' アプリケーション情報、オプション情報設定
            '' アプリケーション情報
            client.ApplicationName = _appInfo.AppName
            client.ApplicationID = _appInfo.AppId
            client.ApplicationVersion = _appInfo.AppVersion
            client.ApplicationRevision = _appInfo.AppRevision
            client.ApplicationInstallationDir = _appInfo.InstallDir
            client.OptionExist = _appInfo.OptionExists
            client.SilentOption = silent
            Dim entryIndex As Integer
            ' Starts at index 0, so the placeholder slot from Configure is sent too; CInt throws
            ' OverflowException for an EntryId outside Integer range, which the Catch turns into a
            ' message and False.
            For entryIndex = 0 To ProductEntries.Length - 1
                client.CallFunction(6, ProductEntries(entryIndex).EntryName, _
                                    , , , , , , , , , , _
                                    , , , , , , , , , , _
                                    , , , , , , , , , CInt(ProductEntries(entryIndex).EntryId), ProductEntries(entryIndex).Priority)
            Next entryIndex
            '' コア部コール
            AuthenticateLicense = client.CallFunction(1, _
                                 _appInfo.ProductName, _appInfo.AssemblyName, _
                                 , , , , , , , , _
                                 _appInfo.Silent, _
                                 , , , , , , , , , , _
                                 , , , , , , , , , status)

            '' コア部コール結果取得
            _userName = "" : _expirationDate = Nothing : _licenseForm = 0
            ' The cached name, date and form have just been cleared, so any status other than 1
            ' leaves them empty.
            _lastStatus = status
            Select Case status
                Case 1  ' クライアントプログラム
                    AuthenticateLicense = True
                    Dim optionIndex As Integer
                    ' Options are stored 1-based: with 3 options, ReDim(3) gives indices 0..3 and
                    ' GetOptionId(0..2) fill slots 1..3.
                    OptionCount = client.GetOptionNum
                    ReDim OptionIds(OptionCount)
                    For optionIndex = 1 To OptionCount
                        OptionIds(optionIndex) = client.GetOptionId(optionIndex - 1)
                    Next optionIndex
                    _userName = client.UserName        '' ユーザ名
                    _expirationDate = client.ExpirationDate  '' ライセンス期限
                    _licenseForm = client.LicenseForm     '' ライセンスタイプ
                ' These statuses take no action: the result stays as CallFunction returned it, and
                ' OptionCount/OptionIds keep their earlier values.
                Case 0, 2, 3    ' 0:インストール中, 2:ソフト自体がアンインストール中, 3:ライセンス認証キャンセル
            End Select
        Catch ex As Exception
            ' LicenseTexts.ΐ() is appended to the exception message; the method then returns
            ' False.
            MessageBox.Show(ex.Message & LicenseTexts.ΐ(), _
                            _appInfo.AppName, _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            AuthenticateLicense = False
            Exit Function
        End Try
        Return AuthenticateLicense
    End Function

    ''' <summary>
    ''' ライセンス再認証（モーダル）
    ''' </summary>
    Friend Shared Function VerifyLicense(Optional ByVal silent As Boolean = False) As Boolean
        Try
            ' Same wrapper pattern as CheckLicense: exceptions become a message box and False.
            Return VerifyLicenseCore(silent)
        Catch ex As Exception
            VerifyLicense = False
            MessageBox.Show(ex.Message, _
                            _appInfo.AppName, _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' ライセンス再認証
    ''' </summary>
    Friend Shared Function VerifyLicenseCore(Optional ByVal silent As Boolean = False) As Boolean
        ' Preset to False so the exception path, which exits without assigning, returns False.
        VerifyLicenseCore = False
        Try
            Dim client As New ClientDll.ClientDllIf
            '' アプリケーション情報設定
            client.ApplicationName = _appInfo.AppName
            client.ApplicationID = _appInfo.AppId
            client.ApplicationVersion = _appInfo.AppVersion
            client.ApplicationRevision = _appInfo.AppRevision
            client.ApplicationInstallationDir = _appInfo.InstallDir
            client.OptionExist = _appInfo.OptionExists
            client.SilentOption = silent
            ' Mode 3 is re-authentication; unlike the other calls, every positional argument is
            ' passed as a declared variable instead of being skipped.
            Dim mode As Integer = 3 ' 3:ライセンス再認証
            Dim text1 As String = ""
            Dim text2 As String = ""
            Dim text3 As String = ""
            Dim text4 As String = ""
            Dim text5 As String = ""
            Dim text6 As String = ""
            Dim text7 As String = ""
            Dim text8 As String = ""
            Dim text9 As String = ""
            Dim text10 As String = ""
            Dim flag1 As Boolean = False
            Dim flag2 As Boolean = False
            Dim flag3 As Boolean = False
            Dim flag4 As Boolean = False
            Dim flag5 As Boolean = False
            Dim flag6 As Boolean = False
            Dim flag7 As Boolean = False
            Dim flag8 As Boolean = False
            Dim flag9 As Boolean = False
            Dim flag10 As Boolean = False
            Dim date1 As Date = Nothing
            Dim date2 As Date = Nothing
            Dim date3 As Date = Nothing
            Dim date4 As Date = Nothing
            Dim date5 As Date = Nothing
            Dim date6 As Date = Nothing
            Dim date7 As Date = Nothing
            Dim date8 As Date = Nothing
            Dim date9 As Date = Nothing
            Dim date10 As Date = Nothing
            Dim way As Integer = Nothing
            Dim num1 As Integer = Nothing
            Dim num2 As Integer = Nothing
            Dim num3 As Integer = Nothing
            Dim num4 As Integer = Nothing
            Dim num5 As Integer = Nothing
            Dim num6 As Integer = Nothing
            Dim num7 As Integer = Nothing
            Dim num8 As Integer = Nothing
            Dim num9 As Integer = Nothing
            Dim value1 As Double = Nothing
            Dim value2 As Double = Nothing
            Dim value3 As Double = Nothing
            Dim value4 As Double = Nothing
            Dim value5 As Double = Nothing
            Dim value6 As Double = Nothing
            Dim value7 As Double = Nothing
            Dim value8 As Double = Nothing
            Dim value9 As Double = Nothing
            Dim value10 As Double = Nothing
            Dim text11 As String = ""
            Dim result As Boolean = False

            '' コア部コール
            result = client.CallFunction(mode, _
                                    text1, text2, text3, text4, text5, text6, text7, text8, text9, text10, _
                                    flag1, flag2, flag3, flag4, flag5, flag6, flag7, flag8, flag9, flag10, _
                                    date1, date2, date3, date4, date5, date6, date7, date8, date9, date10, _
                                    way, num1, num2, num3, num4, num5, num6, num7, num8, num9, _
                                    value1, value2, value3, value4, value5, value6, value7, value8, value9, value10, _
                                    text11)

            ' The final result depends on way after the call: 0 gives False, 1 or 2 give True, and
            ' any other value keeps CallFunction's return.
            Select Case way
                Case 0    ' ライセンス再認証キャンセル
                    result = False
                Case 1    ' ライセンス再認証成功
                    result = True
                Case 2    ' ライセンス再認証成功（ウィザード操作なし）
                    result = True
            End Select
            ' Re-authentication does not refresh the cached user name, expiry date, form or option
            ' list.
            VerifyLicenseCore = result
        Catch ex As Exception
            MessageBox.Show(ex.Message & LicenseTexts.ΐ(), _
                            _appInfo.AppName, _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            Exit Function
        End Try
        Return VerifyLicenseCore
    End Function

    ''' <summary>
    ''' 指定したオプションIDのオプションが使用可能か確認
    ''' </summary>
    Friend Shared Function IsOptionAvailable(ByVal optionId As Integer, Optional ByVal showMessage As Boolean = False) As Boolean
        ' Searches the option ids from OptionCount down to 1; index 0 is the placeholder, so
        ' reaching 0 means not found.
        Dim index As Integer = OptionCount
        Do Until index < 1
            If OptionIds(index) = optionId Then
                Exit Do
            End If
            index = index - 1
        Loop
        ' Example: with OptionIds(1)=10 and OptionIds(2)=20, id 10 stops at index 1 and gives
        ' True, while id 30 counts down to 0 and gives False.
        IsOptionAvailable = (index > 0)

        If showMessage = True And IsOptionAvailable = False Then
            Dim optionName As String = ""
            ' The option's display name is taken from the entries added by AddEntry, skipping the
            ' placeholder at 0.
            For index = 1 To ProductEntries.Length - 1
                If ProductEntries(index).EntryId = optionId Then
                    optionName = ProductEntries(index).EntryName
                    Exit For
                End If
            Next index
            ' With no registered name a generic warning LicenseTexts.Ό() is shown; otherwise the
            ' name is wrapped between Ύ() and Ώ().
            If optionName = "" Then
                MessageBox.Show(LicenseTexts.Ό(), _
                                _appInfo.AppName, _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Warning)
            Else
                MessageBox.Show(LicenseTexts.Ύ() & optionName & LicenseTexts.Ώ(), _
                                _appInfo.AppName, _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Warning)
            End If
        End If
    End Function

    ''' <summary>
    ''' ユーザ名取得
    ''' </summary>
    Friend Shared Function GetUserName() As String
        ' Holds the name from the last status-1 authentication, an empty string after any other
        ' status, and Nothing before the first call.
        Return _userName
    End Function

    ''' <summary>
    ''' ライセンス期限取得
    ''' </summary>
    Friend Shared Function GetExpirationDate() As Date
        Return _expirationDate
    End Function

    ''' <summary>
    ''' 無期限ライセンス確認
    ''' </summary>
    Friend Shared Function IsStandardLicense() As Boolean
        ' 2 is LicenseFormKind.Standard; any other code leaves the default False.
        If _licenseForm = 2 Then
            IsStandardLicense = True
        End If
    End Function

    ''' <summary>
    ''' 期限付きライセンス確認
    ''' </summary>
    Friend Shared Function IsEnterpriseLicense() As Boolean
        ' 4 is LicenseFormKind.Enterprise; any other code leaves the default False.
        If _licenseForm = 4 Then
            IsEnterpriseLicense = True
        End If
    End Function

    ''' <summary>
    ''' アプリケーションの起動許可取得（WinFormから直接呼び出し用）
    ''' </summary>
    Friend Shared Function QueryOptionStatus(ByVal optionId As Integer) As Integer
        ' Calls mode 12 and, only if it reports 1, mode 11 with the same option id; the value left
        ' by the last call is returned.
        Dim client As New ClientDll.ClientDllIf   ' ライセンス認証dllのクラスを作成
        QueryOptionStatus = 0
        client.CallFunction(12, , , , , , , , , , _
                            , , , , , , , , , , _
                            , , , , , , , , , , _
                            optionId, QueryOptionStatus)
        If QueryOptionStatus = 1 Then
            client.CallFunction(11, , , , , , , , , , _
                                , , , , , , , , , , _
                                , , , , , , , , , , _
                                optionId, QueryOptionStatus)
        End If
        Return QueryOptionStatus
    End Function

    ''' <summary>
    ''' アプリケーションの起動許可取得
    ''' </summary>
    Friend Shared Function QueryOptionValue(ByVal optionId As Integer) As Integer
        ' Calls only mode 12, with no follow-up mode 11 call as in QueryOptionStatus.
        Dim client As New ClientDll.ClientDllIf   ' ライセンス認証dllのクラスを作成
        QueryOptionValue = 0
        client.CallFunction(12, , , , , , , , , , _
                            , , , , , , , , , , _
                            , , , , , , , , , , _
                            optionId, QueryOptionValue)
    End Function
End Class
