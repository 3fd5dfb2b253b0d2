Imports Ralvaria.Utilities.modBaseConversions

' modBaseConversions.Conversions: integers, hex strings and bit strings at the widths they take.
Public Class BaseConversionsTests
    <Fact>
    Public Sub IntegersHexAndBitsConvertIntoEachOther()
        ' IntToBin takes its width in bits, so 42 becomes eight digits with leading zeros.
        ' HexToBin gives 8 bits per hex byte, and BinToHex reverses it.
        Assert.Equal("00101010", Conversions.IntToBin(42, 8))
        Assert.Equal("2A", Conversions.BinToHex("00101010"))
        Assert.Equal("00101010", Conversions.HexToBin("2A"))
        Assert.Equal(42, Conversions.HexToInt("2A"))
        ' This is a 7-bit string whose top bit is 0, so it reads as positive 42. Compare "101"
        ' below, whose top bit is 1.
        Assert.Equal(42, Conversions.BinToInt("0101010"))
        ' IntToHex takes its width in bytes: 2 bytes give four hex digits, so 42 becomes "002A".
        Assert.Equal("002A", Conversions.IntToHex(42, 2))
    End Sub

    <Fact>
    Public Sub SignedValuesAreTwosComplementAtTheirWidthUpTo32Bits()
        ' The string's own length is the width, so "101" is 3-bit two's complement: -4 + 0 + 1 =
        ' -3.
        Assert.Equal(-3, Conversions.BinToInt("101"))
        Assert.Equal(-1, Conversions.HexToInt("FF"))
        Assert.Equal("11111111", Conversions.IntToBin(-1, 8))
        ' -2 at a width of 2 bytes is 16-bit two's complement, which is FFFE.
        Assert.Equal("FFFE", Conversions.IntToHex(-2, 2))
        Assert.Equal(-1, Conversions.HexToInt("FFFFFFFF"))
        ' The full 32-bit width works at the edge: a lone top bit is Integer.MinValue, not an
        ' overflow.
        Assert.Equal(Integer.MinValue, Conversions.BinToInt("1" & New String("0"c, 31)))
        Assert.Equal(New String("1"c, 32), Conversions.IntToBin(-1, 32))
        Assert.Equal("1" & New String("0"c, 31), Conversions.IntToBin(Integer.MinValue, 32))
        Assert.Equal("FFFFFFFF", Conversions.IntToHex(-1, 4))
    End Sub

    <Fact>
    Public Sub UnsignedValuesKeepTheTopBit()
        Assert.Equal(New String("1"c, 32), Conversions.UIntToBin(UInteger.MaxValue, 32))
        Assert.Equal(UInteger.MaxValue, Conversions.HexToUInt("FFFFFFFF"))
        Assert.Equal(UInteger.MaxValue, Conversions.BinToUInt(New String("1"c, 32)))
        ' The unsigned Long readers go past 32 bits. Ten hex digits or forty one-bits give the
        ' same 40-bit value.
        Assert.Equal(&HFFFFFFFFFFUL, Conversions.HexToULng("FFFFFFFFFF"))
        Assert.Equal(&HFFFFFFFFFFUL, Conversions.BinToULong(New String("1"c, 40)))
        Assert.Equal("FFFFFFFF", Conversions.UIntToHex(UInteger.MaxValue, 4))
        ' UIntToInt reinterprets the bits at the given width. All 32 bits set reads back as -1,
        ' and -1 at 8 bits gives 255.
        Assert.Equal(-1, Conversions.UIntToInt(UInteger.MaxValue, 32))
        Assert.Equal(255UI, Conversions.IntToUInt(-1, 8))
    End Sub

    <Fact>
    Public Sub PartBytesArePaddedOnTheLeft()
        ' One hex digit is padded on the left to a whole byte, 0000 then 1111.
        Assert.Equal("00001111", Conversions.HexToBin("F"))
        ' Nine bits are padded on the left to 16 ("0000000100000001"), giving bytes 01 and 01.
        Assert.Equal("0101", Conversions.BinToHex("100000001"))
    End Sub

    <Fact>
    Public Sub BadBitStringsAndZeroWidthsAreRefused()
        ' A digit other than 0 or 1, or a width of zero, raises ApplicationException rather than
        ' giving a value.
        Assert.Throws(Of ApplicationException)(Function() Conversions.BinToInt("12"))
        Assert.Throws(Of ApplicationException)(Function() Conversions.IntToBin(5, 0))
    End Sub
End Class
