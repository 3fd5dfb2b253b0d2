Imports System.IO

Public Module modFileFunctions

    ''' <summary>
    ''' Passes DocName to Process.Start. On failure it shows a message box with the path and the
    ''' error, and returns False.
    ''' </summary>
    Public Function OpenDocument(ByVal DocName As String) As Boolean
        Try
            Process.Start(DocName)
            OpenDocument = True
        Catch ex As Exception
            MsgBox("File: " & DocName & vbCrLf & ex.Message)
            OpenDocument = False
        End Try
    End Function
    Public Function FolderExists(ByVal FolderPath As String) As Boolean

        ' This is False both for a missing path and for a path that names a file rather than a
        ' folder.
        FolderExists = New DirectoryInfo(FolderPath).Exists

    End Function

    ''' <summary>
    ''' Splits a path into its parts. For example, "C:\a\report.v1.txt" gives sPath "C:\a", sFile
    ''' "report.v1.txt", sFileNoExt "report.v1" and sExtension "txt". An invalid path returns False
    ''' and leaves the ByRef values unset.
    ''' </summary>
    Public Function SplitFile(ByVal sFileFullPath As String, Optional ByRef sPath As String = "", Optional ByRef sFile As String = "", Optional ByRef sExtension As String = "", Optional ByRef sFileNoExt As String = "") As Boolean
        Try
            Dim fi As FileInfo

            fi = New FileInfo(sFileFullPath)

            sPath = fi.DirectoryName
            sFile = fi.Name
            ' The kept length is the name length minus the extension length (the extension
            ' includes its dot). For "report.v1.txt" that is 13 - 4 = 9 characters.
            sFileNoExt = modByteFunctions.Left(fi.Name, Len(fi.Name) - Len(fi.Extension))
            sExtension = fi.Extension.Replace(".", "")

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the full path of the most recently created file in sPath whose name contains
    ''' sSearch, or "" when nothing matches. A missing directory throws, because GetFiles is outside
    ''' any Try.
    ''' </summary>
    Public Function GetLatestFileMatchingName(ByVal sSearch As String, ByVal sPath As String) As String
        Dim sFile As String = ""
        ' Only files created after this fixed starting date can be chosen.
        Dim dteLatest As Date = CDate("April 5, 1968")

        Dim d = New DirectoryInfo(sPath)
        ' Get the files;
        For Each myFile As FileInfo In d.GetFiles("*" & sSearch & "*")
            ' Both sides are in UTC, so the comparison is not affected by the local offset. With
            ' the strict ">", the first file enumerated wins a tie.
            If myFile.CreationTime.ToUniversalTime() > dteLatest Then
                sFile = myFile.FullName
                dteLatest = myFile.CreationTime.ToUniversalTime()
            End If
        Next
        Return sFile
    End Function

    ''' <summary>
    ''' Searches the folder of sFile for any file whose name contains sFile's base name, whatever
    ''' its extension. For example, "C:\logs\app.txt" searches C:\logs with the pattern "*app*".
    ''' </summary>
    Public Function GetLatestFileMatchingName(ByVal sFile As String) As String
        Dim dteLatest As Date = CDate("April 5, 1968")
        Dim sSearch As String = ""
        Dim sPath As String = ""
        Dim sSearchFile As String = sFile
        Dim sTemp As String = ""
        Dim sExt As String = ""

        SplitFile(sSearchFile, sPath, sTemp, sExt, sSearch)

        GetLatestFileMatchingName = GetLatestFileMatchingName(sSearch, sPath)

    End Function

    ''' <summary>
    ''' Like the overload above, but it keeps the extension. For "C:\logs\app.txt" the pattern
    ''' becomes "*app*.txt*". Null or empty input returns "" without touching the disk.
    ''' </summary>
    Public Function GetLatestFileMatchingNameAndExt(ByVal sFile As String) As String
        If String.IsNullOrEmpty(sFile) = True Then
            GetLatestFileMatchingNameAndExt = ""
        Else
            Dim dteLatest As Date = CDate("April 5, 1968")
            Dim sSearch As String = ""
            Dim sPath As String = ""
            Dim sSearchFile As String = sFile
            Dim sTemp As String = ""
            Dim sExt As String = ""

            SplitFile(sSearchFile, sPath, sTemp, sExt, sSearch)

            Return GetLatestFileMatchingName(sSearch & "*." & sExt, sPath)

        End If
    End Function

    ''' <summary>
    ''' Reads the whole file as text. On failure it puts the message in ErrInfo and returns "". The
    ''' Finally block closes the reader on both paths.
    ''' </summary>
    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        Dim strContents As String
        Dim objReader As StreamReader = Nothing
        Try

            objReader = New StreamReader(FullPath)
            strContents = objReader.ReadToEnd()

            Return strContents
        Catch Ex As Exception
            ErrInfo = Ex.Message
            GetFileContents = ""
        Finally
            If objReader IsNot Nothing Then
                objReader.Close()
                objReader.Dispose()
                objReader = Nothing
            End If
        End Try
        ' This line is reached only from the Catch path and returns the "" set there.
        Return GetFileContents
    End Function

    ''' <summary>
    ''' Writes strData to FullPath, appending when bAppend is True and otherwise creating or
    ''' overwriting the file. True is returned only after Close succeeds, so errors raised while
    ''' flushing are reported through ErrInfo.
    ''' </summary>
    Public Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "", Optional ByVal bAppend As Boolean = False) As Boolean
        Dim bAns As Boolean = False
        Dim objReader As StreamWriter = Nothing

        Try
            objReader = New StreamWriter(FullPath, bAppend)
            objReader.Write(strData)
            objReader.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
            Try
                If objReader IsNot Nothing Then objReader.Dispose()
            Catch
            End Try
        End Try

        Return bAns

    End Function

    ''' <summary>
    ''' Same as SaveTextToFile, but it passes Encoding.UTF8, which writes a byte-order mark when the
    ''' file is written from its start.
    ''' </summary>
    Public Function SaveFileUTF8(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "", Optional ByVal bAppend As Boolean = False) As Boolean
        Dim bAns As Boolean = False
        Dim objReader As StreamWriter = Nothing

        Try
            objReader = New StreamWriter(FullPath, bAppend, System.Text.Encoding.UTF8)
            objReader.Write(strData)
            objReader.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
            Try
                If objReader IsNot Nothing Then objReader.Dispose()
            Catch
            End Try
        End Try

        Return bAns

    End Function

End Module
