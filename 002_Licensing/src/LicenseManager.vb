Imports System.IO

''' <summary>
''' Keeps one license state per process in Shared fields. StartSession fills the session data and
''' builds keyPath. ValidateLicense then reads the dongle, loads the key file, compares the two and,
''' on a match, publishes allowedValues, displayName, expiryDate and licenseKind. IsValueAllowed and
''' the getters read those fields. StartSession must run first: it creates the clients and
''' allowedValues arrays and the path that ValidateLicense uses.
''' </summary>
Friend Class LicenseManager
#Region "'Khoa phan mem'"
    '2 const nay bien, de dung chung cho cac ham trong class
    Private Const KeyTypeCode As Short = 110
    ''' <summary>
    ''' Both readers accept a file only when the decoded version text converts to 300.
    ''' </summary>
    Private Const ExpectedVersion As Short = 300
    '1 var nay bien, de dung chung cho cac ham trong class
    Private Shared fileLicense As LicenseInfo
    ''' <summary>
    ''' Filled by ReadDongle, which sets Version, ProductName, Owner and Serial only;
    ''' ValidateLicense compares it field by field with fileLicense.
    ''' </summary>
    Private Shared dongleLicense As LicenseInfo
    ''' <summary>
    ''' Built by StartSession; ValidateLicense may extend it with the dongle product name before
    ''' loading the key file.
    ''' </summary>
    Private Shared keyPath As String
    ''' <summary>
    ''' Slot 0 is a placeholder created by StartSession, so real entries start at index 1 and loops
    ''' run from 1 to Length - 1.
    ''' </summary>
    Private Shared clients As ClientEntry()
    ''' <summary>
    ''' Upper bound of allowedValues; slot 0 is unused, so 0 means no allowed values.
    ''' </summary>
    Private Shared valueCount As Integer
    Private Shared allowedValues() As Long
    Private Shared session As SessionInfo
    Private Shared displayName As String
    Private Shared expiryDate As Date
    Private Shared licenseKind As Integer
    ''' <summary>
    ''' ReadDongle treats a zero return as success and passes any other value out through errorCode.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Genuine.dll", EntryPoint:="HaspLogin", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> Private Shared Function HaspLogin(ByVal feature As Short) As Short
    End Function
    <System.Runtime.InteropServices.DllImport("Genuine.dll", EntryPoint:="HaspLogout", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> Private Shared Function HaspLogout() As Short
    End Function
    ''' <summary>
    ''' The first array element is passed by reference, so the native side receives the start of the
    ''' 112-byte buffer that ReadDongle allocates.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Genuine.dll", EntryPoint:="HaspRead", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> Private Shared Function HaspRead(ByRef buffer As Byte) As Short
    End Function
    ''' <summary>
    ''' Called before HaspLogin on every dongle read.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Genuine.dll", EntryPoint:="SetHaspType", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> Private Shared Sub SetHaspType(ByVal haspType As Short)
    End Sub
    'Doan code nay khong sua, chi doi ben trong mot vai cho thoi, 26-07-2013
    Private Shared Function LoadKeyFile(ByVal keyFile As String) As Boolean
        ' Reads only the leading Int16 to pick a reader, then closes the file so the chosen reader
        ' can reopen it from the start. Code 100 goes to ReadLegacyKeyFile and code 110 goes to
        ' ReadKeyFile.
        Dim formatCode As Short
        Dim result As Boolean = False
        Dim info As New LicenseInfo

        ' An empty path or a missing file returns False and leaves fileLicense untouched.
        If keyFile <> "" Then
            If My.Computer.FileSystem.FileExists(keyFile) Then
                'Doan code nay khong can sua 26-07-2013
                Dim readFailed As Boolean = False
                Dim stream As FileStream = New FileStream(keyFile, FileMode.Open, FileAccess.Read)
                Dim reader As BinaryReader = New BinaryReader(stream)
                Try
                    formatCode = reader.ReadInt16
                Catch ex As Exception
                    ' A file shorter than two bytes makes ReadInt16 throw, so the load fails here
                    ' without running either reader.
                    readFailed = True
                Finally
                    reader.Close()
                    stream.Close()
                End Try
                If readFailed = False Then
                    Select Case formatCode
                        Case 100
                            If ReadLegacyKeyFile(keyFile, info) = False Then
                                GoTo LoadKeyFile_Exit
                            End If
                        Case 110
                            If ReadKeyFile(keyFile, info) = False Then
                                GoTo LoadKeyFile_Exit
                            End If
                    End Select
                    result = True

                    GoTo LoadKeyFile_Exit
                End If
            End If
        End If
        'Doan code nay khong can sua 26-07-2013
LoadKeyFile_Exit:
        ' info is published only on success; a reader that fails may already have written partial
        ' fields into info.
        If result = True Then
            fileLicense = info
        End If
        LoadKeyFile = result
    End Function
    'Doan code nay khong sua, chi doi ben trong mot vai cho thoi, 26-07-2013
    Private Shared Function ReadDongle(Optional ByVal silent As Boolean = False, Optional ByRef errorCode As Short = 0) As Boolean
        'Doan code nay khong can sua 26-07-2013
        Dim result As Boolean = False
        ' Returns True only when both login and read return 0. A nonzero login or read status goes
        ' out through errorCode. An exception leaves errorCode at 0, which ValidateLicense uses to
        ' pick its generic message.
        Try
            '' Mac dinh GenuineType = RaySentinel * HS_HASP_HL_4YEAR
            SetHaspType(1 + 10)
            '' End Mac dinh GIENUINETYPE = RaySentinel * HS_HASP_HL_4YEAR

            Dim loginStatus As Short = HaspLogin(-32767)
            Dim buffer() As Byte
            If loginStatus = 0 Then
                ' Indexes 0 to 111 give 112 bytes, enough for the offsets parsed below, which end
                ' at byte 63.
                ReDim buffer(111)
            Else
                errorCode = loginStatus
                ' On a failed login the read and the logout are both skipped.
                GoTo ReadDongle_Exit
            End If

            Dim readStatus As Short = HaspRead(buffer(0))
            If readStatus = 0 Then
                'doc du lieu ok, hasp tra ve 0
                dongleLicense.Version = System.BitConverter.ToInt16(buffer, 0)
                dongleLicense.ProductName = Trim(System.Text.Encoding.Default.GetString(buffer, 2, 8))
                dongleLicense.Owner = Trim(System.Text.Encoding.Default.GetString(buffer, 10, 50))
                dongleLicense.Serial = System.BitConverter.ToInt32(buffer, 60)
                result = True
            Else
                errorCode = readStatus
            End If
            HaspLogout()
        Catch ex As Exception
            ' silent only suppresses the message box; session.Title comes from StartSession.
            If silent = False Then
                System.Windows.Forms.MessageBox.Show(ex.Message.ToString, session.Title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            End If
            result = False
        End Try
        'Doan code nay khong can sua 26-07-2013
ReadDongle_Exit:
        ReadDongle = result
    End Function
    'Doan code nay khong sua, chi doi ben trong mot vai cho thoi, 26-07-2013
    Private Shared Function ReadLegacyKeyFile(ByVal keyFile As String, ByRef info As LicenseInfo) As Boolean
        ' Header: a marker Int16, then one Int16 per section giving that section's upper bound, a
        ' count of value sections with one bound each, then the date and edition bounds. The
        ' encoded payload fills the rest of the file.
        Dim result As Boolean = False
        'Doan code nay khong can sua 26-07-2013
        Dim legacyMarker As Integer = 100
        Dim header As LicenseHeader
        Dim sections As New RawLicenseSections
        Dim sectionSize As Short = 0
        Dim content() As Byte = Nothing
        Dim decoded() As Byte = Nothing
        Dim dataIndex As Integer
        Dim sectionIndex As Integer
        Dim index As Integer
        Dim failed As Boolean = False
        Dim stream As FileStream = New FileStream(keyFile, FileMode.Open, FileAccess.Read)
        Dim reader As BinaryReader = New BinaryReader(stream)
        Try
            header.Marker = reader.ReadInt16

            sectionSize = reader.ReadInt16
            ' ReDim x(n) creates n + 1 elements, so a stored 3 yields a 4-byte section.
            ReDim sections.KeyBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim sections.NameBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim sections.OwnerBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim sections.SerialBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim sections.FlagBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim sections.ValueSections(sectionSize)
            ' ValueSections(n) has n + 1 slots; slot 0 is skipped, so exactly n value sections are
            ' read, into slots 1 to n.
            For index = 1 To sections.ValueSections.Length - 1
                sectionSize = reader.ReadInt16
                ReDim sections.ValueSections(index).Data(sectionSize)
            Next
            sectionSize = reader.ReadInt16
            ReDim sections.DateBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim sections.EditionBytes(sectionSize)

            ' The array is sized to the remaining bytes plus 2, but ReadBytes stops at the end of
            ' the stream. With 21 bytes left, ReadBytes(22) returns 21, and that array replaces
            ' content.
            ReDim content(stream.Length - stream.Position + 1)
            content = reader.ReadBytes(content.Length - 1)
        Catch ex As Exception
            failed = True
        Finally
            reader.Close()
            stream.Close()
        End Try
        'Doan code nay khong can sua 26-07-2013
        If failed = False Then
            If header.Marker = legacyMarker Then
                ' Keeps every second byte counting back from the last but one, in reverse order.
                ' For 21 payload bytes, (20 / 2 - 1) gives upper bound 9, and content indexes 19,
                ' 17, …, 1 fill decoded 0 to 9.
                ReDim decoded(CInt((content.Length - 1) / 2 - 1))
                index = 0
                For dataIndex = UBound(content) - 1 To 0 Step -2
                    decoded(index) = content(dataIndex)
                    index = index + 1
                Next

                Try
                    dataIndex = 0
                    ' Sections are taken from decoded in header order. If the header asks for more
                    ' bytes than decoded holds, the index throws and the read fails.
                    For index = 0 To UBound(sections.KeyBytes)
                        sections.KeyBytes(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next
                    For index = 0 To UBound(sections.NameBytes)
                        sections.NameBytes(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next
                    For index = 0 To UBound(sections.OwnerBytes)
                        sections.OwnerBytes(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next
                    For index = 0 To UBound(sections.SerialBytes)
                        sections.SerialBytes(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next
                    For index = 0 To UBound(sections.FlagBytes)
                        sections.FlagBytes(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next

                    For sectionIndex = 1 To UBound(sections.ValueSections)
                        For index = 0 To UBound(sections.ValueSections(sectionIndex).Data)
                            sections.ValueSections(sectionIndex).Data(index) = decoded(dataIndex)
                            dataIndex = dataIndex + 1
                        Next
                    Next

                    For index = 0 To UBound(sections.DateBytes)
                        sections.DateBytes(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next

                    For index = 0 To UBound(sections.EditionBytes)
                        sections.EditionBytes(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next
                Catch ex As Exception
                    failed = True
                End Try

                If failed = False Then
                    Try
                        ' Bytes become text in the system default code page, and each text is
                        ' converted implicitly to the Short, Integer or Date field. Text that does
                        ' not convert throws and fails the read.
                        header.Version = Trim(System.Text.Encoding.Default.GetString(sections.KeyBytes))
                        header.ProductName = Trim(System.Text.Encoding.Default.GetString(sections.NameBytes))
                        header.Owner = Trim(System.Text.Encoding.Default.GetString(sections.OwnerBytes))
                        header.Serial = (System.Text.Encoding.Default.GetString(sections.SerialBytes))
                        header.Flags = (System.Text.Encoding.Default.GetString(sections.FlagBytes))
                        ' Values gets the same upper bound as ValueSections, so its slot 0 also
                        ' stays empty.
                        ReDim header.Values(UBound(sections.ValueSections))
                        For index = 1 To UBound(sections.ValueSections)
                            header.Values(index) = (System.Text.Encoding.Default.GetString(sections.ValueSections(index).Data))
                        Next
                        header.ExpiryDate = (System.Text.Encoding.Default.GetString(sections.DateBytes))
                        header.Edition = (System.Text.Encoding.Default.GetString(sections.EditionBytes))
                    Catch ex As Exception
                        failed = True
                    End Try

                    If failed = False Then
                        ' Kind is fixed at 0 here, so legacy files make both IsStandardEdition and
                        ' IsProEdition return False.
                        If header.Version = ExpectedVersion Then
                            info.TypeCode = KeyTypeCode
                            info.Version = header.Version
                            info.ProductName = header.ProductName
                            info.Owner = header.Owner
                            info.Serial = header.Serial
                            info.Flags = header.Flags
                            info.Values = header.Values
                            info.ExpiryDate = header.ExpiryDate
                            info.Slot = header.Edition
                            info.Kind = 0

                            result = True

                            GoTo ReadLegacyKeyFile_Exit
                        End If
                    End If
                End If
            End If
        End If
        'Doan code nay khong can sua 26-07-2013
ReadLegacyKeyFile_Exit:
        ReadLegacyKeyFile = result
    End Function
    'Doan code nay khong sua, chi doi ben trong mot vai cho thoi, 26-07-2013
    Private Shared Function ReadKeyFile(ByVal keyFile As String, ByRef info As LicenseInfo) As Boolean
        ' Uses the same header and payload layout as ReadLegacyKeyFile, plus a trailing kind
        ' section. The leading Int16 goes straight into info.TypeCode and must equal KeyTypeCode.
        ' Fields are written into the ByRef info as they are parsed, even when the read later
        ' fails.
        Dim result As Boolean = False
        Dim data As New RawLicenseData
        Dim sectionSize As Short = 0
        Dim content() As Byte = Nothing
        Dim decoded() As Byte = Nothing
        Dim dataIndex As Integer
        Dim sectionIndex As Integer
        Dim index As Integer

        Dim failed As Boolean = False
        Dim stream As FileStream = New FileStream(keyFile, FileMode.Open, FileAccess.Read)
        Dim reader As BinaryReader = New BinaryReader(stream)
        Try
            info.TypeCode = reader.ReadInt16
            sectionSize = reader.ReadInt16
            ReDim data.KeyBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim data.NameBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim data.OwnerBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim data.SerialBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim data.FlagBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim data.ValueSections(sectionSize)
            For index = 1 To data.ValueSections.Length - 1
                sectionSize = reader.ReadInt16
                ReDim data.ValueSections(index).Data(sectionSize)
            Next
            sectionSize = reader.ReadInt16
            ReDim data.DateBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim data.EditionBytes(sectionSize)
            sectionSize = reader.ReadInt16
            ReDim data.KindBytes(sectionSize)

            ReDim content(stream.Length - stream.Position + 1)
            content = reader.ReadBytes(content.Length - 1)
        Catch ex As Exception
            failed = True
        Finally
            reader.Close()
            stream.Close()
        End Try
        If failed = False AndAlso info.TypeCode = KeyTypeCode Then
            ' Applies the same every-second-byte, reversed decoding as the legacy reader.
            ReDim decoded(CInt((content.Length - 1) / 2 - 1))
            index = 0
            For dataIndex = UBound(content) - 1 To 0 Step -2
                decoded(index) = content(dataIndex)
                index = index + 1
            Next


            Try
                dataIndex = 0
                For index = 0 To UBound(data.KeyBytes)
                    data.KeyBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next
                For index = 0 To UBound(data.NameBytes)
                    data.NameBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next
                For index = 0 To UBound(data.OwnerBytes)
                    data.OwnerBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next
                For index = 0 To UBound(data.SerialBytes)
                    data.SerialBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next
                For index = 0 To UBound(data.FlagBytes)
                    data.FlagBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next

                For sectionIndex = 1 To UBound(data.ValueSections)
                    For index = 0 To UBound(data.ValueSections(sectionIndex).Data)
                        data.ValueSections(sectionIndex).Data(index) = decoded(dataIndex)
                        dataIndex = dataIndex + 1
                    Next
                Next

                For index = 0 To UBound(data.DateBytes)
                    data.DateBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next

                For index = 0 To UBound(data.EditionBytes)
                    data.EditionBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next

                ' The kind section is the last in the payload; its bytes must be text that CShort
                ' can convert.
                For index = 0 To UBound(data.KindBytes)
                    data.KindBytes(index) = decoded(dataIndex)
                    dataIndex = dataIndex + 1
                Next
            Catch ex As Exception
                failed = True
            End Try

            If failed = False Then
                Try
                    info.Version = Trim(System.Text.Encoding.Default.GetString(data.KeyBytes))
                    info.ProductName = Trim(System.Text.Encoding.Default.GetString(data.NameBytes))
                    info.Owner = Trim(System.Text.Encoding.Default.GetString(data.OwnerBytes))
                    info.Serial = (System.Text.Encoding.Default.GetString(data.SerialBytes))
                    info.Flags = (System.Text.Encoding.Default.GetString(data.FlagBytes))
                    ReDim info.Values(UBound(data.ValueSections))
                    For index = 1 To UBound(data.ValueSections)
                        info.Values(index) = (System.Text.Encoding.Default.GetString(data.ValueSections(index).Data))
                    Next
                    info.ExpiryDate = (System.Text.Encoding.Default.GetString(data.DateBytes))
                    info.Slot = (System.Text.Encoding.Default.GetString(data.EditionBytes))
                    ' The kind value later drives IsStandardEdition (2) and IsProEdition (4).
                    info.Kind = CShort(System.Text.Encoding.Default.GetString(data.KindBytes))
                Catch ex As Exception
                    failed = True
                End Try

                If failed = False Then
                    ' Both the type code and the version must match; otherwise the result stays
                    ' False.
                    If info.Version = ExpectedVersion Then
                        result = True
                        GoTo ReadKeyFile_Exit
                    End If
                End If
            End If
        End If
ReadKeyFile_Exit:
        ReadKeyFile = result
    End Function
    ''' <summary>
    ''' Always returns True. It resets the shared client list and allowed values, so it must precede
    ''' RegisterClient and ValidateLicense.
    ''' </summary>
    Friend Shared Function StartSession(ByVal clientId As Long, ByVal productName As String, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal mode As Integer, ByVal isLocal As Boolean, ByVal location As String) As Boolean
        Dim result As Boolean
        Dim success As Boolean = True

        'Doan code nay bien, de gan cho bien toan cuc
        session.ClientId = clientId
        ' The title is used in every message box caption and as the section name for the stored
        ' setting.
        session.Title = productName & LicenseTexts.Α & Format(majorVersion, "") & LicenseTexts.Β & Format(minorVersion, LicenseTexts.Γ)
        ' Major 3 and minor 5 give 305. ValidateLicense requires the key file's Flags to equal
        ' this value.
        session.Code = majorVersion * 100 + minorVersion
        session.Mode = mode
        session.IsLocal = isLocal
        session.Location = location

        'Doan code nay bien, de gan cho bien toan cuc
        keyPath = location
        ' Makes sure keyPath ends with LicenseTexts.gn before the client id and LicenseTexts.Π are
        ' appended.
        If Right(keyPath, 1) <> LicenseTexts.gn Then
            keyPath = keyPath & LicenseTexts.gn
        End If
        keyPath = keyPath & clientId & LicenseTexts.Π

        'Doan code nay khong doi, dung chung gia tri toan cuc valueCount
        valueCount = 0
        ' Leaves one unused slot, so IsValueAllowed finds nothing until ValidateLicense succeeds.
        ' Clients likewise restart with only the placeholder slot 0.
        ReDim allowedValues(valueCount)
        ReDim clients(0)
        'Doan code nay khong doi, dung chung gia tri toan cuc valueCount
        result = success
        StartSession = result
    End Function
    ''' <summary>
    ''' A duplicate key returns False and keeps the existing name. Otherwise the array grows by one:
    ''' Length 1 becomes Length 2, with the new entry at index 1.
    ''' </summary>
    Friend Shared Function RegisterClient(ByVal clientKey As Long, ByVal clientName As String) As Boolean
        Dim added As Boolean = False
        For index As Integer = 1 To clients.Length - 1
            If clients(index).ClientKey = clientKey Then
                GoTo RegisterClient_Exit
            End If
        Next
        ReDim Preserve clients(clients.Length)
        clients(clients.Length - 1).ClientKey = clientKey
        clients(clients.Length - 1).ClientName = clientName
        added = True
RegisterClient_Exit:
        RegisterClient = added
    End Function
    ''' <summary>
    ''' Order matters: ReadDongle first, because its product name can change keyPath, then
    ''' LoadKeyFile, then the cross-check. The shared license fields are published only after every
    ''' check passes.
    ''' </summary>
    Friend Shared Function ValidateLicense(Optional ByVal silent As Boolean = False) As Boolean
        Dim result As Boolean = False
        Dim matched As Boolean
        Dim errorCode As Short = 0
        'Doan code nay khong can sua, 26-07-2013
        result = False
        If Not (ReadDongle(silent, errorCode)) Then
            If silent = False Then
                ' An errorCode of 0 means the failure came from an exception, so no code is shown.
                If errorCode = 0 Then
                    MsgBox(LicenseTexts.Ζ & session.Title & LicenseTexts.Η, MsgBoxStyle.Exclamation, session.Title)
                Else
                    MsgBox(LicenseTexts.Θ & errorCode & LicenseTexts.Ι & session.Title & LicenseTexts.Η, MsgBoxStyle.Exclamation, session.Title)
                End If
            End If
            GoTo ValidateLicense_Exit
        End If

        ' Dir returns an empty string when nothing matches, so the plain keyPath is kept unless
        ' the product-suffixed file exists.
        If Dir(keyPath & LicenseTexts.Β & Trim(dongleLicense.ProductName)) <> "" Then
            keyPath = keyPath & LicenseTexts.Β & Trim(dongleLicense.ProductName)
        End If

        If Not (LoadKeyFile(keyPath)) Then
            If silent = False Then
                MsgBox(LicenseTexts.Ζ & session.Title & LicenseTexts.Κ, MsgBoxStyle.Exclamation, session.Title)
            End If
            GoTo ValidateLicense_Exit
        End If

        ' The stored setting is read here, but after a match it is replaced by session.Mode and
        ' written back.
        fileLicense.Slot = GetSetting(LicenseTexts.Λ, session.Title, LicenseTexts.Μ, LicenseTexts.Ξ)
        matched = False
        ' Every comparison must hold. Example: client id 1234, file and dongle serial 1234,
        ' matching trimmed product and owner, and file Flags 305 with session Code 305.
        If Trim(fileLicense.ProductName) = Trim(dongleLicense.ProductName) AndAlso Trim(fileLicense.Owner) = Trim(dongleLicense.Owner) Then
            If fileLicense.Serial = dongleLicense.Serial Then
                If session.ClientId = fileLicense.Serial Then
                    If session.ClientId = dongleLicense.Serial Then
                        If session.Code = fileLicense.Flags Then
                            matched = True
                        End If
                    End If
                End If
            End If
        End If
        If matched = False Then
            If silent = False Then
                MsgBox(LicenseTexts.Ζ & session.Title & LicenseTexts.Ο, MsgBoxStyle.Exclamation, session.Title)
            End If
            GoTo ValidateLicense_Exit
        End If

        fileLicense.Slot = session.Mode
        SaveSetting(LicenseTexts.Λ, session.Title, LicenseTexts.Μ, fileLicense.Slot)

        ' allowedValues mirrors fileLicense.Values from index 1, so IsValueAllowed sees the same
        ' list with slot 0 unused.
        valueCount = UBound(fileLicense.Values)
        ReDim allowedValues(valueCount)
        For index As Integer = 1 To valueCount
            allowedValues(index) = fileLicense.Values(index)
        Next

        displayName = Trim(fileLicense.Owner)
        expiryDate = fileLicense.ExpiryDate
        ' displayName, expiryDate and licenseKind change only on this success path.
        licenseKind = fileLicense.Kind

        result = True
ValidateLicense_Exit:
        ValidateLicense = result
    End Function

    ''' <summary>
    ''' Returns True whatever silent is; it checks nothing.
    ''' </summary>
    Friend Shared Function ConfirmLicense(Optional ByVal silent As Boolean = False) As Boolean
        Dim confirmed As Boolean = True
        ConfirmLicense = confirmed
    End Function
    ''' <summary>
    ''' Scans from valueCount down to 1. If nothing matches, the For loop ends with index at 0,
    ''' which gives False. With values 10, 20 and 30, a value of 20 stops at index 2; a value of 99
    ''' ends at 0.
    ''' </summary>
    Friend Shared Function IsValueAllowed(ByVal value As Integer, Optional ByVal showMessage As Boolean = False) As Boolean
        Dim allowed As Boolean
        Dim index As Integer
        For index = valueCount To 1 Step -1
            If allowedValues(index) = value Then
                Exit For
            End If
        Next
        allowed = (index > 0)
        ' The message names the client whose ClientKey equals the value, if RegisterClient added
        ' one; otherwise the generic text is shown.
        If showMessage And Not (allowed) Then
            Dim clientName As String = ""
            For index = 1 To clients.Length - 1
                If clients(index).ClientKey = value Then
                    clientName = clients(index).ClientName
                    Exit For
                End If
            Next
            If clientName = "" Then
                MessageBox.Show(LicenseTexts.Ό, session.Title,
                    Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show(LicenseTexts.Ύ & clientName & LicenseTexts.Ώ, session.Title,
                    Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            End If
        End If

        IsValueAllowed = allowed
    End Function
    ''' <summary>
    ''' Returns Nothing until ValidateLicense succeeds.
    ''' </summary>
    Friend Shared Function GetDisplayName() As String
        Dim name As String = displayName
        GetDisplayName = name
    End Function
    ''' <summary>
    ''' Returns the default Date until ValidateLicense succeeds.
    ''' </summary>
    Friend Shared Function GetExpiryDate() As Date
        GetExpiryDate = expiryDate
    End Function
    ''' <summary>
    ''' True only for kind 2, which only ReadKeyFile can produce.
    ''' </summary>
    Friend Shared Function IsStandardEdition() As Boolean
        Dim isStandard As Boolean
        If licenseKind = 2 Then
            isStandard = True
        Else
            isStandard = False
        End If
        IsStandardEdition = isStandard
    End Function
    ''' <summary>
    ''' True only for kind 4; legacy files give kind 0.
    ''' </summary>
    Friend Shared Function IsProEdition() As Boolean
        Dim isPro As Boolean
        If licenseKind = 4 Then
            isPro = True
        Else
            isPro = False
        End If
        IsProEdition = isPro
    End Function
    ''' <summary>
    ''' Intermediate result of ReadLegacyKeyFile only, copied into LicenseInfo once the version
    ''' matches.
    ''' </summary>
    Friend Structure LicenseHeader
        Friend Marker As Short
        Friend Version As Short
        Friend ProductName As String
        Friend Owner As String
        Friend Serial As Integer
        Friend Flags As Short
        Friend Values() As Integer 'Mang ma lop, mon hoc -> co bao nhieu ma thi bao bu, its vai ma thoi
        Friend ExpiryDate As Date
        Friend Edition As Short
    End Structure

    ''' <summary>
    ''' Shared by the key file and the dongle. The dongle fills only Version, ProductName, Owner and
    ''' Serial, which are the fields ValidateLicense compares.
    ''' </summary>
    Friend Structure LicenseInfo
        Friend TypeCode As Short
        Friend Version As Short
        Friend ProductName As String
        Friend Owner As String
        Friend Serial As Integer
        Friend Flags As Short
        Friend Values() As Integer 'Mang ma lop, mon hoc -> co bao nhieu ma thi bao bu, its vai ma thoi
        Friend ExpiryDate As Date
        Friend Slot As Short
        Friend Kind As Integer
    End Structure

    ''' <summary>
    ''' Wraps a byte array so that the value sections can each have their own length.
    ''' </summary>
    Friend Structure LicenseSection
        Friend Data() As Byte
    End Structure
    Friend Structure RawLicenseSections
        Friend KeyBytes(), NameBytes(), OwnerBytes(), SerialBytes(), FlagBytes() As Byte
        Friend ValueSections() As LicenseSection
        Friend DateBytes(), EditionBytes() As Byte
    End Structure
    ''' <summary>
    ''' Same as RawLicenseSections plus KindBytes, the trailing section that only ReadKeyFile reads.
    ''' </summary>
    Friend Structure RawLicenseData
        Friend KeyBytes(), NameBytes(), OwnerBytes(), SerialBytes(), FlagBytes() As Byte
        Friend ValueSections() As LicenseSection
        Friend DateBytes(), EditionBytes(), KindBytes() As Byte
    End Structure
    ''' <summary>
    ''' Set by StartSession and read for message captions, the setting section, and the client id
    ''' and code checks.
    ''' </summary>
    Friend Structure SessionInfo 'xac dinh khi login vao
        Friend ClientId As Long
        Friend Title As String
        Friend Code As Integer
        Friend Mode As Integer
        Friend IsLocal As Boolean
        Friend Location As String
    End Structure

    ''' <summary>
    ''' Filled by RegisterClient; used only to name a client in IsValueAllowed messages.
    ''' </summary>
    Friend Structure ClientEntry 'xac dinh khi login vao
        Friend ClientKey As Long
        Friend ClientName As String
    End Structure
#End Region


End Class
