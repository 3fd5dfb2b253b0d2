Imports System.Security.Cryptography

Public Class cMD5Crypt
    ''' <summary>
    ''' Returns the MD5 digest (16 bytes) of the given bytes.
    ''' </summary>
    Public Shared Function RunMd5HashAsByteArray(ByVal baData As Byte()) As Byte()
        Using md5 As MD5 = MD5.Create()
            Return md5.ComputeHash(baData)
        End Using
    End Function
End Class
