Imports System.Reflection
Imports ManyReadersTestApp

' About > Update against the stand-in's update route, at the address the program names.
<Collection("stand-in server")>
Public Class UpdateTests
    ''' <summary>
    ''' The private method is called through reflection, and Invoke writes its ByRef results back
    ''' into args, so they are read from there afterwards.
    ''' </summary>
    Private Shared Function CheckForUpdate(frm As frmManyReadersTest, ByRef sLatest As String, ByRef sUrl As String, ByRef sFile As String) As Boolean
        Dim args As Object() = {"0", "", "", ""}
        Dim bRet As Boolean = CBool(GetType(frmManyReadersTest).GetMethod("TryGetLatestInstallerInfo", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args))
        sLatest = CStr(args(1)) : sUrl = CStr(args(2)) : sFile = CStr(args(3))
        Return bRet
    End Function

    <Fact>
    Public Sub NewerInstallerIsFoundAndDownloadedToTheTempFolder()
        Using srv As New StandInServer(bUpdates:=True), frm As New frmManyReadersTest()
            Dim sLatest As String = "", sUrl As String = "", sFile As String = ""
            ' Only version 1.0.0 is present at first, and the check must report nothing newer.
            File.WriteAllBytes(Path.Combine(srv.UpdatesFolder, "ManyReadersTester_1.0.0.msi"), {1})
            Assert.False(CheckForUpdate(frm, sLatest, sUrl, sFile))

            ' Values i Mod 251 do not line up with 256-byte blocks, so the byte-for-byte
            ' comparison below catches shifted or repeated chunks.
            Dim baInstaller As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray()
            File.WriteAllBytes(Path.Combine(srv.UpdatesFolder, "ManyReadersTester_1.0.5.msi"), baInstaller)
            Assert.True(CheckForUpdate(frm, sLatest, sUrl, sFile))
            Assert.Equal("1.0.5", sLatest)
            Assert.Equal("ManyReadersTester_1.0.5.msi", sFile)
            Assert.StartsWith("https://updates.example/", sUrl)

            ' The download must land in the ManyReadersTesterUpdate subfolder of the temp folder,
            ' under the file name that was found.
            Dim sPath As String = CStr(GetType(frmManyReadersTest).GetMethod("DownloadInstallerToTemp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {sUrl, sFile}))
            Assert.Equal(Path.Combine(Path.GetTempPath(), "ManyReadersTesterUpdate", "ManyReadersTester_1.0.5.msi"), sPath)
            Assert.Equal(baInstaller, File.ReadAllBytes(sPath))
        End Using
    End Sub
End Class
