Public Module modByteFunctions
    ''' <summary>
    ''' Returns the bytes from iStart as ASCII text; an iLength of -1 reads to the end of the array.
    ''' </summary>
    Public Function ByteArrayToString(ByVal baData As Byte(), ByVal iStart As Integer, ByVal iLength As Integer) As String
        If baData Is Nothing Then Return ""
        If iLength < 0 Then iLength = baData.Length - iStart
        Return System.Text.Encoding.ASCII.GetString(baData, iStart, iLength)
    End Function
End Module
