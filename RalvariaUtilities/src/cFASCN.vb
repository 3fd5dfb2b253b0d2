''' <summary>
''' Decodes a 25-byte packed FASC-N. Its 200 bits form 40 five-bit characters: 39 data and sentinel
''' characters, then the LRC.
''' </summary>
Public Class cFASCN

    'named these from the POV from the decode.  If running descap, you'd have to 
    'do LBF - most significant bit first. 00010 for a BCD 1.

    Public Enum WiegandModes
        FASCN_40 'e.g. "Quick Badge"
        FASCN_64  '"UHF"
        FASCN_75 '"UHF FIPS75"
        FASCN_128 '128 bit iCopy
        FASCN_200 '200 bit (16 byte) from TWIC - included here as convenience
        FASCN_40_BDC_REV    'Original HID
        FASCN_64_BDC_REV    'iCopy
    End Enum

    Public Const LENGTH_FASCN_PACKED = 25
    Public Const LENGTH_FASCN_UNPACKED = 40

    Public AgencyCode As String
    Public SystemCode As String
    Public CredentialNumber As String
    Public CredentialSeries As String
    Public IndividualCredentialIssue As String
    Public PersonIdentifier As String
    Public OrganizationCategory As String
    Public OrganizationIdentifier As String
    Public PersonOrganizationAssociation As String


    Public BCD_AgencyCode As String
    Public BCD_SystemCode As String
    Public BCD_CredentialNumber As String
    Public BCD_CredentialSeries As String
    Public BCD_IndividualCredentialIssue As String
    Public BCD_PersonIdentifier As String
    Public BCD_OrganizationCategory As String
    Public BCD_OrganizationIdentifier As String
    Public BCD_PersonOrganizationAssociation As String
    Public BCD_LRC As String

    Public aucPacked(LENGTH_FASCN_PACKED - 1) As Byte
    Public aucUnpacked(LENGTH_FASCN_UNPACKED - 1) As Byte

    Public sUnpacked As String
    Public sBits As String 'returns ACTUAL BCD - the 5 6 7 8 LSBF..one BCD is 5 bits

    Private m_CalcLRC(3) As Integer   'used for calculating LRC.  Summation of BCD

    ''' <summary>
    ''' Each pattern is four data bits, least significant first, plus an odd parity bit. For BCD_3
    ''' "11001", the data 1100 reversed is 0011 = 3, and three ones make the count odd.
    ''' </summary>
    Private Const BCD_0 = "00001" 'or %00000 for IT's definition
    Private Const BCD_1 = "10000"
    Private Const BCD_2 = "01000"
    Private Const BCD_3 = "11001"
    Private Const BCD_4 = "00100"
    Private Const BCD_5 = "10101"
    Private Const BCD_6 = "01101"
    Private Const BCD_7 = "11100"
    Private Const BCD_8 = "00010"
    Private Const BCD_9 = "10011"
    Private Const BCD_S = "11010" 'Start Sentinal (1101)
    Private Const BCD_F = "10110" 'Field Separator (%0110)
    Private Const BCD_E = "11111" 'End Sentinal (%1111)

    ''' <summary>
    ''' Keeps the first four bits of every five, so a 20-bit field becomes 16 bits. The length must
    ''' be a multiple of five or Substring throws.
    ''' </summary>
    Private Function RemoveParityBits(ByVal sField As String) As String

        Dim j = 1
        Dim strBitsNoParity As String = ""

        For j = 0 To sField.Length - 1 Step 5
            strBitsNoParity = strBitsNoParity + sField.Substring(j, 4)
        Next

        Return strBitsNoParity

    End Function


    ''' <summary>
    ''' Reverses each group, turning a least-significant-first digit into most-significant-first:
    ''' "1000" becomes "0001".
    ''' </summary>
    Private Function ReverseBCD(ByVal sField As String, Optional iSizeBCD As Integer = 4) As String
        Dim j = 1
        Dim strBitsReverse As String = ""

        For j = 0 To sField.Length - 1 Step iSizeBCD
            strBitsReverse = strBitsReverse + StrReverse(sField.Substring(j, iSizeBCD))
        Next

        Return strBitsReverse
    End Function


    'Return the output to HID software
    'Typical 37 bit (Wiegand Aware): AgencyCode:SystemCode:CredentialNumber
    'Typical 37 bit (Programmed Reader) (e.g SI T1001 Short Range Proximity): CredentialNumber SystemCode
    Public Function GetFascnWiegand(iFormat As WiegandModes, Optional sExpDate As String = "") As String

        Dim sWiegand As String = ""
        Dim strLRCEven As String
        Dim strLRCOdd As String


        'Check that there is data to process

        If Me.sBits.Length <> 200 Then
            Throw New Exception("FASCN Length Incorrect - should be 25 bytes: " & Val(Me.sBits.Length / 8))
        End If

        Dim sAgencyBCD = BCD_AgencyCode
        Dim sSystemBCD = BCD_SystemCode
        Dim sCredBCD = BCD_CredentialNumber
        Dim sSeriesBCD = BCD_CredentialSeries
        Dim sIndivBCD = BCD_IndividualCredentialIssue
        Dim sPersonBCD = BCD_PersonIdentifier
        Dim sOrgCatBCD = BCD_OrganizationCategory
        Dim sOrgIDBCD = BCD_OrganizationIdentifier
        Dim sOrgPersBCD = BCD_PersonOrganizationAssociation

        'everything below wouldn't make sense to have this stripped out
        If iFormat <> WiegandModes.FASCN_200 Then 'strip it out
            sAgencyBCD = RemoveParityBits(sAgencyBCD)
            sSystemBCD = RemoveParityBits(sSystemBCD)
            sCredBCD = RemoveParityBits(sCredBCD)
            sSeriesBCD = RemoveParityBits(sSeriesBCD)
            sIndivBCD = RemoveParityBits(sIndivBCD)
            sPersonBCD = RemoveParityBits(sPersonBCD)
            sOrgCatBCD = RemoveParityBits(sOrgCatBCD)
            sOrgIDBCD = RemoveParityBits(sOrgIDBCD)
            sOrgPersBCD = RemoveParityBits(sOrgPersBCD)
        End If

        ' Runs after parity removal, since the default group of four lines up only with bare
        ' four-bit digits.
        If iFormat = WiegandModes.FASCN_40_BDC_REV Or iFormat = WiegandModes.FASCN_64_BDC_REV Then
            sAgencyBCD = ReverseBCD(sAgencyBCD)
            sSystemBCD = ReverseBCD(sSystemBCD)
            sCredBCD = ReverseBCD(sCredBCD)
            sSeriesBCD = ReverseBCD(sSeriesBCD)
            sIndivBCD = ReverseBCD(sIndivBCD)
            sPersonBCD = ReverseBCD(sPersonBCD)
            sOrgCatBCD = ReverseBCD(sOrgCatBCD)
            sOrgIDBCD = ReverseBCD(sOrgIDBCD)
            sOrgPersBCD = ReverseBCD(sOrgPersBCD)
        End If


        Select Case iFormat

            Case WiegandModes.FASCN_40, WiegandModes.FASCN_40_BDC_REV
                ' 4 system digits plus 6 credential digits, at 4 bits each, give 40 bits.
                sWiegand = sSystemBCD + sCredBCD

            Case WiegandModes.FASCN_64, WiegandModes.FASCN_64_BDC_REV
                ' 4+4+6+1+1 digits at 4 bits each give 64 bits.
                sWiegand = sAgencyBCD + sSystemBCD + sCredBCD + sSeriesBCD + sIndivBCD


            Case WiegandModes.FASCN_75

                ' Widths 14, 14, 20 and 25 total 73 bits, and the two parity bits bring this to
                ' 75. sExpDate must hold digits because it goes through CInt.
                sWiegand = d2b(CInt(Me.AgencyCode), 14) 'Fields 5,6,7

                sWiegand += d2b(CInt(Me.SystemCode), 14)

                sWiegand += d2b(CInt(Me.CredentialNumber), 20)

                sWiegand += d2b(CInt(sExpDate), 25) 'Field 10. 25 bits.  Expiration date is YYYYMMDD

                'other parity bits do not apply.
                strLRCEven = CalculateEvenParity(sWiegand.Substring(0, 37))
                ' Even parity covers the first 37 bits and odd parity covers the remaining 36; the
                ' two bits frame the data.
                strLRCOdd = CalculateOddParity(sWiegand.Substring(37))
                sWiegand = strLRCEven & sWiegand & strLRCOdd

            Case WiegandModes.FASCN_128
                ' All 32 digits at 4 bits each give 128 bits.
                sWiegand = sAgencyBCD + sSystemBCD + sCredBCD + sSeriesBCD + sIndivBCD + sPersonBCD + sOrgCatBCD + sOrgIDBCD + sOrgPersBCD

            Case WiegandModes.FASCN_200
                ' Only this format keeps parity bits, sentinels and the LRC.
                sWiegand = sBits

            Case Else
                Throw New Exception("Unknown FASCN Wiegand Format")

        End Select

        Return sWiegand


    End Function

    ''' <summary>
    ''' Returns the bit that makes the count of ones even: "1011" has three ones, so the result is
    ''' "1".
    ''' </summary>
    Public Function CalculateEvenParity(sBin As String) As String

        sBin = sBin.Replace("0", "")

        If sBin.Length Mod 2 = 1 Then
            Return "1"
        End If

        Return "0"

    End Function

    ''' <summary>
    ''' Returns the bit that makes the count of ones odd: "1011" gives "0".
    ''' </summary>
    Public Function CalculateOddParity(sBin As String) As String

        sBin = sBin.Replace("0", "")

        If sBin.Length Mod 2 = 1 Then
            Return "0"
        End If

        Return "1"

    End Function

    Public Sub New(ba() As Byte)
        ExtractFields(ba)
    End Sub

    Public Sub New(sHexString As String)
        ExtractFields(HexStringToByteArray(sHexString))
    End Sub

    Private Sub ExtractFields(ba() As Byte)

        If ba.Length <> LENGTH_FASCN_PACKED Then
            Throw New Exception("FASC-N data not 25 bytes long : " & ba.Length)
        End If

        ' Arrays are reference types, so this keeps the caller's array and later changes to it
        ' show here.
        aucPacked = ba
        UnpackFASCN()


        ' Character indexes: 0 is the start sentinel, separators sit at 5, 10, 17, 19 and 21, and
        ' the end sentinel is at 38. A group that matches no pattern adds no character and shifts
        ' every later index.
        Me.AgencyCode = sUnpacked.Substring(1, 4)
        Me.SystemCode = sUnpacked.Substring(6, 4)
        Me.CredentialNumber = sUnpacked.Substring(11, 6)
        Me.CredentialSeries = sUnpacked.Substring(18, 1)
        Me.IndividualCredentialIssue = sUnpacked.Substring(20, 1)
        Me.PersonIdentifier = sUnpacked.Substring(22, 10)
        Me.OrganizationCategory = sUnpacked.Substring(32, 1)
        Me.OrganizationIdentifier = sUnpacked.Substring(33, 4)
        Me.PersonOrganizationAssociation = sUnpacked.Substring(37, 1)

        'put it all in the BCD format
        Me.BCD_AgencyCode = Me.sBits.Substring(5, 20)
        ' Each bit offset is the character index times five. Agency at character 1 starts at bit
        ' 5, credential at 11 starts at bit 55, and the LRC at 39 starts at bit 195.
        Me.BCD_SystemCode = Me.sBits.Substring(30, 20)
        Me.BCD_CredentialNumber = Me.sBits.Substring(55, 30)
        Me.BCD_CredentialSeries = Me.sBits.Substring(90, 5)
        Me.BCD_IndividualCredentialIssue = Me.sBits.Substring(100, 5)
        Me.BCD_PersonIdentifier = Me.sBits.Substring(110, 50)
        Me.BCD_OrganizationCategory = Me.sBits.Substring(160, 5)
        Me.BCD_OrganizationIdentifier = Me.sBits.Substring(165, 20)
        Me.BCD_PersonOrganizationAssociation = Me.sBits.Substring(185, 5)
        Me.BCD_LRC = Me.sBits.Substring(195, 5)

    End Sub

    ''' <summary>
    ''' The 25 bytes become 50 hex digits, then the 200-character bit string that every field is
    ''' sliced from.
    ''' </summary>
    Private Sub UnpackFASCN()
        Dim strBCDString As String

        'get each byte into binary
        strBCDString = ByteArrayToHexString(aucPacked, False, -1L, -1L)

        'store the BCD 'printable' version
        sBits = ConvertHexToBinary(strBCDString)

        sUnpacked = ""
        Dim sTemp As String

        'OK, the goal here is to extract 40 fields of BCD, convert to integer, and place in a new buffer
        For j = 0 To aucUnpacked.Length - 2

            ' Covers characters 0 to 38. The LRC at 39 is read separately and left out of the
            ' column sums.
            sTemp = sBits.Substring(5 * j, 5)

            'store as integer byte
            aucUnpacked(j) = b2d(sTemp)

            'also store as string
            sUnpacked += cFASCN.BCD_To_Char(sTemp)

            ' m_CalcLRC is never reset, so it is correct only for the single decode each
            ' constructor performs.
            LrcAddToBitCount(sTemp)
        Next

        'get the last one as raw for the LRC
        sTemp = sBits.Substring(195, 5)
        ' Holds the LRC's raw five-bit value, not a digit.
        aucUnpacked(39) = b2d(sTemp)

        'run a check on the last LRC byte
        If sTemp <> LrcCreate() Then
            ' A mismatch throws, so construction fails on a bad LRC.
            Throw New Exception("LRC Error")
        End If

    End Sub

    'Calculate bit count for LRC
    Private Sub LrcAddToBitCount(ByVal sBCD As String)
        ' Only the four data bits are summed; the parity bit is ignored.
        Me.m_CalcLRC(0) += CInt(sBCD.Substring(0, 1))
        Me.m_CalcLRC(1) += CInt(sBCD.Substring(1, 1))
        Me.m_CalcLRC(2) += CInt(sBCD.Substring(2, 1))
        Me.m_CalcLRC(3) += CInt(sBCD.Substring(3, 1))
    End Sub

    'Return LRC  (Last Row Parity) in string form.  First four bits are for each 'column'
    'Fifth is the odd parity bit of the four, as on every other character
    Private Function LrcCreate() As String
        ' For example, column sums 7, 4, 2 and 1 give "1001". The two ones there make the fifth
        ' bit "1", so the result is "10011".
        Dim iLRCFail(3) As Integer
        Dim iLRCCount As Integer
        Dim sLRC As String

        iLRCCount = 0
        sLRC = ""
        For j = 0 To 3
            iLRCFail(j) = Me.m_CalcLRC(j) Mod 2
            iLRCCount += iLRCFail(j)
            sLRC += iLRCFail(j).ToString()
        Next

        sLRC += ((iLRCCount + 1) Mod 2).ToString

        Return sLRC

    End Function

    ''' <summary>
    ''' Expects a multiple of five bits. Any group that matches no pattern is dropped silently.
    ''' </summary>
    Public Shared Function BCD_To_Char(ByVal sBCD As String) As String

        Dim iBcdSize = 5
        Dim sOut As String = ""

        For k = 0 To sBCD.Length - 1 Step iBcdSize
            Select Case sBCD.Substring(k, iBcdSize)
                Case BCD_0
                    sOut += "0"
                Case BCD_1
                    sOut += "1"
                Case BCD_2
                    sOut += "2"
                Case BCD_3
                    sOut += "3"
                Case BCD_4
                    sOut += "4"
                Case BCD_5
                    sOut += "5"
                Case BCD_6
                    sOut += "6"
                Case BCD_7
                    sOut += "7"
                Case BCD_8
                    sOut += "8"
                Case BCD_9
                    sOut += "9"
                Case BCD_S
                    sOut += "S"
                Case BCD_F
                    sOut += "F"
                Case BCD_E
                    sOut += "E"

            End Select
        Next

        Return sOut

    End Function

    Public Shared Function CharToBcd(ByVal sBCD As String) As String

        Dim cOut As String = ""

        ' Spaces and nulls are trimmed only at the ends; any other unknown character is skipped
        ' below. For example, "S1" gives "11010" + "10000".
        sBCD = sBCD.Trim(" ", vbNullChar)

        For k = 0 To sBCD.Length - 1
            Select Case sBCD.Substring(k, 1)
                Case "0"
                    cOut += BCD_0
                Case "1"
                    cOut += BCD_1
                Case "2"
                    cOut += BCD_2
                Case "3"
                    cOut += BCD_3
                Case "4"
                    cOut += BCD_4
                Case "5"
                    cOut += BCD_5
                Case "6"
                    cOut += BCD_6
                Case "7"
                    cOut += BCD_7
                Case "8"
                    cOut += BCD_8
                Case "9"
                    cOut += BCD_9
                Case "S"
                    cOut += BCD_S ' Start Sentinal (1101)
                Case "F"
                    cOut += BCD_F  ' Field Separator (0110)
                Case "E"
                    cOut += BCD_E ' End Sentinal (1111)
                Case Else
                    'HW issue - characters of spaces were being inserted in data!  No need to throw, ignore

            End Select
        Next

        Return cOut

    End Function


End Class
