''' <summary>
''' Where the library keeps its data: the root key under HKEY_CURRENT_USER.
''' </summary>
Friend Module AppInfo
    Friend m As String = NameOf(AppInfo) & PayloadStrings.DecodeStringAt144Len2() & NameOf(m)
End Module
