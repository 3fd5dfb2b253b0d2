Imports Ralvaria.Utilities

' cTLV.ParseSimpleTLV walking a buffer of records as a caller does.
Public Class TlvTests
    <Fact>
    Public Sub ReadsShortAndLongFormRecordsAndWhereTheNextStarts()
        ' 2 header bytes plus 2 value bytes, then 4 header bytes plus 300 value bytes: 308 in all.
        Dim buf(2 + 2 + 4 + 300 - 1) As Byte
        buf(0) = &H53 : buf(1) = 2 : buf(2) = &HAA : buf(3) = &HBB
        ' 0x82 means two length bytes follow, 0x012C = 300; the last value byte sits at 4 + 4 +
        ' 299 = 307.
        buf(4) = &H30 : buf(5) = &H82 : buf(6) = 1 : buf(7) = &H2C : buf(307) = 7
        Dim t As New cTLV, iNext As Integer
        Assert.True(cTLV.ParseSimpleTLV(buf, t, 0, iNext))
        Assert.Equal({&H53, 2, 4}, {t.Tag, t.Length, iNext})
        Assert.Equal(New Byte() {&HAA, &HBB}, t.Value)
        Assert.True(t.IsComplete)
        ' iNext is both the start and the output, as a caller walks the records.
        Assert.True(cTLV.ParseSimpleTLV(buf, t, iNext, iNext))
        Assert.Equal({&H30, 300, 308, 300}, {t.Tag, t.Length, iNext, t.Value.Length})
        Assert.Equal(7, t.Value(299))
        Assert.True(t.IsComplete)
    End Sub

    <Fact>
    Public Sub TruncatedRecordGivesTheBytesThereAndIsNotComplete()
        Dim t As New cTLV, iNext As Integer
        ' Length 5 but only 2 bytes follow; iNext is still 2 + 5 = 7, past the end.
        Assert.True(cTLV.ParseSimpleTLV({1, 5, 8, 9}, t, 0, iNext))
        Assert.Equal({5, 7}, {t.Length, iNext})
        Assert.Equal(New Byte() {8, 9}, t.Value)
        Assert.False(t.IsComplete)
    End Sub

    <Fact>
    Public Sub UnreadableRecordsGiveFalse()
        Dim t As New cTLV
        ' Five length bytes, a length of 0xFFFFFFFF, a lone tag byte and a Nothing record all give
        ' False.
        Assert.False(cTLV.ParseSimpleTLV({1, &H85, 0, 0, 0, 0, 1}, t))
        Assert.False(cTLV.ParseSimpleTLV({1, &H84, &HFF, &HFF, &HFF, &HFF}, t))
        Assert.False(cTLV.ParseSimpleTLV({1}, t))
        Assert.False(cTLV.ParseSimpleTLV({1, 0}, Nothing))
    End Sub
End Class
