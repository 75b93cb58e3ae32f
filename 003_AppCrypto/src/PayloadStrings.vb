''' <summary>
''' The library's own strings. None is decoded here: a member returns the value that an API, a
''' format or the code itself dictates (a member name reached through CallByName, a provider name, a
''' separator, a format pattern, a hex digit bound, a pad) and otherwise its own name as a neutral
''' placeholder (messages, captions, registry value and key names).
''' </summary>
Friend Module PayloadStrings

    ''' <summary>
    ''' The digit zero; with "9" and "A" to "F" below, it bounds the ranges of hex digit characters.
    ''' </summary>
    Friend Function DecodeStringAt32Len2() As String
        Return "0"
    End Function

    ''' <summary>
    ''' The separator that AppInfo.m puts between the two parts of the root key path, and that the
    ''' key-path members below add.
    ''' </summary>
    Friend Function DecodeStringAt144Len2() As String
        Return "\"
    End Function

    ''' <summary>
    ''' A format string with one slot, {0}, after its own name; the other members ending in " {0}"
    ''' work the same way.
    ''' </summary>
    Friend Function DecodeStringAt146Len30() As String
        Return NameOf(DecodeStringAt146Len30) & " {0}"
    End Function

    ''' <summary>
    ''' "Key", the name of SymmetricAlgorithm's key property.
    ''' </summary>
    Friend Function DecodeStringAt162Len6() As String
        Return NameOf(System.Security.Cryptography.SymmetricAlgorithm.Key)
    End Function

    ''' <summary>
    ''' A single dash.
    ''' </summary>
    Friend Function DecodeStringAt202Len2() As String
        Return "-"
    End Function

    Friend Function DecodeStringAt210Len2() As String
        Return "9"
    End Function

    Friend Function DecodeStringAt228Len2() As String
        Return "A"
    End Function

    ''' <summary>
    ''' A single comma.
    ''' </summary>
    Friend Function DecodeStringAt394Len2() As String
        Return ","
    End Function

    Friend Function DecodeStringAt396Len36() As String
        Return NameOf(DecodeStringAt396Len36) & " {0}"
    End Function

    Friend Function DecodeStringAt432Len28() As String
        Return NameOf(DecodeStringAt432Len28)
    End Function

    ''' <summary>
    ''' The line end of the running platform, so its length depends on where the library runs.
    ''' </summary>
    Friend Function DecodeStringAt456Len4() As String
        Return Environment.NewLine
    End Function

    Friend Function DecodeStringAt460Len20() As String
        Return NameOf(DecodeStringAt460Len20) & " {0}"
    End Function

    Friend Function DecodeStringAt460Len8() As String
        Return NameOf(DecodeStringAt460Len8)
    End Function

    ''' <summary>
    ''' "TripleDES", the name of an algorithm class in System.Security.Cryptography; DES, RC2 and
    ''' Rijndael below follow the same pattern.
    ''' </summary>
    Friend Function DecodeStringAt480Len18() As String
        Return NameOf(System.Security.Cryptography.TripleDES)
    End Function

    Friend Function DecodeStringAt492Len6() As String
        Return NameOf(System.Security.Cryptography.DES)
    End Function

    Friend Function DecodeStringAt498Len6() As String
        Return NameOf(DecodeStringAt498Len6)
    End Function

    Friend Function DecodeStringAt532Len40() As String
        Return NameOf(DecodeStringAt532Len40)
    End Function

    Friend Function DecodeStringAt616Len86() As String
        Return NameOf(DecodeStringAt616Len86)
    End Function

    Friend Function DecodeStringAt702Len6() As String
        Return NameOf(System.Security.Cryptography.RC2)
    End Function

    Friend Function DecodeStringAt702Len48() As String
        Return NameOf(DecodeStringAt702Len48)
    End Function

    Friend Function DecodeStringAt750Len38() As String
        Return NameOf(DecodeStringAt750Len38)
    End Function

    Friend Function DecodeStringAt822Len4() As String
        Return NameOf(DecodeStringAt822Len4)
    End Function

    Friend Function DecodeStringAt866Len2() As String
        Return "F"
    End Function

    Friend Function DecodeStringAt868Len48() As String
        Return NameOf(DecodeStringAt868Len48) & " {0}"
    End Function

    Friend Function DecodeStringAt916Len42() As String
        Return NameOf(DecodeStringAt916Len42) & " {0}"
    End Function

    Friend Function DecodeStringAt942Len8() As String
        Return NameOf(DecodeStringAt942Len8)
    End Function

    ''' <summary>
    ''' A format string with three slots, ending in the platform line end from
    ''' DecodeStringAt456Len4.
    ''' </summary>
    Friend Function DecodeStringAt958Len30() As String
        Return NameOf(DecodeStringAt958Len30) & " {0} {1} {2}" & DecodeStringAt456Len4()
    End Function

    Friend Function DecodeStringAt988Len26() As String
        Return NameOf(DecodeStringAt988Len26)
    End Function

    Friend Function DecodeStringAt1036Len40() As String
        Return NameOf(DecodeStringAt1036Len40)
    End Function

    ''' <summary>
    ''' A single space, repeated by the padding members below.
    ''' </summary>
    Friend Function DecodeStringAt1114Len2() As String
        Return " "
    End Function

    Friend Function DecodeStringAt1116Len32() As String
        Return NameOf(DecodeStringAt1116Len32) & " {0}"
    End Function

    Friend Function DecodeStringAt1178Len22() As String
        ' "GenerateKey", the name of a SymmetricAlgorithm method, as are CreateDecryptor,
        ' GenerateIV and CreateEncryptor below.
        Return NameOf(System.Security.Cryptography.SymmetricAlgorithm.GenerateKey)
    End Function

    Friend Function DecodeStringAt1274Len24() As String
        Return NameOf(DecodeStringAt1274Len24)
    End Function

    ''' <summary>
    ''' A key-path segment that starts with the separator, so it can be appended directly to a
    ''' parent path.
    ''' </summary>
    Friend Function DecodeStringAt1338Len14() As String
        Return DecodeStringAt144Len2() & NameOf(DecodeStringAt1338Len14)
    End Function

    Friend Function DecodeStringAt1482Len24() As String
        Return NameOf(DecodeStringAt1482Len24)
    End Function

    Friend Function DecodeStringAt1506Len38() As String
        Return NameOf(DecodeStringAt1506Len38) & " {0}"
    End Function

    ''' <summary>
    ''' Joins two values with a comma, with no spaces around it.
    ''' </summary>
    Friend Function DecodeStringAt1544Len14() As String
        Return "{0},{1}"
    End Function

    Friend Function DecodeStringAt1568Len16() As String
        Return DecodeStringAt144Len2() & NameOf(DecodeStringAt1568Len16)
    End Function

    Friend Function DecodeStringAt1584Len4() As String
        ' "IV", the name of SymmetricAlgorithm's initialization vector property.
        Return NameOf(System.Security.Cryptography.SymmetricAlgorithm.IV)
    End Function

    Friend Function DecodeStringAt1588Len22() As String
        Return NameOf(DecodeStringAt1588Len22)
    End Function

    Friend Function DecodeStringAt1610Len22() As String
        Return NameOf(DecodeStringAt1610Len22)
    End Function

    Friend Function DecodeStringAt1632Len80() As String
        Return NameOf(DecodeStringAt1632Len80)
    End Function

    ''' <summary>
    ''' Twelve spaces, built from DecodeStringAt1114Len2.
    ''' </summary>
    Friend Function DecodeStringAt1712Len28() As String
        Return StrDup(12, DecodeStringAt1114Len2())
    End Function

    Friend Function DecodeStringAt1804Len30() As String
        Return NameOf(DecodeStringAt1804Len30)
    End Function

    Friend Function DecodeStringAt1834Len16() As String
        ' The same segment as DecodeStringAt1338Len14 with a trailing separator, ready for a child
        ' key name.
        Return DecodeStringAt1338Len14() & DecodeStringAt144Len2()
    End Function

    Friend Function DecodeStringAt1882Len26() As String
        Return NameOf(DecodeStringAt1882Len26)
    End Function

    Friend Function DecodeStringAt1908Len60() As String
        Return NameOf(DecodeStringAt1908Len60)
    End Function

    Friend Function DecodeStringAt1920Len48() As String
        Return NameOf(DecodeStringAt1920Len48)
    End Function

    Friend Function DecodeStringAt2198Len42() As String
        Return NameOf(DecodeStringAt2198Len42) & " {0}"
    End Function

    Friend Function DecodeStringAt2240Len30() As String
        Return NameOf(System.Security.Cryptography.SymmetricAlgorithm.CreateDecryptor)
    End Function

    Friend Function DecodeStringAt2270Len32() As String
        Return NameOf(DecodeStringAt2270Len32)
    End Function

    ''' <summary>
    ''' The tests use it as the registry value name under which an application's encrypted licence
    ''' block is stored.
    ''' </summary>
    Friend Function DecodeStringAt2270Len14() As String
        Return NameOf(DecodeStringAt2270Len14)
    End Function

    Friend Function DecodeStringAt2276Len26() As String
        Return NameOf(DecodeStringAt2276Len26)
    End Function

    Friend Function DecodeStringAt2330Len26() As String
        Return NameOf(DecodeStringAt2330Len26) & " {0}"
    End Function

    Friend Function DecodeStringAt2390Len26() As String
        Return NameOf(DecodeStringAt2390Len26)
    End Function

    Friend Function DecodeStringAt2494Len20() As String
        Return NameOf(System.Security.Cryptography.SymmetricAlgorithm.GenerateIV)
    End Function

    Friend Function DecodeStringAt2514Len40() As String
        Return NameOf(DecodeStringAt2514Len40) & " {0}"
    End Function

    Friend Function DecodeStringAt2640Len20() As String
        Return NameOf(DecodeStringAt2640Len20)
    End Function

    Friend Function DecodeStringAt2706Len10() As String
        Return NameOf(DecodeStringAt2706Len10)
    End Function

    Friend Function DecodeStringAt2716Len20() As String
        Return NameOf(DecodeStringAt2716Len20)
    End Function

    Friend Function DecodeStringAt2730Len6() As String
        Return NameOf(DecodeStringAt2730Len6)
    End Function

    Friend Function DecodeStringAt2736Len30() As String
        Return NameOf(System.Security.Cryptography.SymmetricAlgorithm.CreateEncryptor)
    End Function

    Friend Function DecodeStringAt2872Len14() As String
        Return NameOf(DecodeStringAt2872Len14)
    End Function

    Friend Function DecodeStringAt2940Len24() As String
        Return NameOf(DecodeStringAt2940Len24) & " {0}"
    End Function

    Friend Function DecodeStringAt2964Len16() As String
        Return NameOf(System.Security.Cryptography.Rijndael)
    End Function

    Friend Function DecodeStringAt2964Len30() As String
        Return NameOf(DecodeStringAt2964Len30)
    End Function

    Friend Function DecodeStringAt2994Len54() As String
        Return NameOf(DecodeStringAt2994Len54) & " {0}"
    End Function

    Friend Function DecodeStringAt3048Len18() As String
        ' The DecodeStringAt1568Len16 segment with a trailing separator, built the same way as
        ' DecodeStringAt1834Len16.
        Return DecodeStringAt1568Len16() & DecodeStringAt144Len2()
    End Function

    Friend Function DecodeStringAt3066Len32() As String
        Return NameOf(DecodeStringAt3066Len32)
    End Function

    Friend Function DecodeStringAt3098Len40() As String
        ' Twenty spaces, built the same way as the twelve of DecodeStringAt1712Len28.
        Return StrDup(20, DecodeStringAt1114Len2())
    End Function

    Friend Function DecodeStringAt3158Len26() As String
        Return NameOf(DecodeStringAt3158Len26)
    End Function

    Friend Function DecodeStringAt3186Len12() As String
        Return NameOf(DecodeStringAt3186Len12)
    End Function

    Friend Function DecodeStringAt3198Len40() As String
        Return NameOf(DecodeStringAt3198Len40)
    End Function

    Friend Function DecodeStringAt3282Len34() As String
        Return NameOf(DecodeStringAt3282Len34) & " {0}"
    End Function

    Friend Function DecodeStringAt3360Len36() As String
        Return NameOf(DecodeStringAt3360Len36) & " {0}"
    End Function

    Friend Function DecodeStringAt3414Len36() As String
        Return NameOf(DecodeStringAt3414Len36)
    End Function

End Module
