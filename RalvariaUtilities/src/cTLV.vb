Public Class cTLV

  ' Based on GlobalPlatform Card Technology Card Specification Version 2.1.1
  ' Section 11.1.3.1

  Public Tag As Integer
  Public Length As Integer
  Public Value() As Byte
  Public IsComplete As Boolean

  '   1.11.10.4 | add tlv simple parse
  Public Shared Function ParseSimpleTLV(byteArrayTLV() As Byte, ByRef TLV As cTLV, Optional iStart As Integer = 0, Optional ByRef iLocNextTLV As Integer = 0) As Boolean

    Dim iLoc As Integer = iStart

    ' Reading past the end of the buffer, or a Nothing TLV, also returns False through the Catch.
    Try

      TLV.IsComplete = False
      TLV.Tag = byteArrayTLV(iLoc)

      iLoc += 1

      Dim iNumLenOcts As Integer
      TLV.Length = 0
      Dim iTempLen As Integer

      ' Long form: the low seven bits count the length bytes that follow, most significant first.
      ' For example, 82 01 2C gives 0x012C = 300.
      If (byteArrayTLV(iLoc) And &H80) = &H80 Then  'long form
        iNumLenOcts = byteArrayTLV(iLoc) And &H7F
        ' Four bytes can still exceed Int32.MaxValue; the conversion then throws and the Catch
        ' returns False.
        If iNumLenOcts > 4 Then
          Return False
        End If
        iLoc += 1
        For index = 0 To iNumLenOcts - 1
          iTempLen = byteArrayTLV(iLoc)
          TLV.Length += Math.Pow(256, (iNumLenOcts - 1) - index) * iTempLen  'this is basically shifting bytes into int32  '1.2.3
          iLoc += 1
        Next
      Else
        TLV.Length = byteArrayTLV(iLoc)
        iLoc += 1
      End If

      iLocNextTLV = iLoc + TLV.Length

      Dim iNumBytesToRead As Integer
      ' A truncated record still returns True, with IsComplete False and only the bytes present in
      ' Value.
      If (byteArrayTLV.Length - iLoc) >= TLV.Length Then  'ok - there's enough data for the length of this record
        iNumBytesToRead = TLV.Length
        TLV.IsComplete = True
      Else
        iNumBytesToRead = byteArrayTLV.Length - iLoc  'otherwise - just grab what's left
      End If

      ReDim TLV.Value(iNumBytesToRead - 1)

      Array.Copy(byteArrayTLV, iLoc, TLV.Value, 0, iNumBytesToRead)

      Return True

    Catch ex As Exception
      Return False
    End Try

  End Function

End Class
