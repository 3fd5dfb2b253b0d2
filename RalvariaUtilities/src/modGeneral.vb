Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Security.Principal
Imports System.Security.AccessControl

Public Module modGeneral
	''' <summary>
	''' Used as the fallback result of NullToInt and NullToInteger.
	''' </summary>
	Public Const INVALID_ID As Integer = -1

	Public Function RemoveMoreThanOneSpace(ByVal myString As String) As String
		' Any run of two or more whitespace characters, including tabs and line breaks, becomes a
		' single space. For example, "a \t\n b" becomes "a b", while a lone tab is kept.
		Return Regex.Replace(myString, "\s{2,}", " ")
	End Function

	Public Function GetAppPath() As String
		GetAppPath = System.AppDomain.CurrentDomain.BaseDirectory
	End Function
	Public Function GetApplicationExecutablePath() As String
		' Static keeps the value between calls, so the path is worked out only on the first call.
		Static AppPath As String = ""
		If AppPath = "" Then AppPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location).ToString() + "\".Replace("\\", "\").Replace("file:\", "")
		Return AppPath
	End Function

	''' <summary>
	''' Returns the per-application folder under CommonApplicationData and creates it if it is
	''' missing. Assembly names starting with the tested prefix (in any case) share one folder name.
	''' Creation and permission errors are swallowed, and the path is returned either way.
	''' </summary>
	Public Function GetAndCreateAppDataPath(Optional allUsers As Boolean = True) As String
		GetAndCreateAppDataPath = ""
		Dim sAppName As String = My.Application.Info.AssemblyName
		If sAppName.ToLower.StartsWith("xpressentry") Then sAppName = "XPressEntry"
		GetAndCreateAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Ralvaria\" & sAppName & "\".Replace("\\", "\")
		If Directory.Exists(GetAndCreateAppDataPath) = False Then
			Dim uSid As SecurityIdentifier = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
			If Directory.Exists(GetAndCreateAppDataPath) = False Then
				Try
					' Create the directory it does not exist.
					Dim di As DirectoryInfo = Directory.CreateDirectory(GetAndCreateAppDataPath)
					' grant user full access to this folder.
					If allUsers Then
						Dim dsACL As DirectorySecurity = di.GetAccessControl()
						' InheritOnly together with both inherit flags makes the Users Modify rule
						' apply to files and subfolders created inside the folder, not to the
						' folder entry itself.
						Dim rule As FileSystemAccessRule = New FileSystemAccessRule(uSid, FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)

						Dim modified As Boolean
						' The rule is merged into the in-memory ACL. It takes effect on disk only
						' when SetAccessControl writes it back on the next line.
						dsACL.ModifyAccessRule(AccessControlModification.Add, rule, modified)
						di.SetAccessControl(dsACL)
					End If

				Catch ex As Exception
					' The directory was not created
				End Try
			End If
		End If
	End Function

	''' <summary>
	''' Appends sMsg as one line to sDir &amp; sFile, creating the folder if needed. Because sDir
	''' and sFile are ByRef, the caller gets back the defaults chosen here. A supplied sDir must end
	''' with a separator, since it is joined directly to the file name. Errors go to sErr and the
	''' function returns False.
	''' </summary>
	Public Function AddToLogFile(ByVal sMsg As String, Optional ByRef sFile As String = "", Optional ByRef sDir As String = "", Optional ByRef sErr As String = "", Optional ByRef boolDebugPrint As Boolean = True) As Boolean

		Try
			If sDir = "" Then
				sDir = (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Ralvaria\" & My.Application.Info.AssemblyName & "\log\").Replace("\\", "\")
			End If
			If System.IO.Directory.Exists(sDir) = False Then
				System.IO.Directory.CreateDirectory(sDir)
			End If

			Dim sw As StreamWriter
			If sFile = "" Then
				' The default gives one log file per local calendar day.
				sFile = "LOG-" & Format(Now, "yyyy-MM-dd") & ".txt"
			End If
			sw = New StreamWriter(sDir & sFile, True)
			sw.WriteLine(sMsg)
			sw.Close()
			Return True
		Catch ex As Exception
			sErr = ex.Message
			Return False
		End Try

	End Function


	''' <summary>
	''' Builds a report made of a header, the application title with its four-part version, the
	''' current call stack up to iDepth frames, and the exception's type, message and stack trace,
	''' followed by up to three levels of inner exceptions. A failure while building still returns
	''' the text gathered so far.
	''' </summary>
	Public Function GetExceptionText(e As Exception, Optional ByVal iDepth As Integer = 25) As String
		Dim sb As New System.Text.StringBuilder
		Try

			sb.AppendLine("--------------------------------------------")
			sb.AppendLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
			sb.AppendLine("Please email this file to support@vendor.example")
			sb.AppendLine("along with a description of what you were doing")
			sb.AppendLine("--------------------------------------------")
			sb.AppendLine("------" & My.Application.Info.Title & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & "------")
			sb.AppendLine("---Calling Functions---------------------------")
			sb.AppendLine(modGeneral.GetStackTraceString(iDepth))
			sb.AppendLine("---Exception Message--------------------------")
			sb.AppendLine(e.GetType().ToString())
			sb.AppendLine(e.Message)
			sb.AppendLine("---Exception Stack Trace----------------------")
			sb.AppendLine(e.StackTrace)
			If e.InnerException IsNot Nothing Then
				sb.AppendLine("---Begin Inner Exception  ------------------")
				' Each nested call adds that exception's own inner chain. Deeper exceptions
				' therefore also appear inside this block, not only in the explicit blocks below.
				' Nested calls always use a depth of 25.
				sb.AppendLine(modGeneral.GetExceptionText(e.InnerException, 25))
				sb.AppendLine("---End Inner Exception  --------------------")
				If e.InnerException.InnerException IsNot Nothing Then
					sb.AppendLine("---Begin Inner Inner Exception  ------------------")
					sb.AppendLine(modGeneral.GetExceptionText(e.InnerException.InnerException, 25))
					sb.AppendLine("---End Inner Inner Exception  --------------------")
					If e.InnerException.InnerException.InnerException IsNot Nothing Then
						sb.AppendLine("---Begin Inner Inner Inner Exception  ------------------")
						sb.AppendLine(modGeneral.GetExceptionText(e.InnerException.InnerException.InnerException, 25))
						sb.AppendLine("---End Inner Inner Inner Exception  --------------------")
					End If
				End If
			End If

		Catch ex As Exception

		End Try
		Return sb.ToString

	End Function

	Public Function GetStackTraceString(Optional ByVal iDepth As Integer = 5) As String

		Dim sb As StringBuilder = New StringBuilder
		Try

			Dim stackTrace = New System.Diagnostics.StackTrace()

			sb.AppendLine("-Calling Functions---------------------------")
			' Frame 0 is this method, so listing starts at its caller. The check runs after each
			' append, so iDepth 5 lists frames 1 through 6.
			For iStack = 1 To stackTrace.FrameCount - 1
				sb.AppendLine(GetCallingFunction(iStack, stackTrace))
				If iStack > iDepth Then Exit For
			Next


			Return sb.ToString
		Catch ex As Exception
			Return "Error Getting Stack Trace"
		End Try
	End Function

	Public Function GetCallingFunction(iDepth As Integer, stackTrace As System.Diagnostics.StackTrace) As String

		Dim methodInfo = stackTrace.GetFrame(iDepth).GetMethod
		' Only the method name is given, without its declaring type.
		Return (String.Format("  {0} ", methodInfo.Name))

	End Function


	'Binary Pickling and Un Pickling of Datatypes
	Public Function DeSerializeDataFromB64(ByVal sB64 As String) As Object
		' Decodes base64 and rebuilds the object with BinaryFormatter. Empty input returns
		' Nothing, and malformed base64 throws. This is the reverse of SerializeDatatoB64.
		Dim bf As New BinaryFormatter
		Dim ms As New MemoryStream
		Dim byData() As Byte = Convert.FromBase64String(sB64)
		If byData.Length = 0 Then
			Return Nothing
		Else
			ms.Write(byData, 0, byData.Length)
			ms.Position = 0
			Return bf.Deserialize(ms)
		End If
	End Function
	''' <summary>
	''' The object graph must be serializable, otherwise Serialize throws. The bytes are returned as
	''' base64 so they can be stored as text.
	''' </summary>
	Public Function SerializeDatatoB64(ByVal oData As Object) As String
		Dim bf As New BinaryFormatter
		Dim ms As New MemoryStream

		bf.Serialize(ms, oData)

		Return Convert.ToBase64String(ms.ToArray)
	End Function

	''' <summary>
	''' DBNull or a failed conversion gives bDefault. On Error jumps to L0 and keeps that value.
	''' CBool(Nothing) gives False, not bDefault.
	''' </summary>
	Public Function NullToBool(ByVal vArg As Object, Optional ByVal bDefault As Boolean = False) As Boolean
		NullToBool = bDefault

		On Error GoTo L0
		If vArg IsNot DBNull.Value Then NullToBool = CBool(vArg)

L0:
		' This clears the error handler before returning.
		On Error GoTo 0
	End Function

	Public Function NullToInt(ByVal vArg As Object, Optional ByVal iDefault As Integer = INVALID_ID) As Integer
		Return NullToInteger(vArg, iDefault)
	End Function

	Public Function NullToString(ByVal vArg As Object, Optional ByVal sDefault As String = "") As String
		Dim sAns As String = sDefault

		If vArg Is DBNull.Value Then
			sAns = sDefault
		ElseIf vArg Is Nothing Then
			sAns = sDefault
		Else
			Try
				sAns = CStr(vArg)
			Catch ex As Exception

			End Try
		End If

		Return sAns
	End Function

	''' <summary>
	''' The value's text form goes through Integer.TryParse. For example, "42" gives 42, while "4.5"
	''' and "abc" give iDefault. DBNull and Nothing hit the empty branch and keep iDefault.
	''' </summary>
	Public Function NullToInteger(ByVal Value As Object, Optional ByVal iDefault As Integer = INVALID_ID) As Integer
		Dim iRet As Integer = iDefault
		Try
			If IsDBNull(Value) Or Value Is Nothing Then
			ElseIf Integer.TryParse(CStr(Value), iRet) = False Then
				' TryParse sets iRet to 0 on failure, so the default has to be restored here.
				iRet = iDefault
			End If
		Catch ex As Exception
			iRet = iDefault
		End Try
		Return iRet
	End Function

	Public Function NullToDouble(ByVal Value As Object, Optional ByVal dDefault As Double = 0.0) As Double
		Dim dRet As Double = dDefault
		Try
			' Val reads the leading number, so "12abc" gives 12. Text with no leading number gives
			' 0, not dDefault.
			If Not IsDBNull(Value) Then dRet = Val(Value)
		Catch ex As Exception
		End Try
		Return dRet
	End Function

	Public Function NullToDate(ByVal Value As Object) As Date
		' DBNull or a failed conversion returns this fixed date.
		Dim dRet As Date = #1/1/1970#
		Try
			If Not IsDBNull(Value) Then dRet = CDate(Value)
		Catch ex As Exception
		End Try
		Return dRet
	End Function

	Public Function NullToBoolean(ByVal Value As Object) As Boolean
		Dim bRet As Boolean = False
		Try
			' Unlike NullToBool, the fallback is always False, and Try replaces On Error.
			If Not IsDBNull(Value) Then bRet = CBool(Value)
		Catch ex As Exception
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Returns the lines in file order, skipping lines that are empty or only whitespace. Kept
	''' lines are not trimmed. A missing file throws.
	''' </summary>
	Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
		Dim lo As New List(Of String)
		Using sr As New StreamReader(sFile)
			Dim s As String
			While sr.EndOfStream = False
				s = sr.ReadLine
				If Not s.Trim = "" Then lo.Add(s)
			End While
		End Using
		Return lo

	End Function

	''' <summary>
	''' Returns False and leaves loColl untouched when the file is missing or cannot be read. On
	''' success, loColl is replaced by a new list rather than filled in place.
	''' </summary>
	Public Function LoadCommandsFromFile(ByVal sFile As String, ByRef loColl As List(Of String)) As Boolean

		LoadCommandsFromFile = False
		If File.Exists(sFile) Then

			Try

				If loColl Is Nothing Then
					loColl = New List(Of String)
				End If
				loColl = ReadAllLines(sFile)
				LoadCommandsFromFile = True

			Catch ex As Exception
				Return False
			End Try
		End If

		Return LoadCommandsFromFile

	End Function


	Public Function AppIsCompiledForx86() As Boolean

		Dim currentAssembly As System.Reflection.Assembly
		Dim currentKind As System.Reflection.PortableExecutableKinds
		Dim machine As System.Reflection.ImageFileMachine

		currentAssembly = System.Reflection.Assembly.GetExecutingAssembly
		currentAssembly.ManifestModule.GetPEKind(currentKind, machine)

		' This is True only when the executing assembly is marked as requiring 32-bit. An AnyCPU
		' build returns False even when it runs as a 32-bit process.
		Return (currentKind And System.Reflection.PortableExecutableKinds.Required32Bit) <> 0

	End Function


End Module
