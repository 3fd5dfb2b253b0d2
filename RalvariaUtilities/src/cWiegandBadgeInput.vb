' Turns one badge read into a Wiegand bit string plus the named field values of a matching Wiegand
' format, and can also encode an employee number and facility code into bits. Each constructor
' runs Initialize, which resets state and checks the defaults and format list together. The second
' and third constructors then either keep a FASCN-source input as the employee ID or pass it to
' InterpretRawInput. That method classifies the text, finds the bit length, picks the first
' enabled format of that length, converts to bits and extracts fields into member state. ToString
' and BadgeNo render the format's Output_Format template from that state.
Option Explicit On
Imports System.Text.RegularExpressions
Imports Ralvaria.Utilities.modBaseConversions
Imports Ralvaria.Utilities.modWiegandFormats

''' <summary>
''' An instance holds the result of one interpretation in member fields. InterpretRawInput is public
''' and overwrites most of them, but ParsedFieldValues is cleared only when a format matches, so a
''' later call with no matching format keeps the earlier list.
''' </summary>
Public Class cWiegandBadgeInput
    ''' <summary>
    ''' The kind chosen by DetermineInputType. UNKNOWN makes InterpretRawInput throw, and the value
    ''' stays UNKNOWN after a FASCN pass-through.
    ''' </summary>
    Public Enum INPUT_TYPE
        UNKNOWN = -1
        BINARY = 0
        HEX = 1
        NUMERIC_ID = 2
    End Enum
    ''' <summary>
    ''' Used only for NUMERIC_ID input, where CreateBinaryFromFormat encodes it into the facility
    ''' field. It is -1 when the caller passed no defaults.
    ''' </summary>
    Private m_iDefaultFacilityCode As Integer
    ''' <summary>
    ''' The bit length assumed for NUMERIC_ID input, which also selects the format for it. With -1,
    ''' no format can match and numeric input throws.
    ''' </summary>
    Private m_iDefaultWiegandLength As Integer
    ''' <summary>
    ''' Set by the CHUID constructor, or by a 200-bit hex read that parses as a FASC-N. ToString
    ''' uses it for the agency and credential tokens.
    ''' </summary>
    Private m_oCHUID As cCHUID
    ''' <summary>
    ''' The candidate formats. SetWiegandFormat scans them in array order for the first enabled one
    ''' whose Number_Bits equals the read length.
    ''' </summary>
    Private m_aWF() As WIEGAND_FORMAT
    ''' <summary>
    ''' Only KEYBOARD_DEVICE and FASCN change behaviour. KEYBOARD_DEVICE enables the 45-bit
    ''' correction, and FASCN skips parsing in the constructors.
    ''' </summary>
    Private m_iBadgeDataSource As DATA_SOURCE
    Private m_sRawInput As String                                     'The original input in the Device's format i.e. Binary, Hex, Numeric
    Private m_sBinaryString As String                                 'The Binary Value of the Input  
    Private m_sHexString As String
    ''' <summary>
    ''' Declared As String, so each numeric assignment is stored as text. The comparisons with 45
    ''' and 200, CDbl and CInt convert it back. ResetValues stores "-1".
    ''' </summary>
    Private m_iWiegandBitLength As String
    Private m_iInputType As INPUT_TYPE

    ''' <summary>
    ''' Nothing when no enabled format has the read length. Byte reversal, CHUID detection, field
    ''' extraction and template output are all skipped in that case.
    ''' </summary>
    Private m_WF As WIEGAND_FORMAT                                    'The Wiegand Format used to parse this badge

    Private m_sEmployeeID As String                                     'The numeric employee ID read
    Private m_FacilityCode As String

    ''' <summary>
    ''' The raw field bits, before any modifier, that GetFieldValueFromBitString returns ByRef.
    ''' ToString uses them for the _HEX and _BIN tokens.
    ''' </summary>
    Private m_sEmpBits As String
    Private m_sFacBits As String

    ''' <summary>
    ''' The first constructor never sets this True, and neither does a direct call to
    ''' InterpretRawInput. Only the second and third constructors do, when their Try block
    ''' completes.
    ''' </summary>
    Private m_bValidObject As Boolean = False
    Private m_sErrorMessage As String

    ''' <summary>
    ''' One format field as read from the bit string. Binary holds the field's bits with the most
    ''' significant bit first, and Value holds the modified, converted number as text. The
    ''' constructor does not fill Modifier.
    ''' </summary>
    Public Class ParsedFieldValue
        Public Name As String
        Public Binary As String
        Public Value As String
        Public ConversionType As WIEGAND_READ_CONVERSIONS
        Public Modifier As String

        Public Sub New(sN As String, sBin As String, sVal As String, iType As WIEGAND_READ_CONVERSIONS)
            Name = sN
            Binary = sBin
            Value = sVal
            ConversionType = iType
        End Sub
        Public Function PrintInfo() As String
            Return "Field: " + Name + " Value: " + Value + " Binary: " + Binary + " Type: " + ConversionType.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Filled by FillParsedFieldValues in the format's field order. The name lookups below compare
    ''' trimmed, lower-cased names and return the first match.
    ''' </summary>
    Public ParsedFieldValues As New List(Of ParsedFieldValue)

    ''' <summary>
    ''' A keyboard-device read of exactly this many bits is passed through
    ''' CorrectXPressProxUnknownBadgeLen.
    ''' </summary>
    Private Const UNPROCESSED_RF_WIEGAND_DATA_LEN = 45                          'A length of HID data that has not been adjusted
    ''' <summary>
    ''' Both headers are compared against the first eight characters of the binary string. The
    ''' variable header is tested first.
    ''' </summary>
    Private Const HID_VARIABLE_HEADER = "00000001"
    Private Const HID_37_BIT_HEADER = "00000000"
    '-------------------------------------------------------------------------------------------------
    'NOTE:
    '   sRawInput may be in any of the following three forms
    '           Binary      
    '           Hex
    '           Numeric
    '-------------------------------------------------------------------------------------------------
    Public Enum DATA_SOURCE
        ''' <summary>
        ''' BadgeDataSourceName names only values 0 to 3, so FASCN, GAO_HID_READER and UNKNOWN all
        ''' show as "Not Specified".
        ''' </summary>
        UNKNOWN = -1
        KEYBOARD_DEVICE = 0
        ICLASS_READER = 1
        SMARTCARD_READER = 2
        SERIAL_BARCODE_READER = 3
        FASCN = 4
        GAO_HID_READER = 5
    End Enum
    '-------------------------------------------------------------------------------------------------
    Public Sub New(iBadgeDataSource As DATA_SOURCE,               'Interpret a Numeric Input
                   iDefaultWiegandLength As Integer,             '==-1 if not Numeric Input Type
                   iDefaultFacilityCode As Integer,              '==-1 if not Numeric Input Type
                   aWF As WIEGAND_FORMAT())                       'Set to -1 if Custom format, set to a right-padded
        '   string of all known Wiegand Formats for other paths

        Try
            ' Only validates and stores the defaults. No input is interpreted, so the caller must
            ' follow up with InterpretRawInput or CreateBinaryFromFormat. Validation failures
            ' reach the caller as exceptions instead of being stored in ErrorMessage.
            Initialize(iBadgeDataSource,
                       iDefaultWiegandLength,
                       iDefaultFacilityCode,
                       aWF)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------
    Public Sub New(iBadgeDataSource As DATA_SOURCE,           'Interpret a Fascn Input in Intermec format
                   oChuid As cCHUID,
                   sFASCNFormat As String,
                   Optional iDefaultWiegandLength As Integer = -1,
                   Optional iDefaultFacilityCode As Integer = -1,
                   Optional aWF() As WIEGAND_FORMAT = Nothing)
        ' Set before Initialize. ResetValues does not touch m_oCHUID, so the CHUID survives the
        ' reset, though a failed 200-bit FASC-N parse later clears it.
        m_oCHUID = oChuid

        ' Built outside the Try, so an exception here leaves the constructor instead of being
        ' recorded in ErrorMessage.
        Dim sFascnInput As String = BuildChuidCardNumberString(sFASCNFormat, oChuid)

        Try
            Initialize(iBadgeDataSource,
                       iDefaultWiegandLength,
                       iDefaultFacilityCode,
                       aWF)

            ' With a FASCN source the built string becomes the employee ID unparsed. BinaryString,
            ' HexString and ParsedFieldValues stay empty, and ToString returns this string because
            ' no format is set.
            If iBadgeDataSource = DATA_SOURCE.FASCN Then
                'The pass through path to not process iCLASS data
                m_sEmployeeID = sFascnInput
                m_bValidObject = True
            Else
                ' Any other source treats the built string as a raw read, so it must look like
                ' hex, binary or a number.
                InterpretRawInput(sFascnInput)
            End If
            m_bValidObject = True

        Catch ex As Exception
            ' On failure the unparsed text is still exposed as EmployeeID, so callers can show
            ' what was read while ValidObject is False.
            m_sEmployeeID = sFascnInput
            m_bValidObject = False
            m_sErrorMessage = ex.Message
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------
    Public Sub New(iBadgeDataSource As DATA_SOURCE,              'Interpret a Fascn or Raw Input
                   sRawInput As String,
                   Optional iDefaultWiegandLength As Integer = -1,
                   Optional iDefaultFacilityCode As Integer = -1,
                   Optional aWF() As WIEGAND_FORMAT = Nothing)

        Try
            ' Same flow as the CHUID constructor, except the raw string is given directly and
            ' nothing stands outside the Try.
            Initialize(iBadgeDataSource,
                       iDefaultWiegandLength,
                       iDefaultFacilityCode,
                       aWF)

            'Path for Intermec 4000 IF5 Readers in FASCN Output Mode 
            If iBadgeDataSource = DATA_SOURCE.FASCN Then
                'The pass through path to not process iCLASS data
                m_sEmployeeID = sRawInput
                m_bValidObject = True

            Else
                'Fascn input was in RAW Hex
                InterpretRawInput(sRawInput)
            End If
            m_bValidObject = True

        Catch ex As Exception
            ' On failure the raw text stands as EmployeeID and the exception message becomes
            ' ErrorMessage. For unclassifiable input, that message includes the data length and
            ' the data.
            m_sEmployeeID = sRawInput
            m_bValidObject = False
            m_sErrorMessage = ex.Message
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------
    Private Sub Initialize(iBadgeDataSource As DATA_SOURCE,              'Interpret a Fascn or Raw Input
                           iDefaultWiegandLength As Integer,
                           iDefaultFacilityCode As Integer,
                           aWF As WIEGAND_FORMAT())
        ' Runs first, so every constructor starts from the reset values before the new defaults
        ' are stored.
        ResetValues()

        ' The checks are skipped only when all three defaults are at their "not supplied" values.
        ' Supplying any one of them means all must be valid. For example, length 26 with a format
        ' array but facility code -1 throws "Minimum Default Facility Code is 0".
        If Not (iDefaultWiegandLength = -1 And iDefaultFacilityCode = -1 And aWF Is Nothing) Then
            If iDefaultWiegandLength < 26 Then Throw New Exception("Minimum Default Wiegand Length is 26")
            If iDefaultWiegandLength > 512 Then Throw New Exception("Maximum Default Wiegand Length is 512")
            If iDefaultFacilityCode < 0 Then Throw New Exception("Minimum Default Facility Code is 0")
            If iDefaultFacilityCode > 16777215 Then Throw New Exception("Maximum Default Facility Code is 16777215")
            If aWF Is Nothing OrElse aWF.Length = 0 Then Throw New Exception("Acceptable Wiegand Formats array can not be empty")
        End If

        m_iBadgeDataSource = iBadgeDataSource
        m_iDefaultFacilityCode = iDefaultFacilityCode
        m_iDefaultWiegandLength = iDefaultWiegandLength
        ' The caller's array reference is kept, not copied, so later changes to it affect format
        ' selection.
        m_aWF = aWF
    End Sub
    '-----------------------------------------------------------------------------------------------
    Public Sub InterpretRawInput(ByVal sInput As String)

        ' The input is stored before the next line pads an 11-character "x..." read with a leading
        ' "0", so RawInput and %RAW_INPUT% keep the reader's text. The padding gives the 12
        ' characters and "0x" prefix that the hex test requires. An empty input makes Substring(0,
        ' 1) throw.
        m_sRawInput = sInput
        'Some readers do not put out the lead 0 on XPressProx 11 character Strings
        If sInput.Substring(0, 1).ToLower = "x" AndAlso sInput.Length = 11 Then sInput = "0" & sInput

        '
        'Determine the type of input
        '
        m_iInputType = DetermineInputType(sInput)

        ' Unclassifiable input throws with a message naming the length and data. The constructors
        ' then copy that message into ErrorMessage.
        If m_iInputType = INPUT_TYPE.UNKNOWN Then
            Dim StringLen As Integer = 0
            Try
                StringLen = sInput.Length
            Catch ex As Exception
                StringLen = 0
            End Try

            m_sErrorMessage = "Error Reading Badge - Please Retry Scan" & vbCrLf &
                              "Data Length:" & CStr(StringLen) & vbCrLf &
                              "Data:" & sInput
            Throw New Exception(m_sErrorMessage)
        End If
        '
        'Get the Wiegand Bit Length
        '
        Select Case m_iInputType
            Case INPUT_TYPE.BINARY
                m_iWiegandBitLength = sInput.Length
            ' Hex reads carry their bit length in the two hex characters after "0x". For example,
            ' "0x1A" followed by data gives 0x1A = 26 bits.
            Case INPUT_TYPE.HEX
                ValidateXPressProxHexStream(sInput)
                m_iWiegandBitLength = CStr(modBaseConversions.Conversions.HexToUInt(sInput.Substring(2, 2)))
            Case INPUT_TYPE.NUMERIC_ID
                ' Numeric reads have no length of their own, so the default length is used. If it
                ' is -1, no format matches and the NUMERIC_ID branch below throws.
                m_iWiegandBitLength = m_iDefaultWiegandLength
            Case Else
                Throw New Exception("Unable to Parse Input for Wiegand Processing :" & sInput)
        End Select
        ' Must run after the bit length is known and before conversion, because the NUMERIC_ID
        ' branch needs m_WF to encode the number.
        SetWiegandFormat()

        '
        ' Now convert the input to a Binary String - if it is not already
        '
        Select Case m_iInputType

            Case INPUT_TYPE.BINARY
                m_sBinaryString = sInput

                ' May shorten a 45-bit keyboard read, reset the bit length and reselect the
                ' format.
                CorrectXPressProxUnknownBadgeLen()

            Case INPUT_TYPE.HEX
                ' Everything after "0x", length byte included, is converted to bits. Right then
                ' keeps the last m_iWiegandBitLength characters, which drops the leading length
                ' bits. If the conversion is shorter than that, Right returns it whole.
                m_sBinaryString = Microsoft.VisualBasic.Right(modBaseConversions.Conversions.HexToBin(sInput.Substring(2)), m_iWiegandBitLength)

                CorrectXPressProxUnknownBadgeLen()

                'Here we check to see if the Format length is 200, if so it is an HID format
                'And can be further processed
                If Not (m_WF Is Nothing) Then
                    ' A 200-bit read with a matching format is also tried as a FASC-N. The "0X"
                    ' prefix and the two-character length byte are removed before parsing.
                    If m_iWiegandBitLength = 200 Then
                        Dim oFASCN As cFASCN = Nothing
                        Try
                            oFASCN = New cFASCN(sInput.ToUpper.Replace("0X", "").Substring(2))
                        Catch ex As Exception
                            ' A parse failure leaves no CHUID, replacing one the constructor may
                            ' have set.
                            m_oCHUID = Nothing
                        End Try
                        If Not (oFASCN Is Nothing) Then
                            m_oCHUID = New cCHUID(oFASCN)
                        End If
                    End If
                End If
            Case INPUT_TYPE.NUMERIC_ID

                ' Numeric input can only be encoded through a format, so a missing format for the
                ' default length is an error.
                If m_WF Is Nothing Then
                    Throw New Exception("No Wiegand Format Set for Default Wiegand Length of " & m_iDefaultWiegandLength & vbCrLf &
                                        "Please check WF.INI file.")
                End If

                ' Val turns the digit string into a number that CreateBinaryFromFormat takes as a
                ' Long, paired with the default facility code.
                m_sBinaryString = CreateBinaryFromFormat(Val(sInput), m_iDefaultFacilityCode, m_WF)
        End Select
        '
        ' Some Wiegand formats call for multi-byte reads to be reversed
        '   for those formats reverse the Strings
        '   For Example if a format is 4-bit reads of 000100010000 we would 
        '   want it underling binary representation to be (from right to left) 0001 0001 0000
        '   i.e. "10001" and not 4-bit groupings reversed 0000 0001 0001 = 000000010001 = "000000010001 "
        '
        If Not (m_WF Is Nothing) Then
            ' Runs when Reverse_Byte_Order is True. It left-pads to a multiple of 8, then
            ' reverses the order of the 8-bit groups while keeping the bit order inside each
            ' group. Example: 10 bits 1100000001 get 6 zeros, giving 00000011 00000001, which
            ' becomes 0000000100000011. The padding stays, so BinaryString can be longer than
            ' WiegandLength.
            If m_WF.Reverse_Byte_Order Then
                If m_sBinaryString.Length > 0 Then
                    Dim nRem As Integer = m_sBinaryString.Length Mod 8

                    If nRem > 0 Then nRem = 8 - nRem

                    For i = 1 To nRem
                        m_sBinaryString = "0" & m_sBinaryString
                    Next i

                    Dim sReversed As String = ""
                    ' Each 8-bit group is put in front of the groups collected so far, so the last
                    ' group of the padded string ends up first.
                    For i = 0 To m_sBinaryString.Length - 1 Step 8
                        sReversed = m_sBinaryString.Substring(i, 8) & sReversed
                    Next

                    m_sBinaryString = sReversed
                End If
            End If
        End If
        ' Built from the final bit string, after correction and any byte reversal, with the bit
        ' length in front. It can therefore differ from the raw hex read.
        m_sHexString = "0x" & modBaseConversions.Conversions.IntToHex(m_iWiegandBitLength, 1) & modBaseConversions.Conversions.BinToHex(m_sBinaryString)

        ' Both return "-1" when no format is set. A format that lacks the field yields "0",
        ' because an empty bit string reads as 0.
        m_sEmployeeID = GetFieldValueFromBitString("Employee No", m_sBinaryString, m_WF, m_sEmpBits)
        m_FacilityCode = GetFieldValueFromBitString("Facility Code", m_sBinaryString, m_WF, m_sFacBits)

        ' Re-reads every defined field, the two above included, so GetParsedFieldValue gives the
        ' same modified and converted values.
        FillParsedFieldValues(m_WF)
    End Sub
    ''' <summary>
    ''' Matching ignores case and surrounding spaces. A Nothing argument throws.
    ''' </summary>
    Public Function ParsedFieldExists(sField As String) As Boolean
        For Each pfv In ParsedFieldValues
            If sField.ToLower.Trim.Equals(pfv.Name.ToLower.Trim) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns "" both for a missing field and for an empty value, so use ParsedFieldExists to tell
    ''' the two apart.
    ''' </summary>
    Public Function GetParsedFieldValue(sField As String) As String
        For Each pfv In ParsedFieldValues
            If sField.ToLower.Trim.Equals(pfv.Name.ToLower.Trim) Then
                Return pfv.Value
            End If
        Next
        Return ""
    End Function
    Public Function GetParsedFieldBinary(sField As String) As String
        For Each pfv In ParsedFieldValues
            If sField.ToLower.Trim.Equals(pfv.Name.ToLower.Trim) Then
                Return pfv.Binary
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Does nothing when no format is set, leaving any earlier list in place.
    ''' </summary>
    Private Sub FillParsedFieldValues(wf As WIEGAND_FORMAT)
        If Not m_WF Is Nothing Then
            ParsedFieldValues.Clear()
            For Each item In wf.Fields
                ' "Not Defined" fields are left out. Multi-part fields such as "Employee No (1)"
                ' match their own exact name in GetWiegandFieldValue, so each part is listed with
                ' only its own bits.
                If Not item.Field_Name = "Not Defined" Then
                    Dim sBin As String = ""
                    Dim sValue = GetFieldValueFromBitString(item.Field_Name, m_sBinaryString, wf, sBin)
                    Dim pv As New ParsedFieldValue(item.Field_Name, sBin, sValue, item.Read_Conversion)
                    ParsedFieldValues.Add(pv)
                End If
            Next
        End If
    End Sub
    '-----------------------------------------------------------------------------------------------
    Private Sub ValidateXPressProxHexStream(ByVal sHexInput As String)

        Dim b0X As Boolean = sHexInput.ToLower.StartsWith("0x")                               'Format 0x00XXXXXXXX 10 Characters in Hex Stream
        Dim bX As Boolean = sHexInput.ToLower.StartsWith("x")                                 'Format x0XXXXXXXX 9 Characters in Hex Stream
        Dim bPCLen As Boolean = sHexInput.Length >= 12                                       '10-char PC Client Requires 
        Dim bXLen As Boolean = sHexInput.Length >= 11

        ' AndAlso binds tighter than OrElse, so the check passes for a "0x" prefix with at least
        ' 12 characters or an "x" prefix with at least 11, compared case-insensitively.
        If (b0X = True) AndAlso (bPCLen = True) OrElse ((bX = True) AndAlso (bXLen = True)) Then
            Exit Sub
        End If

        Throw New Exception("Hex Stream Validation Failed")
    End Sub
    '-----------------------------------------------------------------------------------------------
    Private Sub SetWiegandFormat()

        ' Cleared first, so a length with no enabled match leaves Nothing instead of the previous
        ' format.
        m_WF = Nothing

        If Not (m_aWF Is Nothing) Then
            Try
                'Iterate through any available WIEGAND_FORMAT matching the Card length
                For i = LBound(m_aWF) To UBound(m_aWF)
                    ' Only the first enabled match is used. When two enabled formats share a bit
                    ' count, array order decides.
                    If m_aWF(i).Enabled = True Then
                        If m_aWF(i).Number_Bits = CDbl(m_iWiegandBitLength) Then
                            m_WF = m_aWF(i)
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Any exception in the scan, such as an empty slot in the array, leaves no format
                ' even if later entries would match.
                m_WF = Nothing
            End Try
        End If

    End Sub
    '-----------------------------------------------------------------------------------------------
    Private Function GetWiegandFormatsForBits() As List(Of WIEGAND_FORMAT)
        ' Like SetWiegandFormat, but collects every enabled format of the read length in array
        ' order. It returns Nothing if the scan throws and an empty list if no formats are set.
        Dim aWF As New List(Of WIEGAND_FORMAT)


        If Not (m_aWF Is Nothing) Then
            Try
                'Iterate through any available WIEGAND_FORMAT matching the Card length
                For i = LBound(m_aWF) To UBound(m_aWF)
                    If m_aWF(i).Enabled = True Then
                        If m_aWF(i).Number_Bits = CDbl(m_iWiegandBitLength) Then
                            aWF.Add(m_aWF(i))
                        End If
                    End If
                Next
            Catch ex As Exception
                aWF = Nothing
            End Try
        End If

        Return aWF
    End Function
    '-----------------------------------------------------------------------------------------------
    Public Sub CorrectXPressProxUnknownBadgeLen()
        '-------------------------------------------------------------------------------------------
        'There are HID Ligits, HID Pivitals and HID Smartcard Unknown Badge Lengths we have to identify and process 
        '-----------------------------------------------------------------------------------------------
        If Not (m_iBadgeDataSource = DATA_SOURCE.KEYBOARD_DEVICE And m_iWiegandBitLength = UNPROCESSED_RF_WIEGAND_DATA_LEN) Then Exit Sub

        ' Runs only for keyboard devices whose read is exactly 45 bits, and it always reselects
        ' the format afterwards. The variable header drops the 8 header bits and everything up to
        ' and including the next "1". The 37-bit header drops only the 8 header bits.
        If m_sBinaryString.StartsWith(HID_VARIABLE_HEADER) Then

            ' If no "1" follows the header, IndexOf returns -1 and nNext1 becomes 0, so only the
            ' header is removed. Example: "00000001" then "0001" then 33 bits gives nNext1 = 4,
            ' leaving 33 bits and a length of 33.
            Dim nNext1 = m_sBinaryString.Substring(8).IndexOf("1") + 1

            m_sBinaryString = m_sBinaryString.Substring(8 + nNext1)

            m_iWiegandBitLength = m_sBinaryString.Length

        ElseIf m_sBinaryString.StartsWith(HID_37_BIT_HEADER) Then

            ' Removing 8 bits from a 45-bit read leaves exactly 37.
            m_sBinaryString = m_sBinaryString.Substring(8)

            m_iWiegandBitLength = 37

        End If

        SetWiegandFormat()
    End Sub
    '-----------------------------------------------------------------------------------------------
    Public Sub ResetValues()

        ' Leaves the defaults, format array, CHUID, facility code, field bits and
        ' ParsedFieldValues as they were. Called by a caller, it also sets the source to UNKNOWN,
        ' which turns off the keyboard correction.
        m_iBadgeDataSource = DATA_SOURCE.UNKNOWN
        m_sRawInput = ""
        m_sBinaryString = ""
        m_sHexString = ""
        m_iWiegandBitLength = -1
        m_iInputType = INPUT_TYPE.UNKNOWN

        m_WF = Nothing

        m_sEmployeeID = -1

        m_bValidObject = False
        m_sErrorMessage = "No Error"
    End Sub
    '-----------------------------------------------------------------------------------------------
    Public Function ValidateString(ByVal str As String, Optional ByVal sMatch As String = "A-Fa-f0-9") As Boolean
        ' sMatch goes into the character class unescaped, so characters such as "]" or "^" change
        ' the pattern. Because of "*", an empty string matches.
        Dim sPattern As String = "^[" & sMatch & "]*$"
        Dim sRe As Regex = New Regex(sPattern)
        Return sRe.IsMatch(str)
    End Function
    '-----------------------------------------------------------------------------------------------
    Private Function IsValidWiegandBinaryString(ByVal sInput As String) As Boolean

        Dim bValid As Boolean = False

        Try

            'A Wiegand Binary String has a "0b" prefix and then some number of bits - 26 at least that can be expressed
            'As 0's and  1's

            If sInput.Length >= 26 Then
                ' The length test counts the whole string, while only the characters after the
                ' first two must be 0 or 1. For example, "0b" plus 24 bits makes 26 characters and
                ' passes.
                If ValidateString(sInput.Substring(2), "0-1") = True Then
                    bValid = True
                End If
            End If
        Catch ex As Exception

        End Try

        Return bValid
    End Function
    '-----------------------------------------------------------------------------------------------
    Private Function IsValidWiegandHexString(ByVal sInput As String) As Boolean

        Dim bValid As Boolean = False

        Try
            ' Needs at least 12 characters, a case-insensitive "0x" prefix and only hex digits
            ' after it. Any exception counts as not valid.
            If sInput.Length >= 12 Then
                If sInput.Substring(0, 2).ToLower = "0x" Then
                    If ValidateString(sInput.Substring(2)) = True Then
                        bValid = True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return bValid
    End Function
    '-----------------------------------------------------------------------------------------------
    Private Function IsValidWiegandIdNumString(ByVal sInput As String) As Boolean

        Dim bValid As Boolean = False

        Try
            If ValidateString(sInput, "0-9") = True Then
                ' An empty string passes the regex, but CLng throws on it, so it is rejected.
                ' Digit strings too large for a Long are rejected the same way.
                If CLng(sInput) <= sInput Then
                    bValid = True
                End If
            End If
        Catch ex As Exception

        End Try

        Return bValid
    End Function
    '-----------------------------------------------------------------------------------------------
    Private Function DetermineInputType(ByVal sInput As String) As INPUT_TYPE

        Dim eType As INPUT_TYPE = INPUT_TYPE.UNKNOWN

        ' The order matters. A digit string of 26 or more characters whose characters after the
        ' first two are all 0 or 1 is classed BINARY, never NUMERIC_ID.
        If IsValidWiegandHexString(sInput) Then
            eType = INPUT_TYPE.HEX
        ElseIf IsValidWiegandBinaryString(sInput) Then
            eType = INPUT_TYPE.BINARY
        ElseIf IsValidWiegandIdNumString(sInput) Then
            eType = INPUT_TYPE.NUMERIC_ID
        Else
            eType = INPUT_TYPE.UNKNOWN
        End If

        Return eType
    End Function
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property ValidObject As Boolean
        Get
            Return m_bValidObject
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property ErrorMessage As String
        Get
            Return m_sErrorMessage
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property BadgeDataSource As DATA_SOURCE
        Get
            Return m_iBadgeDataSource
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property BadgeDataSourceName As String
        Get

            ' FASCN, GAO_HID_READER and UNKNOWN all reach Case Else.
            Select Case m_iBadgeDataSource
                Case DATA_SOURCE.KEYBOARD_DEVICE
                    Return "Keyboard Device"
                Case DATA_SOURCE.ICLASS_READER
                    Return "iClass Reader"
                Case DATA_SOURCE.SMARTCARD_READER
                    Return "Smartcard Reader"
                Case DATA_SOURCE.SERIAL_BARCODE_READER
                    Return "Serial Barcode Reader"
                Case Else
                    Return "Not Specified"
            End Select

        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property RawInput As String
        Get
            Return m_sRawInput
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property BinaryString As String
        Get
            Return m_sBinaryString
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property WiegandLength As Integer
        Get
            ' Converts the text field back to a number. It is -1 before any interpretation and the
            ' corrected length after the 45-bit correction.
            Return CInt(m_iWiegandBitLength)
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public Overrides Function ToString() As String

        ' Without a format, or with an empty Output_Format, the employee ID is returned. That is
        ' "-1" when no format matched, or the raw string for a FASCN pass-through.
        If Not (m_WF Is Nothing) Then
            If Not (m_WF.Output_Format Is Nothing) Then
                If Not (m_WF.Output_Format = "") Then

                    Dim sRet As String = m_WF.Output_Format
                    ' The %EMPLOYEE_NO_DIGITS=n% token is expanded only for employee numbers above
                    ' zero. Otherwise it stays in the text and triggers the fallback below.
                    Dim lEmpNo As Long = Val(m_sEmployeeID)

                    If lEmpNo > 0& Then
                        If sRet.Contains("%EMPLOYEE_NO_DIGITS=") Then sRet = SetNumberOfDigits("%EMPLOYEE_NO_DIGITS=", sRet, lEmpNo)
                    End If

                    ' The token forms can be replaced in any order, because "%EMPLOYEE_NO%" cannot
                    ' match inside "%EMPLOYEE_NO_HEX%". Example:
                    ' "%FACILITY_CODE%-%EMPLOYEE_NO_DIGITS=6%" with facility 12 and employee 345
                    ' gives "12-000345".
                    If Not (String.IsNullOrEmpty(m_sEmpBits)) Then
                        sRet = sRet.Replace("%EMPLOYEE_NO_HEX%", BinaryStringToHexString(m_sEmpBits, 2, False, False, True))
                        sRet = sRet.Replace("%EMPLOYEE_NO_BIN%", m_sEmpBits)
                    End If

                    If Not (String.IsNullOrEmpty(m_sFacBits)) Then
                        sRet = sRet.Replace("%FACILITY_CODE_HEX%", BinaryStringToHexString(m_sFacBits, 2, False, False, True))
                        sRet = sRet.Replace("%FACILITY_CODE_BIN%", m_sFacBits)
                    End If

                    sRet = sRet.Replace("%EMPLOYEE_NO%", m_sEmployeeID)

                    ' Each field's token base is its name upper-cased with spaces turned into
                    ' underscores, so "Facility Code" gives %FACILITY_CODE%, %FACILITY_CODE_HEX%,
                    ' %FACILITY_CODE_BIN% and %FACILITY_CODE_DIGITS=n%.
                    For Each item In m_WF.Fields

                        Dim field_name = item.Field_Name.ToUpper.Replace(" ", "_")
                        Dim pv As ParsedFieldValue = Nothing
                        For Each x In ParsedFieldValues
                            If x.Name = item.Field_Name Then
                                pv = x
                                Exit For
                            End If
                        Next
                        If Not (pv Is Nothing) Then
                            Try
                                ' A failure in this block, such as a value CLng cannot parse,
                                ' leaves that field's remaining tokens in the text, which then
                                ' triggers the fallback.
                                If sRet.Contains("%" & field_name) Then
                                    If pv.ConversionType = WIEGAND_READ_CONVERSIONS.STANDARD Then
                                        If CLng(pv.Value) >= 0 Then
                                            If sRet.Contains("%" & field_name & "_DIGITS=") Then
                                                sRet = SetNumberOfDigits("%" & field_name & "_DIGITS=", sRet, CLng(pv.Value))
                                            End If
                                        End If
                                    End If
                                    sRet = sRet.Replace("%" & field_name & "_HEX%", BinaryStringToHexString(pv.Binary, 2, False, False, True))
                                    sRet = sRet.Replace("%" & field_name & "_BIN%", pv.Binary)
                                    ' The plain token gets the value after a round trip through
                                    ' CLng, so leading zeros in the value are dropped.
                                    sRet = sRet.Replace("%" & field_name & "%", CStr(CLng(pv.Value)))
                                End If
                            Catch ex As Exception
                                'Ignore any exceptions here, we can output plain ole formats without error
                            End Try
                        End If

                    Next

                    sRet = sRet.Replace("%BINARY_STRING%", m_sBinaryString)

                    sRet = sRet.Replace("%RAW_INPUT%", m_sRawInput)

                    ' The FASC-N tokens are replaced only when a CHUID exists. Without one they
                    ' remain and force the fallback.
                    If Not (Me.CHUID Is Nothing) Then
                        sRet = sRet.Replace("%AGENCY_CODE%", m_oCHUID.FASCN.AgencyCode)
                        sRet = sRet.Replace("%CREDENTIAL_NUMBER%", m_oCHUID.FASCN.CredentialNumber)
                        sRet = sRet.Replace("%CREDENTIAL_SERIES%", m_oCHUID.FASCN.CredentialSeries)
                        sRet = sRet.Replace("%INDIVIDUAL_CREDENTIAL_ISSUE%", m_oCHUID.FASCN.IndividualCredentialIssue)
                        sRet = sRet.Replace("%ORGANIZATION_CATEGORY%", m_oCHUID.FASCN.OrganizationCategory)
                        sRet = sRet.Replace("%ORGANIZATION_IDENTIFIER%", m_oCHUID.FASCN.OrganizationIdentifier)
                        sRet = sRet.Replace("%PERSON_IDENTIFIER%", m_oCHUID.FASCN.PersonIdentifier)
                        sRet = sRet.Replace("%PERSON_ORGANIZATION_ASSOCIATION%", m_oCHUID.FASCN.PersonOrganizationAssociation)
                        sRet = sRet.Replace("%SYSTEM_CODE%", m_oCHUID.FASCN.SystemCode)
                    End If

                    ' Any leftover "%" means some token was not filled, so the whole template is
                    ' dropped in favour of the employee ID. A "%" inside a substituted value has
                    ' the same effect.
                    If sRet.Contains("%") Then
                        Return m_sEmployeeID
                    Else
                        Return sRet.Trim
                    End If

                End If
            End If
        End If

        Return m_sEmployeeID
    End Function
    Private Function SetNumberOfDigits(sFind As String, sIn As String, lNumber As Long) As String
        Try

            ' Reads n from "sFind n%", then replaces every copy of the full token with the number
            ' formatted by "D"n. If the closing "%" is missing, Substring throws and the text
            ' comes back unchanged.
            Dim idx = sIn.IndexOf(sFind)
            Dim start = idx + sFind.Length
            Dim finish = sIn.IndexOf("%", start)
            Dim dlen = finish - start
            Dim Digits = CInt(Val(sIn.Substring(start, dlen)))
            Dim sToken = sIn.Substring(idx, finish - idx + 1)
            ' "D6" turns 345 into "000345". The result then goes through modByteFunctions.Right
            ' with the same count, and a non-numeric n gives 0 digits.
            Dim n As String = lNumber.ToString("D" & Digits)
            n = modByteFunctions.Right(n, Digits)
            SetNumberOfDigits = sIn.Replace(sToken, n)
        Catch ex As Exception
            SetNumberOfDigits = sIn
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property CHUID As cCHUID
        Get
            Return m_oCHUID
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property EmployeeID As String
        Get
            Return m_sEmployeeID
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property BadgeNo As String
        Get
            ' Returns the template output from ToString, not the raw employee ID.
            Return ToString()
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property FacilityCode As String
        Get
            Return m_FacilityCode
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property HexString As String
        Get
            Return m_sHexString
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property WiegandFormatType As WIEGAND_FORMAT
        Get
            Return m_WF
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property InputType As INPUT_TYPE
        Get
            Return m_iInputType
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property InputTypeName As String
        Get
            Select Case m_iInputType
                Case INPUT_TYPE.BINARY
                    InputTypeName = "Binary"
                Case INPUT_TYPE.HEX
                    InputTypeName = "Hexadecimal"
                Case INPUT_TYPE.NUMERIC_ID
                    InputTypeName = "Numeric"
                Case INPUT_TYPE.UNKNOWN
                    InputTypeName = "Unknown"
                Case Else
                    InputTypeName = "Not Specified"
            End Select
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public Function CreateBinaryFromFormat(lEmployeeID As Long, iFaciltyCode As Integer, WF As WIEGAND_FORMAT) As String
        'Creates a card string of binary characters based on the Wiegand value and Wiegand format
        If WF Is Nothing Then
            ' With no format, encoding falls back to the standard 26-bit builder from the imported
            ' modules.
            Return CreateStandard26BitWiegandStream(iFaciltyCode, lEmployeeID)
        End If

        ' One slot per bit. Slot i ends up i places from the right of the returned string because
        ' of the final StrReverse, so Field_Start counts from the rightmost bit.
        Dim sArray(WF.Number_Bits - 1) As String
        For Each Item In WF.Fields
            ' Modifiers are applied in the encoding direction. Every field whose name contains
            ' "Employee No" and has a modifier changes the number, so a modifier on several parts
            ' is applied once per part.
            If Not Item.Modifier = "" Then
                If Item.Field_Name = "Facility Code" Then
                    Dim lT As Long = iFaciltyCode
                    AdjustForModifier(lT, Item.Modifier, True)
                    iFaciltyCode = CInt(lT)
                ElseIf Item.Field_Name.Contains("Employee No") Then
                    AdjustForModifier(lEmployeeID, Item.Modifier, True)
                End If
            End If
        Next

        Dim sEmp As String = modByteFunctions.d2b(lEmployeeID, -1)
        Dim sFac As String = modByteFunctions.d2b(iFaciltyCode, -1)

        Dim nEvenParity = 0
        Dim nOddParity = 0
        Dim nExtendedLength = 0
        Dim aExtendedLenFields As List(Of WIEGAND_FIELD) = Nothing

        For Each Item In WF.Fields
            ' The facility code and employee number throw if their bits exceed the field length.
            ' Parity positions are remembered and zeroed so the bits they cover can be computed
            ' first.
            If Item.Field_Name = "Facility Code" Then
                'The Standard Number padding with 0's for a Facility Code should be 8 bits, there are some conditions
                'Where this uses fewer or more, this code detects that condition
                If sFac.Length > Item.Field_Length Then Throw New Exception("Facility code > allotted Wiegand bits")
                CopyItemsFromStringToDestinationArray(sFac, Item.Read_Direction, Item.Field_Start, Item.Field_Length, sArray)
            ElseIf (Item.Field_Name = "Employee No") Then
                If sEmp.Length > Item.Field_Length Then Throw New Exception("Badge # > allotted Wiegand bits")
                CopyItemsFromStringToDestinationArray(sEmp, Item.Read_Direction, Item.Field_Start, Item.Field_Length, sArray)
            ElseIf Item.Field_Name.Contains("Employee No (") Then
                ' Multi-part employee fields are only collected here, because their slices depend
                ' on the combined length of all parts.
                If aExtendedLenFields Is Nothing Then aExtendedLenFields = New List(Of WIEGAND_FIELD)
                aExtendedLenFields.Add(Item)
                nExtendedLength += Item.Field_Length
            ElseIf Item.Field_Name = "Parity Even" Then
                nEvenParity = Item.Field_Start
                sArray(Item.Field_Start) = "0"
            ElseIf Item.Field_Name = "Parity Odd" Then
                nOddParity = Item.Field_Start
                sArray(Item.Field_Start) = "0"
            End If
        Next
        ' The employee bits are left-padded to the total part length, then parts (1) to (6) take
        ' consecutive slices from the left, most significant first. Example: parts of 4 and 8 bits
        ' with 300 = 100101100 gives "000100101100", so part 1 gets "0001" and part 2 gets
        ' "00101100".
        If nExtendedLength > 0 Then
            Do Until sEmp.Length >= nExtendedLength
                sEmp = "0" & sEmp
            Loop
            Dim nEmpStart As Integer = 0
            For i = 1 To 6
                For Each Item In aExtendedLenFields
                    If Item.Field_Name = "Employee No (" & i & ")" Then
                        Dim sEmp0 = sEmp.Substring(nEmpStart, Item.Field_Length)
                        nEmpStart += Item.Field_Length
                        CopyItemsFromStringToDestinationArray(sEmp0, Item.Read_Direction, Item.Field_Start, Item.Field_Length, sArray)
                    End If
                Next
            Next
        End If


        ' Unset or malformed slots become "0". The string is still in slot order here, so the
        ' parity ranges index it the same way as Field_Start.
        Dim strcard = ""
        For i = 0 To sArray.Length - 1
            If sArray(i) Is Nothing OrElse sArray(i).Length <> 1 Then
                strcard &= "0"
            Else
                strcard &= sArray(i)
            End If
        Next

        Dim sOddBit As String = ""
        ' An end of 0 turns a parity bit off. Both parities are computed from this first assembly,
        ' so neither includes the other parity bit.
        If Not (WF.Parity_Odd_End = 0) Then
            sOddBit = GetParity(strcard.Substring(WF.Parity_Odd_Start, WF.Parity_Odd_End - WF.Parity_Odd_Start + 1), False)
            sArray(nOddParity) = sOddBit
        End If

        Dim sEvenBit As String = ""
        If Not (WF.Parity_Even_End = 0) Then
            ' The result is written to the "Parity Even" slot. nEvenParity stays 0 when the format
            ' has no such field.
            sEvenBit = GetParity(strcard.Substring(WF.Parity_Even_Start, WF.Parity_Even_End - WF.Parity_Even_Start + 1), True)
            sArray(nEvenParity) = sEvenBit
        End If

        strcard = ""
        For i = 0 To sArray.Length - 1
            If sArray(i) Is Nothing OrElse sArray(i).Length <> 1 Then
                strcard &= "0"
            Else
                strcard &= sArray(i)
            End If
        Next

        ' Rebuilt with the parity bits and reversed, so slot 0 becomes the last character.
        Return Microsoft.VisualBasic.StrReverse(strcard)
    End Function
    '-----------------------------------------------------------------------------------------------
    Private Sub CopyItemsFromStringToDestinationArray(ByVal sStringInput As String,
                                                      dir As WIEGAND_READ_DIRECTION,
                                                      ByVal FieldStart As Integer,
                                                      ByVal FieldLen As Integer,
                                                      ByRef aOutputStrings() As String)

        Dim nStrLen As Integer = FieldLen
        Dim nFieldEnd As Integer = FieldLen + FieldStart

        ' Left-pads to the field length, then reverses so index 0 is the least significant bit. A
        ' longer input writes only its low FieldLen bits, which is why callers check the length
        ' first.
        If sStringInput.Length < nStrLen Then
            For i = 0 To nStrLen - sStringInput.Length - 1
                sStringInput = "0" & sStringInput
            Next
        End If

        ' FORWARD puts the low bit at FieldStart going upward. Any other direction puts it at
        ' FieldStart + FieldLen - 1 going downward. Example: "101" in 4 bits from slot 2 gives
        ' slots 2 to 5 = 1,0,1,0 forward, or 0,1,0,1 otherwise.
        sStringInput = Microsoft.VisualBasic.StrReverse(sStringInput)

        If dir = WIEGAND_READ_DIRECTION.FORWARD Then
            Dim nStfIdx As Integer = 0
            For strIdx = FieldStart To nFieldEnd - 1
                aOutputStrings(strIdx) = sStringInput(nStfIdx).ToString()
                nStfIdx += 1
            Next
        Else
            Dim nStfIdx As Integer = 0
            For strIdx = FieldStart To nFieldEnd - 1
                ' Mirrors the index inside the field, so the first slot written is the field's
                ' highest position. A field past Number_Bits throws IndexOutOfRange.
                aOutputStrings(FieldStart + nFieldEnd - strIdx - 1) = sStringInput(nStfIdx).ToString()
                nStfIdx += 1
            Next
        End If

    End Sub
    '-----------------------------------------------------------------------------------------------
    Private Function GetFieldValueFromBitString(sFieldNo As String, sBitString As String, WF As WIEGAND_FORMAT,
                                                Optional ByRef sFieldBits As String = "") As String
        Dim lEmp As Long = 0
        Dim RetStr As String = -1
        If Not (WF Is Nothing) Then
            ' Reversing the bits makes index 0 the rightmost bit, matching the slot numbering that
            ' CreateBinaryFromFormat uses. Right with the full length keeps the whole string.
            sFieldBits = GetWiegandFieldValue(WF, sFieldNo, Microsoft.VisualBasic.Right(StrReverse(sBitString), sBitString.Length))
            If Not (sFieldBits = "") Then lEmp = modBaseConversions.Conversions.BinToULong(sFieldBits)
            ' Only the first field named exactly sFieldNo, or sFieldNo plus " (1)", supplies the
            ' modifier, applied in the reading direction. The raw bits returned ByRef are not
            ' modified.
            For Each item In WF.Fields
                If item.Field_Name = sFieldNo Or item.Field_Name = sFieldNo & " (1)" Then
                    If item.Modifier.Trim = "" Then Exit For
                    AdjustForModifier(lEmp, item.Modifier, False)
                    Exit For
                End If
            Next

            RetStr = lEmp
            Try
                ' The same first field decides the output base. HEX and OCT give lower-case
                ' base-16 or base-8 text, and any other conversion keeps decimal.
                For Each Item In WF.Fields
                    If Item.Field_Name = sFieldNo Or Item.Field_Name = sFieldNo & " (1)" Then

                        If Item.Read_Conversion = WIEGAND_READ_CONVERSIONS.HEX Then
                            RetStr = Convert.ToString(lEmp, 16)
                            Exit For
                        End If

                        If Item.Read_Conversion = WIEGAND_READ_CONVERSIONS.OCT Then
                            RetStr = Convert.ToString(lEmp, 8)
                            Exit For
                        End If

                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        Return RetStr
    End Function
    '-----------------------------------------------------------------------------------------------
    Private Function GetWiegandFieldValue(WF As WIEGAND_FORMAT, ByVal field_name As String,
                                          ByVal sBitString As String) As String
        'Get ID Code Value by definition in WF.INI file
        'The Field name at this stage needs to have any number (X) removed from the Name.
        Dim sField As String = ""

        ' An exact name match returns that field's bits at once. Otherwise only fields named "name
        ' (k)" are used, appended for k = 1 to 6, so part 1 supplies the most significant bits, as
        ' in the encoder. No match returns "".
        For k As Integer = 1 To 6
            For i As Integer = 0 To WF.Fields.Count - 1
                If InStr(1, WF.Fields(i).Field_Name, field_name) > 0 Then
                    Dim bFullName As Boolean = False

                    ' InStr matches substrings, so a field whose name merely contains the target
                    ' is skipped here unless it is the exact name or the numbered part k.
                    If Trim(WF.Fields(i).Field_Name) = field_name Then
                        bFullName = True
                    ElseIf Trim(WF.Fields(i).Field_Name) <> field_name & "" & " (" & k & ")" Then
                        Continue For
                    End If

                    Dim field_len As Integer = WF.Fields(i).Field_Length
                    ' Mid is 1-based while Field_Start is 0-based. A start past the end gives a
                    ' short or empty slice instead of an error.
                    Dim field_start As Integer = WF.Fields(i).Field_Start + 1 'Change to base 1 from 0
                    Dim sFieldValue As String = Mid(sBitString, field_start, field_len)
                    If WF.Fields(i).Read_Direction = WIEGAND_READ_DIRECTION.FORWARD Then
                        ' FORWARD fields were stored low bit first, so they are reversed to give
                        ' the most significant bit first, ready for BinToULong.
                        sField = sField & StrReverse(sFieldValue) ' needs to get mirror image
                    Else
                        sField = sField & sFieldValue
                    End If
                    If bFullName Then
                        Return sField
                    End If
                End If
            Next
        Next
        Return sField
    End Function
    Private Function AdjustForModifier(ByRef lNum As Long, ByVal sModifier As String, ByVal bInverseOperator As Boolean) As Boolean
        '
        ' Original Program Bug Receiving a modifier (Facility Code + 20) and Facility Code = 50 this function failed to  deliver 70
        '
        Dim bRet As Boolean = True
        Dim sMain As String = ""
        Dim sComparitor As String = ""
        Dim nCompValue As Integer = -1
        Dim sSp = sModifier.Trim.Split(New Char() {" "c})

        Dim bPass = True

        '
        ' Some modifiers may be in the form "Facility Code + 20 < 255" this
        ' Is if the employee no is less than 235 add 20 otherwise do not add 20
        '

        Try
            ' Split on single spaces, so a doubled space changes the token count. Four tokens are
            ' read as operation, an unread word, comparator and number, such as "+20 when < 255".
            ' One token is an unconditional operation. Any other count returns False with the
            ' number unchanged.
            If sSp.Length = 4 Then
                sMain = sSp(0)
                sComparitor = sSp(2)
                Try
                    nCompValue = Integer.Parse(sSp(3))
                Catch ex As Exception
                    Return False
                End Try

                If bInverseOperator = False Then
                    ' ">=" and "<=" are tested before "=", "<" and ">", because Contains("=")
                    ' would also match them. An unrecognised comparator leaves bPass True, so the
                    ' operation applies.
                    If sComparitor.Contains(">=") Then
                        bPass = (lNum >= nCompValue)
                    ElseIf sComparitor.Contains("<=") Then
                        bPass = (lNum <= nCompValue)
                    ElseIf sComparitor.Contains("=") Then
                        bPass = (lNum = nCompValue)
                    ElseIf sComparitor.Contains("<") = True Then
                        bPass = (lNum < nCompValue)
                    ElseIf sComparitor.Contains(">") = True Then
                        bPass = (lNum > nCompValue)
                    End If
                    If bPass = True Then
                        lNum = Modify(lNum, sMain, False)
                    End If
                Else
                    ' When encoding, the inverse operation is applied first and its result is
                    ' compared. Example with "+20 when < 255": decoding 50 passes 50 < 255 and
                    ' gives 70, and encoding 70 gives 50, which passes and is kept.
                    Dim lT As Long = Modify(lNum, sMain, True)

                    If sComparitor.Contains(">=") Then
                        bPass = (lT >= nCompValue)
                    ElseIf sComparitor.Contains("<=") Then
                        bPass = (lT <= nCompValue)
                    ElseIf sComparitor.Contains("=") Then
                        bPass = (lT = nCompValue)
                    ElseIf sComparitor.Contains("<") = True Then
                        bPass = (lT < nCompValue)
                    ElseIf sComparitor.Contains(">") = True Then
                        bPass = (lT > nCompValue)
                    End If

                    If bPass = True Then
                        lNum = lT
                    End If
                End If
            ElseIf sSp.Length = 1 Then
                ' The one-token form always applies the operation in the forward direction,
                ' whatever bInverseOperator says.
                sMain = sSp(0)
                lNum = Modify(lNum, sMain, False)
            Else
                ' Two or three tokens are not understood, so the number is left as it was.
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function
    '-----------------------------------------------------------------------------------------------
    Private Function Modify(ByVal lNum As Long, ByVal sModifyBy As String, bInverse As Boolean) As Long
        ' Returned unchanged when there is no operator, the number does not parse, or a division
        ' by zero throws.
        Dim lRet As Long = lNum
        Dim nVal As Decimal = 0.0
        ' Only the first operator found is used, checked in the order +, -, *, /. Every copy of
        ' that character is removed and the rest is parsed as a Decimal.
        If sModifyBy.Contains("+") Then
            sModifyBy = sModifyBy.Replace("+", "")
            Try
                nVal = Decimal.Parse(sModifyBy.Trim)
                If bInverse Then
                    lRet = Decimal.Subtract(lNum, nVal)
                Else
                    ' The Decimal result is converted into a Long. A result outside the Long range
                    ' throws inside the Try, and the original number is returned.
                    lRet = Decimal.Add(lNum, nVal)
                End If
            Catch ex As Exception
            End Try
        ElseIf sModifyBy.Contains("-") Then
            sModifyBy = sModifyBy.Replace("-", "")
            Try
                nVal = Decimal.Parse(sModifyBy.Trim)
                If bInverse Then
                    lRet = Decimal.Add(lNum, nVal)
                Else
                    lRet = Decimal.Subtract(lNum, nVal)
                End If
            Catch ex As Exception
            End Try
        ElseIf sModifyBy.Contains("*") Then
            sModifyBy = sModifyBy.Replace("*", "")
            Try
                nVal = Decimal.Parse(sModifyBy.Trim)
                If bInverse Then
                    ' Non-integer quotients are rounded when converted to Long, so decoding 7 with
                    ' "/2" gives 3.5, which becomes 4.
                    lRet = Decimal.Divide(lNum, nVal)
                Else
                    lRet = Decimal.Multiply(lNum, nVal)
                End If
            Catch ex As Exception
            End Try
        ElseIf sModifyBy.Contains("/") Then
            sModifyBy = sModifyBy.Replace("/", "")
            Try
                nVal = Decimal.Parse(sModifyBy.Trim)
                If bInverse Then
                    lRet = Decimal.Multiply(lNum, nVal)
                Else
                    lRet = Decimal.Divide(lNum, nVal)
                End If
            Catch ex As Exception
            End Try
        End If
        Return lRet
    End Function
End Class
