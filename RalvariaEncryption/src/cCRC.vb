Option Explicit On
Public Class cCRC

    Private Shared CRCTable(255) As Integer
    Private OnBits(31) As Integer

    Shared Sub New()
        CRCInit()
    End Sub

    ''' <summary>
    ''' Each entry mixes the index with its own low nibble moved up four bits, then Xors shifts by
    ''' 8, 3 and 4, masked to 16 bits: for i = 1, bits = &amp;H10 Xor 1 = &amp;H11 and the entry is
    ''' &amp;H1100 Xor &amp;H88 Xor &amp;H1 = &amp;H1189.
    ''' </summary>
    Public Shared Sub CRCInit()
        Dim i As Int16, bits As Int32
        Dim m As Int32

        For i = 0 To 255
            bits = (i << 4) And &HF0
            bits = bits Xor i
            m = bits << 8 Xor bits << 3 Xor bits >> 4
            CRCTable(i) = m And &HFFFF
        Next i
    End Sub

    ''' <summary>
    ''' Runs the table CRC over the first iLen bytes from &amp;HFFFF with no final complement, then
    ''' writes it high byte first at ucMsg(iLen) and ucMsg(iLen + 1), so the array needs iLen + 2
    ''' slots; any error ends in a message box.
    ''' </summary>
    Public Shared Sub InsertCRC(ByRef ucMsg() As Byte, ByRef iLen As Integer)
        Dim i As Int32, crc As Int32
        On Error GoTo ErrHandler
        crc = &HFFFF

        For i = 0 To iLen - 1 Step 1
            crc = (CRCTable(crc And &HFF Xor ucMsg(i)) Xor crc >> 8)
        Next i
        ucMsg(iLen) = CType(crc >> 8 And &HFF, Byte)
        ucMsg(iLen + 1) = CType(crc And &HFF, Byte)
        Exit Sub
ErrHandler:
        MsgBox("Error: " & Err.Description)
    End Sub

    ''' <summary>
    ''' Recomputes the same CRC and returns True only when both bytes stored after the first iLen
    ''' match it; Nothing or an empty array gives False.
    ''' </summary>
    Public Shared Function CheckCRC(ByRef ucMsg() As Byte, ByRef iLen As Integer) As Boolean
        Dim i As Int32, crc As Int32
        If ucMsg Is Nothing Then Return False
        If ucMsg.Length = 0 Then Return False
        crc = &HFFFF

        For i = 0 To iLen - 1 Step 1
            crc = (CRCTable(crc And &HFF Xor ucMsg(i)) Xor crc >> 8)
        Next i
        If ucMsg(iLen) <> CType(crc >> 8 And &HFF, Byte) Then
            Return False
        End If
        If ucMsg(iLen + 1) <> CType(crc And &HFF, Byte) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same CRC as InsertCRC, returned as a new two-byte array, high byte first, without touching
    ''' ucMsg.
    ''' </summary>
    Public Shared Function ReturnCRC(ByRef ucMsg() As Byte, ByRef iLen As Integer) As Byte()
        ' only are input/output UCHAR (unsigned short char 8-bits ) 
        Dim i As Integer, crc As Integer
        crc = &HFFFF
        For i = 0 To iLen - 1
            crc = (CRCTable(crc And &HFF Xor ucMsg(i)) Xor crc >> 8)
        Next i
        Return New Byte() {CType(crc >> 8 And &HFF, Byte), CType(crc And &HFF, Byte)}
    End Function
    ''' <summary>
    ''' OnBits(i) becomes 2^(i+1) - 1 for i up to 30; OnBits(31) is 2147483647 + &amp;H80000000,
    ''' which is -1, all 32 bits set.
    ''' </summary>
    Private Sub MakeOnBits()
        Dim i As Int16, pwr As Double, value As Int32
        value = 0

        For i = 0 To 30
            pwr = CDbl(2 ^ i)
            value = CInt(value + pwr)
            OnBits(i) = value
        Next i

        OnBits(i) = CInt(value + &H80000000)

    End Sub

End Class
