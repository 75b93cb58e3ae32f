''' <summary>
''' Tests RegistryCipher by round trips where one instance encrypts and a fresh one decrypts. The
''' key is either generated and kept under Root in the registry, or fixed by Cipher(). Other tests
''' check the exception when no key source is set, NormalizeHex's messages, and how SplitPayload
''' cuts a LicenseManager block apart or clears its outputs.
''' </summary>
Public Class RegistryCipherTests
    Inherits StoreTestBase

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    Public Sub GeneratedKeyIsKeptUnderTheRegistryKeyAndDecrypts(provider As Integer)
        ' Writer and reader share only Root, so the reader can decrypt only by finding the key the
        ' writer generated and stored there.
        Dim writer As New RegistryCipher(provider) With {.RegistryKey = Root}
        Dim sealedText As String = writer.EncryptText("secret text")
        Dim reader As New RegistryCipher(provider) With {.RegistryKey = Root}
        Assert.Equal("secret text", reader.DecryptText(sealedText))
    End Sub

    <Fact>
    Public Sub GivenKeyRoundTripsBytesAndBlockFormattedText()
        Dim data As Byte() = {0, 1, 2, 250, 255}
        ' Five bytes fit in one 8-byte TripleDES block, and the 64-byte array below fills eight,
        ' so both a short and a multi-block input are covered.
        Assert.Equal(data, Cipher().DecryptToBytes(Cipher().EncryptBytes(data)))
        Dim longData As Byte() = Enumerable.Range(0, 64).Select(Function(i) CByte(i)).ToArray()
        Assert.Equal(longData, Cipher().DecryptToBytes(Cipher().EncryptBytes(longData)))
        Dim hex As String = Cipher().EncryptText("abc")
        Assert.Equal("abc", Cipher().DecryptText(RegistryCipher.FormatBlocks(hex)))
    End Sub

    <Fact>
    Public Sub WithoutKeyOrRegistryKeyEncryptingThrows()
        Assert.Throws(Of ApplicationException)(Function() New RegistryCipher(RegistryCipher.CryptoConfigEnum.DES).EncryptText("x"))
    End Sub

    <Fact>
    Public Sub NormalizeHexNamesEachBrokenRule()
        Assert.Equal("01234567-89ABCDEF", RegistryCipher.FormatBlocks("0123456789ABCDEF"))
        ' An empty result means no rule is broken. Each malformed input below returns its own
        ' message: a dash at the wrong place, 15 characters, and a non-hex character.
        Assert.Equal("", RegistryCipher.NormalizeHex("01234567-89ABCDEF"))
        Assert.Equal(PayloadStrings.DecodeStringAt750Len38(), RegistryCipher.NormalizeHex("0123-456789ABCDEF"))
        Assert.Equal(PayloadStrings.DecodeStringAt1036Len40(), RegistryCipher.NormalizeHex("0123456789ABCDE"))
        Assert.Equal(PayloadStrings.DecodeStringAt616Len86(), RegistryCipher.NormalizeHex("0123456G"))
    End Sub

    <Fact>
    Public Sub SplitPayloadReadsTheBlockLayoutAndStripsThePadding()
        Dim manager As New LicenseManager(CipherIv, CipherKey)
        Dim block As Byte() = manager.BuildLicenseBlock("AB", "LONG", "123456789012345", New Byte() {1, 2, 3, 4, 5, 6})
        Assert.Equal(46, block.Length)
        Dim id As String = Nothing, longId As String = Nothing, password As String = Nothing, code As Byte() = Nothing
        Cipher().SplitPayload(Cipher().EncryptBytes(block), id, longId, password, code)
        Assert.Equal("AB", id)
        Assert.Equal("LONG", longId)
        ' The 15-character password comes back as its first 12, and the other fields come back
        ' without their padding.
        Assert.Equal("123456789012", password)
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6}, code)
    End Sub

    <Fact>
    Public Sub SplitPayloadOfUndecryptableTextLeavesEverythingEmpty()
        ' The outputs start non-empty to show that a failed decryption overwrites them rather than
        ' leaving them as they were.
        Dim id As String = "x", longId As String = "x", password As String = "x", code As Byte() = {1}
        Cipher().SplitPayload("00FF", id, longId, password, code)
        Assert.Equal("", id & longId & password)
        Assert.Null(code)
    End Sub
End Class
