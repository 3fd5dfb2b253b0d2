Option Explicit On
Option Strict On
Imports System.Text
Imports System.Security.Cryptography
Imports Ralvaria.Utilities.modByteFunctions
''' <summary>
''' AES256 Class (aka Rijndael)
''' </summary>
''' <remarks></remarks>
Public Class cAES256

    ''' <summary>
    ''' AES256 CBC (Cipher Block Chaining) and PKCS7 (Public Key Cryptography Standards #7)- padding 16 byte (128 bit) block with 32 byte (256 bit) KEY and BLOCK
    ''' </summary>
    ''' <param name="secretKey">32 byte Hex String</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' !NOTE! - TERMINOLOGY WARNING - SecretKey is the BLOCK and "KEY" in most Crypto use cases is the KEY.  BLOCK Size 16 bytes, KEY Size 32 bytes.
    ''' PADDING  - See https://en.Wikipedia.org/wiki/Padding_(cryptography) & PKCS#SEVEN https://en.wikipedia.org/wiki/Padding_(cryptography)#PKCS#7
    ''' </remarks>
    Public Function GetRijndaelManaged(ByVal secretKey As String) As RijndaelManaged
        'AES256 Settings; 
        Dim block(15) As Byte
        Dim key(31) As Byte
        Dim keyBytes() As Byte = HexStringToByteArray(secretKey)

        Array.Copy(keyBytes, key, Math.Min(key.Length, keyBytes.Length))
        Array.Copy(keyBytes, block, Math.Min(block.Length, keyBytes.Length))
        Dim rijndaelCipher As New RijndaelManaged With {
            .Mode = CipherMode.CBC,
            .Padding = PaddingMode.PKCS7,
            .KeySize = 256,
            .BlockSize = 128,
            .Key = key,
            .IV = block
            }
        Return rijndaelCipher
    End Function
    ''' <summary>
    ''' Encrypt Byte Array using AES256
    ''' </summary>
    ''' <param name="plainBytes">Plain Text Byte Array</param>
    ''' <param name="rijndaelManaged">Rijndael Managed from GetRijndaelManaged Function</param>
    ''' <returns>Encrypted BYTE array</returns>
    ''' <remarks></remarks>
    Public Function Encrypt(ByVal plainBytes() As Byte, ByRef rijndaelManaged As RijndaelManaged) As Byte()
        Using encryptor As ICryptoTransform = rijndaelManaged.CreateEncryptor()
            Return encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
        End Using
    End Function
    ''' <summary>
    ''' Decrypt Byte Array using AES256
    ''' </summary>
    ''' <param name="encryptedData">Encrypted Byte() array</param>
    ''' <param name="rijndaelManaged">Rijndael Managed from GetRijndaelManaged Function</param>
    ''' <returns>Byte() array</returns>
    ''' <remarks></remarks>
    Public Function Decrypt(ByVal encryptedData() As Byte,
        ByVal rijndaelManaged As RijndaelManaged) As Byte()
        Using decryptor As ICryptoTransform = rijndaelManaged.CreateDecryptor()
            Return decryptor.TransformFinalBlock(encryptedData, 0, encryptedData.Length)
        End Using
    End Function
    ''' <summary>
    ''' Encrypt Rijndael; takes a string and returns an encrypted BASE64 string using a 32 Byte HEX String AES256 Key
    ''' </summary>
    ''' <param name="plainText">Plain Text String</param>
    ''' <returns>BASE64 String</returns>
    ''' <remarks></remarks>
    Public Function Encrypt(ByVal plainText As String, ByVal Key As String) As String
        Dim plainBytes() As Byte = Encoding.UTF8.GetBytes(plainText)
        Using rijndaelCipher As RijndaelManaged = GetRijndaelManaged(Key)
            Return Convert.ToBase64String(Encrypt(plainBytes, rijndaelCipher))
        End Using
    End Function
    ''' <summary>
    ''' Decrypt Rijndael; takes an encrypted BASE64 string and returns a plain text string given a 32 byte HEX string (UTF8) AES256 key
    ''' </summary>
    ''' <param name="encryptedText">Encrypted Rijndael BASE64 String</param>
    ''' <param name="Key">32 byte AES256 Key as UTF8 or ASCII HEX String (String of 32 digit hex numbers for example 4041424344454647 4849505152535455 5657606162636465)</param>
    ''' <returns>UTF8 String</returns>
    ''' <remarks></remarks>
    Public Function Decrypt(ByVal encryptedText As String, ByVal Key As String) As String
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedText)
        Using rijndaelCipher As RijndaelManaged = GetRijndaelManaged(Key)
            Return Encoding.UTF8.GetString(Decrypt(encryptedBytes, rijndaelCipher))
        End Using
    End Function
End Class
