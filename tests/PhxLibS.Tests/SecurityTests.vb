Imports System.Text
Imports PhxLibS
Imports Xunit

''' <summary>
''' Tests in one xUnit collection never run in parallel with each other, so these run one at a time
''' alongside every other Agency-collection class.
''' </summary>
<Collection("Agency")>
Public Class SecurityTests

    <Fact>
    Public Sub KeyCodeDecodesItsOwnKeyAndRefusesABadChecksum()
        Dim clsKey As New CKeyCode
        clsKey.KeyType = CKeyCode.enumKeyCodeTypes.kycdLICKEY
        clsKey.ServerID = "123456789"
        clsKey.ServerCode = "121526"
        clsKey.SlotNumber = 42
        clsKey.FunctionFlags = CKeyCode.enumKeyCodeFlags.kyflMobileApp
        ' Reading KeyCode encodes the type, server ID, server code, slot and flags set above into
        ' one string; a fresh object then has to recover every field from that string alone.
        Dim sKey As String = clsKey.KeyCode

        Dim clsRead As New CKeyCode
        clsRead.KeyCode = sKey
        Assert.Equal(CKeyCode.enumKeyCodeTypes.kycdLICKEY, clsRead.KeyType)
        Assert.Equal("123456789", clsRead.ServerID)
        Assert.Equal("121526", clsRead.ServerCode)
        Assert.Equal(42L, clsRead.SlotNumber)
        Assert.Equal(CKeyCode.enumKeyCodeFlags.kyflMobileApp, clsRead.FunctionFlags)

        ' One changed character in the last segment breaks that segment's checksum.
        clsRead = New CKeyCode
        ' The first 22 characters are kept and one character is appended that always differs from
        ' the old last one: "2" when it ended in "1", "1" otherwise.
        clsRead.KeyCode = sKey.Substring(0, 22) & If(sKey.EndsWith("1"), "2", "1")
        ' A checksum failure raises no exception; the decoder just leaves KeyType at
        ' kycdNotSpecified.
        Assert.Equal(CKeyCode.enumKeyCodeTypes.kycdNotSpecified, clsRead.KeyType)
    End Sub

    <Fact>
    Public Sub EncodingRoundTripsCipherAndCompressionAndHashes()
        Dim clsEncoder As New CEncoding
        Assert.False(clsEncoder.CanEncrypt)
        clsEncoder.InitKey("65538")
        Dim bytaPlain() As Byte = Encoding.ASCII.GetBytes(New String("A"c, 300) & "L3")
        Dim bytaData() As Byte = CType(bytaPlain.Clone(), Byte())

        ' EncryptData works in place, keeps the length and leaves bytes before offset 2 untouched;
        ' the next asserts check this on bytes 1 and 2.
        clsEncoder.EncryptData(bytaData, 2)
        Assert.Equal(bytaPlain.Length, bytaData.Length)
        Assert.Equal(bytaPlain(1), bytaData(1))
        Assert.NotEqual(bytaPlain(2), bytaData(2))
        clsEncoder.DecryptData(bytaData, 2)
        Assert.Equal(bytaPlain, bytaData)

        Dim lSize As Long
        ' The 300 repeated A's make the data compressible, so lSize must come back below the
        ' 302-byte input; bytaData then holds the compressed form.
        clsEncoder.CompressData(bytaData, lSize)
        Assert.True(lSize < bytaPlain.Length)
        Assert.Equal(CLng(bytaPlain.Length), clsEncoder.UncompressData(bytaData, bytaPlain.Length, 0))
        Assert.Equal(bytaPlain, bytaData)

        ' CRC32 must give the standard CRC-32 result for the ASCII digits 1 to 9, and
        ' MD5HashString must give the digest as lowercase hex.
        Assert.Equal(&HCBF43926, clsEncoder.CRC32(Encoding.ASCII.GetBytes("123456789"), 0, 0))
        Assert.Equal("e10adc3949ba59abbe56e057f20f883e", clsEncoder.MD5HashString("123456"))
    End Sub

    <Fact>
    Public Sub EncryptionDecodesAKeyedValueAndRefusesABadChecksum()
        Dim clsEncryption As New CEncryption
        Assert.Equal("PHX", clsEncryption.Decode(CEncryption.enumDecodeMethod.dcry_KeySupplied, "05F5F7F474", 7))
        Assert.Null(clsEncryption.Decode(CEncryption.enumDecodeMethod.dcry_KeySupplied, "05F5F6F474", 7))
    End Sub

    <Fact>
    Public Sub SecuredDatabaseReadsTheCredentialFile()
        Assert.Equal("Data Source=127.0.0.1;Initial Catalog=AGY;UID=ZZZuser;PWD=Secret#1", _
            CDBSecure.GetSecuredDatabase("127.0.0.1", "AGY").GetConnectionInfo())
        Assert.Throws(Of ApplicationException)(Function() CDBSecure.GetSecuredDatabase("127.0.0.1", "NONE"))
    End Sub

End Class
