' Stand-in for the access-control server, for local testing only.
' A minimal HTTP/1.1 request reader and response writer over any stream (plain TCP or SslStream).

Public Class HttpRequest
    Public Method As String = ""
    Public Target As String = ""
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte() = New Byte() {}

    Public Function Header(sName As String) As String
        Dim s As String = ""
        Headers.TryGetValue(sName, s)
        Return If(s, "")
    End Function

    ''' <summary>The path of the target without its query, always starting with /.</summary>
    Public ReadOnly Property PathOnly As String
        Get
            Dim s As String = Target
            Dim i As Integer = s.IndexOf("?"c)
            If i >= 0 Then s = s.Substring(0, i)
            Return "/" & s.TrimStart("/"c)
        End Get
    End Property

    ''' <summary>A query value with only %XX undone (+ stays +, since reader guids hold + and =).</summary>
    Public Function QueryValue(sName As String) As String
        Dim i As Integer = Target.IndexOf("?"c)
        If i < 0 Then Return ""
        For Each sPart In Target.Substring(i + 1).Split("&"c)
            If sPart.StartsWith(sName & "=", StringComparison.OrdinalIgnoreCase) Then
                Return Text.RegularExpressions.Regex.Replace(sPart.Substring(sName.Length + 1), "%([0-9A-Fa-f]{2})",
                    Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
            End If
        Next
        Return ""
    End Function

    Public Function BodyText() As String
        Return Encoding.GetEncoding(28591).GetString(Body)
    End Function

    ''' <summary>Reads the request line, the headers and a Content-Length body; Nothing if the peer closed first.</summary>
    Public Shared Function Read(s As Stream) As HttpRequest
        Dim ms As New MemoryStream
        Dim buf(8191) As Byte
        Dim iEnd As Integer = -1
        Do
            Dim n As Integer = s.Read(buf, 0, buf.Length)
            If n <= 0 Then Return Nothing
            ms.Write(buf, 0, n)
            Dim all As Byte() = ms.ToArray()
            For i As Integer = Math.Max(0, all.Length - n - 3) To all.Length - 4
                If all(i) = 13 AndAlso all(i + 1) = 10 AndAlso all(i + 2) = 13 AndAlso all(i + 3) = 10 Then iEnd = i : Exit For
            Next
            If iEnd < 0 AndAlso ms.Length > 65536 Then Return Nothing
        Loop While iEnd < 0

        Dim data As Byte() = ms.ToArray()
        Dim lines As String() = Encoding.ASCII.GetString(data, 0, iEnd).Split({vbCrLf}, StringSplitOptions.None)
        Dim req As New HttpRequest
        Dim parts As String() = lines(0).Split(" "c)
        req.Method = parts(0).ToUpper()
        If parts.Length > 1 Then req.Target = parts(1)
        For Each sLine In lines.Skip(1)
            Dim iColon As Integer = sLine.IndexOf(":"c)
            If iColon > 0 Then req.Headers(sLine.Substring(0, iColon).Trim()) = sLine.Substring(iColon + 1).Trim()
        Next

        Dim iLength As Integer = 0
        ' Only a Content-Length body is read: a body sent with Transfer-Encoding: chunked, which
        ' HTTP/1.1 allows, is left unread and Body stays empty.
        Integer.TryParse(req.Header("Content-Length"), iLength)
        Dim body As New MemoryStream
        body.Write(data, iEnd + 4, Math.Min(data.Length - iEnd - 4, iLength))
        If body.Length < iLength AndAlso req.Header("Expect").ToLower() = "100-continue" Then
            Dim ba As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            s.Write(ba, 0, ba.Length)
        End If
        While body.Length < iLength
            Dim n As Integer = s.Read(buf, 0, CInt(Math.Min(buf.Length, iLength - body.Length)))
            If n <= 0 Then Return Nothing
            body.Write(buf, 0, n)
        End While
        req.Body = body.ToArray()
        Return req
    End Function

    Public Shared Sub Respond(s As Stream, iStatus As Integer, sContentType As String, body As Byte(), Optional sExtraHeaders As String = "")
        Dim sReason As String
        ' Any status other than 200, 400, 401 and 404 goes out with the reason phrase "Error"
        ' instead of its standard phrase.
        Select Case iStatus
            Case 200 : sReason = "OK"
            Case 400 : sReason = "Bad Request"
            Case 401 : sReason = "Unauthorized"
            Case 404 : sReason = "Not Found"
            Case Else : sReason = "Error"
        End Select
        Dim sHead As String = "HTTP/1.1 " & iStatus & " " & sReason & vbCrLf &
                              "Content-Type: " & sContentType & vbCrLf &
                              "Content-Length: " & body.Length & vbCrLf &
                              sExtraHeaders &
                              "Connection: close" & vbCrLf & vbCrLf
        Dim ba As Byte() = Encoding.ASCII.GetBytes(sHead)
        s.Write(ba, 0, ba.Length)
        s.Write(body, 0, body.Length)
        s.Flush()
    End Sub

    Public Shared Sub RespondText(s As Stream, iStatus As Integer, sText As String)
        Respond(s, iStatus, "text/plain", Encoding.ASCII.GetBytes(sText))
    End Sub
End Class
