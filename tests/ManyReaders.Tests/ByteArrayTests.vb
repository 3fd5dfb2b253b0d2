Imports Ralvaria.Utilities

' ByteArray as a caller fills and reads it.
Public Class ByteArrayTests
    <Fact>
    Public Sub FilledBufferGivesItsValueInBothOrders()
        Dim ab As Byte() = {&H41, &H42}
        Dim big As New ByteArray(ab, 0, 0, ByteArray.ENDIAN.BIG)
        Assert.Equal(&H4142L, big.IntValue)
        Assert.Equal(&H4241L, New ByteArray(ab, 0, 0, ByteArray.ENDIAN.LITTLE).IntValue)
    End Sub

    <Fact>
    Public Sub IntValueIsKeptForOneTwoAndFourBytesOnly()
        Assert.Equal(&HFEL, New ByteArray({&HFE}, 0, 0, ByteArray.ENDIAN.LITTLE).IntValue)
        Assert.Equal(&H1020304L, New ByteArray({1, 2, 3, 4}, 0, 0, ByteArray.ENDIAN.BIG).IntValue)
        Assert.Equal(&HFF030201L, New ByteArray({1, 2, 3, &HFF}, 0, 0, ByteArray.ENDIAN.LITTLE).IntValue)
        Assert.Equal(-1L, New ByteArray({1, 2, 3}).IntValue)
    End Sub

    <Fact>
    Public Sub FillTakesAWindowAndRejectsOneLongerThanTheBuffer()
        Dim ba As New ByteArray({0, 0}, 0, 0, ByteArray.ENDIAN.BIG)
        ba.Fill({9, 1, 2, 3}, 1, 2, ByteArray.ENDIAN.BIG)
        Assert.Equal(&H102L, ba.IntValue)
        Assert.Equal(2, ba.FilledTo)
        Assert.Throws(Of Exception)(Sub() ba.Fill({1, 2, 3}, 0, 3))
    End Sub
End Class
