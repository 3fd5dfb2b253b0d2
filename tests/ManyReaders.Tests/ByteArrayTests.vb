Imports Ralvaria.Utilities

' ByteArray as a caller fills and reads it.
Public Class ByteArrayTests
    <Fact>
    Public Sub FilledBufferGivesItsViewsAndValueInBothOrders()
        Dim ab As Byte() = {&H41, &H42}
        Dim big As New ByteArray(ab, 0, 0, ByteArray.ENDIAN.BIG)
        ' Passing True to HexString separates the bytes with spaces. AscString reads each byte as
        ' a character, so 41 42 gives "AB".
        Assert.Equal("41 42", big.HexString(True))
        Assert.Equal("AB", big.AscString())
        ' The same two bytes give 0x4142 in big-endian and 0x4241 in little-endian.
        Assert.Equal(&H4142L, big.IntValue)
        Assert.Equal(&H4241L, New ByteArray(ab, 0, 0, ByteArray.ENDIAN.LITTLE).IntValue)
    End Sub

    <Fact>
    Public Sub IntValueIsKeptForOneTwoAndFourBytesOnly()
        Assert.Equal(&HFEL, New ByteArray({&HFE}, 0, 0, ByteArray.ENDIAN.LITTLE).IntValue)
        Assert.Equal(&H1020304L, New ByteArray({1, 2, 3, 4}, 0, 0, ByteArray.ENDIAN.BIG).IntValue)
        ' Bytes 01 02 03 FF read little-endian give FF030201. The result is a Long, so it stays
        ' positive rather than being sign-extended.
        Assert.Equal(&HFF030201L, New ByteArray({1, 2, 3, &HFF}, 0, 0, ByteArray.ENDIAN.LITTLE).IntValue)
        ' A length of 3 has no integer width, so IntValue gives -1.
        Assert.Equal(-1L, New ByteArray({1, 2, 3}).IntValue)
    End Sub

    <Fact>
    Public Sub ViewsPadClipAndMarkOutOfRangeStarts()
        Dim ba As New ByteArray({&HA, &HFF, &H30, &H31})
        ' The last argument is a count. It is cut at the end of the buffer, so 99 from offset 2
        ' gives just the last two bytes.
        Assert.Equal("0AFF", ba.HexString(False, 0, 2))
        Assert.Equal("3031", ba.HexString(False, 2, 99))
        ' A start past the end gives "" from HexString but the "--No Data--" marker from
        ' AscString.
        Assert.Equal("", ba.HexString(False, 9, 1))
        Assert.Equal("01", ba.AscString(2, 99))
        Assert.Equal("--No Data--", ba.AscString(9, 1))
    End Sub

    <Fact>
    Public Sub FillTakesAWindowAndRejectsOneLongerThanTheBuffer()
        Dim ba As New ByteArray({0, 0}, 0, 0, ByteArray.ENDIAN.BIG)
        ' Only the window is copied: offset 1, length 2 of {9, 1, 2, 3} puts 01 02 into the
        ' buffer, so IntValue is 0x102 and FilledTo is 2.
        ba.Fill({9, 1, 2, 3}, 1, 2, ByteArray.ENDIAN.BIG)
        Assert.Equal(&H102L, ba.IntValue)
        Assert.Equal(2, ba.FilledTo)
        ' Three bytes do not fit the two-byte buffer, so Fill throws.
        Assert.Throws(Of Exception)(Sub() ba.Fill({1, 2, 3}, 0, 3))
    End Sub
End Class
