Imports Ralvaria.Encryption

' cCRC over a message with room for its CRC, and DeviceManagement's hashes.
Public Class CrcAndDeviceTests
    <Fact>
    Public Sub InsertedCrcIsCheckedAndReturned()
        ' "123456789" has the CRC-16 (init FFFF, reflected, no final XOR) 6F91.
        Dim msg As Byte() = Text.Encoding.ASCII.GetBytes("123456789" & ChrW(0) & ChrW(0))
        ' The CRC of the first 9 bytes is written into the two bytes after them, high byte first
        ' (6F, then 91).
        cCRC.InsertCRC(msg, 9)
        Assert.Equal(New Byte() {&H6F, &H91}, msg.Skip(9).ToArray())
        ' CheckCRC recomputes over the first 9 bytes and compares with the stored pair, so
        ' changing one data byte fails it.
        Assert.True(cCRC.CheckCRC(msg, 9))
        Assert.Equal(New Byte() {&H6F, &H91}, cCRC.ReturnCRC(msg, 9))
        msg(4) = AscW("X"c)
        Assert.False(cCRC.CheckCRC(msg, 9))
    End Sub

    <Fact>
    Public Sub CheckCrcRefusesNoMessageAndAChangedCrc()
        ' A Nothing or empty message gives False instead of throwing.
        Assert.False(cCRC.CheckCRC(Nothing, 0))
        Assert.False(cCRC.CheckCRC(New Byte() {}, 0))
        Dim msg As Byte() = {1, 2, 0, 0}
        cCRC.InsertCRC(msg, 2)
        ' Flipping one bit of the stored CRC also fails the check.
        msg(3) = msg(3) Xor 1
        Assert.False(cCRC.CheckCRC(msg, 2))
    End Sub

    <Fact>
    Public Sub GenerateHashIsBase64Md5OfTheUtf16TextWithoutSlashes()
        Dim md5 As Byte() = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.Unicode.GetBytes("Reader 1"))
        ' The expected value is built independently: MD5 of the UTF-16 bytes, Base64-encoded, with
        ' every "/" removed.
        Assert.Equal(Convert.ToBase64String(md5).Replace("/", ""), DeviceManagement.GenerateHash("Reader 1"))
    End Sub

    <Fact>
    Public Sub WithoutWmiTheDeviceIdIsTheHashOfThePrefixAlone()
        ' Mono's System.Management throws NotImplementedException; GetDeviceId swallows it.
        Assert.Equal("QJTCNNBCXAB4IOKO68WIA", DeviceManagement.GetDeviceId())
        ' getCPU_ID does not catch the exception itself.
        Assert.Throws(Of NotImplementedException)(Function() DeviceManagement.getCPU_ID())
    End Sub
End Class
