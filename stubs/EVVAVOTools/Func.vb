' Stand-in for the library of the licensed application, which is not available here. Its local
' licence check always refuses.

Public Module Func
    Public Function LocalLicenseCheck(ByVal aApplicationId As UShort, ByVal aVersion As Short) As Boolean
        Return False
    End Function
End Module
