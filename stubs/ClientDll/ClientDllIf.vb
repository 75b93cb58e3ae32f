' Stand-in for ClientDllIf, the client of the licence-authentication server, which is not
' available here. A licence server's client cannot be rebuilt, so this one always refuses: no call
' answers success, it reports no option and no user.

Public Class ClientDllIf
    ''' <summary>Status the core call reports: not authenticated.</summary>
    Public Const NotAuthenticated As Integer = -101

    Public Property ApplicationName As String
    Public Property ApplicationID As Long
    Public Property ApplicationVersion As Integer
    Public Property ApplicationRevision As Integer
    Public Property ApplicationInstallationDir As String
    Public Property OptionExist As Boolean
    Public Property SilentOption As Boolean
    Public ReadOnly Property UserName As String = ""
    Public ReadOnly Property ExpirationDate As Date
    Public ReadOnly Property LicenseForm As Byte

    Public Function GetOptionNum() As Integer
        Return 0
    End Function

    Public Function GetOptionId(ByVal aIndex As Integer) As Long
        Throw New ArgumentOutOfRangeException(NameOf(aIndex))
    End Function

    ''' <summary>
    ''' The function number comes first, then ten texts, ten flags, nine dates, one slot that takes
    ''' a date or a number, nine numbers, ten values and a text. Slot 31 carries the status back:
    ''' the core call (1) reports NotAuthenticated; re-authentication (3), the option queries (11,
    ''' 12) and the entry registration (6) report 0, that is cancelled or not permitted.
    ''' </summary>
    Public Function CallFunction(ByVal aFunction As Integer,
            Optional ByRef t1 As String = "", Optional ByRef t2 As String = "", Optional ByRef t3 As String = "",
            Optional ByRef t4 As String = "", Optional ByRef t5 As String = "", Optional ByRef t6 As String = "",
            Optional ByRef t7 As String = "", Optional ByRef t8 As String = "", Optional ByRef t9 As String = "",
            Optional ByRef t10 As String = "",
            Optional ByRef f1 As Boolean = False, Optional ByRef f2 As Boolean = False, Optional ByRef f3 As Boolean = False,
            Optional ByRef f4 As Boolean = False, Optional ByRef f5 As Boolean = False, Optional ByRef f6 As Boolean = False,
            Optional ByRef f7 As Boolean = False, Optional ByRef f8 As Boolean = False, Optional ByRef f9 As Boolean = False,
            Optional ByRef f10 As Boolean = False,
            Optional ByRef d1 As Date = Nothing, Optional ByRef d2 As Date = Nothing, Optional ByRef d3 As Date = Nothing,
            Optional ByRef d4 As Date = Nothing, Optional ByRef d5 As Date = Nothing, Optional ByRef d6 As Date = Nothing,
            Optional ByRef d7 As Date = Nothing, Optional ByRef d8 As Date = Nothing, Optional ByRef d9 As Date = Nothing,
            Optional ByRef slot30 As Object = Nothing,
            Optional ByRef slot31 As Integer = 0, Optional ByRef n1 As Integer = 0, Optional ByRef n2 As Integer = 0,
            Optional ByRef n3 As Integer = 0, Optional ByRef n4 As Integer = 0, Optional ByRef n5 As Integer = 0,
            Optional ByRef n6 As Integer = 0, Optional ByRef n7 As Integer = 0, Optional ByRef n8 As Integer = 0,
            Optional ByRef n9 As Integer = 0,
            Optional ByRef v1 As Double = 0, Optional ByRef v2 As Double = 0, Optional ByRef v3 As Double = 0,
            Optional ByRef v4 As Double = 0, Optional ByRef v5 As Double = 0, Optional ByRef v6 As Double = 0,
            Optional ByRef v7 As Double = 0, Optional ByRef v8 As Double = 0, Optional ByRef v9 As Double = 0,
            Optional ByRef v10 As Double = 0,
            Optional ByRef t11 As String = "") As Boolean
        If aFunction = 1 Then
            slot31 = NotAuthenticated
        Else
            slot31 = 0
        End If
        Return False
    End Function
End Class
