Imports Ralvaria.Utilities.cMD5Crypt
Imports System.Management
Imports System.Text

''' <summary>
''' Builds a per-machine identifier from hardware values read through WMI. GetDeviceId calls the
''' processor-ID, baseboard-serial and C: volume-serial readers, joins their text with no
''' separators, prefixes a constant, and hashes the result with GenerateHash, which uses the MD5
''' helper. It then strips symbols so the ID is upper-case letters and digits. The result is cached
''' in g_DeviceId and guarded by a static flag, so WMI is queried only on the first call in a
''' process. GetMACAddress and getCPU_ID are separate readers that GetDeviceId does not call.
''' </summary>
Public Module DeviceManagement
    Public g_DeviceId As String = ""
    Private METHOD_BUFFERED As Integer = 0
    Private Const ERROR_NOT_SUPPORTED As Integer = 50
    Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    Private FILE_ANY_ACCESS As Integer = 0
    Private FILE_DEVICE_HAL As Integer = 257

    ''' <summary>
    ''' Joins the ProcessorId of every processor instance in enumeration order with no separator. If
    ''' a value is Nothing, ToString throws, and GetDeviceId swallows that.
    ''' </summary>
    Private Function GetCPUIdS() As String
        Dim s As String = ""

        Dim mc As ManagementClass = New ManagementClass("Win32_Processor")
        For Each mo As ManagementObject In mc.GetInstances()
            s = s & mo.Properties.Item("ProcessorId").Value.ToString
        Next

        Return s
    End Function

    Private Function GetMotherboardSerial() As String
        Dim s As String = ""

        Dim mc As ManagementClass = New ManagementClass("Win32_BaseBoard")
        For Each mo As ManagementObject In mc.GetInstances()
            s = s & mo.Properties.Item("SerialNumber").Value.ToString
        Next

        Return s
    End Function

    Private Function GetMainVolumeSerial() As String
        Dim s As String = ""

        ' The WQL filter selects only the logical disk whose device ID is C:, so the result is
        ' empty when there is no such disk.
        Dim search As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT VolumeSerialNumber FROM win32_logicaldisk WHERE deviceid='C:'")
        For Each mo As ManagementObject In search.Get()
            s = s & mo.Properties.Item("VolumeSerialNumber").Value.ToString
        Next

        Return s
    End Function

    Private Function GetMACAddress() As String
        Dim managementClass As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim managementObjectCollection As ManagementObjectCollection = managementClass.GetInstances()
        Dim MACAddress As String = String.Empty
        For Each managementObject As ManagementObject In managementObjectCollection
            ' The empty check keeps the MAC of the first IP-enabled adapter and skips all later
            ' adapters.
            If MACAddress = String.Empty AndAlso CBool(managementObject("IPEnabled")) Then
                MACAddress = CStr(managementObject("MacAddress"))
                managementObject.Dispose()
            End If
        Next

        Return MACAddress
    End Function

    Public Function getCPU_ID() As String
        Dim cpuInfo As String = String.Empty
        Dim managClass As ManagementClass = New ManagementClass("Win32_Processor")
        Dim managCollec As ManagementObjectCollection = managClass.GetInstances()
        For Each managObj As ManagementObject In managCollec
            ' Unlike GetCPUIdS, this keeps only the first processor's ID.
            If cpuInfo = String.Empty Then
                cpuInfo = managObj.Properties.Item("ProcessorId").Value.ToString
            End If
        Next
        Return cpuInfo
    End Function

    Function GetDeviceId() As String
        ' The static local survives between calls. Once it is True, later calls return the cached
        ' g_DeviceId without touching WMI.
        Static bGenerated As Boolean = False

        If Not bGenerated Then
            Dim cpuInfo As String = ""
            Dim mbInfo As String = ""
            Dim vInfo As String = ""

            ' Each reader has its own Try, so a failure leaves only that part empty. If all three
            ' fail, the hash covers just the prefix.
            Try
                cpuInfo = GetCPUIdS()
            Catch ex As Exception
            End Try

            Try
                mbInfo = GetMotherboardSerial()
            Catch ex As Exception
            End Try

            Try
                vInfo = GetMainVolumeSerial()
            Catch ex As Exception
            End Try

            Dim lowLevelInfo As String = cpuInfo & mbInfo & vInfo
            ' Base64 output uses only A-Z, a-z, 0-9, '+', '/' and '='. Upper-casing and removing
            ' those symbols leaves only A-Z and 0-9.
            g_DeviceId = GenerateHash("_RALVARIA_" & lowLevelInfo).ToUpper.Replace("=", "").Replace("+", "").Replace(",", "").Replace("_", "").Replace("/", "").Replace("\", "")
            bGenerated = True
        End If

        Return g_DeviceId
    End Function

    Public Function GenerateHash(ByVal SourceText As String) As String
        Dim Ue As New UnicodeEncoding()
        ' UnicodeEncoding is UTF-16 little-endian, so every character hashes as two bytes.
        ' Changing the encoding would change every generated device ID.
        Dim ByteSourceText As Byte() = Ue.GetBytes(SourceText)
        Dim result As String = Convert.ToBase64String(RunMd5HashAsByteArray(ByteSourceText))

        Return result.Replace("/", "")
    End Function

End Module
