''' <summary>
''' ライセンス認証クラスの接続先を切り替えるクラス
''' </summary>
Friend Class LicenseManager2

    ''' <summary>
    ''' True routes every dispatcher below to LicenseState, False to LicenseManager; Install sets it
    ''' on each call, and the other methods read it.
    ''' </summary>
    Friend Shared UseFallback As Boolean
    ''' <summary>
    ''' Stays False until Install runs to its end, so a Blocked return leaves it unset and every
    ''' dispatcher keeps returning its default.
    ''' </summary>
    Private Shared _initialized As Boolean

#Region "ライセンス種類の変更"
    ''' <summary>
    ''' インストール先のファイル有無により使用するライセンス認証クラスを切り替え、
    ''' アプリケーション情報を設定する。
    ''' </summary>
    Friend Shared Function Install(ByVal appId As Long, ByVal appName As String, _
                       ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal revision As Integer, ByVal optionExists As Boolean, ByVal installDir As String, _
                       Optional ByVal productName As String = "", _
                       Optional ByVal assemblyName As String = "", _
                       Optional ByVal silent As Boolean = False) As Short

        Dim result As Boolean
        Dim path As String = installDir
        ' Appends LicenseTexts.gn() only when installDir does not already end with it, so the text
        ' is never doubled before the file name is added.
        If Right(path, 1) <> LicenseTexts.gn() Then path += LicenseTexts.gn()
        ' Dir returns the first matching file name, or an empty string when nothing matches; in
        ' that case path stays the bare directory, FileExists is False and fallback mode is
        ' chosen.
        path += Dir(path & appId & LicenseTexts.Ί(), vbNormal)
        If Not My.Computer.FileSystem.FileExists(path) Then
            UseFallback = True
        Else
            UseFallback = False
        End If

        If UseFallback Then
            ' Fallback mode needs the registry entry found by IsClientInstalled; without it
            ' Install returns Blocked (2) at once and neither licensing class is configured.
            If IsClientInstalled() = False Then Return ResultCode.Blocked
            ' Only this branch receives productName, assemblyName and silent; StartSession is
            ' given the first seven arguments alone.
            result = LicenseState.Configure(appId, appName, majorVersion, minorVersion, revision, optionExists, installDir, productName, assemblyName, silent)
        Else
            result = LicenseManager.StartSession(appId, appName, majorVersion, minorVersion, revision, optionExists, installDir)
        End If

        ' Set for both branches and whether or not configuration succeeded, so the dispatchers act
        ' even after an Unchanged result.
        _initialized = True
        If result Then
            Return ResultCode.Registered
        Else
            Return ResultCode.Unchanged
        End If
    End Function

    Private Structure RangeBounds
        Public First As Integer
        Public Second As Integer
    End Structure

    ''' <summary>
    ''' Registered (-1) and Unchanged (0) match the numeric values of VB True and False as Short.
    ''' </summary>
    Public Enum ResultCode As Short
        Unchanged = 0
        Registered = -1
        Blocked = 2
    End Enum

    ''' <summary>
    ''' The first registry path is read outside the Try, so its exceptions reach the caller of
    ''' Install; an exception from the second lookup is swallowed and reported as not installed.
    ''' </summary>
    Private Shared Function IsClientInstalled() As Boolean
        If ContainsClientEntry(LicenseTexts.Έ()) Then
            Return True
        Else
            Try
                If ContainsClientEntry(LicenseTexts.Ή()) Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End If
    End Function

    Private Shared Function ContainsClientEntry(ByVal keyPath As String) As Boolean
        Dim found As Boolean = False
        ' Opens the base key read-only, then opens each child key in turn and scans its value
        ' names for LicenseTexts.gs().
        Dim baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath, False)
        Dim subKeyNames() As String = baseKey.GetSubKeyNames
        For keyIndex As Integer = 0 To UBound(subKeyNames)
            Dim subKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath & LicenseTexts.gn() & subKeyNames(keyIndex), False)
            Dim valueNames() As String = subKey.GetValueNames
            For valueIndex As Integer = 0 To UBound(valueNames)
                If valueNames(valueIndex) = LicenseTexts.gs() Then
                    Dim value As String = CStr(subKey.GetValue(valueNames(valueIndex)))
                    If value Is Nothing = False Then
                        ' The value is upper-cased before comparing with LicenseTexts.gt(), so
                        ' letter case in the registry does not matter.
                        If value.ToUpper() = LicenseTexts.gt() Then
                            found = True
                            ' Exit For leaves only the value loop; the check after subKey.Close()
                            ' breaks the outer loop.
                            Exit For
                        End If
                    End If
                End If
            Next valueIndex
            ' Each child key is closed before the next one is opened, including the one where the
            ' match was found.
            subKey.Close()
            If found = True Then Exit For
        Next keyIndex
        baseKey.Close()
        Return found
    End Function

#End Region

#Region "挙動を切り替える処理"

    ''' <summary>
    ''' ライセンス閲覧（モーダル）
    ''' </summary>
    Friend Shared Function Verify(Optional ByVal silent As Boolean = False) As Boolean
        ' Like every dispatcher here, returns a fixed default until Install has completed, then
        ' forwards to the class chosen by UseFallback.
        If _initialized = False Then Return False
        If UseFallback Then
            Return LicenseState.CheckLicense(silent)
        Else
            Return LicenseManager.ValidateLicense(silent)
        End If
    End Function

    ''' <summary>
    ''' ライセンス再認証
    ''' </summary>
    Friend Shared Function VerifyAll(Optional ByVal silent As Boolean = False) As Boolean
        ' Maps to VerifyLicense in fallback mode and to LicenseManager.ConfirmLicense otherwise.
        If _initialized = False Then Return False
        If UseFallback Then
            Return LicenseState.VerifyLicense(silent)
        Else
            Return LicenseManager.ConfirmLicense(silent)
        End If
    End Function

    ''' <summary>
    ''' 指定したオプションIDのオプションが使用可能かを確認する
    ''' </summary>
    Friend Shared Function CheckOption(ByVal optionId As Integer, Optional ByVal showMessage As Boolean = False) As Boolean
        If _initialized = False Then Return False
        If UseFallback Then
            Return LicenseState.IsOptionAvailable(optionId, showMessage)
        Else
            Return LicenseManager.IsValueAllowed(optionId, showMessage)
        End If
    End Function

    ''' <summary>
    ''' 追加オプションコード出力項目設定
    ''' </summary>
    Friend Shared Function Register(ByVal entryId As Long, ByVal entryName As String, Optional ByVal priority As Integer = 0) As Boolean
        ' Priority reaches only LicenseState.AddEntry; RegisterClient is given just the id and
        ' name.
        If _initialized = False Then Return False
        If UseFallback Then
            Return LicenseState.AddEntry(entryId, entryName, priority)
        Else
            Return LicenseManager.RegisterClient(entryId, entryName)
        End If
    End Function

    ''' <summary>
    ''' ユーザ名を取得する
    ''' </summary>
    Friend Shared Function GetUserName() As String
        ' Returns an empty string before Install instead of Nothing.
        If _initialized = False Then Return ""
        If UseFallback Then
            Return LicenseState.GetUserName()
        Else
            Return LicenseManager.GetDisplayName()
        End If
    End Function

    ''' <summary>
    ''' ライセンス期限を取得する
    ''' </summary>
    Friend Shared Function GetExpirationDate() As Date
        ' Nothing for a Date is its default value, the earliest representable date.
        If _initialized = False Then Return Nothing
        If UseFallback Then
            Return LicenseState.GetExpirationDate()
        Else
            Return LicenseManager.GetExpiryDate()
        End If
    End Function

    ''' <summary>
    ''' 無期限ライセンスであるか確認
    ''' </summary>
    Friend Shared Function IsStandard() As Boolean
        ' Before Install this and IsEnterprise return True, unlike the other checks, which return
        ' False.
        If _initialized = False Then Return True
        If UseFallback Then
            Return LicenseState.IsStandardLicense()
        Else
            Return LicenseManager.IsStandardEdition()
        End If
    End Function

    ''' <summary>
    ''' 期限付きライセンスであるか確認
    ''' </summary>
    Friend Shared Function IsEnterprise() As Boolean
        If _initialized = False Then Return True
        If UseFallback Then
            Return LicenseState.IsEnterpriseLicense()
        Else
            Return LicenseManager.IsProEdition()
        End If
    End Function

    ''' <summary>
    ''' アプリケーションの起動許可を得る（WinForm用）
    ''' </summary>
    Friend Shared Function CheckStatus(ByVal optionId As Integer) As Boolean
        ' In fallback mode only a status of exactly 1 counts as allowed; otherwise this behaves
        ' like CheckOption(optionId, False).
        If _initialized = False Then Return False
        If UseFallback Then
            CheckStatus = False
            If LicenseState.QueryOptionStatus(optionId) = 1 Then CheckStatus = True
        Else
            CheckStatus = LicenseManager.IsValueAllowed(optionId, False)
        End If
    End Function

    ''' <summary>
    ''' アプリケーションの起動許可を得る
    ''' </summary>
    Friend Shared Function CheckOptionValue(ByVal optionId As Integer) As Boolean
        ' Only the fallback branch assigns the result, so outside fallback mode the function
        ' returns False.
        If _initialized = False Then Return False
        If UseFallback Then
            CheckOptionValue = False
            If LicenseState.QueryOptionValue(optionId) = 1 Then CheckOptionValue = True
        End If
    End Function

#End Region

End Class
