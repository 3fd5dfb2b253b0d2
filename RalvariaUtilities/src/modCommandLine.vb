Imports System.IO

Public Module modCommandLine
    Private m_bKillProcess As Boolean
    Public Sub killProcess()
        m_bKillProcess = True
    End Sub
    ''' <summary>
    ''' Runs sCommand with sParams through "cmd.exe /c" in sPath, or in the application base
    ''' directory when sPath is empty, and returns what the command wrote to standard output.
    ''' Standard error is returned through strError. An empty command returns "Empty Command!" and
    ''' starts nothing.
    ''' </summary>
    Public Function runProcess(sCommand As String, Optional ByVal sPath As String = "", Optional ByVal sParams As String = "", Optional ByRef strError As String = "") As String
        Dim output As String = ""
        Dim processInfo As ProcessStartInfo
        Dim oProcess As Process = New Process

        processInfo = New ProcessStartInfo(sCommand)
        If sPath = "" Then sPath = modGeneral.GetAppPath()
        ' This parses as (sCommand = "") = False, so the branch runs only for a non-empty command.
        If sCommand = "" = False Then
            Try
                Dim args As String = ""
                Dim procStartInfo As New ProcessStartInfo("cmd.exe")
                procStartInfo.UseShellExecute = False
                procStartInfo.CreateNoWindow = True
                procStartInfo.RedirectStandardOutput = True
                procStartInfo.RedirectStandardError = True
                procStartInfo.WorkingDirectory = sPath
                Dim proc As New Process()
                args = sCommand & " " & sParams
                ' "/c" makes cmd exit once the command finishes, which lets both redirected
                ' streams reach their end.
                procStartInfo.Arguments = "/c " & args
                proc.StartInfo = procStartInfo
                proc.Start()

                Dim sr As StreamReader = proc.StandardOutput
                Dim ser As StreamReader = proc.StandardError
                ' Standard error is drained on another task while standard output is read here, so
                ' a full error pipe cannot stall the child while stdout is still open.
                Dim serText As Task(Of String) = ser.ReadToEndAsync()

                While Not sr.EndOfStream
                    Try
                        Dim iChar As Integer = sr.Read()
                        ' Characters with code 0 are dropped. Every other character is appended
                        ' one at a time.
                        If Not iChar = 0 Then
                            output &= Chr(iChar)
                        End If
                    Catch ex As Exception
                        ' On a read failure, the error message is placed in front of the output
                        ' gathered so far, and reading stops.
                        output = ex.Message & vbCrLf & output
                        Exit While
                    End Try
                End While

                ' Result blocks until the error stream has been read to its end.
                strError = serText.Result
                ser.Close()
                proc.Close()
            Catch ex As Exception
                ' When the start fails, the error goes to strError and the returned output stays
                ' "".
                strError = "Failed to Run Process: " & ex.Message
            End Try
        Else
            output = "Empty Command!"
        End If
        Return output
    End Function

End Module
