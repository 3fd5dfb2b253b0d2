' Stand-in for the access-control server, for local testing only.
' What the stand-in knows: the tables (one <table>.csv each in the data folder, read fresh on every use) and
' the readers registered through /reader_setup since it started (kept in memory only).
Imports System.Security.Cryptography

Public Class ReaderInfo
    Public Id As Integer
    Public Guid As String
    Public Name As String
    Public Credential As String
    Public ActivityCount As Integer
End Class

Public Class ServerState
    Public ReadOnly DataFolder As String
    Private ReadOnly m_sUser As String
    Private ReadOnly m_sPass As String
    Private ReadOnly m_readers As New Dictionary(Of String, ReaderInfo)(StringComparer.Ordinal)
    Private ReadOnly m_logLock As New Object

    Public Sub New(sDataFolder As String, sUser As String, sPass As String)
        DataFolder = sDataFolder
        m_sUser = sUser
        m_sPass = sPass
    End Sub

    Public Function LoginOk(sUser As String, sPass As String) As Boolean
        Return sUser = m_sUser AndAlso sPass = m_sPass
    End Function

#Region "Readers"
    ''' <summary>Registers a reader by guid: a new random credential each time, the same id if it is known.</summary>
    Public Function Register(sGuid As String, sName As String) As ReaderInfo
        SyncLock m_readers
            Dim r As ReaderInfo = Nothing
            If Not m_readers.TryGetValue(sGuid, r) Then
                r = New ReaderInfo With {.Guid = sGuid}
                ' A reader already listed in readers.csv keeps that row's id; otherwise the next free id.
                Dim lines As List(Of String) = ReadCsvLines("readers")
                Dim iMax As Integer = 0
                If lines.Count > 0 Then
                    Dim hdr As String() = lines(0).Split(","c)
                    Dim iId As Integer = Array.IndexOf(hdr, "id"), iGuid As Integer = Array.IndexOf(hdr, "guid")
                    For Each sLine In lines.Skip(1)
                        Dim f As String() = sLine.Split(","c)
                        If f.Length <> hdr.Length OrElse iId < 0 Then Continue For
                        Dim iRow As Integer = 0
                        Integer.TryParse(f(iId), iRow)
                        If iGuid >= 0 AndAlso f(iGuid) = sGuid Then r.Id = iRow
                        iMax = Math.Max(iMax, iRow)
                    Next
                End If
                For Each other In m_readers.Values
                    iMax = Math.Max(iMax, other.Id)
                Next
                If r.Id = 0 Then r.Id = iMax + 1
                m_readers(sGuid) = r
            End If
            r.Name = sName
            r.Credential = NewCredential()
            Return r
        End SyncLock
    End Function

    Public Function FindByGuid(sGuid As String) As ReaderInfo
        SyncLock m_readers
            Dim r As ReaderInfo = Nothing
            m_readers.TryGetValue(If(sGuid, ""), r)
            Return r
        End SyncLock
    End Function

    Public Function FindById(sId As String) As ReaderInfo
        SyncLock m_readers
            Return m_readers.Values.FirstOrDefault(Function(r) r.Id.ToString() = sId)
        End SyncLock
    End Function

    Public Function AllReaders() As List(Of ReaderInfo)
        SyncLock m_readers
            Return m_readers.Values.ToList()
        End SyncLock
    End Function

    Private Shared Function NewCredential() As String
        Dim ba(15) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(ba)
        End Using
        Return BitConverter.ToString(ba).Replace("-", "").ToLower()
    End Function

    ''' <summary>
    ''' The reader named in sBody by reader_id (or by reader_guid when reader_id is -1) if its credential signed
    ''' sBody (body &amp;credential=hash), else Nothing. sSigned gets the text before the last &amp;credential=.
    ''' </summary>
    Public Function CheckSignature(sBody As String, ByRef sSigned As String) As ReaderInfo
        Dim iPos As Integer = sBody.LastIndexOf("&credential=", StringComparison.Ordinal)
        If iPos < 0 Then Return Nothing
        sSigned = sBody.Substring(0, iPos)
        Dim sGiven As String = sBody.Substring(iPos + "&credential=".Length).Trim().Replace(" ", "+")
        Dim sId As String = ParseURL(sSigned, "reader_id")
        Dim r As ReaderInfo = If(sId = "-1", FindByGuid(ParseURL(sSigned, "reader_guid")), FindById(sId))
        If r Is Nothing OrElse GenerateHash("_1234567890_" & r.Credential & sSigned).Replace(" ", "+") <> sGiven Then Return Nothing
        Return r
    End Function
#End Region

#Region "Tables and versions"
    ''' <summary>The lines of data\&lt;table&gt;.csv without blank lines and lines starting with #.</summary>
    Private Function ReadCsvLines(sTable As String) As List(Of String)
        Dim sFile As String = Path.Combine(DataFolder, sTable & ".csv")
        If Not File.Exists(sFile) Then Return New List(Of String)
        Dim sText As String
        Using fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using sr As New StreamReader(fs, Encoding.UTF8)
                sText = sr.ReadToEnd()
            End Using
        End Using
        Return sText.Split({vbCrLf, vbLf}, StringSplitOptions.None).
            Select(Function(l) l.TrimEnd(ChrW(13))).
            Where(Function(l) l.Trim() <> "" AndAlso Not l.TrimStart().StartsWith("#")).ToList()
    End Function

    ''' <summary>Every table of the data folder as the CSV text sent to readers. readers also lists the registered readers.</summary>
    Public Function GetTables() As SortedDictionary(Of String, String)
        Dim tables As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        For Each sFile In Directory.GetFiles(DataFolder, "*.csv")
            Dim sTable As String = Path.GetFileNameWithoutExtension(sFile).ToLower()
            tables(sTable) = String.Join(vbCrLf, ReadCsvLines(sTable)) & vbCrLf
        Next
        tables("readers") = ReadersCsv()
        Return tables
    End Function

    Private Function ReadersCsv() As String
        Dim lines As List(Of String) = ReadCsvLines("readers")
        If lines.Count = 0 Then lines.Add("id,name,guid,deleted_at")
        Dim hdr As String() = lines(0).Split(","c)
        Dim iGuid As Integer = Array.IndexOf(hdr, "guid")
        Dim listed As New HashSet(Of String)
        For Each sLine In lines.Skip(1)
            Dim f As String() = sLine.Split(","c)
            If iGuid >= 0 AndAlso f.Length > iGuid Then listed.Add(f(iGuid))
        Next
        For Each r In AllReaders().OrderBy(Function(x) x.Id)
            If listed.Contains(r.Guid) Then Continue For
            Dim f(hdr.Length - 1) As String
            For i As Integer = 0 To hdr.Length - 1
                Select Case hdr(i)
                    Case "id" : f(i) = r.Id.ToString()
                    Case "name" : f(i) = CsvSafe(r.Name)
                    Case "guid" : f(i) = CsvSafe(r.Guid)
                    Case Else : f(i) = ""
                End Select
            Next
            lines.Add(String.Join(",", f))
        Next
        Return String.Join(vbCrLf, lines) & vbCrLf
    End Function

    Private Shared Function CsvSafe(s As String) As String
        Return If(s, "").Replace(",", " ").Replace("""", "").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ''' <summary>A table's version: a hash of the CSV text sent for it, so it changes whenever its data does.</summary>
    Public Shared Function TableVersion(sCsv As String) As String
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(sCsv))).Replace("-", "").Substring(0, 16).ToLower()
        End Using
    End Function

    Public Shared Function VersionsHeader(tables As SortedDictionary(Of String, String)) As String
        Dim sb As New StringBuilder
        For Each kv In tables
            sb.Append("&" & kv.Key & "=" & TableVersion(kv.Value))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The hash of all table versions, sent on the reader stream as versions_hash.</summary>
    Public Function VersionsHash() As String
        Return TableVersion(VersionsHeader(GetTables()))
    End Function
#End Region

#Region "Helpers read off the program (cLightReader)"
    ''' <summary>Base64(MD5(UTF-16LE bytes)), as cLightReader.GenerateHash.</summary>
    Public Shared Function GenerateHash(sSource As String) As String
        Using md5 As MD5 = MD5.Create()
            Return Convert.ToBase64String(md5.ComputeHash(New UnicodeEncoding().GetBytes(sSource)))
        End Using
    End Function

    ''' <summary>The text after &amp;name= up to the next &amp; (name matched ignoring case), as cLightReader.ParseURL.</summary>
    Public Shared Function ParseURL(sURL As String, sSection As String) As String
        Dim iPos As Integer = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If iPos <= 0 Then Return ""
        iPos += Len(sSection) + 2
        Dim iNext As Integer = InStr(iPos, sURL, "&", CompareMethod.Text)
        If iNext <= 0 Then iNext = Len(sURL) + 1
        Return Mid(sURL, iPos, iNext - iPos)
    End Function
#End Region

    Public Sub AppendActivityLog(sLine As String)
        SyncLock m_logLock
            File.AppendAllText(Path.Combine(DataFolder, "activities.log"), sLine & Environment.NewLine)
        End SyncLock
    End Sub
End Class
