Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports Microsoft.Win32
''' <summary>
''' Wraps one symmetric algorithm that CryptoConfig creates from a name. Every member of that
''' algorithm is reached late-bound through CallByName, so a wrong member name fails only at run
''' time. The key and IV are kept as strings of hex byte pairs. They are loaded from, or generated
''' and saved to, a per-provider subkey under HKEY_CURRENT_USER.
''' </summary>
Friend Class RegistryCipher
    ' 设置使用的加密服务提供者
    Friend Enum CryptoConfigEnum
        DES
        TripleDES
        RC2
        Rijndael
    End Enum

    ''' <summary>
    ''' Registry value names for the key and IV, read and written by LoadValue and SaveValue; both
    ''' are set once in the shared constructor.
    ''' </summary>
    Private Shared ReadOnly REGISTRY_KEY As String
    Private Shared ReadOnly REGISTRY_IV As String
    Shared Sub New()
        REGISTRY_KEY = PayloadStrings.DecodeStringAt162Len6()
        REGISTRY_IV = PayloadStrings.DecodeStringAt1584Len4()
    End Sub
    ' 设置可供选择的加密服务提供者
    Private providers(,) As String = { _
    { _
    PayloadStrings.DecodeStringAt492Len6(), PayloadStrings.DecodeStringAt1920Len48() _
    }, _
    { _
    PayloadStrings.DecodeStringAt480Len18(), PayloadStrings.DecodeStringAt1908Len60() _
    }, _
    { _
    PayloadStrings.DecodeStringAt702Len6(), PayloadStrings.DecodeStringAt702Len48() _
    }, _
    { _
    PayloadStrings.DecodeStringAt2964Len16(), PayloadStrings.DecodeStringAt2964Len30() _
    } _
    }

    ''' <summary>
    ''' Provider name passed to CryptoConfig; LoadValue also appends it to the registry path, so
    ''' each algorithm keeps its own key.
    ''' </summary>
    Private mCreateName As String
    Friend ReadOnly Property CreateName() As String
        Get
            Return mCreateName
        End Get
    End Property

    ''' <summary>
    ''' Subkey path under HKEY_CURRENT_USER; it must be set before the first encrypt or decrypt
    ''' unless Key and IV were assigned directly.
    ''' </summary>
    Private mRegistryKey As String = "" '加密密钥的注册表键
    Friend Property RegistryKey() As String
        Get
            Return mRegistryKey
        End Get
        Set(ByVal Value As String)
            mRegistryKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty means not yet loaded; GetKeyBytes parses it as separator-delimited hex bytes, the
    ''' shape BitConverter.ToString produces.
    ''' </summary>
    Private secureKey As String = "" '加密密钥
    Friend WriteOnly Property Key() As String
        Set(ByVal Value As String)
            secureKey = Value
        End Set
    End Property

    Private secureIV As String = "" '加密初始化向量
    Friend WriteOnly Property IV() As String
        Set(ByVal Value As String)
            secureIV = Value
        End Set
    End Property

    ''' <summary>
    ''' CryptoConfig.CreateFromName returns Nothing for an unknown name, and every later CallByName
    ''' on this field would then fail.
    ''' </summary>
    Private createObject As Object

    ' 构造函数
    Friend Sub New(ByVal aIndex As Integer)
        ' aIndex must be 0 to 3; any other value throws IndexOutOfRangeException before any field
        ' is set.
        createObject = System.Security.Cryptography.CryptoConfig.CreateFromName(providers(aIndex, 0))
        mCreateName = providers(aIndex, 0)
    End Sub

    Friend Sub New(ByVal aCryptoConfig As CryptoConfigEnum)
        createObject = System.Security.Cryptography.CryptoConfig.CreateFromName(providers(aCryptoConfig, 0))
        mCreateName = providers(aCryptoConfig, 0)
    End Sub

    Friend Sub New(ByVal aProvider As String)
        createObject = System.Security.Cryptography.CryptoConfig.CreateFromName(aProvider)
        mCreateName = aProvider
    End Sub

    ''' <summary>
    ''' Joins the input in 8-character chunks, putting the decoded separator between chunks but not
    ''' before the first. The length must be a multiple of 8, because a shorter final chunk makes
    ''' Substring(0, 8) throw.
    ''' </summary>
    Friend Shared Function FormatBlocks(ByVal sName As String) As String
        Dim sBuf As String = ""
        Dim I As Integer
        ' For "AAAAAAAABBBBBBBB", I=0 gives "AAAAAAAA" and I=8 appends the separator and
        ' "BBBBBBBB"; the loop consumes sName as it goes.
        For I = 0 To sName.Length - 1 Step 8
            sBuf &= CStr(IIf(sBuf.Length = 0, "", PayloadStrings.DecodeStringAt202Len2()))
            sBuf &= sName.Substring(0, 8)
            sName = sName.Substring(8)
        Next
        Return sBuf
    End Function

    ''' <summary>
    ''' Despite the name, it returns a validation report rather than a converted string: it
    ''' concatenates one decoded message for each problem found, and an empty result means no
    ''' problem.
    ''' </summary>
    Friend Shared Function NormalizeHex(ByVal sName As String) As String
        Dim J As Integer
        Dim I As Integer
        Dim tmpCh As String
        Dim misplacedSeparator As Boolean = False
        Dim nonHexDigit As Boolean = False

        NormalizeHex = ""
        ' Removes separators one at a time. J is measured after the earlier removals, so for two
        ' clean 8-character groups J is 8 each time and J Mod 8 is 0. A separator at index 0 stops
        ' the loop, because the test is > 0.
        While sName.IndexOf(PayloadStrings.DecodeStringAt202Len2()) > 0
            J = sName.IndexOf(PayloadStrings.DecodeStringAt202Len2())
            If J Mod 8 > 0 Then misplacedSeparator = True
            sName = sName.Substring(0, J) & sName.Substring(J + 1)
        End While
        If misplacedSeparator Then NormalizeHex = PayloadStrings.DecodeStringAt750Len38()
        ' Checks the separator-free length, so 15 hex characters add this message and 16 do not.
        If sName.Length Mod 8 > 0 Then NormalizeHex += PayloadStrings.DecodeStringAt1036Len40()
        For I = 0 To sName.Length - 1
            tmpCh = sName.Substring(I, 1)
            ' A character is flagged only when it lies outside both inclusive ranges, each bounded
            ' by a pair of decoded strings; comparison follows the project's Option Compare
            ' setting.
            If (tmpCh < PayloadStrings.DecodeStringAt32Len2() OrElse tmpCh > PayloadStrings.DecodeStringAt210Len2()) AndAlso (tmpCh < PayloadStrings.DecodeStringAt228Len2() OrElse tmpCh > PayloadStrings.DecodeStringAt866Len2()) Then
                nonHexDigit = True
            End If
        Next
        ' The messages accumulate, so one input can yield up to three messages in a fixed order.
        If nonHexDigit Then NormalizeHex += PayloadStrings.DecodeStringAt616Len86()
    End Function

    ' ************************************************************
    ' 名称：EncryptBytes
    ' 功能：使用当前的加密服务提供者加密字节数组
    ' 结果：加密后的字符串
    ' 参数：要加密的字节数组
    ' ************************************************************
    Friend Function EncryptBytes(ByVal aData() As Byte) As String
        Dim r As String = ""
        ' A Nothing array skips all work and returns an empty string.
        If (aData Is Nothing) = False Then
            ' Missing key material is first looked up in the registry; with no registry path this
            ' is treated as a configuration error rather than a reason to generate a key.
            If String.IsNullOrEmpty(secureIV) Or String.IsNullOrEmpty(secureKey) Then
                If mRegistryKey = "" Then
                    Throw New ApplicationException(PayloadStrings.DecodeStringAt1632Len80())
                Else
                    LoadValue()
                End If
            End If
            ' Still empty after loading means nothing is stored yet, so the algorithm makes a new
            ' key and IV. Both are stored as hex text, saved, then reloaded, so the values in use
            ' are the ones read back from the registry.
            If secureKey = "" Or secureIV = "" Then
                CallByName(createObject, PayloadStrings.DecodeStringAt1178Len22(), CallType.Method)
                CallByName(createObject, PayloadStrings.DecodeStringAt2494Len20(), CallType.Method)
                Key = BitConverter.ToString(CType(CallByName(createObject, PayloadStrings.DecodeStringAt162Len6(), CallType.Get), Byte()))
                IV = BitConverter.ToString(CType(CallByName(createObject, PayloadStrings.DecodeStringAt1584Len4(), CallType.Get), Byte()))
                SaveValue()
                LoadValue()
            End If
            ' Reached only if the save and reload did not leave both values set.
            If secureKey = "" Or secureIV = "" Then
                Throw New ApplicationException(PayloadStrings.DecodeStringAt3066Len32())
            Else
                r = DoEncrypt(aData)
            End If
        End If
        Return r
    End Function

    ' ************************************************************
    ' 名称：EncryptText
    ' 功能：使用当前的加密服务提供者加密字符串
    ' 结果：加密后的字符串
    ' 参数：要加密的文本
    ' ************************************************************
    Friend Function EncryptText(ByVal aText As String) As String
        Dim r As String = ""
        ' In VB, Nothing equals "", so a null or empty text returns an empty string without
        ' touching keys or the registry.
        If Not aText = "" Then
            If String.IsNullOrEmpty(secureIV) Or String.IsNullOrEmpty(secureKey) Then
                If mRegistryKey = "" Then
                    Throw New ApplicationException(PayloadStrings.DecodeStringAt1632Len80())
                Else
                    LoadValue()
                End If
            End If
            If secureKey = "" Or secureIV = "" Then
                CallByName(createObject, PayloadStrings.DecodeStringAt1178Len22(), CallType.Method)
                CallByName(createObject, PayloadStrings.DecodeStringAt2494Len20(), CallType.Method)
                Key = BitConverter.ToString(CType(CallByName(createObject, PayloadStrings.DecodeStringAt162Len6(), CallType.Get), Byte()))
                IV = BitConverter.ToString(CType(CallByName(createObject, PayloadStrings.DecodeStringAt1584Len4(), CallType.Get), Byte()))
                SaveValue()
                LoadValue()
            End If
            If secureKey = "" Or secureIV = "" Then
                Throw New ApplicationException(PayloadStrings.DecodeStringAt3066Len32())
            Else
                ' The String overload of DoEncrypt is chosen, which UTF-8 encodes the text first.
                r = DoEncrypt(aText)
            End If
        End If
        Return r
    End Function

    ' ************************************************************
    ' 名称：DecryptText
    ' 功能：使用当前的加密服务提供者解密字符串
    ' 结果：解密后的字符串
    ' 参数：要解密的文本
    ' ************************************************************
    Friend Function DecryptText(ByVal aText As String) As String
        Dim r As String = ""
        If Not aText = "" Then
            If String.IsNullOrEmpty(secureIV) Or String.IsNullOrEmpty(secureKey) Then
                If mRegistryKey = "" Then
                    Throw New ApplicationException(PayloadStrings.DecodeStringAt1632Len80())
                Else
                    LoadValue()
                End If
            End If
            ' Unlike encryption, decryption never generates a key, since a fresh key could not
            ' decrypt existing data.
            If secureKey = "" Or secureIV = "" Then
                Throw New ApplicationException(PayloadStrings.DecodeStringAt3158Len26())
            Else
                ' Removes the separators FormatBlocks inserts, so grouped or ungrouped ciphertext
                ' both reach DoDecrypt as plain hex.
                If aText.IndexOf(PayloadStrings.DecodeStringAt202Len2()) > 0 Then aText = aText.Replace(PayloadStrings.DecodeStringAt202Len2(), "")
                r = DoDecrypt(aText)
            End If
        End If
        Return r
    End Function

    ' ************************************************************
    ' 名称：DecryptToBytes
    ' 功能：使用当前的加密服务提供者解密字符串
    ' 结果：解密后的二进制数组
    ' 参数：需要解密的字符串
    ' ************************************************************
    Friend Function DecryptToBytes(ByVal aText As String) As Byte()
        ' Empty or Nothing input returns Nothing rather than an empty array.
        If aText = "" Then
            Return Nothing
        End If

        If String.IsNullOrEmpty(secureIV) Or String.IsNullOrEmpty(secureKey) Then
            If mRegistryKey = "" Then
                Throw New ApplicationException(PayloadStrings.DecodeStringAt1632Len80())
            Else
                LoadValue()
            End If
        End If
        If secureKey = "" Or secureIV = "" Then
            Throw New ApplicationException(PayloadStrings.DecodeStringAt3158Len26())
        Else
            If aText.IndexOf(PayloadStrings.DecodeStringAt202Len2()) > 0 Then aText = aText.Replace(PayloadStrings.DecodeStringAt202Len2(), "")
            Return DoDecryptB(aText)
        End If
    End Function


    Private Sub LoadValue()
        ' LoadValue runs before SaveValue on every encrypt path, so this suffix is already on the
        ' path when keys are saved. The IndexOf check stops repeated calls from appending the
        ' provider name twice.
        If Not String.IsNullOrEmpty(mCreateName) AndAlso mRegistryKey.IndexOf(mCreateName) = -1 Then mRegistryKey += PayloadStrings.DecodeStringAt144Len2() & mCreateName
        ' Opened read-only; a missing subkey leaves the fields untouched, so callers detect
        ' failure by checking for empty strings.
        Dim regKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey(mRegistryKey, False)
        Try
            If (regKey Is Nothing) Then
                Exit Sub
            End If

            Dim regSecureKey As String = regKey.GetValue(REGISTRY_KEY)
            If (regSecureKey Is Nothing) Then
                Exit Sub
            End If

            Dim regIV As String = regKey.GetValue(REGISTRY_IV)
            If (regIV Is Nothing) Then
                Exit Sub
            End If
            ' Both fields are assigned only after both values exist, so the key and IV are never
            ' updated one without the other.
            secureKey = regSecureKey
            secureIV = regIV
        Finally
            If (regKey IsNot Nothing) Then
                regKey.Dispose()
            End If
        End Try
    End Sub

    Private Sub SaveValue()
        ' CreateSubKey opens the path for writing and creates any missing levels, overwriting the
        ' values stored there.
        Dim regKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.CreateSubKey(mRegistryKey)
        Try
            regKey.SetValue(REGISTRY_KEY, secureKey)
            regKey.SetValue(REGISTRY_IV, secureIV)
        Finally
            If (regKey IsNot Nothing) Then
                regKey.Dispose()
            End If
        End Try
    End Sub

    ' ************************************************************
    ' 名称：DoEncrypt
    ' 功能：使用当前的加密服务提供者加密字符串
    ' 结果：加密后的字符串
    ' 参数：要加密的文本
    ' ************************************************************
    Private Function DoEncrypt(ByVal value As String) As String

        Dim r As String = ""
        ' Convert the string into a byte array.
        Dim InB As Byte() = Encoding.UTF8.GetBytes(value)

        ' The algorithm's key and IV are reset from the stored strings on every call, so a value
        ' the algorithm generated earlier cannot leak into this operation.
        CallByName(createObject, PayloadStrings.DecodeStringAt162Len6(), CallType.Let, GetKeyBytes(secureKey))

        CallByName(createObject, PayloadStrings.DecodeStringAt1584Len4(), CallType.Let, GetKeyBytes(secureIV))

        ' Create encrypt stream
        Dim ms As MemoryStream = New MemoryStream
        ' Create the encrytor stream.
        Dim enc As ICryptoTransform = CType(CallByName(createObject, PayloadStrings.DecodeStringAt2736Len30(), CallType.Get), ICryptoTransform)

        Dim w As CryptoStream = Nothing

        ' Encrypt
        Try
            w = New CryptoStream(ms, enc, CryptoStreamMode.Write)
            w.Write(InB, 0, InB.Length)
            ' FlushFinalBlock writes the final padded block; without it, ms would lack the last
            ' block and the ciphertext could not be decrypted.
            w.FlushFinalBlock()
            ' The ciphertext is rendered with BitConverter.ToString and the decoded separator is
            ' stripped, leaving the hex form that GetByteArray reads back two characters at a
            ' time.
            r = BitConverter.ToString(ms.ToArray).Replace(PayloadStrings.DecodeStringAt202Len2(), "")
        Finally
            If Not (w Is Nothing) Then w.Dispose()
            If Not (ms Is Nothing) Then ms.Dispose()
        End Try
        Return r
    End Function

    ' ************************************************************
    ' 名称：DoEncrypt
    ' 功能：使用当前的加密服务提供者加密字节数组
    ' 结果：加密后的字符串
    ' 参数：要加密的字节数组
    ' ************************************************************
    Private Function DoEncrypt(ByVal value As Byte()) As String
        Dim r As String = ""
        CallByName(createObject, PayloadStrings.DecodeStringAt162Len6(), CallType.Let, GetKeyBytes(secureKey))
        CallByName(createObject, PayloadStrings.DecodeStringAt1584Len4(), CallType.Let, GetKeyBytes(secureIV))
        ' Create encrypt stream
        Dim ms As MemoryStream = New MemoryStream
        ' Create the encrytor stream.
        Dim enc As ICryptoTransform = CType(CallByName(createObject, PayloadStrings.DecodeStringAt2736Len30(), CallType.Get), ICryptoTransform)

        Dim w As CryptoStream = Nothing

        ' Encrypt
        Try
            w = New CryptoStream(ms, enc, CryptoStreamMode.Write)
            ' Same steps as the String overload, except the caller's bytes are encrypted as given.
            w.Write(value, 0, value.Length)
            w.FlushFinalBlock()
            r = BitConverter.ToString(ms.ToArray).Replace(PayloadStrings.DecodeStringAt202Len2(), "")
        Finally
            If Not (w Is Nothing) Then w.Dispose()
            If Not (ms Is Nothing) Then ms.Dispose()
        End Try
        Return r
    End Function

    ' ************************************************************
    ' 名称：DoDecrypt
    ' 功能：使用当前的加密服务提供者解密字符串
    ' 结果：解密后的字符串
    ' 参数：要解密的文本
    ' ************************************************************
    Private Function DoDecrypt(ByVal value As String) As String

        Dim r As String = ""

        ' The key and IV must be the same as at encryption time.
        CallByName(createObject, PayloadStrings.DecodeStringAt162Len6(), CallType.Let, GetKeyBytes(secureKey))
        CallByName(createObject, PayloadStrings.DecodeStringAt1584Len4(), CallType.Let, GetKeyBytes(secureIV))
        ' Convert the hex string to a byte array
        Dim [sByte]() As Byte = GetByteArray(value)
        ' Create the stream.
        Dim ms As MemoryStream = New MemoryStream([sByte])
        ' Create the decryptor stream.
        Dim dec As ICryptoTransform = CType(CallByName(createObject, PayloadStrings.DecodeStringAt2240Len30(), CallType.Get), ICryptoTransform)

        Dim w As CryptoStream = Nothing
        Dim r2 As StreamReader = Nothing

        ' Decrypt
        Try
            w = New CryptoStream(ms, dec, CryptoStreamMode.Read)
            r2 = New StreamReader(w, Encoding.UTF8)
            ' The whole plaintext is read and decoded as UTF-8, matching the encoding DoEncrypt
            ' used for text.
            r = r2.ReadToEnd
        Finally
            If Not (r2 Is Nothing) Then r2.Dispose()
            If Not (w Is Nothing) Then w.Dispose()
            If Not (ms Is Nothing) Then ms.Dispose()
        End Try
        Return r
    End Function

    ' ************************************************************
    ' 名称：DoDecryptB
    ' 功能：使用当前的加密服务提供者解密字符串
    ' 结果：解密后的二进制数组
    ' 参数：需要解密的字符串
    ' ************************************************************
    Private Function DoDecryptB(ByVal value As String) As Byte()
        CallByName(createObject, PayloadStrings.DecodeStringAt162Len6(), CallType.Let, GetKeyBytes(secureKey))
        CallByName(createObject, PayloadStrings.DecodeStringAt1584Len4(), CallType.Let, GetKeyBytes(secureIV))
        ' Convert the hex string to a byte array
        Dim InB() As Byte = GetByteArray(value)
        ' Create the stream.
        Dim ms As MemoryStream = New MemoryStream(InB)
        ' Create the decryptor stream.
        Dim dec As ICryptoTransform = CType(CallByName(createObject, PayloadStrings.DecodeStringAt2240Len30(), CallType.Get), ICryptoTransform)

        Dim w As CryptoStream = Nothing
        Dim r2 As BinaryReader = Nothing

        ' Decrypt
        Try
            w = New CryptoStream(ms, dec, CryptoStreamMode.Read)
            r2 = New BinaryReader(w)
            ' The ciphertext length is an upper bound on the plaintext length, because padding
            ' only adds bytes. ReadBytes stops at end of stream, so the result holds exactly the
            ' plaintext.
            Return r2.ReadBytes(InB.Length)
        Finally
            If Not (r2 Is Nothing) Then r2.Dispose()
            If Not (w Is Nothing) Then w.Dispose()
            If Not (ms Is Nothing) Then ms.Dispose()
        End Try
    End Function

    ' ************************************************************
    ' 名称：GetKeyBytes
    ' 功能：将密钥字符串转换为字节
    ' 结果：字节
    ' 参数：字符串
    ' ************************************************************
    Private Function GetKeyBytes(ByVal aKey As String) As Byte()
        ' Each separator-delimited piece is parsed as a base-16 byte, so the pieces "0A" and "FF"
        ' yield {10, 255}; the array length equals the piece count.
        Dim i As Integer = 0
        Dim kSplit() As String = Split(aKey, PayloadStrings.DecodeStringAt202Len2())
        Dim kByte(UBound(kSplit)) As Byte
        For i = 0 To UBound(kSplit)
            kByte(i) = Convert.ToByte(kSplit(i), 16)
        Next
        Return kByte
    End Function

    ' ************************************************************
    ' 名称：GetByteArray
    ' 功能：将加密后的字符串转换为字节数组
    ' 结果：字节数组
    ' 参数：加密后字符串
    ' ************************************************************
    Private Function GetByteArray(ByVal aStr As String) As Byte()
        ' Takes the hex string and converts it back to a byte array.
        Dim outByte() As String
        Dim i As Integer
        ' The input must have even length. For length 6, 6/2-1 = 2 gives three slots; an odd
        ' length leaves a final one-character slice that makes Substring throw.
        ReDim outByte(CType(aStr.Length / 2 - 1, Integer))
        For i = 0 To aStr.Length - 1 Step 2
            ' i is always even here, so i/2 is exact and fills slots 0, 1 and 2 for a length of 6.
            outByte(CType(i / 2, Integer)) = aStr.Substring(i, 2)
        Next
        Dim conByte(UBound(outByte)) As Byte
        For i = 0 To UBound(outByte)
            conByte(i) = Convert.ToByte(outByte(i), 16)
        Next
        Return conByte
    End Function

    Friend Function BuildPayload(ByVal ProductName As String, ByVal SerialNumber As String, ByVal ExpireDate As String, ByVal SerialNumberBytes() As Byte) As String
        Return ""
    End Function

    ' Decrypts the credential payload that LicenseManager.BuildLicenseBlock lays out.
    Friend Sub SplitPayload(ByVal aPayload As String, ByRef aUserID As String, ByRef aLongID As String, ByRef aPassword As String, ByRef aUniqueCode() As Byte)
        ' The outputs are cleared first, so on any early exit callers see empty strings and a
        ' Nothing code.
        aUserID = ""
        aLongID = ""
        aPassword = ""
        aUniqueCode = Nothing
        Dim plainBytes(), StringBytes(), uniqueCodeBytes() As Byte
        Dim StringResult As String

        ' Any decryption failure, such as a wrong key or bad hex, is swallowed and leaves the
        ' cleared outputs.
        Try
            plainBytes = DecryptToBytes(aPayload)
        Catch e As Exception
            Exit Sub
        End Try

        ' At least 40 text bytes plus 6 code bytes are required; bytes past offset 46 are ignored.
        If plainBytes Is Nothing OrElse plainBytes.Length < 46 Then
            Exit Sub
        End If

        ReDim StringBytes(39)

        Array.Copy(plainBytes, 0, StringBytes, 0, 40)

        ReDim uniqueCodeBytes(5)

        ' Bytes 40 to 45 become the unique code, copied into a new array the caller receives.
        Array.Copy(plainBytes, 40, uniqueCodeBytes, 0, 6)

        aUniqueCode = uniqueCodeBytes

        ' Plain text: user ID (8), long ID (20), password (12), each padded.

        StringResult = Encoding.ASCII.GetString(StringBytes)

        ' The text fields sit at fixed offsets: 0 to 7, 8 to 27 and 28 to 39. Replace strips every
        ' occurrence of the decoded padding string, including any inside a value.
        aUserID = StringResult.Substring(0, 8)
        aUserID = aUserID.Replace(PayloadStrings.DecodeStringAt1114Len2(), "")
        aLongID = StringResult.Substring(8, 20)
        aLongID = aLongID.Replace(PayloadStrings.DecodeStringAt1114Len2(), "")

        ' StringBytes holds exactly 40 bytes, so the remainder from offset 28 is the 12-character
        ' password field.
        Dim passwordText As String = StringResult.Substring(28)
        aPassword = passwordText.Replace(PayloadStrings.DecodeStringAt1114Len2(), "")
    End Sub

End Class
