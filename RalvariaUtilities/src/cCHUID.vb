' Parses CHUID data, given as bytes or a hex string, into fields. ParseData reads an outer TLV
' that must carry tag 0x53, then walks the TLV elements in its value, storing recognised ones by
' tag. FASC-N and GUID go into preallocated buffers; expiration date, key map and signature get
' new buffers sized to their element.
Imports System.ServiceModel.Channels
Public Class cCHUID

    ''' <summary>
    ''' ByteArray(24) holds 25 bytes and ByteArray(15) 16, matching the packed FASC-N and GUID
    ''' lengths Fill copies into them.
    ''' </summary>
    Public baFASCN As New ByteArray(24)
    Public baGUID As New ByteArray(15)
    Public baAuthenticationKeyMap As ByteArray
    Public baAssymetricSignature As ByteArray
    Public baExpDate As New ByteArray(7)
    Public ExpDateBCD As String

    Private m_CHUID_TLV As New cTLV()


    Public Const CHUID_TAG As Integer = &H53


    ''' <summary>
    ''' Members without a value count up from the previous one, so agency code is 0x31 through
    ''' expiration date 0x35, and signature 0x3E.
    ''' </summary>
    Public Enum CHUID_TAGS
        CHUID_TAG_FASC_N = &H30
        CHUID_TAG_AGENCY_CODE
        CHUID_TAG_ORGANIZATION_IDENTIFIER
        CHUID_TAG_DUNS
        CHUID_TAG_GUID
        CHUID_TAG_EXPIRATION_DATE
        CHUID_TAG_AUTHENTICATION_KEY_MAP = &H3D
        CHUID_TAG_ISSUER_ASSYMETRIC_SIGNATURE
        CHUID_TAG_BUFFER_LENGTH = &HEE
        CHUID_TAG_ERROR_DETECTION_CODE = &HFE
    End Enum

    Private Enum DATA_LENGTHS
        LEN_FASCN_PACKED = 25
        LEN_DUNS = 9
        LEN_GUID = 16
        LEN_EXP_DATE = 8
    End Enum

    Public FASCN As cFASCN

    ''' <summary>
    ''' Only stores the FASC-N object; no CHUID bytes are parsed and the buffers keep their
    ''' defaults.
    ''' </summary>
    Public Sub New(oFascN As cFASCN)
        FASCN = oFascN

    End Sub

    Public Sub New(aucChuid() As Byte)

        Try
            ParseData(aucChuid)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub New(sHexCHUID As String)
        Dim aByte() As Byte
        Dim sNet As String = sHexCHUID.Replace(" ", "")

        If Not IsValidHex(sNet) Then
            Throw New Exception("Invalid Characters In Hex String")
        End If
        ' Two hex digits make one byte, so an odd count is rejected.
        If (sNet.Length Mod 2) <> 0 Then
            Throw New Exception("Invalid Hex String Length")
        End If

        Try
            aByte = HexStringToByteArray(sNet)
            ParseData(aByte)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    Public Sub ParseData(aucChuid() As Byte)

        Dim iNext As Int32 = 0
        Dim iLast As Int32 = 0
        Dim oTLV As New cTLV

        If aucChuid Is Nothing OrElse aucChuid.Length < 1 Then
            Throw New Exception("CHUID - Input Byte Array is Empty")
        End If

        cTLV.ParseSimpleTLV(aucChuid, m_CHUID_TLV, 0, iNext)
        If m_CHUID_TLV.Tag <> CHUID_TAG Then
            Throw New Exception("CHUID Tag not found in data.  " &
                                "Found XX, Expected YY".Replace("XX", m_CHUID_TLV.ToString).Replace("YY", CHUID_TAG.ToString))
        End If

        ' iLast is the offset of the next inner element in the outer value; -1 ends the loop, set
        ' when parsing fails or iNext passes the value's last byte.
        Do While iLast >= 0
            Try
                If Not cTLV.ParseSimpleTLV(m_CHUID_TLV.Value, oTLV, iLast, iNext) Then
                    iLast = -1
                    Continue Do
                End If

                If iNext > m_CHUID_TLV.Value.Length - 1 Then
                    iLast = -1
                Else
                    iLast = iNext
                End If

                ' Skipping empty elements also keeps the ByteArray constructors below off
                ' their iLength 0 path.
                If (oTLV.Length = 0) Then
                    Continue Do
                End If
            Catch ex As Exception
                ' A failure while reading an element ends parsing quietly, keeping fields already
                ' set; errors in the Select below, such as a bad FASC-N length, propagate.
                Exit Sub
            End Try

            ' Tags not listed, such as agency code, DUNS or error detection code, are skipped.
            Select Case oTLV.Tag
                Case CHUID_TAGS.CHUID_TAG_FASC_N
                    If (oTLV.Length = DATA_LENGTHS.LEN_FASCN_PACKED) Then
                        baFASCN.Fill(oTLV.Value, 0, oTLV.Length, ByteArray.ENDIAN.LITTLE)
                        FASCN = New cFASCN(oTLV.Value)
                    Else
                        Throw New Exception("Invalid Length. Found " & oTLV.Length.ToString & " Expected " & CInt(DATA_LENGTHS.LEN_FASCN_PACKED).ToString)
                    End If
                Case CHUID_TAGS.CHUID_TAG_GUID
                    ' A GUID over 16 bytes makes Fill throw.
                    baGUID.Fill(oTLV.Value, 0, oTLV.Length, ByteArray.ENDIAN.LITTLE)
                Case CHUID_TAGS.CHUID_TAG_EXPIRATION_DATE
                    baExpDate = New ByteArray(oTLV.Value, 0, oTLV.Length, ByteArray.ENDIAN.LITTLE)
                    ExpDateBCD = cFASCN.CharToBcd(baExpDate.AscString)
                Case CHUID_TAGS.CHUID_TAG_AUTHENTICATION_KEY_MAP
                    baAuthenticationKeyMap = New ByteArray(oTLV.Value, 0, oTLV.Length, ByteArray.ENDIAN.LITTLE)
                Case CHUID_TAGS.CHUID_TAG_ISSUER_ASSYMETRIC_SIGNATURE
                    baAssymetricSignature = New ByteArray(oTLV.Value, 0, oTLV.Length, ByteArray.ENDIAN.LITTLE)
            End Select

        Loop

    End Sub

    Private Function MakeBCD(sDate As String) As String
        Return ""

    End Function

End Class
