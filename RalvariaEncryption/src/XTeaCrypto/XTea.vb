Namespace XTeaCrypto
Public Class XTea
    Public Function encrypt(ByVal Data As String, ByVal key As String, Optional ByVal iLength As Integer = 0, Optional ByVal bHexKey As Boolean = False) As String

        If Data.Length = 0 Then
            Throw New ArgumentException("Data must be at least 1 character in length.")
        End If

        ''One character per UTF-8 byte, so that non-ASCII text survives and lengths count bytes
        Data = System.Text.Encoding.GetEncoding(28591).GetString(System.Text.Encoding.UTF8.GetBytes(Data))

        Dim filler As Integer = Data.Length Mod 8

        ''Fill data with zeros to length of 8 (to match encoding require of 64-bit)
        If iLength = 0 Then
            filler = 8 - (Data.Length Mod 8)
        Else

            If iLength Mod 8 <> 0 Then
                Throw New ArgumentException("Length must be divisible by 8.")
            End If

            filler = iLength - Data.Length
        End If

        Dim encodingKey() As UInt32

        If bHexKey Then
            encodingKey = FormatHexKey(key)
        Else
            encodingKey = FormatKey(key)
        End If

        If iLength <> 0 OrElse Data.Length Mod 8 <> 0 Then

            For i = 1 To filler
                Data &= Chr(0)
            Next

        End If

        Dim dataBytes As New System.Collections.ArrayList(Data.Length)

        dataBytes.AddRange(System.Text.Encoding.GetEncoding(28591).GetBytes(Data))

        Dim retStr As String = String.Empty
        Dim tmp_bytes(1) As UInt32
        Dim byte_buffer(3) As Byte
        Dim output_tmp(3) As Byte

        For current_index As Integer = 0 To Data.Length - 1 Step 8

            For i As Integer = 0 To 3
                byte_buffer(i) = CByte(dataBytes(current_index + i))
            Next

            tmp_bytes(0) = BitConverter.ToUInt32(byte_buffer, 0)

            For i As Integer = 0 To 3
                byte_buffer(i) = CByte(dataBytes(current_index + 4 + i))
            Next

            tmp_bytes(1) = BitConverter.ToUInt32(byte_buffer, 0)
            xtea_encode(tmp_bytes, encodingKey)

            output_tmp = BitConverter.GetBytes(tmp_bytes(0))
            retStr &= Ralvaria.Utilities.modByteFunctions.ByteArrayToHexString(output_tmp, False, -1L, -1L)
            output_tmp = BitConverter.GetBytes(tmp_bytes(1))
            retStr &= Ralvaria.Utilities.modByteFunctions.ByteArrayToHexString(output_tmp, False, -1L, -1L)

        Next

        Return retStr

    End Function

    Public Function decrypt(ByVal Data As String, ByVal key As String, Optional ByVal bHexKey As Boolean = False) As String

        Dim decodingKey() As UInt32

        If bHexKey Then
            decodingKey = FormatHexKey(key)
        Else
            decodingKey = FormatKey(key)
        End If

        Dim counter As Integer = 0
        Dim tmp_bytes(1) As UInt32
        Dim decodedBytes(Data.Length - 1) As Byte

        For ind As Integer = 0 To Data.Length - 1 Step 16

            Dim output_tmp(3) As Byte

            For index As Integer = 0 To 1

                output_tmp = Ralvaria.Utilities.modByteFunctions.HexStringToByteArray(Data.Substring(ind + index * 8, 8))
                tmp_bytes(index) = BitConverter.ToUInt32(output_tmp, 0)

            Next

            xtea_decode(tmp_bytes, decodingKey)

            For index As Integer = 0 To 1

                output_tmp = BitConverter.GetBytes(tmp_bytes(index))

                For byteIndex As Integer = 0 To 3
                    decodedBytes(counter) = output_tmp(byteIndex)
                    counter += 1
                Next

            Next

        Next

        Dim tmpStr As String = System.Text.Encoding.UTF8.GetString(decodedBytes, 0, Data.Length)
        Dim tmpChars() As Char
        Dim intI As Integer

        intI = tmpStr.Length - 1
        tmpChars = tmpStr.ToCharArray()
        While tmpChars(intI) = " "
            intI -= 1
        End While

        tmpStr = tmpStr.Substring(0, intI + 1)
        Return tmpStr.Replace(Chr(0), "")

    End Function

    ''' <summary>
    ''' Packs the text key into the four 32-bit words that xtea_encode and xtea_decode take as a
    ''' 128-bit key, so the same text key gives the same words on both sides.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function FormatKey(ByVal key As String) As UInt32()

        ' Only keys of 1 to 16 characters are accepted; an empty key also fails here.
        If key.Length <= 0 Or key.Length > 16 Then
            Throw New ArgumentException("Key must be between 16 characters in length.")
        End If

        ' The key is padded with the character "0" to 16 characters, so "abc" becomes
        ' "abc0000000000000"; each 4-character group becomes one key word.
        key = key.PadRight(16, "0"c).Substring(0, 16)
        Dim retKey(3) As UInt32
        Dim keyCounter As Integer = 0

        For i As Integer = 0 To key.Length - 1 Step 4
            retKey(keyCounter) = ConvertStringToUint(key.Substring(i, 4))
            keyCounter += 1
        Next

        Return retKey

    End Function


    <CLSCompliant(False)> _
    Public Shared Function FormatHexKey(ByVal key As String) As UInt32()

        ' Keys of 2 to 32 characters pass; each must be a hex digit, or the conversion to bytes
        ' throws.
        If key.Length <= 1 Or key.Length > 32 Then
            Throw New ArgumentException("Key must be between 1 and 32 HEX characters in length.")
        End If

        ' The key is padded with "0" digits to 32, and each 8-digit group becomes one key word.
        key = key.PadRight(32, "0"c).Substring(0, 32)
        Dim retKey(3) As UInt32
        Dim keyCounter As Integer = 0

        For i As Integer = 0 To key.Length - 1 Step 8
            retKey(keyCounter) = ConvertHexStringToUint(key.Substring(i, 8))
            keyCounter += 1
        Next

        Return retKey

    End Function



    ''' <summary>
    ''' Runs 32 rounds over the two words v(0) and v(1) and writes the result back into the same
    ''' array the caller passed.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub xtea_encode(ByVal v() As UInt32, ByVal k() As UInt32)

        Dim y, z, sum As UInt64
        ' The arithmetic is done in UInt64, with Mod 2^32 after each step, so every word wraps the
        ' way 32-bit unsigned addition does.
        Dim delta As UInt64 = &H9E3779B9UL
        Dim rounds As UInt64 = 32

        y = v(0)
        z = v(1)
        sum = 0

        While rounds > 0

            rounds = rounds - 1
            ' This half-round picks its key word from the low two bits of sum; the half-round for
            ' z below uses bits 11 and 12 of the updated sum.
            y = y + ((((z << 4) Xor (z >> 5)) + z) Xor (sum + k(sum And 3)))

            y = y Mod &H100000000L ' 2^32

            sum = sum + delta
            sum = sum Mod &H100000000L ' 2^32

            z = z + ((((y << 4) Xor (y >> 5)) + y) Xor (sum + k((sum >> 11) And 3)))
            z = z Mod &H100000000L ' 2^32

        End While

        v(0) = y
        v(1) = z

    End Sub

    ''' <summary>
    ''' Reverses xtea_encode with the same key words, writing the plain words back into v.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub xtea_decode(ByVal v() As UInt32, ByVal k() As UInt32)

        Dim delta As UInt64 = &H9E3779B9UL
        Dim rounds As UInt64 = 32

        Dim y As Int64 = v(0)
        Dim z As Int64 = v(1)
        Dim sum As Int64 = 0

        ' The starting sum is delta times 32; its low 32 bits match the sum that encoding ends
        ' with, and each round steps it back by delta.
        sum = delta * rounds

        While rounds > 0
            rounds = rounds - 1
            ' Each round undoes one encoding round in reverse order: z first, using the larger
            ' sum, then sum, then y.
            z = z - ((((y << 4) Xor (y >> 5)) + y) Xor (sum + k((sum >> 11) And 3)))
            ' The mask keeps the sign bit and the low 32 bits, and the Xor then clears the sign
            ' bit, which leaves the value modulo 2^32. For example, -1 masks to &H80000000FFFFFFFF
            ' and then becomes &HFFFFFFFF.
            z = z And &H80000000FFFFFFFFL
            If z < 0 Then
                z = z Xor &H8000000000000000
            End If

            sum = sum - delta
            sum = sum And &H80000000FFFFFFFFL
            If sum < 0 Then
                sum = sum Xor &H8000000000000000
            End If

            y = y - ((((z << 4) Xor (z >> 5)) + z) Xor (sum + k(sum And 3)))
            y = y And &H80000000FFFFFFFFL
            If y < 0 Then
                y = y Xor &H8000000000000000
            End If
        End While

        ' After masking, y and z fit in 0 to 2^32-1, so narrowing them back to UInt32 stays in
        ' range.
        v(0) = y
        v(1) = z

    End Sub


    ''' <summary>
    ''' Reads four characters as four bytes; Convert.ToByte throws for any character above code 255.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function ConvertStringToUint(ByVal input As String) As UInt32

        If input.Length <> 4 Then
            Throw New Exception("String length must be 4 in order to be converted!")
        End If

        Dim Data(4) As Byte
        Dim tmp_char(4) As Char

        tmp_char = input.ToCharArray()
        For i As Integer = 0 To 3
            Data(i) = Convert.ToByte(tmp_char(i))
        Next


        ' BitConverter combines the bytes in machine byte order, and only the first four of the
        ' five array slots are read.
        Return BitConverter.ToUInt32(Data, 0)

    End Function


    ''' <summary>
    ''' Turns a word back into four characters, one per byte, in BitConverter byte order; this
    ''' reverses ConvertStringToUint.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function ConvertUintToString(ByVal input As UInt32) As String

        Dim Data(4) As Byte
        Dim BufferStr As New System.Text.StringBuilder

        Data = BitConverter.GetBytes(input)
        For i As Integer = 0 To 3
            BufferStr.Append(Convert.ToChar(Data(i)))
        Next

        Return BufferStr.ToString

    End Function


    <CLSCompliant(False)> _
    Public Shared Function ConvertUintToHexString(ByVal input As UInt32) As String

        Dim Data(4) As Byte
        Dim retVal As String = ""

        Data = BitConverter.GetBytes(input)
        For i As Integer = 0 To 3

            ' A byte under &H10 gets a leading zero, so 5 gives "05" and each byte always takes
            ' two digits.
            If Data(i) < &H10 Then
                retVal &= "0"
            End If

            ' Bytes come in BitConverter order, so &H01020304 gives "04030201" on a little-endian
            ' machine.
            retVal &= Hex(Data(i))

        Next

        Return retVal

    End Function


    ''' <summary>
    ''' Reverses ConvertUintToHexString: "04030201" gives the bytes 04, 03, 02, 01, which combine to
    ''' &amp;H01020304 on a little-endian machine.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function ConvertHexStringToUint(ByVal input As String) As UInt32

        Dim Data(4) As Byte
        Dim tmp_Data As String

        If input.Length <> 8 Then
            Throw New ArgumentException("Input hexadecimal number must be 8 in length.")
        End If

        For i As Integer = 0 To 7 Step 2

            tmp_Data = input.Substring(i, 2)
            Data(i \ 2) = Convert.ToByte(tmp_Data, 16)

        Next

        Return BitConverter.ToUInt32(Data, 0)

    End Function

End Class
End Namespace
