' Keeps a user's licence data in the current-user registry under one root key: the user's
' credentials as a TripleDES-encrypted block, and below it one key per application, each holding
' version licences and their options. Construction first copies any local-machine copy of the tree
' to the current user, then loads the root credentials and every numeric application key into
' ApplicationEntry, LicenseEntry and LicenseOption objects. Each class records edits in a bit mask
' set by its property setters, and its save method writes only when that mask is non-zero, then
' clears it. Lookups by application ID and version route the per-licence getters and setters to
' the right key, and several properties read or write the registry on every access instead of
' caching.
Imports Microsoft.Win32

Partial Friend Class LicenseManager

    Friend Const DebugMode As Boolean = False
    ''' <summary>
    ''' Cipher IV and key handed to every RegistryCipher here and to each ApplicationEntry,
    ''' LicenseEntry and LicenseOption built; the constructor sets them before any registry data is
    ''' decrypted.
    ''' </summary>
    Friend CipherIv As String = ""
    Friend CipherKey As String = ""
    Friend ProductCode As String = ""
    Friend ProductName As String = ""
    Private _userID As String = ""
    Private _userLongID As String = ""
    Private _password As String = ""
    ''' <summary>
    ''' Machine-specific bytes placed at the end of the credential block; BuildLicenseBlock needs
    ''' this to be non-null.
    ''' </summary>
    Private _pcUniqueCode As Byte()
    ''' <summary>
    ''' Which ID form the user last signed in with: 0 for the short ID, 1 for the long ID.
    ''' GetActiveUserId treats any value other than 0 as the long ID.
    ''' </summary>
    Private _userIdDefDisp As Integer = 0
    Private _userName As String
    ''' <summary>
    ''' Bit mask of the ChangeEnum members edited since the last save, one bit per member;
    ''' SaveUserData writes only when it is non-zero.
    ''' </summary>
    Private _changeFlags As Integer = 0
    Private Const ReservedValue As Integer = 1

    ''' <summary>使用許諾一覧</summary>
    Friend Applications As New List(Of ApplicationEntry)

    ''' <summary>
    ''' Selects the hive for CreateKey, OpenKey and DeleteRegistryKey; LocanMachine is used only by
    ''' the migration in CleanLegacyRegistry and MigrateKey.
    ''' </summary>
    Private Enum RegPlaceEnum
        LocanMachine = 0
        CurrentUser = 1
    End Enum

    ''' <summary>
    ''' Returns AppInfo.m unchanged; every key path built in this file starts from this value.
    ''' </summary>
    Friend ReadOnly Property RegistryKey() As String
        Get
            Return AppInfo.m
        End Get
    End Property

    ''' <summary>
    ''' Joins the root path and a child name with the same separator piece that LoadApplications,
    ''' MigrateKey and the four-argument ApplicationEntry constructor use, so a name passed here
    ''' gives the same path they build.
    ''' </summary>
    Friend Function BuildKeyPath(ByVal aName As String) As String
        Return Me.RegistryKey & PayloadStrings.DecodeStringAt144Len2() & aName
    End Function

    ''' <summary>
    ''' Builds the block from the current fields, which is what SaveUserData encrypts; PcUniqueCode
    ''' must be set, because BuildLicenseBlock takes UBound of it.
    ''' </summary>
    Friend Function GetLicenseBlock() As Byte()
        Return BuildLicenseBlock(_userID, _userLongID, _password, _pcUniqueCode)
    End Function

    ''' <summary>
    ''' 利用者ログイン情報を連結し取得する
    ''' </summary>
    ''' <param name="aUserID">利用者ID</param>
    ''' <param name="aLongID">利用者ロングID</param>
    ''' <param name="aPassword">パスワード</param>
    ''' <param name="aUniqueCode">固有コード</param>
    ''' <returns>利用者ログイン情報配列</returns>
    ''' <remarks></remarks>
    Friend Function BuildLicenseBlock(ByVal aUserID As String, _
                                      ByVal aLongID As String, _
                                      ByVal aPassword As String, _
                                      ByVal aUniqueCode As Byte()) As Byte()

        ' Each text is padded with a fixed piece and cut to a fixed width, so the block has fixed
        ' offsets: 8 ID characters, 20 long-ID characters, 12 password characters. Substring
        ' throws if the padded text is shorter than its width, and longer input is cut, so a
        ' 10-character ID keeps only its first 8.
        Dim ID As String = aUserID & PayloadStrings.DecodeStringAt1712Len28()
        ID = ID.Substring(0, 8)
        ' ASCII encoding gives one byte per character, so each piece is exactly its width in
        ' bytes; characters outside ASCII become question marks.
        Dim tmpID As Byte() = System.Text.Encoding.ASCII.GetBytes(ID)
        Dim Pass As String = aPassword & PayloadStrings.DecodeStringAt1712Len28()
        Pass = Pass.Substring(0, 12)
        Dim tmpPass As Byte() = System.Text.Encoding.ASCII.GetBytes(Pass)
        ' ユーザロングIDを取得
        Dim LongID As String = aLongID & PayloadStrings.DecodeStringAt3098Len40()
        LongID = LongID.Substring(0, 20)
        Dim tmpLongID As Byte() = System.Text.Encoding.ASCII.GetBytes(LongID)

        ' VB array bounds are upper bounds, so the length is 8 + 12 + UBound + 20 + 1, which
        ' equals the three text widths plus the unique code's length. With a 16-byte code the
        ' upper bound is 8 + 12 + 15 + 20 = 55, giving 56 bytes, exactly 8 + 20 + 12 + 16. A
        ' Nothing code makes UBound throw.
        Dim targetData(tmpID.Length + tmpPass.Length + UBound(aUniqueCode) + tmpLongID.Length) As Byte
        Dim targetDataIndex As Integer = 0

        ' targetDataIndex is passed to every BytesTools.ArrayCopy call, and the call order fixes
        ' the layout as ID, long ID, password, then unique code. This is the block that
        ' SaveUserData encrypts and that LoadUserData hands to SplitPayload.
        BelneDex.BytesTools.ArrayCopy(tmpID, targetData, targetDataIndex)
        BelneDex.BytesTools.ArrayCopy(tmpLongID, targetData, targetDataIndex)
        BelneDex.BytesTools.ArrayCopy(tmpPass, targetData, targetDataIndex)
        BelneDex.BytesTools.ArrayCopy(aUniqueCode, targetData, targetDataIndex)

        Return targetData

    End Function

    ''' <summary>
    ''' The four credential setters each set their bit through MarkChanged, so the next SaveUserData
    ''' rewrites the stored block.
    ''' </summary>
    Friend Property UserID() As String
        Get
            Return _userID
        End Get
        Set(ByVal value As String)
            _userID = value
            MarkChanged(ChangeEnum.UserID)
        End Set
    End Property

    Friend Property UserLongID() As String
        Get
            Return _userLongID
        End Get
        Set(ByVal value As String)
            _userLongID = value
            MarkChanged(ChangeEnum.UserLongID)
        End Set
    End Property

    Friend Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
            MarkChanged(ChangeEnum.Password)
        End Set
    End Property

    Friend Property PcUniqueCode() As Byte()
        Get
            Return _pcUniqueCode
        End Get
        Set(ByVal value As Byte())
            _pcUniqueCode = value
            MarkChanged(ChangeEnum.PcUniqueCode)
        End Set
    End Property

    ''' <summary>
    ''' Setting only this or UserIDDefDisp leaves _changeFlags unchanged, so SaveUserData skips the
    ''' write unless a credential property was set as well.
    ''' </summary>
    Friend Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            _userName = value
        End Set
    End Property

    Friend Property UserIDDefDisp() As Integer
        Get
            Return _userIdDefDisp
        End Get
        Set(ByVal value As Integer)
            _userIdDefDisp = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the bit at the member's ordinal: UserID 1, UserLongID 2, Password 4, PcUniqueCode 8.
    ''' Setting Password and then UserID gives 5; setting the same member again leaves the mask as
    ''' it was.
    ''' </summary>
    Private Sub MarkChanged(ByVal aChange As ChangeEnum)
        _changeFlags = _changeFlags Or (1 << CInt(aChange))
    End Sub

    ''' <summary>
    ''' The order matters. Migration runs first so that loading sees the current-user copy. The IV
    ''' and key must be set before LoadApplications decrypts anything. BuildConfigString then reads
    ''' the loaded state; the string it returns is not stored.
    ''' </summary>
    Friend Sub New(ByVal aIv As String, ByVal aKey As String)
        CleanLegacyRegistry()
        CipherIv = aIv
        CipherKey = aKey
        LoadApplications()
        BuildConfigString()
    End Sub

    ''' <summary>
    ''' Copies the LocalMachine tree to CurrentUser. The LocalMachine tree is deleted only when
    ''' every level copied, and never when the LocalMachine key is absent. If the delete fails, the
    ''' copy runs again at the next construction, but copies only the values CurrentUser lacks.
    ''' </summary>
    Friend Sub CleanLegacyRegistry()
        ' Shared through ByRef by every level of MigrateKey; any level that fails clears it, which
        ' blocks the delete below.
        Dim succeeded As Boolean = True
        MigrateKey(succeeded, Me.RegistryKey)
        If succeeded Then
            DeleteRegistryKey(Me.RegistryKey, RegPlaceEnum.LocanMachine)
        End If
    End Sub

    ''' <summary>
    ''' Copies one key's values, then recurses into each subkey while both keys stay open. A missing
    ''' source key, a registry error, or a target that CreateKey could not create all end with
    ''' aSucceeded = False; a Nothing target throws once a value is copied. Nothing here ever sets
    ''' aSucceeded back to True.
    ''' </summary>
    Private Sub MigrateKey(ByRef aSucceeded As Boolean, ByVal aKeyPath As String)
        Try
            Using sourceKey As Microsoft.Win32.RegistryKey = OpenKey(aKeyPath, False, RegPlaceEnum.LocanMachine)
                ' At the top level this is the usual case once the local-machine tree is gone, and
                ' the False set here keeps CleanLegacyRegistry from deleting anything.
                If sourceKey Is Nothing Then
                    aSucceeded = False
                    Return
                End If
                Using targetKey As Microsoft.Win32.RegistryKey = CreateKey(aKeyPath, RegPlaceEnum.CurrentUser)
                    Dim valueNames As String() = sourceKey.GetValueNames()
                    Dim subKeyNames As String()
                    ' UBound of an empty name array is -1, so a key with no values skips the loop.
                    For i As Integer = 0 To UBound(valueNames)
                        Dim valueData As Object = sourceKey.GetValue(valueNames(i))
                        ' SetValue without a kind takes the kind from the value's .NET type, so
                        ' the kind is inferred rather than copied. A value CurrentUser already holds
                        ' is newer, and stays.
                        If targetKey.GetValue(valueNames(i)) Is Nothing Then targetKey.SetValue(valueNames(i), valueData)
                    Next
                    ' Subkeys are handled after this key's values, so a failure deeper in the tree
                    ' still leaves the upper levels copied.
                    subKeyNames = sourceKey.GetSubKeyNames()
                    For i As Integer = 0 To UBound(subKeyNames)
                        ' The child path uses the same separator piece as BuildKeyPath.
                        MigrateKey(aSucceeded, aKeyPath & PayloadStrings.DecodeStringAt144Len2() & subKeyNames(i))
                    Next
                End Using
            End Using
        Catch ex As Exception
            aSucceeded = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the key for writing in the chosen hive, creating it if needed (current user by
    ''' default). Any exception is swallowed, and Nothing is returned instead.
    ''' </summary>
    Private Shared Function CreateKey(ByVal aKeyPath As String, Optional ByVal aPlace As RegPlaceEnum = RegPlaceEnum.CurrentUser) As Microsoft.Win32.RegistryKey
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            Select Case aPlace
                Case RegPlaceEnum.LocanMachine
                    regKey = Registry.LocalMachine.CreateSubKey(aKeyPath)
                Case RegPlaceEnum.CurrentUser
                    regKey = Registry.CurrentUser.CreateSubKey(aKeyPath)
            End Select
        Catch ex As Exception
        End Try
        Return regKey
    End Function

    ''' <summary>
    ''' Removes the key and everything below it. A missing key or any other error is swallowed, so
    ''' callers get no sign of failure, and CleanLegacyRegistry cannot tell a failed delete from a
    ''' successful one.
    ''' </summary>
    Private Shared Sub DeleteRegistryKey(ByVal aKeyPath As String, Optional ByVal aPlace As RegPlaceEnum = RegPlaceEnum.CurrentUser)
        Try
            Select Case aPlace
                Case RegPlaceEnum.LocanMachine
                    Registry.LocalMachine.DeleteSubKeyTree(aKeyPath)
                Case RegPlaceEnum.CurrentUser
                    Registry.CurrentUser.DeleteSubKeyTree(aKeyPath)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens an existing key, read-only unless aWritable is True. It returns Nothing when the key
    ''' is absent, and also when opening throws, since the exception is swallowed.
    ''' </summary>
    Private Shared Function OpenKey(ByVal aKeyPath As String, ByVal aWritable As Boolean, Optional ByVal aPlace As RegPlaceEnum = RegPlaceEnum.CurrentUser) As Microsoft.Win32.RegistryKey
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            Select Case aPlace
                Case RegPlaceEnum.LocanMachine
                    regKey = Registry.LocalMachine.OpenSubKey(aKeyPath, aWritable)
                Case RegPlaceEnum.CurrentUser
                    regKey = Registry.CurrentUser.OpenSubKey(aKeyPath, aWritable)
            End Select
        Catch ex As Exception
        End Try
        Return regKey
    End Function

    ''' <summary>
    ''' VB string comparison treats Nothing as an empty string, so an unset field counts as empty.
    ''' Or evaluates both sides: a non-empty ID or a non-empty password gives True, and the long ID
    ''' is not checked.
    ''' </summary>
    Friend Function HasCredentials() As Boolean
        Dim result As Boolean
        If UserID <> "" Or Password <> "" Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Accepts either ID form. On an ID match it records which form matched, writes that choice to
    ''' the root key only when it changed, and then compares the password. When neither ID matches
    ''' it returns False and leaves aPasswordMismatch as the caller passed it, so that flag means
    ''' something only after an ID match.
    ''' </summary>
    Friend Function ValidateUser(ByVal aUserID As String, ByVal aPassword As String, ByRef aPasswordMismatch As Boolean) As Boolean
        Dim result As Boolean
        Dim previousDefDisp As Integer = _userIdDefDisp
        If UserID = aUserID Or UserLongID = aUserID Then
            If UserID = aUserID Then
                _userIdDefDisp = 0
            End If
            ' This is checked after the short ID, so if both IDs equal aUserID the long form wins
            ' and the value ends as 1.
            If UserLongID = aUserID Then
                _userIdDefDisp = 1
            End If
            ' Example: the stored value is 0 and the user signs in with the long ID. The value
            ' becomes 1 and the DWORD is written, so LoadUserData restores 1 at the next start;
            ' signing in with the same form again writes nothing.
            If previousDefDisp <> _userIdDefDisp Then
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(PayloadStrings.DecodeStringAt2276Len26(), _userIdDefDisp, RegistryValueKind.DWord)
                End Using
            End If
            If Password = aPassword Then
                aPasswordMismatch = False
                result = True
            Else
                aPasswordMismatch = True
                result = False
            End If
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Does the same ID-form bookkeeping as ValidateUser, without a password check. If aUserID
    ''' matches neither ID, the value and the registry stay as they were.
    ''' </summary>
    Friend Sub UpdateUserIdDefDisp(ByVal aUserID As String)
        Dim previousDefDisp As Integer = _userIdDefDisp
        If UserID = aUserID Then
            _userIdDefDisp = 0
        End If
        If UserLongID = aUserID Then
            _userIdDefDisp = 1
        End If
        If previousDefDisp <> _userIdDefDisp Then
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt2276Len26(), _userIdDefDisp, RegistryValueKind.DWord)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the ID in the form last used: 0 gives the short ID, and any other value, including
    ''' -1, gives the long ID.
    ''' </summary>
    Friend Function GetActiveUserId() As String
        Dim result As String
        If _userIdDefDisp = 0 Then
            result = UserID
        Else
            result = UserLongID
        End If
        Return result
    End Function

    ''' <summary>
    ''' Scans every licence of every application and stops at the first whose form is Agency; with
    ''' no applications loaded it returns False.
    ''' </summary>
    Friend Function HasAgencyLicense() As Boolean
        For Each app As ApplicationEntry In Applications
            For Each license As ApplicationEntry.LicenseEntry In app.Licenses
                If license.LicenseForm = BelneDex.Enums.LicenseFormEnum.Agency Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns -1 to block a revision only when all of these hold: the application and version are
    ''' found, the maintenance end date lies before Now, a revision limit is set (MaxRevision 0 or
    ''' more, since -1 means none), and aRevision exceeds that limit. Every other case returns 0,
    ''' including any exception. aMaxRevision is written only when the licence is found.
    ''' </summary>
    Friend Function CheckMaintenance(ByVal aAppId As UShort, ByVal aVersion As Short, ByVal aRevision As Short, ByRef aMaxRevision As Integer) As Integer
        Try
            Dim app As ApplicationEntry = FindApplication(aAppId)
            If app IsNot Nothing Then
                Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
                If license IsNot Nothing Then
                    aMaxRevision = license.MaxRevision
                    ' An unset MaintenanceEndDate is DateTime.MinValue, which is always before
                    ' Now, so it counts as ended. Example: with the date ended and MaxRevision 3,
                    ' revision 4 gives -1 and revision 3 gives 0; with MaxRevision -1 any revision
                    ' gives 0.
                    If license.MaintenanceEndDate < Now AndAlso (aMaxRevision >= 0 And aRevision > aMaxRevision) Then
                        Return -1
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 when the application or version is not loaded, which a caller cannot tell apart
    ''' from a stored ID of 0.
    ''' </summary>
    Friend Function GetUsingLicenseId(ByVal aAppId As UShort, ByVal aVersion As Short) As Integer
        Dim result As Integer = 0
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                result = license.UsingLicenseId
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes the text as given into the licence's key, under the value name that GetEntryBytes
    ''' reads. An unknown application or version writes nothing.
    ''' </summary>
    Friend Sub SetEntryData(ByVal aAppId As UShort, ByVal aVersion As Short, ByVal aData As String)
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(license.RegistryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(PayloadStrings.DecodeStringAt1274Len24(), aData, RegistryValueKind.String)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the text SetEntryData wrote as comma-separated decimal bytes, e.g. "1,20,255" gives
    ''' {1, 20, 255}. It returns Nothing for an unknown application or version, a missing value, or
    ''' empty text. A part that is not a number from 0 to 255 makes CByte throw, and nothing here
    ''' catches it.
    ''' </summary>
    Friend Function GetEntryBytes(ByVal aAppId As UShort, ByVal aVersion As Short) As Byte()
        Dim result As Byte() = Nothing
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                ' CreateKey creates the licence key if it is absent, so even this read can add a
                ' key.
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(license.RegistryKey, RegPlaceEnum.CurrentUser)
                    Dim text As String = ""
                    If regKey.GetValue(PayloadStrings.DecodeStringAt1274Len24()) IsNot Nothing Then
                        text = regKey.GetValue(PayloadStrings.DecodeStringAt1274Len24()).ToString()
                        If text.Length > 0 Then
                            Dim parts As String() = text.Split(New Char() {","c})
                            result = New Byte(parts.Length - 1) {}
                            For i As Integer = 0 To parts.Length - 1
                                result(i) = CByte(parts(i))
                            Next
                        End If
                    End If
                End Using
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Stores only for aKind 0; other kinds are ignored. Reading back splits on commas, so width
    ''' and height come back only if the format piece separates them with a comma.
    ''' </summary>
    Friend Sub SetMainFormSize(ByVal aKind As Integer, ByVal aWidth As Integer, ByVal aHeight As Integer)
        Dim sizeText As String = String.Format(PayloadStrings.DecodeStringAt1544Len14(), aWidth, aHeight)
        Select Case aKind
            Case 0
                ULAMainFormSize = sizeText
        End Select
    End Sub

    ''' <summary>
    ''' Both outputs start at 0 and are then raised to the given minimums, so missing, unreadable or
    ''' too-small data all give the minimum size. Example: stored "800,600" with minimums 1024 and
    ''' 500 gives 1024 by 600. A part that is not numeric makes CInt throw out of this method.
    ''' </summary>
    Friend Sub GetMainFormSize(ByVal aKind As Integer, ByVal aMinWidth As Integer, ByVal aMinHeight As Integer, ByRef aWidth As Integer, ByRef aHeight As Integer)
        aWidth = 0
        aHeight = 0
        Dim sizeText As String = ""
        Dim parts As String()
        Select Case aKind
            Case 0
                ' The property returns Nothing when the value is absent, so that case falls
                ' through to the minimums.
                If ULAMainFormSize IsNot Nothing Then
                    sizeText = ULAMainFormSize.ToString()
                End If
        End Select
        If sizeText IsNot Nothing AndAlso sizeText.Length > 0 Then
            parts = sizeText.Split(New Char() {","c})
            If parts.Length >= 2 Then
                aWidth = CInt(parts(0))
                aHeight = CInt(parts(1))
            End If
        End If
        If aWidth < aMinWidth Then
            aWidth = aMinWidth
        End If
        If aHeight < aMinHeight Then
            aHeight = aMinHeight
        End If
    End Sub

    ''' <summary>
    ''' Builds the same width-and-height text as SetMainFormSize, but writes it under aValueName in
    ''' the licence's key instead of the root.
    ''' </summary>
    Friend Sub SetEntryWindowSize(ByVal aValueName As String, ByVal aAppId As UShort, ByVal aVersion As Short, ByVal aWidth As Integer, ByVal aHeight As Integer)
        Dim sizeText As String = String.Format(PayloadStrings.DecodeStringAt1544Len14(), aWidth, aHeight)
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(license.RegistryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(aValueName, sizeText, RegistryValueKind.String)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Per-licence counterpart of GetMainFormSize, with the same zero start and minimum clamp; an
    ''' unknown application or version gives the minimums.
    ''' </summary>
    Friend Sub GetEntryWindowSize(ByVal aValueName As String, ByVal aAppId As UShort, ByVal aVersion As Short, ByVal aMinWidth As Integer, ByVal aMinHeight As Integer, ByRef aWidth As Integer, ByRef aHeight As Integer)
        aWidth = 0
        aHeight = 0
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(license.RegistryKey, RegPlaceEnum.CurrentUser)
                    Dim sizeText As String = ""
                    If regKey.GetValue(aValueName) IsNot Nothing Then
                        sizeText = regKey.GetValue(aValueName).ToString()
                        If sizeText.Length > 0 Then
                            Dim parts As String() = sizeText.Split(New Char() {","c})
                            If parts.Length >= 2 Then
                                aWidth = CInt(parts(0))
                                aHeight = CInt(parts(1))
                            End If
                        End If
                    End If
                End Using
            End If
        End If
        If aWidth < aMinWidth Then
            aWidth = aMinWidth
        End If
        If aHeight < aMinHeight Then
            aHeight = aMinHeight
        End If
    End Sub

    ''' <summary>
    ''' Stores the integer as a string value; GetEntryValue converts it back with CInt.
    ''' </summary>
    Friend Sub SetEntryValue(ByVal aValueName As String, ByVal aAppId As UShort, ByVal aVersion As Short, ByVal aValue As Integer)
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(license.RegistryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(aValueName, CStr(aValue), RegistryValueKind.String)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 for an unknown application or version or an absent value; a value CInt cannot
    ''' convert throws out of this method.
    ''' </summary>
    Friend Sub GetEntryValue(ByVal aValueName As String, ByVal aAppId As UShort, ByVal aVersion As Short, ByRef aValue As Integer)
        aValue = 0
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(license.RegistryKey, RegPlaceEnum.CurrentUser)
                    If regKey.GetValue(aValueName) IsNot Nothing Then
                        aValue = CInt(regKey.GetValue(aValueName))
                    End If
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins the widths with a fixed separator piece; GetAppListColumnWidths splits on commas, so
    ''' the two agree only if that piece is a comma. Only aKind 0 is stored.
    ''' </summary>
    Friend Sub SetAppListColumnWidths(ByVal aKind As Integer, ByVal aWidths As String())
        Dim widthText As String = Join(aWidths, PayloadStrings.DecodeStringAt394Len2())
        Select Case aKind
            Case 0
                ULAAppListClmWidth = widthText
        End Select
    End Sub

    ''' <summary>
    ''' Returns True and replaces aWidths only when text is found for aKind 0; otherwise aWidths
    ''' keeps what the caller passed. Example: "120,80,200" gives {120, 80, 200}. Split never
    ''' returns zero parts, so any non-empty text gives True, and a non-numeric part makes CInt
    ''' throw.
    ''' </summary>
    Friend Function GetAppListColumnWidths(ByVal aKind As Integer, ByRef aWidths As Integer()) As Boolean
        Dim result As Boolean = False
        Dim widthText As String = ""
        Dim parts As String()
        Select Case aKind
            Case 0
                If ULAAppListClmWidth IsNot Nothing Then
                    widthText = ULAAppListClmWidth.ToString()
                End If
        End Select
        If widthText IsNot Nothing AndAlso widthText.Length > 0 Then
            parts = widthText.Split(New Char() {","c})
            If parts.Length > 0 Then
                aWidths = New Integer(parts.Length - 1) {}
                For i As Integer = 0 To parts.Length - 1
                    aWidths(i) = CInt(parts(i))
                Next
                result = True
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes straight to the registry through LicenseEntry.Running; nothing is held in memory.
    ''' </summary>
    Friend Sub SetEntryRunning(ByVal aAppId As UShort, ByVal aVersion As Short, ByVal aRunning As Boolean)
        Dim app As ApplicationEntry = FindApplication(aAppId)
        If app IsNot Nothing Then
            Dim license As ApplicationEntry.LicenseEntry = app.FindLicenseByVersion(aVersion)
            If license IsNot Nothing Then
                license.Running = aRunning
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes each application's whole key tree from the current user, then empties the list. The
    ''' root's own credential values stay.
    ''' </summary>
    Friend Sub ClearApplications()
        For Each app As ApplicationEntry In Applications
            DeleteRegistryKey(app.RegistryKey, RegPlaceEnum.CurrentUser)
        Next
        Applications.Clear()
    End Sub

    ''' <summary>
    ''' Deletes the key tree at a full path below the current-user hive; errors are not reported.
    ''' </summary>
    Friend Sub RemoveKey(ByVal aKeyPath As String)
        Try
            DeleteRegistryKey(aKeyPath, RegPlaceEnum.CurrentUser)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without loading anything when the root key is missing. Otherwise it loads the
    ''' root credentials first, then adds one ApplicationEntry per subkey whose name is numeric and
    ''' skips all other subkeys. The list is not cleared first, so a second call appends the same
    ''' applications again.
    ''' </summary>
    Friend Function LoadApplications() As Boolean
        Dim result As Boolean
        Using regKey As Microsoft.Win32.RegistryKey = OpenKey(Me.RegistryKey, False, RegPlaceEnum.CurrentUser)
            If regKey Is Nothing Then
                result = False
                Return result
            End If
            Dim subKeyNames As String() = regKey.GetSubKeyNames()
            LoadUserData()
            For Each subKeyName As String In subKeyNames
                Dim app As New ApplicationEntry(Me.RegistryKey & PayloadStrings.DecodeStringAt144Len2() & subKeyName, CipherIv, CipherKey)
                If IsNumeric(subKeyName) Then
                    app.LoadLicenses()
                    Applications.Add(app)
                End If
            Next
            result = True
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Clears memory only; the registry keeps the stored block and applications. _userLongID keeps
    ''' its value, and no change bit is set, so this reset by itself gives SaveUserData nothing to
    ''' write.
    ''' </summary>
    Friend Sub ResetCredentials()
        _userID = ""
        _password = ""
        _pcUniqueCode = Nothing
        Applications.Clear()
    End Sub

    ''' <summary>
    ''' Fills the root fields from the registry in three steps: the decrypted user name, then the
    ''' credential block split back into ID, long ID, password and unique code, then the ID form.
    ''' Fields are set directly, not through the properties, so loading sets no change bits. It
    ''' returns False when the key or block is missing; a name that cannot be decrypted is skipped,
    ''' and loading goes on.
    ''' </summary>
    Friend Function LoadUserData() As Boolean
        Dim result As Boolean
        Using regKey As Microsoft.Win32.RegistryKey = OpenKey(Me.RegistryKey, False, RegPlaceEnum.CurrentUser)
            If regKey Is Nothing Then
                Return result
            End If
            Dim cipher As New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES)
            cipher.IV = CipherIv
            cipher.Key = CipherKey
            Dim payload As String
            Try
                Dim encryptedName As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt822Len4()))
                If encryptedName <> "" Then
                    UserName = cipher.DecryptText(encryptedName)
                End If
            Catch ex As Exception
            End Try
            Try
                ' An absent value gives Nothing from CStr, and reading its Length throws. The
                ' catch therefore handles a missing block the same way as an empty one: it returns
                ' False and leaves the credential fields unchanged.
                payload = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt460Len8()))
                If payload.Length = 0 Then
                    result = False
                    Return result
                End If
            Catch ex As Exception
                result = False
                Return result
            End Try
            ' SplitPayload receives the four credential fields; its errors are not caught here.
            cipher.SplitPayload(payload, _userID, _userLongID, _password, _pcUniqueCode)
            Try
                ' An absent value converts to 0, so the short ID form is the default.
                _userIdDefDisp = CInt(regKey.GetValue(PayloadStrings.DecodeStringAt2276Len26()))
            Catch ex As Exception
            End Try
            result = True
        End Using
        Return result
    End Function

    Friend Sub SaveAll()
        ' Passing -1 keeps CopyCredentialsToApplication from running for an excluded ID, since that
        ' call needs aExcludeId above 0.
        SaveUserData(-1)
        For Each app As ApplicationEntry In Applications
            app.SaveEntry()
        Next
    End Sub

    ''' <summary>
    ''' Runs only when a credential property changed. It writes the ID form, the encrypted
    ''' credential block and the encrypted user name to the root, then clears the change mask. Next
    ''' it copies the root credentials to aExcludeId when that is above 0, and finally re-reads the
    ''' stored block to pass it on to other applications that share the user ID.
    ''' </summary>
    Friend Sub SaveUserData(Optional ByVal aExcludeId As Integer = -1)
        If _changeFlags <> 0 Then
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Dim cipher As RegistryCipher
                Dim block As Byte()
                Dim encryptedBlock As String
                Dim encryptedName As String
                regKey.SetValue(PayloadStrings.DecodeStringAt2276Len26(), _userIdDefDisp, RegistryValueKind.DWord)
                cipher = New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES)
                cipher.IV = CipherIv
                cipher.Key = CipherKey
                ' The block is written only for an ID of exactly 8 characters, the width
                ' BuildLicenseBlock pads and cuts to. Any other length stores an empty block,
                ' which LoadUserData treats as missing and returns False for.
                If UserID.Length = 8 Then
                    block = GetLicenseBlock()
                    encryptedBlock = cipher.EncryptBytes(block)
                    regKey.SetValue(PayloadStrings.DecodeStringAt460Len8(), encryptedBlock, RegistryValueKind.String)
                Else
                    regKey.SetValue(PayloadStrings.DecodeStringAt460Len8(), "", RegistryValueKind.String)
                End If
                If UserName <> "" Then
                    encryptedName = cipher.EncryptText(UserName)
                    regKey.SetValue(PayloadStrings.DecodeStringAt822Len4(), encryptedName, RegistryValueKind.String)
                Else
                    regKey.SetValue(PayloadStrings.DecodeStringAt822Len4(), "", RegistryValueKind.String)
                End If
            End Using
            ' Cleared right after the root write, before any copy to application keys.
            _changeFlags = 0
            If aExcludeId > 0 Then
                CopyCredentialsToApplication(aExcludeId)
            End If
            ' Reads back the block just stored and splits it the same way LoadUserData does, which
            ' gives the saved ID and password to compare with each application.
            Using readKey As Microsoft.Win32.RegistryKey = OpenKey(Me.RegistryKey, False, RegPlaceEnum.CurrentUser)
                Dim payload As String = ""
                Try
                    payload = CStr(readKey.GetValue(PayloadStrings.DecodeStringAt460Len8()))
                Catch ex As Exception
                End Try
                If payload <> "" Then
                    Dim readCipher As New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES)
                    readCipher.IV = CipherIv
                    readCipher.Key = CipherKey
                    Dim savedUserID As String = ""
                    Dim savedLongID As String = ""
                    Dim savedPassword As String = ""
                    Dim savedUniqueCode As Byte() = Nothing
                    readCipher.SplitPayload(payload, savedUserID, savedLongID, savedPassword, savedUniqueCode)
                    Dim childNames As String() = readKey.GetSubKeyNames()
                    Dim childId As Integer = 0
                    For Each childName As String In childNames
                        Dim app As ApplicationEntry
                        Try
                            childId = CInt(childName)
                        Catch ex As Exception
                            Continue For
                        End Try
                        ' CopyCredentialsToApplication runs for each numeric application key other
                        ' than aExcludeId whose saved ID equals the root's saved ID and whose saved
                        ' password differs. Non-numeric names are skipped through the CInt failure.
                        If childId <> aExcludeId Then
                            ' A fresh entry is loaded from the registry for the comparison. It is
                            ' separate from the objects in Applications, which keep the
                            ' credentials they loaded earlier.
                            app = New ApplicationEntry(Me.RegistryKey & PayloadStrings.DecodeStringAt144Len2() & childName, CipherIv, CipherKey)
                            app.LoadLicenses()
                            If app.UserID = savedUserID AndAlso app.Password <> savedPassword Then
                                CopyCredentialsToApplication(childId)
                            End If
                        End If
                    Next
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Hands the root's saved credentials on to the application's key, under the values that
    ''' LoadEntry reads before the root's, so the application loads them at its next load.
    ''' </summary>
    Private Sub CopyCredentialsToApplication(ByVal aAppId As Integer)
        ' The four-argument constructor puts the application key directly below the root. The
        ' entry is not loaded; each of the three setters below writes its value to that key at
        ' once.
        Dim app As New ApplicationEntry(Me.RegistryKey, CStr(aAppId), CipherIv, CipherKey)
        Using rootKey As Microsoft.Win32.RegistryKey = OpenKey(Me.RegistryKey, False, RegPlaceEnum.CurrentUser)
            app.AppCN = CStr(rootKey.GetValue(PayloadStrings.DecodeStringAt822Len4()))
            app.AppUser = CStr(rootKey.GetValue(PayloadStrings.DecodeStringAt460Len8()))
            ' An absent root value converts to 0 here, so the application receives the short-ID
            ' form.
            app.AppUserIDDefDisp = CInt(rootKey.GetValue(PayloadStrings.DecodeStringAt2276Len26()))
        End Using
    End Sub

    ''' <summary>
    ''' Read and written on every access instead of cached, and the getter goes through CreateKey,
    ''' so it can create the root key. CInt(True) is -1 in VB, so True is stored as DWORD -1. CBool
    ''' gives True for any non-zero value and False for an absent one.
    ''' </summary>
    Friend Property UserLicenseAdministerRunning() As Boolean
        Get
            Dim result As Boolean
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Try
                    result = CBool(regKey.GetValue(PayloadStrings.DecodeStringAt2730Len6()))
                Catch ex As Exception
                    result = False
                End Try
            End Using
            Return result
        End Get
        Set(ByVal value As Boolean)
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt2730Len6(), CInt(value), RegistryValueKind.DWord)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Uses the same storage pattern as UserLicenseAdministerRunning, under its own value name.
    ''' </summary>
    Friend Property UserAppRunning() As Boolean
        Get
            Dim result As Boolean
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Try
                    result = CBool(regKey.GetValue(PayloadStrings.DecodeStringAt2716Len20()))
                Catch ex As Exception
                    result = False
                End Try
            End Using
            Return result
        End Get
        Set(ByVal value As Boolean)
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt2716Len20(), CInt(value), RegistryValueKind.DWord)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' An absent value gives Nothing; a read that throws gives the text "False" from CStr(False).
    ''' </summary>
    Friend Property UsingUserName() As String
        Get
            Dim result As String
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Try
                    result = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt2390Len26()))
                Catch ex As Exception
                    result = CStr(False)
                End Try
            End Using
            Return result
        End Get
        Set(ByVal value As String)
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt2390Len26(), value, RegistryValueKind.String)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Raw width-and-height text behind SetMainFormSize and GetMainFormSize, read and written on
    ''' every access like the properties above.
    ''' </summary>
    Friend Property ULAMainFormSize() As String
        Get
            Dim result As String
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Try
                    result = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt1804Len30()))
                Catch ex As Exception
                    result = CStr(False)
                End Try
            End Using
            Return result
        End Get
        Set(ByVal value As String)
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt1804Len30(), value, RegistryValueKind.String)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Raw column-width text behind SetAppListColumnWidths and GetAppListColumnWidths.
    ''' </summary>
    Friend Property ULAAppListClmWidth() As String
        Get
            Dim result As String
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Try
                    result = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt3414Len36()))
                Catch ex As Exception
                    result = CStr(False)
                End Try
            End Using
            Return result
        End Get
        Set(ByVal value As String)
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt3414Len36(), value, RegistryValueKind.String)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Stored as a DWORD; an absent value converts to 0, and a failed read also gives 0.
    ''' </summary>
    Friend Property ULAMainPanelSplitter() As Integer
        Get
            Dim result As Integer
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Try
                    result = CInt(regKey.GetValue(PayloadStrings.DecodeStringAt532Len40()))
                Catch ex As Exception
                    result = 0
                End Try
            End Using
            Return result
        End Get
        Set(ByVal value As Integer)
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt532Len40(), value, RegistryValueKind.DWord)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Uses the same DWORD pattern as ULAMainPanelSplitter, under a separate value name.
    ''' </summary>
    Friend Property ULASubPanel1Splitter() As Integer
        Get
            Dim result As Integer
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                Try
                    result = CInt(regKey.GetValue(PayloadStrings.DecodeStringAt3198Len40()))
                Catch ex As Exception
                    result = 0
                End Try
            End Using
            Return result
        End Get
        Set(ByVal value As Integer)
            Using regKey As Microsoft.Win32.RegistryKey = CreateKey(Me.RegistryKey, RegPlaceEnum.CurrentUser)
                regKey.SetValue(PayloadStrings.DecodeStringAt3198Len40(), value, RegistryValueKind.DWord)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Does the same search as FindApplication, but reports the result as a Boolean and leaves aApp
    ''' untouched on a miss.
    ''' </summary>
    Friend Function TryGetApplication(ByVal aAppId As UShort, ByRef aApp As ApplicationEntry) As Boolean
        For Each app As ApplicationEntry In Applications
            If app.ApplicationID = aAppId Then
                aApp = app
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Linear search that returns the first entry with the ID, or Nothing; the per-licence methods
    ''' above start here.
    ''' </summary>
    Friend Function FindApplication(ByVal aAppId As UShort) As ApplicationEntry
        For Each app As ApplicationEntry In Applications
            If app.ApplicationID = aAppId Then
                Return app
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives the same result as FindApplication followed by FindLicenseByVersion, except that it
    ''' goes on to scan later applications with the same ID.
    ''' </summary>
    Friend Function FindLicense(ByVal aAppId As UShort, ByVal aVersion As Short) As ApplicationEntry.LicenseEntry
        For Each app As ApplicationEntry In Applications
            If app.ApplicationID = aAppId Then
                For Each license As ApplicationEntry.LicenseEntry In app.Licenses
                    If license.Version = aVersion Then
                        Return license
                    End If
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches all applications for the first licence with that name; aAppId is written only when
    ''' one is found.
    ''' </summary>
    Friend Function FindLicenseByName(ByVal aApplicationName As String, ByRef aAppId As UShort) As ApplicationEntry.LicenseEntry
        For Each app As ApplicationEntry In Applications
            For Each license As ApplicationEntry.LicenseEntry In app.Licenses
                If license.ApplicationName = aApplicationName Then
                    aAppId = app.ApplicationID
                    Return license
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The unique code is written as hex bytes, as the cipher keys are.
    ''' </summary>
    Friend Function BuildConfigString() As String
        ' Starts from Nothing, which string concatenation treats as empty. Each line is a
        ' formatted piece followed by the same line-end piece. Each application then appends its
        ' own summary, which in turn appends its licences and options.
        Dim result As String = Nothing
        result &= PayloadStrings.DecodeStringAt2640Len20()
        result &= String.Format(PayloadStrings.DecodeStringAt146Len30(), Me.RegistryKey) & PayloadStrings.DecodeStringAt456Len4()
        result &= String.Format(PayloadStrings.DecodeStringAt460Len20(), UserID) & PayloadStrings.DecodeStringAt456Len4()
        result &= String.Format(PayloadStrings.DecodeStringAt2940Len24(), Password) & PayloadStrings.DecodeStringAt456Len4()
        ' BitConverter.ToString writes bytes as two-digit hex pairs joined by hyphens, e.g. {10,
        ' 255} gives "0A-FF". A Nothing code is replaced by an empty array and gives an empty
        ' string.
        result &= String.Format(PayloadStrings.DecodeStringAt1116Len32(), BitConverter.ToString(If(PcUniqueCode, New Byte() {}))) & PayloadStrings.DecodeStringAt456Len4()
        For Each app As ApplicationEntry In Applications
            result &= app.BuildSummary()
        Next
        Return result
    End Function

    ''' <summary>
    ''' Clears aList and adds one record per licence of every application, copying the licence
    ''' fields and its options. result is never assigned, so the function returns 0; the count is
    ''' aList.Count.
    ''' </summary>
    Friend Function ExportLicenses(ByRef aList As List(Of BelneDex.ServerIfCommon.BDLicenseInfo)) As Integer
        aList.Clear()
        Dim result As Integer
        Dim info As BelneDex.ServerIfCommon.BDLicenseInfo
        For Each app As ApplicationEntry In Applications
            For Each license As ApplicationEntry.LicenseEntry In app.Licenses
                info = New BelneDex.ServerIfCommon.BDLicenseInfo()
                With info
                    .ApplicationID = app.ApplicationID
                    .ApplicationName = license.ApplicationName
                    .ApplicationVersion = license.Version
                    .ApplicationRevision = license.Revision
                    .EndDate = license.LicenseExpirationDate
                    .LicenseForm = CByte(license.LicenseForm)
                    .TransmitFlag = CByte(license.TransmitFlag)
                    .UsingLicenseID = license.UsingLicenseId
                    ' Each option becomes its own record in the licence record's option list, with
                    ' Status copied as Usable.
                    For Each opt As ApplicationEntry.LicenseOption In license.Options
                        Dim optionInfo As New BelneDex.ServerIfCommon.[Option]()
                        optionInfo.OptionID = opt.OptionId
                        optionInfo.OptionName = opt.OptionName
                        optionInfo.Usable = opt.Status
                        .Options.Add(optionInfo)
                    Next
                End With
                aList.Add(info)
            Next
        Next
        Return result
    End Function

    Partial Friend Class ApplicationEntry

        ''' <summary>
        ''' Full key path of this application; every read and write for the entry and its licences
        ''' goes below it.
        ''' </summary>
        Private _registryKey As String
        Private _applicationID As UShort
        ''' <summary>
        ''' These credential fields mirror the root's, but come from the application's own values,
        ''' with a fallback to the root's in LoadEntry. None of their setters marks a change, and
        ''' SaveEntry never writes them.
        ''' </summary>
        Private _userID As String = ""
        Private _userLongID As String = ""
        Private _password As String = ""
        Private _pcUniqueCode As Byte()
        ''' <summary>
        ''' -1 means no ID form was found; LoadEntry starts from it.
        ''' </summary>
        Private _userIdDefDisp As Integer = 0
        Private _userName As String
        ''' <summary>
        ''' Only one change bit exists here, for ApplicationID, so the mask is 0 or 1.
        ''' </summary>
        Private _changeFlags As Integer = 0
        Private _cipherIv As String = ""
        Private _cipherKey As String = ""
        Friend Licenses As New List(Of LicenseEntry)

        Private Enum ChangeEnum
            ApplicationID = 0
        End Enum

        Friend Property RegistryKey() As String
            Get
                Return _registryKey
            End Get
            Set(ByVal value As String)
                _registryKey = value
            End Set
        End Property

        ''' <summary>
        ''' Joins this key and a name with the same piece the four-argument LicenseEntry constructor
        ''' uses, so BuildPath(name) equals the path of the licence with that name.
        ''' </summary>
        Friend Function BuildPath(ByVal aName As String) As String
            Return RegistryKey & PayloadStrings.DecodeStringAt3048Len18() & aName
        End Function

        Private Sub MarkChanged(ByVal aChange As ChangeEnum)
            _changeFlags = _changeFlags Or (1 << CInt(aChange))
        End Sub

        ''' <summary>
        ''' Setting this marks the only change bit, the one SaveApplicationId checks. LoadEntry
        ''' writes the field directly, so loading alone never triggers a save.
        ''' </summary>
        Friend Property ApplicationID() As UShort
            Get
                Return _applicationID
            End Get
            Set(ByVal value As UShort)
                _applicationID = value
                MarkChanged(ChangeEnum.ApplicationID)
            End Set
        End Property

        Friend Property UserID() As String
            Get
                Return _userID
            End Get
            Set(ByVal value As String)
                _userID = value
            End Set
        End Property

        Friend Property UserLongID() As String
            Get
                Return _userLongID
            End Get
            Set(ByVal value As String)
                _userLongID = value
            End Set
        End Property

        Friend Property Password() As String
            Get
                Return _password
            End Get
            Set(ByVal value As String)
                _password = value
            End Set
        End Property

        Friend Property PcUniqueCode() As Byte()
            Get
                Return _pcUniqueCode
            End Get
            Set(ByVal value As Byte())
                _pcUniqueCode = value
            End Set
        End Property

        Friend Property UserName() As String
            Get
                Return _userName
            End Get
            Set(ByVal value As String)
                _userName = value
            End Set
        End Property

        Friend Property UserIDDefDisp() As Integer
            Get
                Return _userIdDefDisp
            End Get
            Set(ByVal value As Integer)
                _userIdDefDisp = value
            End Set
        End Property

        ''' <summary>
        ''' These three properties read and write the application key on every access. LoadEntry
        ''' reads the same value names when it fills the fields, and CopyCredentialsToApplication
        ''' writes through these setters.
        ''' </summary>
        Friend Property AppCN() As String
            Get
                Dim result As String
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(RegistryKey, RegPlaceEnum.CurrentUser)
                    Try
                        result = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt2706Len10()))
                    Catch ex As Exception
                        result = Nothing
                    End Try
                End Using
                Return result
            End Get
            Set(ByVal value As String)
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(RegistryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(PayloadStrings.DecodeStringAt2706Len10(), value, RegistryValueKind.String)
                End Using
            End Set
        End Property

        Friend Property AppUser() As String
            Get
                Dim result As String
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(RegistryKey, RegPlaceEnum.CurrentUser)
                    Try
                        result = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt2270Len14()))
                    Catch ex As Exception
                        result = Nothing
                    End Try
                End Using
                Return result
            End Get
            Set(ByVal value As String)
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(RegistryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(PayloadStrings.DecodeStringAt2270Len14(), value, RegistryValueKind.String)
                End Using
            End Set
        End Property

        ''' <summary>
        ''' An absent value converts to 0; only a value CInt cannot convert gives -1.
        ''' </summary>
        Friend Property AppUserIDDefDisp() As Integer
            Get
                Dim result As Integer
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(RegistryKey, RegPlaceEnum.CurrentUser)
                    Try
                        result = CInt(regKey.GetValue(PayloadStrings.DecodeStringAt2270Len32()))
                    Catch ex As Exception
                        result = -1
                    End Try
                End Using
                Return result
            End Get
            Set(ByVal value As Integer)
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(RegistryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(PayloadStrings.DecodeStringAt2270Len32(), value, RegistryValueKind.DWord)
                End Using
            End Set
        End Property

        ''' <summary>
        ''' Takes a full key path. Neither constructor loads anything; LoadLicenses or LoadEntry
        ''' fills the entry.
        ''' </summary>
        Friend Sub New(ByVal aKeyPath As String, ByVal aIv As String, ByVal aKey As String)
            RegistryKey = aKeyPath
            _cipherIv = aIv
            _cipherKey = aKey
        End Sub

        ''' <summary>
        ''' Builds the path as parent, separator piece and name, the same path
        ''' LicenseManager.BuildKeyPath gives for a child of the root.
        ''' </summary>
        Friend Sub New(ByVal aParentPath As String, ByVal aName As String, ByVal aIv As String, ByVal aKey As String)
            RegistryKey = aParentPath & PayloadStrings.DecodeStringAt144Len2() & aName
            _cipherIv = aIv
            _cipherKey = aKey
        End Sub

        ''' <summary>
        ''' Returns False, with nothing loaded, when the application key is absent. Otherwise it
        ''' fills the credential fields through LoadEntry. Then, for each subkey of the application
        ''' key, it lists the licence container and adds a LicenseEntry per licence, with its
        ''' options. Licenses is not cleared first, so loading twice adds entries again.
        ''' </summary>
        Friend Function LoadLicenses() As Boolean
            Dim result As Boolean
            Using appKey As Microsoft.Win32.RegistryKey = OpenKey(_registryKey, False, RegPlaceEnum.CurrentUser)
                If appKey Is Nothing Then
                    Return result
                End If
                Dim entryNames As String() = appKey.GetSubKeyNames()
                LoadEntry()
                For Each entryName As String In entryNames
                    Using licensesKey As Microsoft.Win32.RegistryKey = OpenKey(_registryKey & PayloadStrings.DecodeStringAt1568Len16(), False, RegPlaceEnum.CurrentUser)
                        Dim licenseNames As String() = licensesKey.GetSubKeyNames()
                        For Each licenseName As String In licenseNames
                            ' The LicenseEntry constructor already calls LoadLicense, so the next
                            ' line loads the same key a second time.
                            Dim license As New LicenseEntry(_registryKey, licenseName, _cipherIv, _cipherKey)
                            license.LoadLicense()
                            Licenses.Add(license)
                            ' A licence without an options container keeps an empty option list.
                            Using optionsKey As Microsoft.Win32.RegistryKey = OpenKey(license.RegistryKey & PayloadStrings.DecodeStringAt1338Len14(), False, RegPlaceEnum.CurrentUser)
                                If optionsKey IsNot Nothing Then
                                    Dim optionNames As String() = optionsKey.GetSubKeyNames()
                                    For Each optionName As String In optionNames
                                        ' As with licences, the constructor loads the option, and
                                        ' LoadOption then runs again on the same key.
                                        Dim opt As New LicenseOption(license.RegistryKey, optionName, _cipherIv, _cipherKey)
                                        opt.LoadOption()
                                        license.Options.Add(opt)
                                    Next
                                End If
                            End Using
                        Next
                    End Using
                Next
                result = True
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Fills the ID and credentials for this application. Each of the three stored values (user
        ''' name, ID form and credential block) is read from the application key. If it is absent
        ''' there, it is read from the root and copied into the application key, so later loads find
        ''' it locally. Returns False when neither place has a block.
        ''' </summary>
        Friend Function LoadEntry() As Boolean
            Dim result As Boolean
            Using appKey As Microsoft.Win32.RegistryKey = OpenKey(_registryKey, False, RegPlaceEnum.CurrentUser)
                If appKey Is Nothing Then
                    Return result
                End If
                Dim pathParts As String() = _registryKey.Split(New Char() {"\"c})
                Dim cipher As RegistryCipher
                Dim payload As String
                ' When the last path segment passes the numeric test, the part before any dot
                ' becomes the ID: "12" gives 12. This line is outside any Try, so a segment above
                ' 65535 or below 0 makes CUShort throw out of LoadEntry.
                If BelneDex.CommonLibrary.Validation.IsNumeric(pathParts(pathParts.Length - 1)) Then
                    Dim idParts As String() = pathParts(pathParts.Length - 1).Split(New Char() {"."c})
                    _applicationID = CUShort(idParts(0))
                End If
                cipher = New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES)
                cipher.IV = _cipherIv
                cipher.Key = _cipherKey
                Try
                    Dim encryptedName As String = ""
                    ' The root copy is written only when it is non-empty. Any error lands in the
                    ' catch and leaves the user name empty; that includes a missing root key,
                    ' which gives Nothing from OpenKey and throws at GetValue.
                    If appKey.GetValue(PayloadStrings.DecodeStringAt2706Len10()) Is Nothing Then
                        Using rootKey As Microsoft.Win32.RegistryKey = OpenKey(AppInfo.m, False, RegPlaceEnum.CurrentUser)
                            encryptedName = CStr(rootKey.GetValue(PayloadStrings.DecodeStringAt822Len4()))
                        End Using
                        If encryptedName <> "" Then
                            Using writeKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                                writeKey.SetValue(PayloadStrings.DecodeStringAt2706Len10(), encryptedName, RegistryValueKind.String)
                            End Using
                        End If
                    Else
                        encryptedName = CStr(appKey.GetValue(PayloadStrings.DecodeStringAt2706Len10()))
                    End If
                    If encryptedName <> "" Then
                        _userName = cipher.DecryptText(encryptedName)
                    End If
                Catch ex As Exception
                    _userName = ""
                End Try
                Try
                    ' -1 stays only if a read throws. A value absent from the root converts to 0,
                    ' which is not -1, so 0 is copied into the application key.
                    _userIdDefDisp = -1
                    If appKey.GetValue(PayloadStrings.DecodeStringAt2270Len32()) Is Nothing Then
                        Using rootKey As Microsoft.Win32.RegistryKey = OpenKey(AppInfo.m, False, RegPlaceEnum.CurrentUser)
                            _userIdDefDisp = CInt(rootKey.GetValue(PayloadStrings.DecodeStringAt2276Len26()))
                        End Using
                        If _userIdDefDisp <> -1 Then
                            Using writeKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                                writeKey.SetValue(PayloadStrings.DecodeStringAt2270Len32(), _userIdDefDisp, RegistryValueKind.DWord)
                            End Using
                        End If
                    Else
                        _userIdDefDisp = CInt(appKey.GetValue(PayloadStrings.DecodeStringAt2270Len32()))
                    End If
                Catch ex As Exception
                    _userIdDefDisp = -1
                End Try
                payload = ""
                Try
                    ' The block is read under the application's own value name or, failing that,
                    ' the root's; the fallback copies the root's encrypted text unchanged, and it
                    ' decrypts with the same IV and key.
                    If appKey.GetValue(PayloadStrings.DecodeStringAt2270Len14()) Is Nothing Then
                        Using rootKey As Microsoft.Win32.RegistryKey = OpenKey(AppInfo.m, False, RegPlaceEnum.CurrentUser)
                            payload = CStr(rootKey.GetValue(PayloadStrings.DecodeStringAt460Len8()))
                        End Using
                        If payload <> "" Then
                            Using writeKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                                writeKey.SetValue(PayloadStrings.DecodeStringAt2270Len14(), payload, RegistryValueKind.String)
                            End Using
                        End If
                    Else
                        payload = CStr(appKey.GetValue(PayloadStrings.DecodeStringAt2270Len14()))
                    End If
                    ' An absent value leaves Nothing from CStr, so Length throws and the catch
                    ' returns False, the same as for an empty block.
                    If payload.Length = 0 Then
                        result = False
                        Return result
                    End If
                Catch ex As Exception
                    result = False
                    Return result
                End Try
                ' SplitPayload receives the four credential fields, as in
                ' LicenseManager.LoadUserData.
                cipher.SplitPayload(payload, _userID, _userLongID, _password, _pcUniqueCode)
                result = True
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Writes the application ID if it changed, then lets each licence write itself; the
        ''' credential fields are never written here.
        ''' </summary>
        Friend Sub SaveEntry()
            SaveApplicationId()
            For Each license As LicenseEntry In Licenses
                license.SaveLicense()
            Next
        End Sub

        ''' <summary>
        ''' Writes the ID as a DWORD only when the ApplicationID setter ran since the last save,
        ''' then clears the mask.
        ''' </summary>
        Private Sub SaveApplicationId()
            If _changeFlags <> 0 Then
                Using regKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                    regKey.SetValue(PayloadStrings.DecodeStringAt988Len26(), _applicationID, RegistryValueKind.DWord)
                End Using
                _changeFlags = 0
            End If
        End Sub

        ''' <summary>
        ''' Returns the first licence with that version, or Nothing.
        ''' </summary>
        Friend Function FindLicenseByVersion(ByVal aVersion As Short) As LicenseEntry
            For Each license As LicenseEntry In Licenses
                If license.Version = aVersion Then
                    Return license
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The version must be loaded: for an unknown version FindLicenseByVersion gives Nothing,
        ''' and reading its RegistryKey throws. The key tree is deleted first, then the object is
        ''' removed from the list.
        ''' </summary>
        Friend Sub RemoveLicense(ByVal aVersion As Short)
            Dim license As LicenseEntry = FindLicenseByVersion(aVersion)
            DeleteRegistryKey(license.RegistryKey, RegPlaceEnum.CurrentUser)
            Licenses.Remove(license)
        End Sub

        ''' <summary>
        ''' Adds a header piece and an ID line, then each licence's summary in list order.
        ''' </summary>
        Friend Function BuildSummary() As String
            Dim result As String = Nothing
            result &= PayloadStrings.DecodeStringAt432Len28()
            result &= String.Format(PayloadStrings.DecodeStringAt3360Len36(), ApplicationID) & PayloadStrings.DecodeStringAt456Len4()
            For Each license As LicenseEntry In Licenses
                result &= license.BuildSummary()
            Next
            Return result
        End Function

        Partial Friend Class LicenseEntry

            ''' <summary>
            ''' Full key path of this licence, set by the constructors; LoadLicense, SaveLicense,
            ''' Running and RunDate all use it.
            ''' </summary>
            Private _registryKey As String
            Private _version As Short
            Private _revision As Short
            Private _availableFlag As Boolean
            Private _usingLicenseId As Integer
            Private _licenseExpirationDate As DateTime
            ''' <summary>
            ''' Nothing (DateTime.MinValue) means no rental end date. SaveLicense packs it as 0, and
            ''' DecodeLicenseData maps 0 back to Nothing.
            ''' </summary>
            Private _rendExpirationDate As DateTime
            Private _licenseForm As BelneDex.Enums.LicenseFormEnum
            Private _originalFlag As Boolean
            Private _transmitFlag As BelneDex.Enums.TransferEnum
            Private _installationDir As String = ""
            Private _applicationName As String = ""
            ''' <summary>
            ''' The registration date, maintenance end date, product name and file name have no
            ''' change bit. The registration date is written only when some other field changed. The
            ''' other three are read by LoadLicense but never written by SaveLicense.
            ''' </summary>
            Private _licenseRegistrationDate As DateTime
            Private _maintenanceEndDate As DateTime
            Private _appProductName As String = ""
            Private _appOriFileName As String = ""
            ''' <summary>
            ''' -1 means no revision limit; CheckMaintenance compares only against values of 0 or
            ''' more.
            ''' </summary>
            Private _maxRevision As Integer = -1
            Friend Options As New List(Of LicenseOption)
            Private _reservedByte As Byte
            Private _reservedShort As Short
            ''' <summary>
            ''' One bit per ChangeEnum member of this class, from Version at bit 0 to Revision at
            ''' bit 10.
            ''' </summary>
            Private _changeFlags As Integer = 0
            Private _cipherIv As String = ""
            Private _cipherKey As String = ""

            Friend Property RegistryKey() As String
                Get
                    Return _registryKey
                End Get
                Set(ByVal value As String)
                    _registryKey = value
                End Set
            End Property

            ''' <summary>
            ''' Joins this key and a name with the same piece the four-argument LicenseOption
            ''' constructor uses, so BuildPath(name) equals that option's path.
            ''' </summary>
            Friend Function BuildPath(ByVal aName As String) As String
                Return RegistryKey & PayloadStrings.DecodeStringAt1834Len16() & aName
            End Function

            ''' <summary>
            ''' Reads the decrypted block at fixed offsets in machine byte order, the BitConverter
            ''' layout SaveLicense writes. Offsets: 0 version (2 bytes), 2 revision (2), 4 available
            ''' flag (1), 5 in-use licence ID (4), 9 packed expiry date (2), 11 packed rental expiry
            ''' (2), 13 form, 14 original flag, 15 transmit flag, 16 to 18 registration year minus
            ''' 2000 with month and day, 19 max revision (4), 23 bytes in all. Fields read before an
            ''' error keep their new values while the method returns False.
            ''' </summary>
            Private Function DecodeLicenseData(ByVal aData As Byte()) As Boolean
                Dim result As Boolean
                Try
                    Dim offset As Integer = 0
                    _version = BitConverter.ToInt16(aData, offset)
                    offset += 2
                    _revision = BitConverter.ToInt16(aData, offset)
                    offset += 2
                    _availableFlag = BitConverter.ToBoolean(aData, offset)
                    offset += 1
                    _usingLicenseId = BitConverter.ToInt32(aData, offset)
                    offset += 4
                    Dim packedValue As UShort = BitConverter.ToUInt16(aData, offset)
                    Dim packed As New DateCodec.PackedDate()
                    packed.Ymd = packedValue
                    _licenseExpirationDate = New DateTime(CInt(packed.Year), CInt(packed.Month), CInt(packed.Day))
                    offset += 2
                    packedValue = BitConverter.ToUInt16(aData, offset)
                    ' A packed 0 means no rental date and becomes Nothing, matching what
                    ' SaveLicense writes for an unset date.
                    If packedValue > 0 Then
                        packed.Ymd = packedValue
                        _rendExpirationDate = New DateTime(CInt(packed.Year), CInt(packed.Month), CInt(packed.Day))
                    Else
                        _rendExpirationDate = Nothing
                    End If
                    offset += 2
                    _licenseForm = CType(aData(offset), BelneDex.Enums.LicenseFormEnum)
                    offset += 1
                    _originalFlag = CBool(aData(offset))
                    offset += 1
                    _transmitFlag = CType(aData(offset), BelneDex.Enums.TransferEnum)
                    offset += 1
                    ' One byte of year offset covers 2000 to 2255. A month or day byte that
                    ' DateTime rejects makes the whole decode return False here.
                    Dim year As Integer = 2000 + aData(offset)
                    offset += 1
                    Dim month As Integer = aData(offset)
                    offset += 1
                    Dim day As Integer = aData(offset)
                    _licenseRegistrationDate = New DateTime(year, month, day)
                    offset += 1
                    ' A block that ends before this field makes ToInt32 throw. The inner catch
                    ' keeps -1, meaning no revision limit, and the decode still succeeds.
                    Try
                        _maxRevision = BitConverter.ToInt32(aData, offset)
                    Catch ex As Exception
                        _maxRevision = -1
                    End Try
                Catch ex As Exception
                    result = False
                    Return result
                End Try
                result = True
                Return result
            End Function

            ''' <summary>
            ''' Sets the bit at the member's ordinal, e.g. Version 1, LicenseForm 128, Revision
            ''' 1024.
            ''' </summary>
            Private Sub MarkChanged(ByVal aChange As ChangeEnum)
                _changeFlags = _changeFlags Or (1 << CInt(aChange))
            End Sub

            ''' <summary>
            ''' Each setter below sets its bit, which makes the next SaveLicense rewrite the whole
            ''' data block and the name value, not just that field.
            ''' </summary>
            Friend Property Version() As Short
                Get
                    Return _version
                End Get
                Set(ByVal value As Short)
                    _version = value
                    MarkChanged(ChangeEnum.Version)
                End Set
            End Property

            Friend Property Revision() As Short
                Get
                    Return _revision
                End Get
                Set(ByVal value As Short)
                    _revision = value
                    MarkChanged(ChangeEnum.Revision)
                End Set
            End Property

            Friend Property ApplicationName() As String
                Get
                    Return _applicationName
                End Get
                Set(ByVal value As String)
                    _applicationName = value
                    MarkChanged(ChangeEnum.ApplicationName)
                End Set
            End Property

            Friend Property AvailableFlag() As Boolean
                Get
                    Return _availableFlag
                End Get
                Set(ByVal value As Boolean)
                    _availableFlag = value
                    MarkChanged(ChangeEnum.AvailableFlag)
                End Set
            End Property

            Friend Property InstallationDir() As String
                Get
                    Return _installationDir
                End Get
                Set(ByVal value As String)
                    _installationDir = value
                    MarkChanged(ChangeEnum.InstallationDir)
                End Set
            End Property

            Friend Property UsingLicenseId() As Integer
                Get
                    Return _usingLicenseId
                End Get
                Set(ByVal value As Integer)
                    _usingLicenseId = value
                    MarkChanged(ChangeEnum.UsingLicenseId)
                End Set
            End Property

            Friend Property LicenseExpirationDate() As DateTime
                Get
                    Return _licenseExpirationDate
                End Get
                Set(ByVal value As DateTime)
                    _licenseExpirationDate = value
                    MarkChanged(ChangeEnum.LicenseExpirationDate)
                End Set
            End Property

            Friend Property RendExpirationDate() As DateTime
                Get
                    Return _rendExpirationDate
                End Get
                Set(ByVal value As DateTime)
                    _rendExpirationDate = value
                    MarkChanged(ChangeEnum.LendExpirationDate)
                End Set
            End Property

            Friend Property LicenseForm() As BelneDex.Enums.LicenseFormEnum
                Get
                    Return _licenseForm
                End Get
                Set(ByVal value As BelneDex.Enums.LicenseFormEnum)
                    _licenseForm = value
                    MarkChanged(ChangeEnum.LicenseForm)
                End Set
            End Property

            Friend Property OriginalFlag() As Boolean
                Get
                    Return _originalFlag
                End Get
                Set(ByVal value As Boolean)
                    _originalFlag = value
                    MarkChanged(ChangeEnum.OriginalFlag)
                End Set
            End Property

            Friend Property TransmitFlag() As BelneDex.Enums.TransferEnum
                Get
                    Return _transmitFlag
                End Get
                Set(ByVal value As BelneDex.Enums.TransferEnum)
                    _transmitFlag = value
                    MarkChanged(ChangeEnum.TransmitFlag)
                End Set
            End Property

            Friend Property LicenseRegistrationDate() As DateTime
                Get
                    Return _licenseRegistrationDate
                End Get
                Set(ByVal value As DateTime)
                    _licenseRegistrationDate = value
                End Set
            End Property

            Friend Property MaintenanceEndDate() As DateTime
                Get
                    Return _maintenanceEndDate
                End Get
                Set(ByVal value As DateTime)
                    _maintenanceEndDate = value
                End Set
            End Property

            Friend Property AppProductName() As String
                Get
                    Return _appProductName
                End Get
                Set(ByVal value As String)
                    _appProductName = value
                End Set
            End Property

            Friend Property AppOriFileName() As String
                Get
                    Return _appOriFileName
                End Get
                Set(ByVal value As String)
                    _appOriFileName = value
                End Set
            End Property

            Friend Property MaxRevision() As Integer
                Get
                    Return _maxRevision
                End Get
                Set(ByVal value As Integer)
                    _maxRevision = value
                End Set
            End Property

            ''' <summary>
            ''' Both constructors load the licence at once and ignore LoadLicense's result; a
            ''' missing key leaves the defaults, with MaxRevision at -1.
            ''' </summary>
            Friend Sub New(ByVal aKeyPath As String, ByVal aIv As String, ByVal aKey As String)
                RegistryKey = aKeyPath
                _cipherIv = aIv
                _cipherKey = aKey
                LoadLicense()
            End Sub

            ''' <summary>
            ''' Path is parent, separator piece and name, the same as
            ''' ApplicationEntry.BuildPath(aName).
            ''' </summary>
            Friend Sub New(ByVal aParentPath As String, ByVal aName As String, ByVal aIv As String, ByVal aKey As String)
                RegistryKey = aParentPath & PayloadStrings.DecodeStringAt3048Len18() & aName
                _cipherIv = aIv
                _cipherKey = aKey
                LoadLicense()
            End Sub

            ''' <summary>
            ''' Loads in stages: the encrypted data block, then the encrypted name and installation
            ''' folder, then the optional maintenance end date, then the optional product and file
            ''' names. A missing or undecryptable block or name returns False and stops there. A bad
            ''' maintenance date or product text clears that part and returns True early, skipping
            ''' what follows.
            ''' </summary>
            Friend Function LoadLicense() As Boolean
                Dim result As Boolean
                Using regKey As Microsoft.Win32.RegistryKey = OpenKey(_registryKey, False, RegPlaceEnum.CurrentUser)
                    If regKey Is Nothing Then
                        Return result
                    End If
                    Dim cipher As New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES)
                    cipher.IV = _cipherIv
                    cipher.Key = _cipherKey
                    Dim data As Byte()
                    Dim nameText As String
                    Dim nameParts As String()
                    Try
                        Dim encryptedData As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt498Len6()))
                        data = cipher.DecryptToBytes(encryptedData)
                    Catch ex As Exception
                        result = False
                        Return result
                    End Try
                    ' Loading goes on whatever DecodeLicenseData returns; fields it could not read
                    ' keep their earlier values.
                    DecodeLicenseData(data)
                    Try
                        Dim encryptedName As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt942Len8()))
                        If encryptedName = "" Then
                            result = False
                            Return result
                        End If
                        nameText = cipher.DecryptText(encryptedName)
                    Catch ex As Exception
                        result = False
                        Return result
                    End Try
                    ' The name text is split at its commas: "Viewer,C:\Apps\Viewer" gives name
                    ' "Viewer" and folder "C:\Apps\Viewer". A text with no comma makes
                    ' nameParts(1) throw out of LoadLicense, and a folder containing a comma keeps
                    ' only the part before that comma.
                    nameParts = nameText.Split(New Char() {","c})
                    _applicationName = nameParts(0)
                    _installationDir = nameParts(1)
                    Try
                        Dim dateText As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt3186Len12()))
                        If dateText <> "" Then
                            dateText = cipher.DecryptText(dateText)
                            ' DateTime.Parse uses the current culture, so the text must be in a
                            ' form that culture accepts; otherwise the catch below leaves Nothing.
                            MaintenanceEndDate = DateTime.Parse(dateText)
                        Else
                            ' Nothing is DateTime.MinValue, which CheckMaintenance treats as
                            ' already ended.
                            MaintenanceEndDate = Nothing
                        End If
                    Catch ex As Exception
                        MaintenanceEndDate = Nothing
                        ' Returns True at once, so the product and file names are not read on this
                        ' load.
                        result = True
                        Return result
                    End Try
                    Try
                        Dim productText As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt1588Len22()))
                        Dim fileText As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt1610Len22()))
                        If productText <> "" Then
                            _appProductName = cipher.DecryptText(productText)
                        Else
                            _appProductName = ""
                        End If
                        If fileText <> "" Then
                            _appOriFileName = cipher.DecryptText(fileText)
                        Else
                            _appOriFileName = ""
                        End If
                    Catch ex As Exception
                        _appProductName = ""
                        _appOriFileName = ""
                        result = True
                        Return result
                    End Try
                    result = True
                End Using
                Return result
            End Function

            ''' <summary>
            ''' Writes a changed licence back: its data in the layout that DecodeLicenseData reads
            ''' (an unset date as 0), and its name and installation folder joined by the comma that
            ''' LoadLicense splits on. Then each option saves itself.
            ''' </summary>
            Friend Sub SaveLicense()
                If _changeFlags <> 0 Then
                    ' Packs a date into the two-byte form DecodeLicenseData reads; Nothing packs
                    ' to 0.
                    Dim pack = Function(aDate As DateTime) As UShort
                                   If aDate = Nothing Then Return 0
                                   Return New DateCodec.PackedDate With {.Year = aDate.Year, .Month = aDate.Month, .Day = aDate.Day}.Ymd
                               End Function
                    Dim data As New List(Of Byte)
                    data.AddRange(BitConverter.GetBytes(_version))
                    data.AddRange(BitConverter.GetBytes(_revision))
                    data.AddRange(BitConverter.GetBytes(_availableFlag))
                    data.AddRange(BitConverter.GetBytes(_usingLicenseId))
                    data.AddRange(BitConverter.GetBytes(pack(_licenseExpirationDate)))
                    data.AddRange(BitConverter.GetBytes(pack(_rendExpirationDate)))
                    data.Add(CByte(_licenseForm))
                    data.Add(CByte(_originalFlag))
                    data.Add(CByte(_transmitFlag))
                    ' An unset registration date is written as three zero bytes; otherwise the
                    ' year must be from 2000 to 2255, or CByte throws.
                    If _licenseRegistrationDate = Nothing Then
                        data.AddRange(New Byte() {0, 0, 0})
                    Else
                        data.AddRange(New Byte() {CByte(_licenseRegistrationDate.Year - 2000), CByte(_licenseRegistrationDate.Month), CByte(_licenseRegistrationDate.Day)})
                    End If
                    ' Always written, so the stored block is 23 bytes and DecodeLicenseData finds
                    ' max revision in it.
                    data.AddRange(BitConverter.GetBytes(_maxRevision))
                    Dim cipher As New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES) With {.IV = _cipherIv, .Key = _cipherKey}
                    Using regKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                        regKey.SetValue(PayloadStrings.DecodeStringAt498Len6(), cipher.EncryptBytes(data.ToArray()), RegistryValueKind.String)
                        regKey.SetValue(PayloadStrings.DecodeStringAt942Len8(), cipher.EncryptText(_applicationName & "," & _installationDir), RegistryValueKind.String)
                    End Using
                    _changeFlags = 0
                End If
                ' Options save whether or not this licence changed; each one decides for itself.
                For Each opt As LicenseOption In Options
                    opt.SaveOption()
                Next
            End Sub

            ''' <summary>
            ''' Read and written on every access in the licence key. True is stored as DWORD -1 from
            ''' CInt, and an absent value reads as False.
            ''' </summary>
            Friend Property Running() As Boolean
                Get
                    Dim result As Boolean
                    Using regKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                        Try
                            result = CBool(regKey.GetValue(PayloadStrings.DecodeStringAt2730Len6()))
                        Catch ex As Exception
                            result = False
                        End Try
                    End Using
                    Return result
                End Get
                Set(ByVal value As Boolean)
                    Using regKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                        regKey.SetValue(PayloadStrings.DecodeStringAt2730Len6(), CInt(value), RegistryValueKind.DWord)
                    End Using
                End Set
            End Property

            ''' <summary>
            ''' Absent or unreadable gives Nothing.
            ''' </summary>
            Friend Property RunDate() As String
                Get
                    Dim result As String
                    Using regKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                        Try
                            result = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt2872Len14()))
                        Catch ex As Exception
                            result = Nothing
                        End Try
                    End Using
                    Return result
                End Get
                Set(ByVal value As String)
                    Using regKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                        regKey.SetValue(PayloadStrings.DecodeStringAt2872Len14(), value, RegistryValueKind.String)
                    End Using
                End Set
            End Property

            ''' <summary>
            ''' aOptionId is a Short compared with the Byte ID, so values outside 0 to 255 never
            ''' match.
            ''' </summary>
            Friend Function FindOption(ByVal aOptionId As Short) As LicenseOption
                For Each opt As LicenseOption In Options
                    If opt.OptionId = aOptionId Then
                        Return opt
                    End If
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Goes through the Status setter, so each option gets its change bit and SaveOption
            ''' writes the False status.
            ''' </summary>
            Friend Sub ResetOptionStatuses()
                For Each opt As LicenseOption In Options
                    opt.Status = False
                Next
            End Sub

            ''' <summary>
            ''' Adds a header piece and one formatted line per field; when options exist, it adds an
            ''' options header followed by each option's line.
            ''' </summary>
            Friend Function BuildSummary() As String
                Dim result As String = Nothing
                result &= PayloadStrings.DecodeStringAt1482Len24()
                result &= String.Format(PayloadStrings.DecodeStringAt2330Len26(), _version) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt916Len42(), _applicationName) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt1506Len38(), AvailableFlag) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt2198Len42(), InstallationDir) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt2514Len40(), UsingLicenseId) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt2994Len54(), LicenseExpirationDate) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt868Len48(), RendExpirationDate) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt3282Len34(), LicenseForm) & PayloadStrings.DecodeStringAt456Len4()
                result &= String.Format(PayloadStrings.DecodeStringAt396Len36(), TransmitFlag) & PayloadStrings.DecodeStringAt456Len4()
                If Options.Count > 0 Then
                    result &= PayloadStrings.DecodeStringAt1882Len26()
                    For Each opt As LicenseOption In Options
                        result &= opt.BuildSummary()
                    Next
                End If
                Return result
            End Function

            ''' <summary>
            ''' Deletes the whole options container, or, given a name, only that option below it.
            ''' Errors are not reported.
            ''' </summary>
            Friend Sub RemoveLicenseKey(Optional ByVal aOptionName As String = "")
                Dim keyPath As String = RegistryKey & PayloadStrings.DecodeStringAt1338Len14()
                If aOptionName <> "" Then
                    keyPath = keyPath & PayloadStrings.DecodeStringAt144Len2() & aOptionName
                End If
                Try
                    DeleteRegistryKey(keyPath, RegPlaceEnum.CurrentUser)
                Catch ex As Exception
                End Try
            End Sub

        End Class

        Partial Friend Class LicenseOption

            ''' <summary>
            ''' Full key path of the option; the constructors build it and load from it.
            ''' </summary>
            Private _registryKey As String
            ''' <summary>
            ''' Byte ID; a non-zero ID makes SaveOption write even without a change.
            ''' </summary>
            Private _optionId As Byte
            Private _optionName As String
            Private _status As Boolean
            Private _changeFlags As Integer = 0
            Private _cipherIv As String = ""
            Private _cipherKey As String = ""

            Friend Property RegistryKey() As String
                Get
                    Return _registryKey
                End Get
                Set(ByVal value As String)
                    _registryKey = value
                End Set
            End Property

            ''' <summary>
            ''' Two bytes: the ID, then the status. In VB, CByte(True) gives 255 and False gives 0;
            ''' DecodeOptionData reads any non-zero byte as True.
            ''' </summary>
            Private Function EncodeOptionData() As Byte()
                Return New Byte() {_optionId, CByte(_status)}
            End Function

            ''' <summary>
            ''' A block shorter than two bytes throws on indexing and returns False; an ID read
            ''' before that keeps its new value.
            ''' </summary>
            Private Function DecodeOptionData(ByVal aData As Byte()) As Boolean
                Dim result As Boolean
                Try
                    _optionId = aData(0)
                    _status = CBool(aData(1))
                Catch ex As Exception
                    result = False
                    Return result
                End Try
                result = True
                Return result
            End Function

            ''' <summary>
            ''' Bits: OptionId 1, OptionName 2, Status 4.
            ''' </summary>
            Private Sub MarkChanged(ByVal aChange As ChangeEnum)
                _changeFlags = _changeFlags Or (1 << CInt(aChange))
            End Sub

            Friend Property OptionId() As Byte
                Get
                    Return _optionId
                End Get
                Set(ByVal value As Byte)
                    _optionId = value
                    MarkChanged(ChangeEnum.OptionId)
                End Set
            End Property

            Friend Property OptionName() As String
                Get
                    Return _optionName
                End Get
                Set(ByVal value As String)
                    _optionName = value
                    MarkChanged(ChangeEnum.OptionName)
                End Set
            End Property

            Friend Property Status() As Boolean
                Get
                    Return _status
                End Get
                Set(ByVal value As Boolean)
                    _status = value
                    MarkChanged(ChangeEnum.Status)
                End Set
            End Property

            ''' <summary>
            ''' Both constructors load at once and ignore the result.
            ''' </summary>
            Friend Sub New(ByVal aKeyPath As String, ByVal aIv As String, ByVal aKey As String)
                _cipherIv = aIv
                _cipherKey = aKey
                RegistryKey = aKeyPath
                LoadOption()
            End Sub

            Friend Sub New(ByVal aParentPath As String, ByVal aName As String, ByVal aIv As String, ByVal aKey As String)
                _cipherIv = aIv
                _cipherKey = aKey
                RegistryKey = aParentPath & PayloadStrings.DecodeStringAt1834Len16() & aName
                LoadOption()
            End Sub

            ''' <summary>
            ''' Returns False when the key is absent or the data or name cannot be read or
            ''' decrypted. The name is set through the OptionName property, so an option whose name
            ''' decrypts already carries the OptionName bit, and SaveOption will rewrite it.
            ''' </summary>
            Friend Function LoadOption() As Boolean
                Dim result As Boolean
                Using regKey As Microsoft.Win32.RegistryKey = OpenKey(_registryKey, False, RegPlaceEnum.CurrentUser)
                    If regKey Is Nothing Then
                        Return result
                    End If
                    Dim cipher As New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES)
                    cipher.IV = _cipherIv
                    cipher.Key = _cipherKey
                    Dim data As Byte()
                    Try
                        Dim encryptedData As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt498Len6()))
                        data = cipher.DecryptToBytes(encryptedData)
                    Catch ex As Exception
                        result = False
                        Return result
                    End Try
                    ' Loading goes on whatever DecodeOptionData returns.
                    DecodeOptionData(data)
                    Try
                        Dim encryptedName As String = CStr(regKey.GetValue(PayloadStrings.DecodeStringAt942Len8()))
                        OptionName = cipher.DecryptText(encryptedName)
                    Catch ex As Exception
                        result = False
                        Return result
                    End Try
                    result = True
                End Using
                Return result
            End Function

            Friend Sub SaveOption()
                ' Skips only when nothing changed and the ID is 0. Example: an unchanged option
                ' with ID 3 is rewritten on every save, while an option with ID 0 is written only
                ' after one of its setters ran.
                If Not (_changeFlags = 0 And _optionId = 0) Then
                    Dim data As Byte() = EncodeOptionData()
                    Dim cipher As New RegistryCipher(RegistryCipher.CryptoConfigEnum.TripleDES) With {.IV = _cipherIv, .Key = _cipherKey}
                    Dim encryptedData As String = cipher.EncryptBytes(data)
                    ' Data and name go under the same two value names that LicenseEntry uses for
                    ' its block and name, in the option's own key.
                    Dim encryptedName As String = cipher.EncryptText(OptionName)
                    Using regKey As Microsoft.Win32.RegistryKey = CreateKey(_registryKey, RegPlaceEnum.CurrentUser)
                        regKey.SetValue(PayloadStrings.DecodeStringAt498Len6(), encryptedData, RegistryValueKind.String)
                        regKey.SetValue(PayloadStrings.DecodeStringAt942Len8(), encryptedName, RegistryValueKind.String)
                    End Using
                    ' Cleared only after both values are written.
                    _changeFlags = 0
                End If
            End Sub

            ''' <summary>
            ''' One formatted line with ID, name and status, appended by LicenseEntry.BuildSummary.
            ''' </summary>
            Friend Function BuildSummary() As String
                Return String.Format(PayloadStrings.DecodeStringAt958Len30(), _optionId, _optionName, _status)
            End Function

        End Class

    End Class

End Class
