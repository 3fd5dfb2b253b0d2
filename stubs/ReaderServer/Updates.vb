' Stand-in for the access-control server, for local testing only.
' The update route read off frmManyReadersTest (TryGetLatestInstallerInfo, DownloadInstallerToTemp):
' POST /api/v1/downloads/products/<id>/latest {"current_build":"N"} and GET /updates/<file>, served from
' the updates folder, whose installer files carry their version in the name (ManyReadersTester_1.2.3.msi).
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Module Updates

    ''' <summary>The version text in a file name and its build number (the third part of 1.2.3, or the only number).</summary>
    Private Function BuildOf(sFileName As String, ByRef sVersion As String) As Integer
        Dim matches As MatchCollection = Regex.Matches(Path.GetFileNameWithoutExtension(sFileName), "\d+(\.\d+)*")
        If matches.Count = 0 Then Return -1
        sVersion = matches(matches.Count - 1).Value
        Dim parts As String() = sVersion.Split("."c)
        Dim iBuild As Integer = -1
        Integer.TryParse(If(parts.Length >= 3, parts(2), parts(parts.Length - 1)), iBuild)
        Return iBuild
    End Function

    Public Sub Latest(s As Stream, req As HttpRequest)
        Dim iCurrent As Integer = 0
        Try
            Integer.TryParse(CStr(JObject.Parse(Encoding.UTF8.GetString(req.Body))("current_build")), iCurrent)
        Catch
        End Try

        Dim sBestFile As String = "", sBestVersion As String = "", iBest As Integer = -1
        If Directory.Exists(UpdatesFolder) Then
            For Each sFile In Directory.GetFiles(UpdatesFolder)
                If Path.GetFileName(sFile).StartsWith(".") Then Continue For
                Dim sVersion As String = ""
                Dim iBuild As Integer = BuildOf(sFile, sVersion)
                If iBuild > iBest Then iBest = iBuild : sBestFile = Path.GetFileName(sFile) : sBestVersion = sVersion
            Next
        End If

        Dim answer As New JObject
        answer("has_update") = iBest > iCurrent
        If iBest > iCurrent Then
            Dim sHost As String = req.Header("Host")
            If sHost = "" Then sHost = "updates.example"
            answer("latest_build") = New JObject From {
                {"name", sBestVersion},
                {"uploads", New JArray(New JObject From {
                    {"filename", sBestFile},
                    {"download_url", "https://" & sHost & "/updates/" & Uri.EscapeDataString(sBestFile)}})}}
        End If
        Log("Update check: current build " & iCurrent & ", newest " & If(iBest < 0, "none", sBestFile & " (build " & iBest & ")") &
            ", has_update " & (iBest > iCurrent).ToString().ToLower())
        HttpRequest.Respond(s, 200, "application/json", Encoding.UTF8.GetBytes(answer.ToString(Newtonsoft.Json.Formatting.None)))
    End Sub

    Public Sub Download(s As Stream, req As HttpRequest)
        Dim sName As String = Uri.UnescapeDataString(req.PathOnly.Substring("/updates/".Length))
        Dim sFile As String = Path.Combine(UpdatesFolder, sName)
        If sName = "" OrElse sName.IndexOfAny({"/"c, "\"c}) >= 0 OrElse sName.StartsWith(".") OrElse Not File.Exists(sFile) Then
            Log("Update download: no file " & sName)
            HttpRequest.RespondText(s, 404, "not found")
            Return
        End If
        Dim ba As Byte() = File.ReadAllBytes(sFile)
        Log("Update download: " & sName & " (" & ba.Length & " bytes)")
        HttpRequest.Respond(s, 200, "application/octet-stream", ba, "Content-Disposition: attachment; filename=" & sName & vbCrLf)
    End Sub
End Module
