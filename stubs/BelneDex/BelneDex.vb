' Stand-in for BelneDex, the maker's common library, which is not available here. It holds only
' the members that 003_AppCrypto calls, each doing its work for real.

Public Module BytesTools
    ''' <summary>
    ''' Copies all of aSource into aTarget from aIndex on and moves aIndex past the copied bytes, so
    ''' consecutive calls lay the parts one after another.
    ''' </summary>
    Public Sub ArrayCopy(ByVal aSource As Byte(), ByVal aTarget As Byte(), ByRef aIndex As Integer)
        Array.Copy(aSource, 0, aTarget, aIndex, aSource.Length)
        aIndex += aSource.Length
    End Sub
End Module

Namespace Enums
    Public Enum LicenseFormEnum As Byte
        Agency = 1
    End Enum

    Public Enum TransferEnum As Byte
        None = 0
    End Enum
End Namespace

Namespace ServerIfCommon
    Public Class BDLicenseInfo
        Public ApplicationID As UShort
        Public ApplicationName As String
        Public ApplicationVersion As Short
        Public ApplicationRevision As Short
        Public EndDate As Date
        Public LicenseForm As Byte
        Public TransmitFlag As Byte
        Public UsingLicenseID As Integer
        Public Options As New List(Of [Option])
    End Class

    Public Class [Option]
        Public OptionID As Byte
        Public OptionName As String
        Public Usable As Boolean
    End Class
End Namespace

Namespace CommonLibrary
    Public Module Validation
        Public Function IsNumeric(ByVal aValue As String) As Boolean
            Return Microsoft.VisualBasic.IsNumeric(aValue)
        End Function
    End Module
End Namespace
