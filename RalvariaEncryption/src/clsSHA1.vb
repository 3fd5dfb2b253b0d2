Option Explicit On
''' <summary>
''' Computes SHA-1 digests with each 32-bit word held in a Long; shifts and additions are emulated
''' through two lookup tables so bit 31 is handled by masking and Xor rather than overflow.
''' </summary>
Public Class clsSHA1

    ' Private variables
    Private m_lOnBits(30) As Long
    Private m_l2Power(30) As Long

    ' SHA1 consts
    Const BITS_TO_A_BYTE As Long = 8
    Const BYTES_TO_A_WORD As Long = 4
    Const BITS_TO_A_WORD As Long = 32


    ''' <summary>
    ''' Fills m_lOnBits(k) = 2^(k+1) - 1 and m_l2Power(k) = 2^k for k 0 to 30, per instance; the
    ''' shift helpers only index 0 to 30.
    ''' </summary>
    Public Sub New()
        m_lOnBits(0) = 1
        m_lOnBits(1) = 3
        m_lOnBits(2) = 7
        m_lOnBits(3) = 15
        m_lOnBits(4) = 31
        m_lOnBits(5) = 63
        m_lOnBits(6) = 127
        m_lOnBits(7) = 255
        m_lOnBits(8) = 511
        m_lOnBits(9) = 1023
        m_lOnBits(10) = 2047
        m_lOnBits(11) = 4095
        m_lOnBits(12) = 8191
        m_lOnBits(13) = 16383
        m_lOnBits(14) = 32767
        m_lOnBits(15) = 65535
        m_lOnBits(16) = 131071
        m_lOnBits(17) = 262143
        m_lOnBits(18) = 524287
        m_lOnBits(19) = 1048575
        m_lOnBits(20) = 2097151
        m_lOnBits(21) = 4194303
        m_lOnBits(22) = 8388607
        m_lOnBits(23) = 16777215
        m_lOnBits(24) = 33554431
        m_lOnBits(25) = 67108863
        m_lOnBits(26) = 134217727
        m_lOnBits(27) = 268435455
        m_lOnBits(28) = 536870911
        m_lOnBits(29) = 1073741823
        m_lOnBits(30) = 2147483647
        m_l2Power(0) = 1
        m_l2Power(1) = 2
        m_l2Power(2) = 4
        m_l2Power(3) = 8
        m_l2Power(4) = 16
        m_l2Power(5) = 32
        m_l2Power(6) = 64
        m_l2Power(7) = 128
        m_l2Power(8) = 256
        m_l2Power(9) = 512
        m_l2Power(10) = 1024
        m_l2Power(11) = 2048
        m_l2Power(12) = 4096
        m_l2Power(13) = 8192
        m_l2Power(14) = 16384
        m_l2Power(15) = 32768
        m_l2Power(16) = 65536
        m_l2Power(17) = 131072
        m_l2Power(18) = 262144
        m_l2Power(19) = 524288
        m_l2Power(20) = 1048576
        m_l2Power(21) = 2097152
        m_l2Power(22) = 4194304
        m_l2Power(23) = 8388608
        m_l2Power(24) = 16777216
        m_l2Power(25) = 33554432
        m_l2Power(26) = 67108864
        m_l2Power(27) = 134217728
        m_l2Power(28) = 268435456
        m_l2Power(29) = 536870912
        m_l2Power(30) = 1073741824
    End Sub
    ''' <summary>
    ''' Shifts 0 and 31 are answered directly and any count outside 0 to 31 raises error 6.
    ''' </summary>
    Private Function LShift(ByVal lValue As Long, ByVal iShiftBits As Integer) As Long
        If iShiftBits = 0 Then
            LShift = lValue
            Return LShift
        ElseIf iShiftBits = 31 Then
            If lValue And 1 Then
                LShift = CLng(&H80000000)
            Else
                LShift = 0
            End If
            Return LShift
        ElseIf iShiftBits < 0 Or iShiftBits > 31 Then
            Err.Raise(6)
        End If

        ' When the bit that will land on bit 31 is set, only the bits below it are multiplied up
        ' and bit 31 is Or-ed in, so the product never passes 31 bits; LShift(&H80, 24) masks 128
        ' to 0 and returns &H80000000.
        If (lValue And m_l2Power(31 - iShiftBits)) Then
            LShift = ((lValue And m_lOnBits(31 - (iShiftBits + 1))) * m_l2Power(iShiftBits)) _
                Or CLng(&H80000000)
        Else
            LShift = ((lValue And m_lOnBits(31 - iShiftBits)) * m_l2Power(iShiftBits))
        End If
    End Function
    Private Function RShift(ByVal lValue As Long,
                            ByVal iShiftBits As Integer) As Long
        If iShiftBits = 0 Then
            RShift = lValue
            Return RShift
        ElseIf iShiftBits = 31 Then
            If lValue And CLng(&H80000000) Then
                RShift = 1
            Else
                RShift = 0
            End If
            Return RShift
        ElseIf iShiftBits < 0 Or iShiftBits > 31 Then
            Err.Raise(6)
        End If

        ' Bit 31 is masked off so the quotient stays non-negative; bit 0 is dropped by the
        ' division anyway.
        RShift = (lValue And &H7FFFFFFE) \ m_l2Power(iShiftBits)

        ' Puts the old bit 31 back at bit 31 - iShiftBits: RShift(&H80000000, 4) gives &H40000000
        ' \ 8 = &H08000000.
        If (lValue And &H80000000) Then
            RShift = (RShift Or (&H40000000 \ m_l2Power(iShiftBits - 1)))
        End If
    End Function

    ''' <summary>
    ''' Adds modulo 2^32: the low 30 bits are summed as plain numbers, and bits 30 and 31 of both
    ''' operands are merged by Xor, carrying into bit 31 and dropping any carry out of it.
    ''' </summary>
    Private Function AddUnsigned(ByVal lX As Long, ByVal lY As Long) As Long
        Dim lX4 As Long
        Dim lY4 As Long
        Dim lX8 As Long
        Dim lY8 As Long
        Dim lResult As Long

        lX4 = lX And &H40000000
        lY4 = lY And &H40000000
        lX8 = lX And &H80000000
        lY8 = lY And &H80000000
        lResult = (lX And &H3FFFFFFF) + (lY And &H3FFFFFFF)

        ' Both bit 30s set carry into bit 31: AddUnsigned(&H40000000, &H40000000) is 0 Xor
        ' &H80000000.
        If lX4 And lY4 Then
            lResult = lResult Xor &H80000000 Xor lX8 Xor lY8
        ElseIf lX4 Or lY4 Then
            ' With one bit 30 set, a carry already in bit 30 of the low sum clears it and moves up
            ' (Xor &HC0000000); otherwise bit 30 is just set.
            If lResult And &H40000000 Then
                lResult = lResult Xor &HC0000000 Xor lX8 Xor lY8
            Else
                lResult = lResult Xor &H40000000 Xor lX8 Xor lY8
            End If
        Else
            lResult = lResult Xor lX8 Xor lY8
        End If

        AddUnsigned = lResult
    End Function

    ''' <summary>
    ''' n must be 1 to 31; n = 0 asks RShift for 32 bits and raises error 6.
    ''' </summary>
    Private Function LRot(ByVal x As Long, ByVal n As Long) As Long
        LRot = LShift(x, CInt(n)) Or RShift(x, CInt(BITS_TO_A_WORD - n))
    End Function

    ''' <summary>
    ''' Builds the padded big-endian word array: message bytes, one &amp;H80 byte, zero fill, then
    ''' the bit length in the last two words.
    ''' </summary>
    Private Function ConvertToWordArray(ByVal sMessage As String) _
        As Long()

        Dim lMessageLength As Long
        Dim lNumberOfWords As Long
        Dim lWordArray() As Long
        Dim lBytePosition As Long
        Dim lByteCount As Long
        Dim lWordCount As Long
        Dim lByte As Long

        lMessageLength = Len(sMessage)

        ' Rounds up to whole 16-word blocks with room for the &H80 byte and 8 length bytes: 3
        ' characters give 16 words, 56 give (64 \ 64 + 1) * 16 = 32.
        lNumberOfWords = (((lMessageLength + 8) \ 64) + 1) * 16
        ReDim lWordArray(lNumberOfWords - 1)

        lBytePosition = 0
        lByteCount = 0

        Do While lByteCount < lMessageLength
            lWordCount = lByteCount \ BYTES_TO_A_WORD
            ' Byte k goes into word k \ 4, earliest byte highest: byte 5 lands in word 1 at bit
            ' 16.
            lBytePosition = (3 - (lByteCount Mod BYTES_TO_A_WORD)) * _
                BITS_TO_A_BYTE

            ' Only the low byte of each character is hashed, so the result equals SHA-1 of the
            ' bytes only for characters up to U+00FF.
            lByte = AscB(CType(Mid(sMessage, lByteCount + 1, 1), Char))
            lWordArray(lWordCount) = lWordArray(lWordCount) Or LShift(lByte, _
                CInt(lBytePosition))
            lByteCount = lByteCount + 1
        Loop

        lWordCount = lByteCount \ BYTES_TO_A_WORD
        lBytePosition = (3 - (lByteCount Mod BYTES_TO_A_WORD)) * _
            BITS_TO_A_BYTE

        ' The marker goes right after the last byte, starting a fresh word when the length is a
        ' multiple of 4.
        lWordArray(lWordCount) = lWordArray(lWordCount) Or LShift(&H80,
            CInt(lBytePosition))

        ' The bit count is length * 8: its low 32 bits go in the last word, and the bits above,
        ' length shifted right 29, in the word before.
        lWordArray(lNumberOfWords - 1) = LShift(lMessageLength, 3)
        lWordArray(lNumberOfWords - 2) = RShift(lMessageLength, 29)

        ConvertToWordArray = lWordArray
    End Function
    ' AscB (Because Asc is ANSI): the character's low byte
    Private Function AscB(ByVal value As Char) As Byte
        Return CByte(AscW(value) And &HFF)
    End Function

    Public Function CalcHashSHA1(ByVal sMessage As String) As String
        Dim lW(79) As Long
        Dim lA As Long
        Dim lB As Long
        Dim lC As Long
        Dim lD As Long
        Dim lE As Long
        Dim lAA As Long
        Dim lBB As Long
        Dim lCC As Long
        Dim lDD As Long
        Dim lEE As Long
        Dim lK As Long
        Dim lT As Long
        Dim lF As Long
        Dim lG As Long
        Dim lWC() As Long

        lA = &H67452301
        lB = &HEFCDAB89
        lC = &H98BADCFE
        lD = &H10325476
        lE = &HC3D2E1F0

        lWC = ConvertToWordArray(sMessage)

        ' One pass per 16-word block: UBound 15 gives 15 \ 16 = 0, one block; UBound 31 gives two.
        For lT = 0 To UBound(lWC) \ 16
            lAA = lA
            lBB = lB
            lCC = lC
            lDD = lD
            lEE = lE

            For lG = 0 To 15
                lW(lG) = lWC(lT * 16 + lG)
            Next lG

            ' Expands to the 80-word schedule, each word the 1-bit rotation of words t-3, t-8,
            ' t-14 and t-16 Xored.
            For lG = 16 To 79
                lW(lG) = LRot(lW(lG - 3) Xor lW(lG - 8) Xor lW(lG - 14) _
                    Xor lW(lG - 16), 1)
            Next lG

            For lG = 0 To 79

                ' Round function and constant change every 20 rounds: choose, parity, majority,
                ' parity.
                If lG <= 19 Then
                    lF = (lB And lC) Or ((Not lB) And lD)
                    lK = &H5A827999
                ElseIf lG <= 39 Then
                    lF = lB Xor lC Xor lD
                    lK = &H6ED9EBA1
                ElseIf lG <= 59 Then
                    lF = (lB And lC) Or (lB And lD) Or (lC And lD)
                    lK = &H8F1BBCDC
                ElseIf lG <= 79 Then
                    lF = lB Xor lC Xor lD
                    lK = &HCA62C1D6
                End If

                ' New A = rotl(A, 5) + f + E + K + W(t), each addition wrapped to 32 bits; the
                ' other registers then move down, with B rotated by 30 into C.
                lF = AddUnsigned(AddUnsigned(AddUnsigned(AddUnsigned( _
                    LRot(lA, 5), lF), lE), lK), lW(lG))
                lE = lD
                lD = lC
                lC = LRot(lB, 30)
                lB = lA
                lA = lF
            Next lG

            ' Adds this block's result into the running hash before the next block.
            lA = AddUnsigned(lA, lAA)
            lB = AddUnsigned(lB, lBB)
            lC = AddUnsigned(lC, lCC)
            lD = AddUnsigned(lD, lDD)
            lE = AddUnsigned(lE, lEE)
        Next lT

        ' Each word is hex-formatted, zero-prefixed and passed with width 8 to
        ' modByteFunctions.Right; A to E are joined and lowercased.
        Return LCase$(Ralvaria.Utilities.modByteFunctions.Right("00000000" & Hex$(lA), 8) & _
            Ralvaria.Utilities.modByteFunctions.Right("00000000" & Hex$(lB), 8) & _
            Ralvaria.Utilities.modByteFunctions.Right("00000000" & Hex$(lC), 8) & _
            Ralvaria.Utilities.modByteFunctions.Right("00000000" & Hex$(lD), 8) & _
            Ralvaria.Utilities.modByteFunctions.Right("00000000" & Hex$(lE), 8))
    End Function
    ''' <summary>
    ''' Code page 28591 maps each byte 0 to 255 to the character of the same code, so AscB recovers
    ''' every byte and the hash is that of the raw bytes.
    ''' </summary>
    Public Function CalcHashSHA1(ByVal ba() As Byte) As String
        ' Convert bytearray to string (one character per byte), then calculate the SHA1-Checksum 
        Return CalcHashSHA1(System.Text.Encoding.GetEncoding(28591).GetString(ba, 0, ba.Length))
    End Function

    ''' <summary>
    ''' The hex digest becomes bytes through this class's own HexStringToByteArray.
    ''' </summary>
    Public Function CalcHashSHA1AsByteArray(ByVal ba() As Byte) As Byte()
        Return HexStringToByteArray(CalcHashSHA1(System.Text.Encoding.GetEncoding(28591).GetString(ba, 0, ba.Length)))
    End Function
    Public Function CalcHashSHA1AsByteArray(ByVal sMessage As String) As Byte()
        Return HexStringToByteArray(CalcHashSHA1(sMessage))
    End Function
    ''' <summary>
    ''' Spaces and CR LF pairs are removed first, so "0a ff" gives {&amp;H0A, &amp;HFF}; non-hex,
    ''' odd-length or empty input returns Nothing.
    ''' </summary>
    Private Function HexStringToByteArray(ByVal strHex As String) As Byte()
        On Error GoTo Exit_Function
        Dim arrByte() As Byte = Nothing
        Dim i As Integer
        strHex = strHex.Replace(" ", "").Replace(ControlChars.CrLf, "")
        If Not System.Text.RegularExpressions.Regex.IsMatch(strHex, "\A\b[0-9a-fA-F]+\b\Z") OrElse strHex.Length Mod 2 > 0 OrElse strHex.Length <= 0 Then
        Else
            ' The length is even here, so halving it is exact.
            ReDim arrByte((CInt(strHex.Length / 2)) - 1)
            For i = 0 To CInt(strHex.Length / 2) - 1
                arrByte(i) = Convert.ToByte(Mid(strHex, (i * 2) + 1, 2), 16)
            Next
        End If
Exit_Function:
        Return arrByte
    End Function

End Class
