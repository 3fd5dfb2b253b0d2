Imports Ralvaria.Utilities

' modGeneral's helpers as a caller uses them.
Public Class GeneralTests
    Private Shared Function NewTempDir() As String
        ' A unique temp folder per call, so log and command files from different tests never meet.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mr_gen_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Sub ApplicationAndDataPathsEndInASeparatorAndTheDataPathExists()
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory, modGeneral.GetAppPath())
        ' The executable path is the assembly's folder with a literal backslash appended, not the
        ' platform separator.
        Assert.Equal(Path.GetDirectoryName(GetType(modGeneral).Assembly.Location) & "\", modGeneral.GetApplicationExecutablePath())
        ' Passing False still returns a folder under the common application data path, ending in a
        ' backslash, that exists once the call returns.
        Dim sData As String = modGeneral.GetAndCreateAppDataPath(False)
        Assert.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Ralvaria\", sData)
        Assert.EndsWith("\", sData)
        Assert.True(Directory.Exists(sData))
    End Sub

    <Fact>
    Public Sub AddToLogFileAppendsToTheDaysFileOrReportsWhyNot()
        ' sFile starts empty and is filled in by reference. The first call names the day's file
        ' LOG-yyyy-MM-dd.txt, and the second call appends to that same file.
        Dim sDir As String = NewTempDir() & "/", sFile As String = "", sErr As String = ""
        Assert.True(modGeneral.AddToLogFile("one", sFile, sDir, sErr))
        Assert.True(modGeneral.AddToLogFile("two", sFile, sDir, sErr))
        Assert.Equal("LOG-" & Now.ToString("yyyy-MM-dd") & ".txt", sFile)
        Assert.Equal({"one", "two"}, File.ReadAllLines(sDir & sFile))
        ' This path runs through the log file as if it were a folder, so the write must fail,
        ' return False and set sErr.
        Dim sBadDir As String = sDir & sFile & "/sub/"
        Assert.False(modGeneral.AddToLogFile("x", "", sBadDir, sErr))
        Assert.NotEqual("", sErr)
        Directory.Delete(sDir, True)
    End Sub

    <Fact>
    Public Sub ExceptionTextHoldsTypeMessageCallersAndInnerException()
        Dim sText As String = modGeneral.GetExceptionText(New InvalidOperationException("outer", New ArgumentException("inner")))
        ' The text puts the exception's type name on one line and its message on the next, then
        ' repeats that for the inner exception after a marker line.
        Assert.Contains("System.InvalidOperationException" & Environment.NewLine & "outer", sText)
        Assert.Contains("---Begin Inner Exception", sText)
        Assert.Contains("System.ArgumentException" & Environment.NewLine & "inner", sText)
        ' Stack lines name each caller with two leading spaces and a trailing space, so the test
        ' method's name appears as one of the frames.
        Assert.Contains("  ExceptionTextHoldsTypeMessageCallersAndInnerException ", sText)
        Assert.Contains("  ExceptionTextHoldsTypeMessageCallersAndInnerException ", modGeneral.GetStackTraceString())
    End Sub

    <Fact>
    Public Sub SerializedDataComesBackFromBase64()
        Dim sB64 As String = modGeneral.SerializeDatatoB64(New List(Of String) From {"a", "b"})
        Assert.Equal({"a", "b"}, CType(modGeneral.DeSerializeDataFromB64(sB64), List(Of String)))
        ' An empty string deserializes to Nothing instead of throwing.
        Assert.Null(modGeneral.DeSerializeDataFromB64(""))
    End Sub

    <Fact>
    Public Sub NullConvertersGiveTheValueOrTheDefault()
        Dim n As Object = DBNull.Value
        ' DBNull and unparseable text give the supplied default, while 0 converts to False even
        ' when the default is True.
        Assert.Equal({True, True, False}, {modGeneral.NullToBool(n, True), modGeneral.NullToBool("junk", True), modGeneral.NullToBool(0, True)})
        ' NullToInt with no default gives -1 for DBNull, and text such as "12" is parsed.
        Assert.Equal({-1, 5, 12, 7}, {modGeneral.NullToInt(n), modGeneral.NullToInteger("x", 5), modGeneral.NullToInteger("12"), modGeneral.NullToInteger(Nothing, 7)})
        Assert.Equal({"d", "n", "12"}, {modGeneral.NullToString(n, "d"), modGeneral.NullToString(Nothing, "n"), modGeneral.NullToString(12)})
        Assert.Equal({2.5, 3.25}, {modGeneral.NullToDouble(n, 2.5), modGeneral.NullToDouble("3.25")})
        ' NullToDate falls back to 1 January 1970 both for DBNull and for text it cannot parse.
        Assert.Equal({#1/1/1970#, #2/3/2020#, #1/1/1970#}, {modGeneral.NullToDate(n), modGeneral.NullToDate("2020-02-03"), modGeneral.NullToDate("junk")})
        Assert.Equal({False, True, False}, {modGeneral.NullToBoolean(n), modGeneral.NullToBoolean("True"), modGeneral.NullToBoolean("junk")})
    End Sub

    <Fact>
    Public Sub CommandFilesAreReadWithoutBlankLines()
        Dim sFile As String = Path.Combine(NewTempDir(), "cmds.txt")
        File.WriteAllLines(sFile, {"one", "", "  ", "two"})
        ' Empty and whitespace-only lines are dropped; here four written lines come back as two.
        Assert.Equal({"one", "two"}, modGeneral.ReadAllLines(sFile))
        Dim lo As List(Of String) = Nothing
        Assert.True(modGeneral.LoadCommandsFromFile(sFile, lo))
        Assert.Equal({"one", "two"}, lo)
        ' A missing file gives False rather than an exception.
        Assert.False(modGeneral.LoadCommandsFromFile(sFile & ".missing", lo))
        Directory.Delete(Path.GetDirectoryName(sFile), True)
    End Sub
End Class
