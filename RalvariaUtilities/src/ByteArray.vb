' Holds a fixed-size byte buffer filled from a slice of a source array and shows it as hex or
' ASCII text. SizeBuf is set once by a constructor; Fill copies into Buf and, for 1-, 2- or 4-byte
' buffers, decodes the bytes into IntValue in the chosen byte order.
Imports System.Text

Public Class ByteArray
    Public Buf As Byte()
    Public IntValue As Long

    Public Enum ENDIAN
        BIG
        LITTLE
    End Enum

    Public Endianess As ENDIAN = ENDIAN.LITTLE
    Public FilledTo As Integer = 0
    Public ReadOnly SizeBuf As Int32

    ''' <summary>
    ''' If iLength is 0, the buffer is sized from ba. Otherwise SizeBuf is iLength, and Fill
    ''' copies that many bytes from iStart.
    ''' </summary>
    Public Sub New(ba As Byte(), Optional iStart As Int32 = 0, Optional iLength As Int32 = 0, Optional oEndian As ENDIAN = ENDIAN.LITTLE)
        If iLength = 0 Then
            SizeBuf = ba.Length
        Else
            SizeBuf = iLength
        End If
        ReDim Buf(SizeBuf - 1)

        Fill(ba, iStart, SizeBuf, oEndian)

    End Sub

    ''' <summary>
    ''' Allocates iUBound + 1 bytes, as ReDim takes an upper bound, so New ByteArray(15) holds 16
    ''' bytes.
    ''' </summary>
    Public Sub New(iUBound As Int32)
        If (iUBound < 1) Then
            Throw New Exception("Cannot have negative size")
        End If
        ReDim Buf(iUBound)
        SizeBuf = Buf.Length
    End Sub

    Function HexString(Optional bAddSpaces As Boolean = False, Optional iStart As Integer = 0, Optional iLen As Integer = 0) As String
        Dim sHex As String = ""

        If Buf.Length <= 0 Then
            Return ""
        End If

        Try
            ' iLen 0 means to the end of Buf; longer ranges are cut to fit.
            If iLen = 0 Then
                iLen = Buf.Length - iStart
            End If
            If iLen + iStart > Buf.Length Then
                iLen = Buf.Length - iStart
            End If
            ' Each byte gives two uppercase hex digits and a space, so bytes 0A FF give "0A FF",
            ' or "0AFF" when bAddSpaces is False.
            For i = iStart To iStart + iLen - 1
                If (Buf(i) < 16) Then
                    sHex &= "0" & Hex(Buf(i)) & " "
                Else
                    sHex &= Hex(Buf(i)) & " "
                End If
            Next

            If Not bAddSpaces Then
                sHex = sHex.Replace(" ", "")
            End If

        Catch ex As Exception
            ' Out-of-range indices land here and yield an empty string.
            sHex = ""
        End Try

        Return sHex.Trim
    End Function

    Function AscString(Optional iStart As Integer = 0, Optional iLen As Integer = 0) As String
        If (iLen = 0) Then
            iLen = Buf.Length - iStart
        End If
        If iLen + iStart > Buf.Length Then
            iLen = Buf.Length - iStart
        End If
        Try
            AscString = Encoding.ASCII.GetString(Buf, iStart, iLen) & ""

        Catch ex As Exception
            AscString = "--No Data--"
        End Try
    End Function

    Public Sub Fill(ba As Byte(), Optional iStart As Int32 = 0, Optional iLen As Int32 = 0, Optional oEndian As ENDIAN = ENDIAN.LITTLE)
        Endianess = oEndian

        ' iLen 0 copies SizeBuf bytes; a nonzero iLen above SizeBuf throws, and one past the
        ' source end is shortened.
        If iLen = 0 Then
            iLen = SizeBuf
        Else
            If iLen > SizeBuf Then
                Throw New Exception("Length greater than destination buffer")
            End If
            If iLen + iStart > ba.Length Then
                iLen = ba.Length - iStart
            End If
        End If

        ' FilledTo can be below SizeBuf when the source ran short.
        FilledTo = iLen
        Array.Copy(ba, iStart, Buf, 0, iLen)

        ' Bytes 01 02 give 513 little-endian (1 + 2×256) or 258 big-endian (1×256 + 2); buffers of
        ' other sizes get -1.
        If SizeBuf = 1 Or SizeBuf = 2 Or SizeBuf = 4 Then
            IntValue = 0
            For i As Int32 = 0 To SizeBuf - 1
                If oEndian = ENDIAN.BIG Then
                    IntValue += Buf(i) * (256 ^ (SizeBuf - 1 - i))
                Else
                    IntValue += Buf(i) * (256 ^ i)
                End If

            Next
        Else
            IntValue = -1
        End If

    End Sub

End Class
