' Defines Wiegand card formats as named lists of bit fields, with optional even and odd parity
' ranges and an output template. It converts them between INI-style text and objects.
' ReadWiegandFormats fills the shared g_aWF array and reports failure through sErr.
' BuildWiegandFormatsFromString returns a new array and throws on failure. Both cut the text into
' bracketed sections and look up keys with FindSubSection, and the WIEGAND_FORMAT print methods
' write keys in the form those readers find. Bit helpers build binary strings from an 8-byte
' buffer, cut fields out of them by 0-based start and length, and place field values into a
' per-bit array; other helpers build standard 26- and 36-bit streams and fill %NAME% tokens from a
' CHUID's FASCN values.
Option Explicit On

Imports System.IO

Public Module modWiegandFormats
    ''' <summary>
    ''' Direction decides how a field's bits are ordered. GetField reverses the slice only for
    ''' LEFT_TO_RIGHT, and CopyItemsFromStringToDestinationArray mirrors a value into its slots for
    ''' anything other than LEFT_TO_RIGHT.
    ''' </summary>
    Public Enum WIEGAND_READ_DIRECTION
        LEFT_TO_RIGHT
        RIGHT_TO_LEFT
    End Enum

    ''' <summary>
    ''' The readers map the text DEC, HEX or OCT onto these values, case-insensitively. Absent or
    ''' unrecognised text falls back to DEC.
    ''' </summary>
    Public Enum WIEGAND_READ_CONVERSIONS
        DEC
        HEX
        OCT
    End Enum

    ''' <summary>
    ''' Field_Start is a 0-based bit offset. GetField adds 1 before calling the 1-based Mid, and
    ''' CopyItemsFromStringToDestinationArray uses it directly as an array index.
    ''' </summary>
    Public Class WIEGAND_FIELD
        Public Field_Name As String
        Public Field_Start As Integer
        Public Field_Length As Integer
        Public Read_Direction As WIEGAND_READ_DIRECTION
        Public Read_Conversion As WIEGAND_READ_CONVERSIONS
        Public Modifier As String

        Public Sub New(
                       sName As String,
                       iStart As Integer,
                       iLen As Integer,
                       dirDirection As WIEGAND_READ_DIRECTION,
                       Optional cConvert As WIEGAND_READ_CONVERSIONS = WIEGAND_READ_CONVERSIONS.DEC,
                       Optional sMod As String = "")

            Field_Name = sName
            Field_Start = iStart
            Field_Length = iLen
            Read_Direction = dirDirection
            Read_Conversion = cConvert
            Modifier = sMod
        End Sub
        ''' <summary>
        ''' Gives the value the readers parse for a "Field n" key: name, start, length, direction,
        ''' conversion, modifier. With an empty modifier the text ends in ", ", which splits into
        ''' six items with an empty last one, so it reads back with the same empty modifier.
        ''' </summary>
        Public Function GetFieldINIText() As String

            Return Field_Name & ", " & CStr(Field_Start) & ", " & CStr(Field_Length) & ", " & Read_Direction.ToString() & ", " & Read_Conversion.ToString() & ", " & Modifier
        End Function
        ''' <summary>
        ''' Drops the modifier item when it is empty, giving five items instead of six. The readers
        ''' accept four to six items, so both forms load.
        ''' </summary>
        Public Function GetFieldINITextShortened() As String

            Dim sText As String = Field_Name & ", " & CStr(Field_Start) & ", " & CStr(Field_Length) & ", " & Read_Direction.ToString() & ", " & Read_Conversion.ToString()

            If Modifier <> "" Then
                sText = sText & ", " & Modifier
            End If

            Return sText
        End Function
    End Class

    Public Class WIEGAND_FORMAT
        Public Format_Name As String
        Public Enabled As Boolean
        Public Reverse_Byte_Order As Boolean
        Public Number_Bits As Integer
        Public Parity_Even_Start As Integer
        Public Parity_Even_End As Integer
        Public Parity_Odd_Start As Integer
        Public Parity_Odd_End As Integer
        Public Output_Format As String
        ''' <summary>
        ''' Parity ranges are used only when the matching flag is set. The readers set a flag only
        ''' when both its Start and End keys exist, and every print method writes a pair only when
        ''' its flag is set.
        ''' </summary>
        Public Parity_Even_Enabled As Boolean = False
        Public Parity_Odd_Enabled As Boolean = False
        ''' <summary>
        ''' Set by the readers whenever an Output Format key is present, even when its value is
        ''' empty.
        ''' </summary>
        Public Output_Format_Enabled As Boolean = False

        ''' <summary>
        ''' Order matters: entry i is written as "Field i", the readers rebuild the list by that
        ''' index, and GetFormatLength sums lengths in this order.
        ''' </summary>
        Public Fields As New List(Of WIEGAND_FIELD)


        ''' <summary>
        ''' Display text only. Field lines have the form "Field i &lt;text&gt;" with no "=", and
        ''' Reverse Byte Order is placed after the parity lines, unlike the INI layout.
        ''' </summary>
        Public Function PrintFormat() As String
            Dim sBuffer As New System.Text.StringBuilder()
            sBuffer.AppendLine("Name: " & Format_Name)
            sBuffer.AppendLine("Enabled: " & Enabled.ToString())
            sBuffer.AppendLine("Number Bits: " & Number_Bits.ToString())

            sBuffer.AppendLine("Fields:")
            For i As Integer = 0 To Fields.Count - 1
                sBuffer.AppendLine("Field " & i.ToString() & " " & Fields(i).GetFieldINIText())
            Next

            If Parity_Even_Enabled Then
                sBuffer.AppendLine("Parity Even Start = " & Parity_Even_Start.ToString())
                sBuffer.AppendLine("Parity Even End = " & Parity_Even_End.ToString())
            End If
            If Parity_Odd_Enabled Then
                sBuffer.AppendLine("Parity Odd Start = " & Parity_Odd_Start.ToString())
                sBuffer.AppendLine("Parity Odd End = " & Parity_Odd_End.ToString())
            End If

            sBuffer.AppendLine("Reverse Byte Order: " & Reverse_Byte_Order.ToString())

            If Output_Format_Enabled Then
                ' An enabled template that is Nothing still gets its key line, with an empty
                ' value.
                If Output_Format Is Nothing Then
                    sBuffer.AppendLine("Output Format = ")
                Else
                    sBuffer.AppendLine("Output Format = " & Output_Format.ToString())
                End If
            End If

            Return sBuffer.ToString()
        End Function

        ''' <summary>
        ''' Key names here match what the readers search for, because FindSubSection lowercases both
        ''' sides and turns spaces into underscores. For example, "Reverse Byte Order = True" is
        ''' found by "Reverse_Byte_Order". Booleans print as "True" or "False", and the readers
        ''' lowercase the value and compare it with "true", so they read back unchanged.
        ''' </summary>
        Public Function PrintForINI() As String
            Dim sBuffer As New System.Text.StringBuilder()

            sBuffer.AppendLine("[" & Format_Name & "]")
            sBuffer.AppendLine("Enabled = " & Enabled.ToString())
            sBuffer.AppendLine("Reverse Byte Order = " & Reverse_Byte_Order.ToString())
            sBuffer.AppendLine("Number Bits = " & Number_Bits.ToString())

            For i As Integer = 0 To Fields.Count - 1
                sBuffer.AppendLine("Field " & i.ToString() & " = " & Fields(i).GetFieldINIText())
            Next

            ' A Start or End key that was read without its partner leaves the flag off, so neither
            ' value is written out here.
            If Parity_Even_Enabled Then
                sBuffer.AppendLine("Parity Even Start = " & Parity_Even_Start.ToString())
                sBuffer.AppendLine("Parity Even End = " & Parity_Even_End.ToString())
            End If

            If Parity_Odd_Enabled Then
                sBuffer.AppendLine("Parity Odd Start = " & Parity_Odd_Start.ToString())
                sBuffer.AppendLine("Parity Odd End = " & Parity_Odd_End.ToString())
            End If

            If Output_Format_Enabled Then
                If Output_Format Is Nothing Then
                    sBuffer.AppendLine("Output Format = ")
                Else
                    sBuffer.AppendLine("Output Format = " & Output_Format.ToString())
                End If
            End If

            Return sBuffer.ToString()
        End Function

        ''' <summary>
        ''' Same section layout as PrintForINI. It differs only in using the shortened field text,
        ''' so fields without a modifier lose the trailing empty item.
        ''' </summary>
        Public Function PrintForINIShortened() As String
            Dim sBuffer As New System.Text.StringBuilder()

            sBuffer.AppendLine("[" & Format_Name & "]")
            sBuffer.AppendLine("Enabled = " & Enabled.ToString())
            sBuffer.AppendLine("Reverse Byte Order = " & Reverse_Byte_Order.ToString())
            sBuffer.AppendLine("Number Bits = " & Number_Bits.ToString())

            For i As Integer = 0 To Fields.Count - 1
                sBuffer.AppendLine("Field " & i.ToString() & " = " & Fields(i).GetFieldINITextShortened())
            Next

            If Parity_Even_Enabled Then
                sBuffer.AppendLine("Parity Even Start = " & Parity_Even_Start.ToString())
                sBuffer.AppendLine("Parity Even End = " & Parity_Even_End.ToString())
            End If

            If Parity_Odd_Enabled Then
                sBuffer.AppendLine("Parity Odd Start = " & Parity_Odd_Start.ToString())
                sBuffer.AppendLine("Parity Odd End = " & Parity_Odd_End.ToString())
            End If

            If Output_Format_Enabled Then
                If Output_Format Is Nothing Then
                    sBuffer.AppendLine("Output Format = ")
                Else
                    sBuffer.AppendLine("Output Format = " & Output_Format.ToString())
                End If
            End If

            Return sBuffer.ToString()
        End Function

        ''' <summary>
        ''' Makes the format show by its name wherever the object is turned into text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Format_Name
        End Function
    End Class

    ' convert hex code from CHUID to readable Card Number string based on passed in format
    Public Function BuildChuidCardNumberString(ByVal sFormat As String, ByVal oCHUID As cCHUID) As String
        ' With empty format text, the FASCN Organization Identifier, System Code and Credential
        ' Number are joined with no separator. Otherwise the result is the format text with its
        ' tokens filled in.
        Dim sCardNumber As String = ""
        Dim sWork       As String = ""

        ' check if no format specified; if that's the case, just return 
        ' the default FASCN portion of Card Number
        If sFormat = "" Then
            sCardNumber = oCHUID.FASCN.OrganizationIdentifier &
                          oCHUID.FASCN.SystemCode &
                          oCHUID.FASCN.CredentialNumber

        Else
            ' String.Replace is case-sensitive, so "%agency_code%" or any token not listed below
            ' stays in the result as typed. For example, "%AGENCY_CODE%-%CREDENTIAL_NUMBER%"
            ' becomes the agency code, a hyphen, then the credential number.
            sWork = sFormat

            ' based on which entries are enabled and assigned values,
            ' replace each field code with the appropriate value
            ' NOTE - ALL of the fields defined for the FASCN/CardNumber
            ' are included here; depending on the values of the fields
            ' some may not be defined for the current card, so the field
            ' codes will just be replaced by an empty string
            sWork = sWork.Replace("%AGENCY_CODE%", oCHUID.FASCN.AgencyCode)
            sWork = sWork.Replace("%CREDENTIAL_NUMBER%", oCHUID.FASCN.CredentialNumber)
            sWork = sWork.Replace("%CREDENTIAL_SERIES%", oCHUID.FASCN.CredentialSeries)
            sWork = sWork.Replace("%INDIVIDUAL_CREDENTIAL_ISSUE%", oCHUID.FASCN.IndividualCredentialIssue)
            sWork = sWork.Replace("%ORGANIZATION_CATEGORY%", oCHUID.FASCN.OrganizationCategory)
            sWork = sWork.Replace("%ORGANIZATION_IDENTIFIER%", oCHUID.FASCN.OrganizationIdentifier)
            sWork = sWork.Replace("%PERSON_IDENTIFIER%", oCHUID.FASCN.PersonIdentifier)
            sWork = sWork.Replace("%PERSON_ORGANIZATION_ASSOCIATION%", oCHUID.FASCN.PersonOrganizationAssociation)
            sWork = sWork.Replace("%SYSTEM_CODE%", oCHUID.FASCN.SystemCode)

            sCardNumber = sWork
        End If

        Return sCardNumber
    End Function

    Public Const NUMBER_FIELDS      As Integer = 12
    Public Const NUMBER_FIELD_TYPES As Integer = 12

    ''' <summary>
    ''' Emptied at the start of each ReadWiegandFormats call. It stays an empty array for empty
    ''' input, holds one format per section after a good read, and is Nothing after a failed read.
    ''' </summary>
    Public g_aWF As WIEGAND_FORMAT()

    ''' <summary>
    ''' Returns True for success and for empty input. Any exception while parsing returns False,
    ''' sets g_aWF to Nothing, and fills sErr with the exception text, the current format name and
    ''' LineBuf. Each step sets LineBuf before reading its key, so the message names the key that
    ''' failed.
    ''' </summary>
    Public Function ReadWiegandFormats(ByVal MyFileData As String, Optional ByRef sErr As String = "") As Boolean
        ReadWiegandFormats = True

        Dim myString As String = ""
        Dim CurrentFormatName As String = ""
        Dim LineBuf As String = ""


        g_aWF = New WIEGAND_FORMAT() {}
        If MyFileData = "" Then
            Exit Function
        End If

        Try
            ' CR and LF each end a line, and a backslash also ends one. A CRLF pair leaves an
            ' empty piece between its two characters, which the trim-and-skip step below drops.
            Dim lines() As String = MyFileData.Split(New Char() {ControlChars.Cr, ControlChars.CrLf, ControlChars.Lf, "\"c})


            Dim ConfigSections As New List(Of List(Of String))()
            Dim currentSection As List(Of String) = Nothing

            For h As Integer = 0 To lines.Length - 1
                Dim line As String = lines(h).Trim()

                ' Skip empty lines
                If String.IsNullOrEmpty(line) Then
                    Continue For
                End If

                ' New section
                If line.StartsWith("[") Then
                    ' Save previous section if not empty
                    If currentSection IsNot Nothing AndAlso currentSection.Count > 0 Then
                        ConfigSections.Add(currentSection)
                    End If
                    ' Start a new section
                    currentSection = New List(Of String)()
                    ' The header stays as item 0 of its section. The format name is later cut from
                    ' it, and FindSubSection never matches it because it starts with "[". Lines
                    ' before the first header are dropped, since currentSection is still Nothing
                    ' then.
                    currentSection.Add(line)
                Else
                    ' Add line to current section
                    If currentSection IsNot Nothing Then
                        currentSection.Add(line)
                    End If
                End If
            Next

            ' Save the last section
            If currentSection IsNot Nothing AndAlso currentSection.Count > 0 Then
                ConfigSections.Add(currentSection)
            End If


            ' With no sections this is ReDim to -1, which gives an empty array rather than
            ' Nothing.
            ReDim g_aWF(ConfigSections.Count - 1)

            For h As Integer = 0 To ConfigSections.Count - 1
                LineBuf = "Format Name"

                Dim SectionItems = ConfigSections(h)
                Dim NewWiegandFormat As New WIEGAND_FORMAT
                Dim bFoundNumberBits As Boolean = False
                ' Mid from position 2 for Len - 2 characters removes the first and last
                ' characters, so "[26 Bit]" gives "26 Bit", which is then trimmed.
                NewWiegandFormat.Format_Name = Trim(Mid(SectionItems(0), 2, Len(SectionItems(0)) - 2))
                CurrentFormatName = NewWiegandFormat.Format_Name

                LineBuf = "Enabled"
                Dim iEnabled As String = FindSubSection("enabled", SectionItems)
                If Not String.IsNullOrEmpty(iEnabled) Then
                    ' Only the text after the first "=" counts. "Enabled = TRUE" trims and
                    ' lowercases to "true" and gives True; any other value gives False, and a
                    ' missing key keeps the default False.
                    NewWiegandFormat.Enabled = CBool(IIf(Microsoft.VisualBasic.Trim(Mid(iEnabled, InStr(1, iEnabled, "=") + 1)).ToLower() = "true", True, False))
                End If

                LineBuf = "Reverse Byte Order"
                Dim iRevByteOrder As String = FindSubSection("Reverse_Byte_Order", SectionItems)
                If Not String.IsNullOrEmpty(iRevByteOrder) Then
                    NewWiegandFormat.Reverse_Byte_Order = CBool(IIf(Microsoft.VisualBasic.Trim(Mid(iRevByteOrder, InStr(1, iRevByteOrder, "=") + 1)).ToLower() = "true", True, False))
                End If

                LineBuf = "Number of Bits"
                Dim iNoBits As String = FindSubSection("Number_Bits", SectionItems)
                If Not String.IsNullOrEmpty(iNoBits) Then
                    bFoundNumberBits = True
                    ' CInt tolerates surrounding spaces, so " 26" gives 26. Non-numeric text
                    ' throws and lands in the Catch with LineBuf set to "Number of Bits".
                    NewWiegandFormat.Number_Bits = CInt(Mid(iNoBits, InStr(1, iNoBits, "=") + 1))
                End If

                ' ***scan for the field definition entries; there can be any number of these
                Dim nCount As Integer = 0
                Dim nFieldIndex As Integer = 0
                ' Reads Field_0, Field_1 and so on until a key is missing or its value does not
                ' have 4 to 6 comma-separated items. A gap ends the list, so Field_0, Field_1 and
                ' Field_3 load only two fields. FindSubSection takes the first line whose start
                ' matches, so a "Field 10" line placed before "Field 1" would be the one returned
                ' for Field_1.
                Do

                    Dim Items() As String

                    LineBuf = "Field " & CStr(nFieldIndex)
                    Dim iWFField As String = FindSubSection("Field_" & CStr(nFieldIndex), SectionItems)
                    If String.IsNullOrEmpty(iWFField) Then
                        Exit Do
                    End If

                    ' Everything after the first "=" is split on commas. "Field 0 = Facility, 1,
                    ' 8, RIGHT_TO_LEFT, HEX" gives five items: name, start 1, length 8, direction
                    ' and conversion, each still carrying its leading space until trimmed.
                    Items = Split(Mid(iWFField, InStr(1, iWFField, "=") + 1), ",")

                    If Items.Length < 4 Or Items.Length > 6 Then
                        Exit Do
                    End If

                    ' This comparison is case-sensitive. Any text other than exactly
                    ' "RIGHT_TO_LEFT" after trimming becomes LEFT_TO_RIGHT.
                    Dim rdRead As WIEGAND_READ_DIRECTION = CType(IIf(Trim(Items(3)) = "RIGHT_TO_LEFT", WIEGAND_READ_DIRECTION.RIGHT_TO_LEFT, WIEGAND_READ_DIRECTION.LEFT_TO_RIGHT), WIEGAND_READ_DIRECTION)

                    Dim rdConvert As WIEGAND_READ_CONVERSIONS = WIEGAND_READ_CONVERSIONS.DEC
                    If Items.Length = 5 Or Items.Length = 6 Then
                        Select Case Trim(Items(4)).ToUpper()
                            Case "HEX"
                                rdConvert = WIEGAND_READ_CONVERSIONS.HEX
                            Case "OCT"
                                rdConvert = WIEGAND_READ_CONVERSIONS.OCT
                        End Select
                    End If

                    Dim sModifier As String = ""
                    If Items.Length = 6 Then
                        sModifier = Trim(Items(5))
                    End If

                    ' CInt on the start and length throws for non-numeric text. The exception goes
                    ' to the Catch, with LineBuf naming the field index.
                    Dim newField As New WIEGAND_FIELD(Trim(Items(0)), CInt(Items(1)), CInt(Items(2)), rdRead, rdConvert, sModifier)
                    NewWiegandFormat.Fields.Add(newField)

                    nFieldIndex = nFieldIndex + 1
                Loop While (1 = 1)

                ' Runs after the field loop because GetFormatLength needs the loaded fields. It is
                ' used only when the section has no Number Bits key.
                If bFoundNumberBits = False Then
                    NewWiegandFormat.Number_Bits = GetFormatLength(NewWiegandFormat)
                End If


                LineBuf = "Parity Even Start"
                Dim iParityEvenStart As String = FindSubSection("Parity_Even_Start", SectionItems)
                If Not String.IsNullOrEmpty(iParityEvenStart) Then
                    nCount = nCount + 1
                    NewWiegandFormat.Parity_Even_Start = CInt(Mid(iParityEvenStart, InStr(1, iParityEvenStart, "=") + 1))
                End If

                LineBuf = "Parity Even End"
                Dim iParityEvenEnd As String = FindSubSection("Parity_Even_End", SectionItems)
                If Not String.IsNullOrEmpty(iParityEvenEnd) Then
                    nCount = nCount + 1
                    NewWiegandFormat.Parity_Even_End = CInt(Mid(iParityEvenEnd, InStr(1, iParityEvenEnd, "=") + 1))
                End If

                ' Both Start and End must be found. One alone still stores its value but leaves
                ' even parity disabled.
                If nCount = 2 Then
                    NewWiegandFormat.Parity_Even_Enabled = True
                End If


                LineBuf = "Parity Odd Start"
                Dim nCountPOS As Integer = 0
                Dim iParityOddStart As String = FindSubSection("Parity_Odd_Start", SectionItems)
                If Not String.IsNullOrEmpty(iParityOddStart) Then
                    nCountPOS = nCountPOS + 1
                    NewWiegandFormat.Parity_Odd_Start = CInt(Mid(iParityOddStart, InStr(1, iParityOddStart, "=") + 1))
                End If

                LineBuf = "Parity Odd End"
                Dim iParityOddEnd As String = FindSubSection("Parity_Odd_End", SectionItems)
                If Not String.IsNullOrEmpty(iParityOddEnd) Then
                    nCountPOS = nCountPOS + 1
                    NewWiegandFormat.Parity_Odd_End = CInt(Mid(iParityOddEnd, InStr(1, iParityOddEnd, "=") + 1))
                End If

                ' Same rule for odd parity, counted separately in nCountPOS.
                If nCountPOS = 2 Then
                    NewWiegandFormat.Parity_Odd_Enabled = True
                End If

                LineBuf = "Output Format"
                Dim iOutputFormat As String = FindSubSection("Output_Format", SectionItems)
                ' The template keeps everything after the first "=" without trimming. "Output
                ' Format = X" therefore stores " X" with its leading space, and any further "="
                ' signs stay in the template.
                If Not String.IsNullOrEmpty(iOutputFormat) Then
                    NewWiegandFormat.Output_Format_Enabled = True
                    NewWiegandFormat.Output_Format = Mid(iOutputFormat, InStr(1, iOutputFormat, "=") + 1)
                End If


                ' Index h follows the order in which sections appear in the text.
                g_aWF(h) = NewWiegandFormat
            Next
            ReadWiegandFormats = True

        Catch ex As Exception
            ReadWiegandFormats = False

            g_aWF = Nothing
            sErr = "Failed to Read Format File: " & ex.Message & ControlChars.CrLf &
                "Format with Error: " & CurrentFormatName & ControlChars.CrLf &
                "Error Line: " & LineBuf

        End Try

    End Function

    ''' <summary>
    ''' Uses the same sectioning and keys as ReadWiegandFormats, but returns a new array and leaves
    ''' g_aWF untouched. Empty input throws "Empty Input" before the Try. Any parse error is
    ''' rethrown as a new exception whose message begins "In format [name]:", a line break and
    ''' "---", followed by the original message.
    ''' </summary>
    Public Function BuildWiegandFormatsFromString(ByVal sWF As String) As WIEGAND_FORMAT()
        Dim rdConvert As WIEGAND_READ_CONVERSIONS


        Dim myFormatArry As WIEGAND_FORMAT() = New WIEGAND_FORMAT() {}


        Dim CurrentFormatName As String = ""
        If sWF = "" Then
            Throw New System.Exception("Empty Input")
        End If


        Try
            Dim lines() As String = sWF.Split(New Char() {ControlChars.Cr, ControlChars.CrLf, ControlChars.Lf, "\"c})

            Dim ConfigSections As New List(Of List(Of String))()
            Dim currentSection As List(Of String) = Nothing

            For h As Integer = 0 To lines.Length - 1
                Dim line As String = lines(h).Trim()

                ' Skip empty lines
                If String.IsNullOrEmpty(line) Then
                    Continue For
                End If

                ' New section
                If line.StartsWith("[") Then
                    ' Save previous section if not empty
                    If currentSection IsNot Nothing AndAlso currentSection.Count > 0 Then
                        ConfigSections.Add(currentSection)
                    End If
                    ' Start a new section
                    currentSection = New List(Of String)()
                    currentSection.Add(line)
                Else
                    ' Add line to current section
                    If currentSection IsNot Nothing Then
                        currentSection.Add(line)
                    End If
                End If
            Next

            ' Save the last section
            If currentSection IsNot Nothing AndAlso currentSection.Count > 0 Then
                ConfigSections.Add(currentSection)
            End If

            ReDim myFormatArry(ConfigSections.Count - 1)

            For h As Integer = 0 To ConfigSections.Count - 1
                Dim SectionItems = ConfigSections(h)
                Dim NewWiegandFormat As New WIEGAND_FORMAT
                Dim bFoundNumberBits As Boolean = False
                Dim nFormatParseLineCounter = 0

                ' Strips the brackets the same way as ReadWiegandFormats: "[26 Bit]" gives "26
                ' Bit".
                NewWiegandFormat.Format_Name = Trim(Mid(SectionItems(0), 2, Len(SectionItems(0)) - 2))
                CurrentFormatName = NewWiegandFormat.Format_Name

                Dim iEnabled As String = FindSubSection("enabled", SectionItems)
                If Not String.IsNullOrEmpty(iEnabled) Then
                    NewWiegandFormat.Enabled = CBool(IIf(Trim(Mid(iEnabled, InStr(1, iEnabled, "=") + 1)).ToLower() = "true", True, False))
                End If

                Dim iRevByteOrder As String = FindSubSection("Reverse_Byte_Order", SectionItems)
                If Not String.IsNullOrEmpty(iRevByteOrder) Then
                    NewWiegandFormat.Reverse_Byte_Order = CBool(IIf(Trim(Mid(iRevByteOrder, InStr(1, iRevByteOrder, "=") + 1)).ToLower() = "true", True, False))
                End If

                Dim iNoBits As String = FindSubSection("Number_Bits", SectionItems)
                If Not String.IsNullOrEmpty(iNoBits) Then
                    bFoundNumberBits = True
                    NewWiegandFormat.Number_Bits = CInt(Mid(iNoBits, InStr(1, iNoBits, "=") + 1))
                End If
                Dim Items() As String

                ' A missing Field_n below index 8 adds a "Not Defined" placeholder with start and
                ' length 0 and moves on, so indexes 0 to 7 always hold their positions. From index
                ' 8 on, a missing key ends the loop. With only Field_0, Field_1 and Field_3
                ' present, the list gets eight entries: three real fields and placeholders at 2
                ' and 4 to 7. A value with a bad item count still ends the loop at once.
                Do
                    Dim iFieldName As String = FindSubSection("Field_" & CStr(nFormatParseLineCounter), SectionItems)
                    If String.IsNullOrEmpty(iFieldName) Then
                        If nFormatParseLineCounter < 8 Then
                            Dim newField As New WIEGAND_FIELD("Not Defined", 0, 0, WIEGAND_READ_DIRECTION.LEFT_TO_RIGHT)
                            NewWiegandFormat.Fields.Add(newField)
                            nFormatParseLineCounter = nFormatParseLineCounter + 1
                            Continue Do
                        ElseIf nFormatParseLineCounter >= 8 Then
                            Exit Do
                        End If
                    End If

                    Items = Split(Mid(iFieldName, InStr(1, iFieldName, "=") + 1), ",")

                    If Items.Length < 4 Or Items.Length > 6 Then
                        Exit Do
                    End If

                    Dim rdRead As WIEGAND_READ_DIRECTION

                    ' This comparison is case-insensitive. Unrecognised text is stored as 2, which
                    ' names neither member. GetField and CopyItemsFromStringToDestinationArray
                    ' test only for LEFT_TO_RIGHT, so they treat it like RIGHT_TO_LEFT, and
                    ' GetFieldINIText prints it as "2".
                    If Trim(Items(3)).ToUpper = "RIGHT_TO_LEFT" OrElse Trim(Items(3)).ToUpper = "LEFT_TO_RIGHT" Then
                        rdRead = CType(IIf(Trim(Items(3)).ToUpper() = "RIGHT_TO_LEFT", WIEGAND_READ_DIRECTION.RIGHT_TO_LEFT, WIEGAND_READ_DIRECTION.LEFT_TO_RIGHT), WIEGAND_READ_DIRECTION)
                    Else
                        rdRead = CType(2, WIEGAND_READ_DIRECTION)
                    End If


                    rdConvert = WIEGAND_READ_CONVERSIONS.DEC
                    If Items.Length = 5 Or Items.Length = 6 Then
                        ' Unlike ReadWiegandFormats, DEC and unknown text are listed explicitly
                        ' here, but the result is the same: anything other than HEX or OCT stays
                        ' DEC.
                        Select Case Trim(Items(4)).ToUpper()
                            Case "DEC"
                                rdConvert = WIEGAND_READ_CONVERSIONS.DEC
                            Case "HEX"
                                rdConvert = WIEGAND_READ_CONVERSIONS.HEX
                            Case "OCT"
                                rdConvert = WIEGAND_READ_CONVERSIONS.OCT
                            Case Else
                                rdConvert = WIEGAND_READ_CONVERSIONS.DEC
                        End Select
                    End If

                    Dim sModifier As String = ""
                    If Items.Length = 6 Then
                        sModifier = Trim(Items(5))
                    End If

                    ' build the wiegand field object from the wiegand format data
                    Dim newField2 As New WIEGAND_FIELD(Trim(Items(0)), CInt(Items(1)), CInt(Items(2)), rdRead, rdConvert, sModifier)
                    NewWiegandFormat.Fields.Add(newField2)

                    ' done with processing this particular field, increment index to next field
                    ' to be processed
                    nFormatParseLineCounter = nFormatParseLineCounter + 1
                Loop While (1 = 1)

                If bFoundNumberBits = False Then
                    ' Placeholders have length 0, and GetFormatLength stops at the first
                    ' zero-length field. If Field_0 is missing, the computed Number_Bits is
                    ' therefore 0.
                    NewWiegandFormat.Number_Bits = GetFormatLength(NewWiegandFormat)
                End If

                'Parity Even Start 
                nFormatParseLineCounter = 0
                Dim iParityEvenStart As String = FindSubSection("Parity_Even_Start", SectionItems)
                If Not String.IsNullOrEmpty(iParityEvenStart) Then
                    nFormatParseLineCounter = nFormatParseLineCounter + 1
                    NewWiegandFormat.Parity_Even_Start = CInt(Mid(iParityEvenStart, InStr(1, iParityEvenStart, "=") + 1))
                End If

                Dim iParityEvenEnd As String = FindSubSection("Parity_Even_End", SectionItems)
                If Not String.IsNullOrEmpty(iParityEvenEnd) Then
                    nFormatParseLineCounter = nFormatParseLineCounter + 1
                    NewWiegandFormat.Parity_Even_End = CInt(Mid(iParityEvenEnd, InStr(1, iParityEvenEnd, "=") + 1))
                End If

                If nFormatParseLineCounter = 2 Then
                    NewWiegandFormat.Parity_Even_Enabled = True
                End If

                ' Clears the flag explicitly when Start or End is missing. The outcome matches the
                ' field default.
                If nFormatParseLineCounter < 2 Then
                    NewWiegandFormat.Parity_Even_Enabled = False
                End If

                'Parity Odd Start
                nFormatParseLineCounter = 0
                Dim iParityOddStart As String = FindSubSection("Parity_Odd_Start", SectionItems)
                If Not String.IsNullOrEmpty(iParityOddStart) Then
                    nFormatParseLineCounter = nFormatParseLineCounter + 1
                    NewWiegandFormat.Parity_Odd_Start = CInt(Mid(iParityOddStart, InStr(1, iParityOddStart, "=") + 1))
                End If

                Dim iParityOddEnd As String = FindSubSection("Parity_Odd_End", SectionItems)
                If Not String.IsNullOrEmpty(iParityOddEnd) Then
                    nFormatParseLineCounter = nFormatParseLineCounter + 1
                    NewWiegandFormat.Parity_Odd_End = CInt(Mid(iParityOddEnd, InStr(1, iParityOddEnd, "=") + 1))
                End If

                If nFormatParseLineCounter = 2 Then
                    NewWiegandFormat.Parity_Odd_Enabled = True
                End If

                If nFormatParseLineCounter < 2 Then
                    NewWiegandFormat.Parity_Odd_Enabled = False
                End If

                Dim iOutputFormat As String = FindSubSection("Output_Format", SectionItems)
                If Not String.IsNullOrEmpty(iOutputFormat) Then
                    NewWiegandFormat.Output_Format_Enabled = True
                    NewWiegandFormat.Output_Format = Mid(iOutputFormat, InStr(1, iOutputFormat, "=") + 1)
                End If

                myFormatArry(h) = NewWiegandFormat
            Next

        Catch ex As Exception
            ' The caller gets the rethrown exception, never this Nothing, because the Throw below
            ' ends the function.
            myFormatArry = Nothing

            ' prepend a little text to the beginning of the error message to identify
            ' the wiegand format in which the error occurred
            Dim sErr      As String = CurrentFormatName
            Dim sErrorMsg As String = ex.Message
            sErr = "In format [" & sErr & "]:" & vbCrLf & "---" & sErrorMsg

            Throw New System.Exception(sErr)
        End Try

        Return myFormatArry
    End Function

    ''' <summary>
    ''' Both sides are lowercased and trimmed, and spaces become underscores, before a prefix test;
    ''' the first match wins. For example, "Reverse Byte Order = True" becomes
    ''' "reverse_byte_order_=_true", which starts with "reverse_byte_order". The original line is
    ''' returned untouched. Nothing is returned when no line matches, which callers catch with
    ''' IsNullOrEmpty.
    ''' </summary>
    Private Function FindSubSection(ByVal sSectionName As String, lst As List(Of String)) As String
        For Each item As String In lst
            If item.ToLower().Trim().Replace(" ", "_").StartsWith(sSectionName.ToLower().Trim().Replace(" ", "_")) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Public Function DEFAULT_WIEGAND() As String

        ' This is the same Common\WF.INI file that WriteDefaultWiegandFormats copies. The error
        ' text from GetFileContents is discarded, so callers see only its returned contents.
        Dim sWFIniPath As String = GetApplicationExecutablePath() & "Common\WF.INI"
        Dim errMsg As String = ""
        Return GetFileContents(sWFIniPath, errMsg)


    End Function

    Public Sub WriteDefaultWiegandFormats(ByVal sFilename As String)
        ' File.Copy without overwrite throws an IOException when sFilename already exists.
        File.Copy(GetApplicationExecutablePath() & "Common\WF.INI", sFilename)
    End Sub

    ''' <summary>
    ''' Needs ba to have at least indexes 0 to 7. Bytes are added from ba(7) down to ba(0), so
    ''' ba(0)'s bits end the string. Right then keeps the last iBitCnt characters, which come from
    ''' ba(0) first, then ba(1), and so on. If iBitCnt exceeds the length, the whole string is
    ''' returned.
    ''' </summary>
    Private Function GetRawBitStream(ByVal ba() As Byte, ByVal iBitCnt As Integer) As String
        Dim sBits As String = ""
        Dim i As Integer

        For i = 7 To 0 Step -1
            sBits = sBits & d2b(ba(i), 8)
        Next

        Return Strings.Right(sBits, iBitCnt)
    End Function

    Private Function GetBitStream(ByVal this_format As WIEGAND_FORMAT, ByVal ba() As Byte, ByVal iBitCnt As Integer) As String
        Dim sBits As String = ""
        Dim i As Integer

        ' Builds the same order as GetRawBitStream, keeps the last iBitCnt characters, then
        ' reverses them so ba(0)'s last bit comes first. Zeros are then added on the right until
        ' Number_Bits is reached. With Number_Bits 26 and iBitCnt 24, two "0" characters are
        ' appended.
        If this_format.Reverse_Byte_Order Then
            For i = 7 To 0 Step -1
                sBits = sBits & d2b(ba(i), 8)
            Next

            sBits = StrReverse(Right(sBits, iBitCnt))

            If this_format.Number_Bits > iBitCnt Then
                For i = 1 To this_format.Number_Bits - iBitCnt
                    sBits = sBits & "0"
                Next
            End If
        Else
            ' Here ba(0) comes first, the first iBitCnt characters are kept, and the zero padding
            ' goes on the left. With Number_Bits 26 and iBitCnt 24, two "0" characters are
            ' prepended.
            For i = 0 To 7
                sBits = sBits & d2b(ba(i), 8)
            Next

            sBits = Left(sBits, iBitCnt)

            If this_format.Number_Bits > iBitCnt Then
                For i = 1 To this_format.Number_Bits - iBitCnt
                    sBits = "0" & sBits
                Next
            End If
        End If

        Return sBits
    End Function

    ''' <summary>
    ''' Joins the bits of fields named field_name, or "field_name (1)" through "field_name (6)",
    ''' into one string. It returns as soon as it has read a field whose trimmed name is exactly
    ''' field_name. Numbered parts are added only if they are met first, in pass order 1 to 6 and
    ''' list order within each pass. If no field matches, the result is "".
    ''' </summary>
    Private Function GetField(ByVal this_format As WIEGAND_FORMAT, ByVal field_name As String, ByVal sBitStream As String) As String
        Dim index As Integer
        Dim j As Integer
        Dim len As Integer
        Dim cs As Integer
        Dim s As String
        Dim bUnique As Boolean

        GetField = ""

        ' checking if alternate instance of this field name exists or not
        For index = 1 To 6
            For j = 0 To this_format.Fields.Count - 1
                With this_format.Fields(j)
                    ' InStr only pre-filters names that contain field_name. A name such as "CNX"
                    ' passes InStr for "CN" but is skipped by the checks below.
                    If InStr(1, .Field_Name, field_name) > 0 Then
                        If Trim(.Field_Name) = field_name Then
                            ' this is the first entry; check if there's any following one
                            bUnique = True
                        ElseIf Trim(.Field_Name) <> field_name & " (" & CStr(index) & ")" Then
                            ' not the same name nor a subsequent one
                            Continue For
                        End If

                        len = .Field_Length
                        ' Converts the 0-based start to Mid's 1-based position. Start 1 with
                        ' length 8 reads characters 2 to 9; Mid returns fewer characters if the
                        ' stream is shorter.
                        cs = .Field_Start + 1

                        s = Mid(sBitStream, cs, len)

                        ' NOTE - in this function, what gets done depends on the setting of
                        ' Read Direction (below), NOT on the value of the ReverseByteOrder field!!
                        Select Case .Read_Direction
                            Case WIEGAND_READ_DIRECTION.LEFT_TO_RIGHT
                                ' A LEFT_TO_RIGHT slice "1100" is added as "0011"; other
                                ' directions are added as cut.
                                GetField = GetField & StrReverse(s)
                            Case Else
                                GetField = GetField & s
                        End Select

                        ' bUnique is set only by an exact name match, so the function ends right
                        ' after that field's bits are added.
                        If bUnique Then
                            Exit Function
                        End If
                    End If
                End With
            Next
        Next

    End Function

    Private Sub CopyItemsFromStringToDestinationArray(ByVal sStringInput As String,
                                         ByVal dir As WIEGAND_READ_DIRECTION,
                                         ByVal FieldStart As Integer,
                                         ByVal FieldLen As Integer,
                                         ByRef aOutputStrings() As String)


        ' Values shorter than FieldLen are padded with leading zeros. Only the last FieldLen
        ' characters of a longer value end up placed, because the reversed string is read from its
        ' start.
        Dim indx As Integer = FieldLen
        Dim iFieldEnd As Integer = FieldLen + FieldStart
        If sStringInput.Length < indx Then
            For i As Integer = 0 To indx - sStringInput.Length - 1
                sStringInput = "0" & sStringInput
            Next
        End If
        ' After padding and reversing, index 0 holds the value's last character.
        sStringInput = StrReverse(sStringInput)

        ' For LEFT_TO_RIGHT the reversed value fills slots FieldStart upward. Input "101" with
        ' start 2 and length 4 pads to "0101", reverses to "1010", and puts 1, 0, 1, 0 into slots
        ' 2 to 5.
        If dir = WIEGAND_READ_DIRECTION.LEFT_TO_RIGHT Then

            Dim m As Integer = 0
            For i As Integer = FieldStart To iFieldEnd - 1
                aOutputStrings(i) = CStr(sStringInput.Chars(m))
                m = m + 1
            Next
        Else


            Dim m As Integer = 0
            For i As Integer = FieldStart To iFieldEnd - 1
                ' Here the slots are filled from the high end down. The same example puts 1, 0, 1,
                ' 0 into slots 5 to 2, so slots 2 to 5 read 0, 1, 0, 1, which is the padded input
                ' in its original order. The array must already reach index FieldStart + FieldLen
                ' - 1.
                aOutputStrings(FieldStart + iFieldEnd - 1 - i) = CStr(sStringInput.Chars(m))
                m = m + 1
            Next
        End If

        Return
    End Sub
    ' instead of getting bits from an existing stream, can be used for making a template out
    ' start with just the facility code and card number
    Public Function CreateStandard26BitWiegandStream(ByVal iFacCode As Integer, ByVal iEmployeeBadgNo As Long) As String
        ' Even parity is taken over the first 12 data bits (the 8 facility bits and the top 4
        ' card-number bits), and odd parity over the last 12. Left to right, the result is even
        ' parity, facility code, card number, odd parity.
        Dim sCardNumberBinary As String
        ' The card value is requested 16 characters wide and the facility value 8. Substring(0, 4)
        ' and Substring(4) split the card string around its fourth character and throw if it is
        ' shorter than 4. GetParity gets False for the leading group and True for the trailing
        ' one.
        Dim sFacCodeBinary As String
        Dim sEvenParityBits As String
        Dim sOddParityBits As String
        Dim sRaw26BitCardStream As String

        ' convert facility and badge values to binary
        sCardNumberBinary = d2b(iEmployeeBadgNo, 16)
        sFacCodeBinary = d2b(iFacCode, 8)

        sEvenParityBits = GetParity(sFacCodeBinary & sCardNumberBinary.Substring(0, 4), False)
        sOddParityBits = GetParity(sCardNumberBinary.Substring(4), True)

        sRaw26BitCardStream = sEvenParityBits & sFacCodeBinary & sCardNumberBinary & sOddParityBits

        ' do NOT do any truncating or byte re-arranging here

        Return sRaw26BitCardStream
    End Function

    ' instead of getting bits from an existing stream, can be used for making a template out
    ' start with just the facility code and card number
    Public Function CreateStandard36BitWiegandStream(ByVal iFacCode As Integer, ByVal iEmployeeBadgNo As Long) As String
        Dim sCardNumberBinary As String
        Dim sFacCodeBinary As String
        Dim sEvenParityBits As String
        Dim sOddParityBits As String
        Dim sRaw36BitCardStream As String

        ' convert facility and badge values to binary
        sCardNumberBinary = d2b(iEmployeeBadgNo, 18)
        sFacCodeBinary = d2b(iFacCode, 11)

        ' Unlike the 26-bit stream, each parity group is exactly one value: the 11-character
        ' facility string for the leading parity and the 18-character card string for the trailing
        ' one. No bits are shared between the groups.
        sEvenParityBits = GetParity(sFacCodeBinary, False)
        sOddParityBits = GetParity(sCardNumberBinary, True)

        ' for 36-bit, there is a preceding sequence of '00110' as the leader for all cards
        sRaw36BitCardStream = "00110" & sEvenParityBits & sFacCodeBinary & sCardNumberBinary & sOddParityBits

        ' do NOT do any truncating or byte re-arranging here

        Return sRaw36BitCardStream
    End Function

    ''' <summary>
    ''' Sums Field_Length in list order and stops at the first field of length 0, so later fields
    ''' are not counted. Lengths 1, 8, 16, 1 give 26. A list whose first field is a zero-length
    ''' placeholder gives 0, and an empty list also gives 0.
    ''' </summary>
    Public Function GetFormatLength(ByVal wf As WIEGAND_FORMAT) As Integer
        GetFormatLength = 0

        For i As Integer = 0 To wf.Fields.Count - 1
            If wf.Fields(i).Field_Length = 0 Then
                Exit For
            End If

            GetFormatLength = GetFormatLength + wf.Fields(i).Field_Length
        Next
    End Function
End Module
