' Drives a serial-port card reader. It parses comma-separated command lines into bytes to send and
' rules for checking the reply, writes those bytes to the port, and turns replies into card
' identifiers raised through events. Open configures and opens the port, optionally checks an init
' command's reply, then attaches the DataReceived handler and starts a 300 ms timer. Each received
' burst is read whole, filtered, and handed to ProcessCardUID in Identify mode or to
' ProcessRecvData in sequence mode, which checks it against CurrentCommand and moves CommandIndex
' along CommandList through SendCommand. The timer restarts the sequence at command 0 when a sent
' command gets no reply for over 2 seconds.
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Public MustInherit Class cSerialReaderWriter

#Region "Classes & Enums"
    ''' <summary>
    ''' Positions of the fields in a comma-separated command line; the enum values are used directly
    ''' as array indexes 0 to 4.
    ''' </summary>
    Private Enum CMD_PART
        CMD_NAME
        CMD_HEX
        VERIFY_TYPE
        VERIFY_INFO
        VERIFY_WIEGAND
    End Enum
    ''' <summary>
    ''' One parsed command line: the bytes to send, how to judge the reply, and an optional spec for
    ''' pulling card bits out of it; baResponse is filled in by the reader when a reply arrives.
    ''' </summary>
    Public Class SerialCommand
        Private m_sCommandLine As String = ""
        Public Name As String
        Public HexCmd As String = ""
        Public baCmd As Byte() = Nothing
        Public VerifyType As String = ""
        Public VerifyData As String = ""
        Public baVerifyData As Byte() = Nothing
        Public VerifyWiegand As String = ""
        ''' <summary>
        ''' Stays -1 until MakeWiegandHexString parses a "bits=" entry; ProcessCardUID reads it
        ''' afterwards to build the optional length prefix.
        ''' </summary>
        Public Bits As Integer = -1
        Public baResponse As Byte() = Nothing
        Public ReadOnly Property HexResponse As String
            Get
                Return cSerialReaderWriter.ByteArrayToHexStr(baResponse)
            End Get
        End Property
        ''' <summary>
        ''' The line is comma-separated: name, hex command, verify type, verify data, card format.
        ''' With a single field only HexCmd and baCmd are set.
        ''' </summary>
        Public Sub New(sCommandLine As String)
            m_sCommandLine = sCommandLine
            ' For example "Read,0102,exact_match,0a0b" splits into four fields: name, hex command,
            ' verify type and verify data.
            Dim ia As String() = Split(sCommandLine, ",")
            If ia.Length = 1 Then
                Name = "Raw Hex Send"
                HexCmd = ia(0)
                baCmd = HexStringToByteArray(HexCmd)
            ElseIf ia.Length >= 2 Then
                Name = ia(CMD_PART.CMD_NAME)
                HexCmd = ia(CMD_PART.CMD_HEX)
                baCmd = HexStringToByteArray(HexCmd)

                If ia.Length >= 3 Then VerifyType = ia(CMD_PART.VERIFY_TYPE)
                If ia.Length >= 4 Then
                    VerifyData = ia(CMD_PART.VERIFY_INFO)
                    baVerifyData = HexStringToByteArray(VerifyData)
                End If
                If ia.Length >= 5 Then
                    VerifyWiegand = ia(CMD_PART.VERIFY_WIEGAND)
                End If
            End If
            ' With no verify type given, "auto_next" makes CheckValidResponse accept any reply.
            If VerifyType = "" Then VerifyType = "auto_next"
        End Sub
        Public Overrides Function ToString() As String
            Return m_sCommandLine
        End Function
        Public Function CheckValidResponse() As Boolean
            Return CheckValidResponse(baResponse)
        End Function
        ''' <summary>
        ''' Compares the reply, as hex text or as ASCII text, against VerifyData in the way
        ''' VerifyType names; a type that matches none of the cases gives False.
        ''' </summary>
        Public Function CheckValidResponse(ba As Byte()) As Boolean
            Dim bGoodData As Boolean = False
            ' Lowercases the stored VerifyType in place, so the field itself changes after the
            ' first check.
            VerifyType = VerifyType.ToLower
            Dim HexStr As String = ByteArrayToHexString(ba, False, -1, -1)
            Dim AsciiStr As String = ByteArrayToString(ba, 0, -1)
            Select Case VerifyType
                Case "exact_match"
                    bGoodData = (VerifyData = HexStr)
                Case "string_contains"
                    bGoodData = AsciiStr.Contains(VerifyData)
                Case "hexstr_contains"
                    bGoodData = HexStr.Contains(VerifyData)
                Case Else
                    ' The offset is the number after the prefix. For example, "string_at_2" with
                    ' VerifyData "OK" takes 2 characters from position 2, so "xxOKyy" passes. A
                    ' non-numeric offset or a reply too short for the substring throws, and the
                    ' catch turns that into False.
                    If VerifyType.StartsWith("string_at_") Then
                        Try
                            AsciiStr = AsciiStr.Substring(CInt(VerifyType.Replace("string_at_", "")), VerifyData.Length)
                            bGoodData = (VerifyData = AsciiStr)
                        Catch ex As Exception
                            bGoodData = False
                        End Try
                    ElseIf VerifyType.StartsWith("hexstr_at_") Then
                        Try
                            ' The offset indexes HexStr, the hex text of the reply, not the byte
                            ' array.
                            Dim iOffset As Integer = CInt(VerifyType.Replace("hexstr_at_", ""))
                            bGoodData = (VerifyData = HexStr.Substring(iOffset, VerifyData.Length))
                        Catch ex As Exception
                            bGoodData = False
                        End Try
                    ElseIf VerifyType.Contains("auto_next") Then
                        bGoodData = True
                    End If
            End Select
            Return bGoodData
        End Function


        ''' <summary>
        ''' VerifyWiegand holds semicolon-separated key=value pairs. For example,
        ''' "start_byte=1;bytes=4;start_bit=6;bits=26" copies ba(1) to ba(4), expands them to a
        ''' 32-character bit string, and takes the 26 bits starting at bit 6; BinaryStringToHexArray
        ''' then turns those bits back into hex text.
        ''' </summary>
        Public Function MakeWiegandHexString(ba As Byte()) As String
            If VerifyWiegand = "" Then Throw New Exception("No Way To Parse This Output")

            Dim start_byte As Integer = -1
            Dim bytes As Integer = -1
            Dim start_bit As Integer = -1

            Try
                Dim ia As String() = Split(VerifyWiegand, ";")
                For Each s In ia
                    ' Each value is whatever remains once the key text is removed. The implicit
                    ' string-to-Integer conversion throws on leftovers, and the catch below
                    ' reports that failure.
                    s = s.ToLower
                    If s.Contains("start_byte=") Then
                        start_byte = s.Replace("start_byte=", "")
                    ElseIf s.Contains("bytes=") Then
                        bytes = s.Replace("bytes=", "")
                    ElseIf s.Contains("start_bit=") Then
                        start_bit = s.Replace("start_bit=", "")
                    ElseIf s.Contains("bits=") Then
                        ' Bits is a field, not a local, so the parsed count stays on the command
                        ' after the call.
                        Bits = s.Replace("bits=", "")
                    End If
                Next
                ' All four keys are required; the specific message thrown here is replaced by the
                ' generic one in the catch.
                If start_byte = -1 Or bytes = -1 Or start_bit = -1 Or Bits = -1 Then Throw New Exception("Failed To Parse VerifyWiegand : " & VerifyWiegand)

                Dim ba2(bytes - 1) As Byte
                ' Throws when ba holds fewer than start_byte + bytes bytes, for example when a
                ' reply is shorter than the spec expects.
                Array.Copy(ba, start_byte, ba2, 0, bytes)

                Return BinaryStringToHexArray(HexStrToBinStr(ByteArrayToHexStr(ba2)).Substring(start_bit, Bits), 2)

            Catch ex As Exception
                Throw New Exception("Error in Format:" & VerifyWiegand)
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Selects where DataReceived sends each burst: Identify goes straight to ProcessCardUID,
    ''' SerialSequence goes to ProcessRecvData.
    ''' </summary>
    Public Enum ModeSRW
        Identify
        SerialSequence
    End Enum
#End Region

#Region "Varaiables"
    ''' <summary>
    ''' Set by the one-off SerialSend(baCmd). It makes the next DataReceived wait 1200 ms and makes
    ''' ProcessRecvData raise SerialRecv; ProcessRecvData clears it again.
    ''' </summary>
    Private m_bSingleCommand As Boolean = False
    ''' <summary>
    ''' Replaced by SendCommand and by SerialSend(baCmd); ProcessCardUID needs it set, otherwise its
    ''' exception is reported as CommsError.
    ''' </summary>
    Private CurrentCommand As SerialCommand
    Private m_DropSoloNulls As Boolean = True
    Private m_DropLeadingNulls As Boolean = False
    ''' <summary>
    ''' With the default of 1 nothing is dropped, because DataReceived has already returned on zero
    ''' bytes.
    ''' </summary>
    Private m_DropMessagesShorterThan As Integer = 1
    Private m_PrefixWithWiegandLength As Boolean = False
    Private m_Prefix As String = ""
    Private m_Postfix As String = ""
    Private m_ReverseUidBytes As Boolean = False
    Private m_BeepOnRead As Boolean = False
    ''' <summary>
    ''' Pause in DataReceived before reading, so the whole message can arrive before BytesToRead is
    ''' sampled.
    ''' </summary>
    Private m_MillisecondSleep As Integer = 50
    Private m_OpMode As ModeSRW = ModeSRW.SerialSequence
    Private m_Timeout As Boolean = True
    Private m_bSequenceEnabled As Boolean = False
    Private m_IsOpen As Boolean = False
    Private m_EnabledOutput As Boolean = True
    Private m_iPowerDB As Integer = -1
    Private m_bMultiRead As Boolean = False
    ''' <summary>
    ''' A UID identical to the previous one is suppressed if it arrives within this many
    ''' milliseconds; 0 or less turns suppression off.
    ''' </summary>
    Private m_iNoRepeatMilliseconds As Integer = 2000
    ''' <summary>
    ''' Set once Open attaches the DataReceived handler; the blocking SerialSend uses it to know
    ''' whether to detach and reattach that handler.
    ''' </summary>
    Private m_bHandlerCreated As Boolean = False

    Public RSSI_Threshhold As Integer = 254
    ''' <summary>
    ''' The single port object that every method in the class reads from and writes to.
    ''' </summary>
    Public m_serialPort As New SerialPort()
    ''' <summary>
    ''' Last settings string passed to SetupSerial.
    ''' </summary>
    Public m_sSettings As String
#End Region

#Region "Properties"

    ''' <summary>
    ''' Entries use the SerialCommand line format; in sequence mode an entry must contain a comma or
    ''' CommandListAndIndexValid rejects it.
    ''' </summary>
    Public CommandList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Index of the command SendCommand most recently sent.
    ''' </summary>
    Public CommandIndex As Integer = 0
    ''' <summary>
    ''' When empty, Open skips the init exchange and treats the port as ready.
    ''' </summary>
    Public CustomInitCmd As String = ""

    ''' <summary>
    ''' Created by Open with no delay and a 300 ms period; each tick runs SerialTimedOut on a
    ''' thread-pool thread.
    ''' </summary>
    Public WithEvents serialTimeOut As Threading.Timer

    Private timeOutCallback As New System.Threading.TimerCallback(AddressOf SerialTimedOut)
    ''' <summary>
    ''' Restarted on every send. It is stopped when a one-off reply arrives or when sequencing is
    ''' turned off, and SerialTimedOut retries once it passes 2000 ms while running.
    ''' </summary>
    Private swTimeout As New Stopwatch

    Private swTimeToRead As New Stopwatch

    Public Overridable ReadOnly Property COM6_MODE As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overridable ReadOnly Property COM9_MODE As Integer
        Get
            Return 2
        End Get
    End Property

    Public Overridable ReadOnly Property GP1_POWER As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return m_IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the settings text in the comma format SetupSerial reads, with parity reduced to the
    ''' first letter of its name.
    ''' </summary>
    Public ReadOnly Property SerialPortInfo
        Get
            Return m_serialPort.PortName & "," & m_serialPort.BaudRate & "," & m_serialPort.DataBits & m_serialPort.Parity.ToString.Substring(0, 1) & m_serialPort.StopBits
        End Get
    End Property

    ''' <summary>
    ''' Only sets the flag; the port itself is not opened or closed.
    ''' </summary>
    Public Sub SetOpen(bOpen As Boolean)
        m_IsOpen = bOpen
    End Sub

    Public Property DropSoloNulls As Boolean
        Set(value As Boolean)
            m_DropSoloNulls = value
        End Set
        Get
            Return m_DropSoloNulls
        End Get
    End Property
    Public Property DropLeadingNulls As Boolean
        Set(value As Boolean)
            m_DropLeadingNulls = value
        End Set
        Get
            Return m_DropLeadingNulls
        End Get
    End Property
    Public Property NoRepeatMilliseconds As Integer
        Set(value As Integer)
            m_iNoRepeatMilliseconds = value
        End Set
        Get
            Return m_iNoRepeatMilliseconds
        End Get
    End Property
    Public Property DropMessagesShorterThan As Integer
        Set(value As Integer)
            m_DropMessagesShorterThan = value
        End Set
        Get
            Return m_DropMessagesShorterThan
        End Get
    End Property

    Public Property PrefixWithWiegandLength As Boolean
        Set(value As Boolean)
            m_PrefixWithWiegandLength = value
        End Set
        Get
            Return m_PrefixWithWiegandLength
        End Get
    End Property

    Public Property Prefix As String
        Set(value As String)
            m_Prefix = value
        End Set
        Get
            Return m_Prefix
        End Get
    End Property

    Public Property Postfix As String
        Set(value As String)
            m_Postfix = value
        End Set
        Get
            Return m_Postfix
        End Get
    End Property

    Public Property ReverseUidBytes As Boolean
        Set(value As Boolean)
            m_ReverseUidBytes = value
        End Set
        Get
            Return m_ReverseUidBytes
        End Get
    End Property
    Public Property BeepOnRead As Boolean
        Set(value As Boolean)
            m_BeepOnRead = value
        End Set
        Get
            Return m_BeepOnRead
        End Get
    End Property
    Public Property MillisecondSleep As Integer
        Set(value As Integer)
            m_MillisecondSleep = value
        End Set
        Get
            Return m_MillisecondSleep
        End Get
    End Property
    Public Property OpMode As ModeSRW
        Set(value As ModeSRW)
            m_OpMode = value
        End Set
        Get
            Return m_OpMode
        End Get
    End Property

    Public Property Timeout As Integer
        Set(value As Integer)
            m_Timeout = (value <> 0)
        End Set
        Get
            Return m_Timeout
        End Get
    End Property
#End Region

#Region "Events"
    Public Event CommsError(ByRef sError As String) 'Serial communications error with COM port or card device
    Public Event CardFound(sCard As String) 'This Event Will Fire If a Card Was Found
    Public Event SerialRecv(ba As Byte())
#End Region

#Region "Constructor"
    Protected Sub New()
        'DO NOT Do Anything Here That Will Cause a Serial Send To Happen
    End Sub
#End Region ' constructor


#Region "Serial Port Open"
    ''' <summary>
    ''' Format is "port,baud,DPS". Data bits are one digit. Parity is E, O or anything else for
    ''' None. Stop bits are "2", "1.5" or "15", "0", or anything else for One. For example,
    ''' "COM4,19200,7E2" gives 7 data bits, even parity and two stop bits. Fewer than three fields
    ''' throws an index error to the caller, and a non-numeric baud becomes 0 through Val.
    ''' </summary>
    Public Sub SetupSerial(ByRef sp As SerialPort, sSetting As String)
        m_sSettings = sSetting
        Dim ia() As String = Split(sSetting, ",")
        sp.PortName = ia(0)
        sp.BaudRate = Val(ia(1))
        Dim s As String = ia(2)
        sp.DataBits = Val(s.Substring(0, 1))
        Select Case s.Substring(1, 1).ToUpper
            Case "E"
                sp.Parity = Parity.Even
            Case "O"
                sp.Parity = Parity.Odd
            Case Else
                sp.Parity = Parity.None
        End Select
        Select Case s.Substring(2).ToUpper
            Case "2"
                sp.StopBits = StopBits.Two
            Case "1.5", "15"
                sp.StopBits = StopBits.OnePointFive
            Case "0"
                sp.StopBits = StopBits.None
            Case Else
                sp.StopBits = StopBits.One
        End Select
    End Sub

    Public Sub SetupSerial(sSetting As String)
        SetupSerial(m_serialPort, sSetting)
    End Sub

    ''' <summary>
    ''' Runs every 300 ms. When the watch shows more than 2000 ms since the last send, it clears the
    ''' input buffer and resends command 0, then restarts the watch so the next retry comes another
    ''' 2 s later. With sequencing off, the reset stops the watch, so only one retry happens.
    ''' </summary>
    Private Sub SerialTimedOut(state As Object)
        If swTimeout.IsRunning AndAlso swTimeout.ElapsedMilliseconds > 2000 Then
            'Need to reset command
            swTimeout.Reset()
            swTimeout.Start()
            Try
                If m_serialPort.IsOpen Then
                    m_serialPort.DiscardInBuffer()
                    SendCommand(0)
                End If
            Catch ex As Exception
                RaiseEvent CommsError("SerialTimedOut: " & ex.Message)
            End Try

            If Not m_bSequenceEnabled Then
                swTimeout.Reset()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the explicit settings onto the shared port, then uses the common Open path.
    ''' </summary>
    Public Function Open(ByRef sErr As String, iBaudRate As Integer, sPortName As String, eParity As Parity, eStopBits As StopBits, iDataBits As Integer) As Boolean
        m_serialPort.BaudRate = iBaudRate
        m_serialPort.PortName = sPortName
        m_serialPort.DataBits = iDataBits
        m_serialPort.Parity = eParity
        m_serialPort.StopBits = eStopBits
        Return Open(sErr)
    End Function

    Public Overridable Function Open(ByRef sErr As String, sSettings As String) As Boolean
        SetupSerial(m_serialPort, sSettings)
        Return Open(sErr)
    End Function

    ''' <summary>
    ''' Opens the port and, when CustomInitCmd is set, makes up to two attempts: write the init
    ''' bytes, wait 400 ms, read whatever arrived, and check it with CheckValidResponse. Errors
    ''' inside an attempt are swallowed so the second attempt still runs. On failure the port is
    ''' closed and sErr is set. On success the handler and timer start and IsOpen becomes True,
    ''' which is also the return value.
    ''' </summary>
    Public Overridable Function Open(ByRef sErr As String) As Boolean
        Try
            m_serialPort.Open()

            Dim initCmd As SerialCommand = New SerialCommand(CustomInitCmd)
            Dim bGoodInit As Boolean = False
            Dim iBytes As Integer
            For i As Integer = 0 To 1
                Try
                    If CustomInitCmd = "" Then
                        bGoodInit = True
                    Else
                        'If there's no custom command, just return true
                        'Otherwise send the command to initiate the reader
                        m_serialPort.Write(initCmd.baCmd, 0, initCmd.baCmd.Length)

                        'Wait for response, up to 400 millisec'
                        Thread.Sleep(400)
                        ' The response array is sized to exactly what arrived during the wait; a
                        ' count of 0 gives an empty array.
                        iBytes = m_serialPort.BytesToRead
                        'Read in all available data'
                        ReDim initCmd.baResponse(0 To iBytes - 1)
                        m_serialPort.Read(initCmd.baResponse, 0, iBytes)
                        If initCmd.CheckValidResponse = True Then
                            bGoodInit = True
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    'Prevent any exceptions before bGoodInit Evaluated'
                End Try
            Next
            If bGoodInit = False Then
                m_IsOpen = False
                m_serialPort.Close()
                sErr = "Initialize String Failed"
            Else

                ' EVENT HANDLER
                AddHandler m_serialPort.DataReceived, AddressOf SerialPort_DataReceived
                m_bHandlerCreated = True
                ' Handler and timer are started only after the init exchange, so the init reply is
                ' read here rather than by SerialPort_DataReceived.
                serialTimeOut = New System.Threading.Timer(timeOutCallback, Nothing, 0, 300)

                m_IsOpen = True
            End If
        Catch ex As Exception
            sErr = ex.Message
            If m_serialPort.IsOpen Then m_serialPort.Close()
            m_IsOpen = False
        End Try
        Return m_IsOpen
    End Function
#End Region

    Sub Dispose()
        CloseReader()
    End Sub

    Sub Close()
        CloseReader()
    End Sub

    ''' <summary>
    ''' Dispose and Close both end here. The queues are purged before closing, and the handler is
    ''' removed only while IsOpen is set. The timer is set to never fire again before it is
    ''' disposed, so no tick resends after close.
    ''' </summary>
    Sub CloseReader()

        If Not m_serialPort Is Nothing Then
            If m_serialPort.IsOpen Then
                PurgeComm()
                If m_IsOpen Then
                    m_IsOpen = False

                    ' EVENT HANDLER
                    RemoveHandler m_serialPort.DataReceived, AddressOf SerialPort_DataReceived
                End If
                m_serialPort.Close()
            End If
        End If

        If Not serialTimeOut Is Nothing Then
            serialTimeOut.Change(-1, -1)
            serialTimeOut.Dispose()
        End If
    End Sub

    Private Sub PurgeComm()
        If Not m_serialPort.IsOpen Then Return
        ' Clear In/Out Queues
        m_serialPort.DiscardInBuffer()
        m_serialPort.DiscardOutBuffer()
    End Sub

    ''' <summary>
    ''' Blocking exchange that returns the byte count, or -1 when the port can't be opened or the
    ''' write or read fails. The DataReceived handler is detached for the duration so it can't
    ''' consume the reply, and it is reattached on both return paths.
    ''' </summary>
    Public Function SerialSend(baSend As Byte(), ByRef baRecv As Byte(), Optional iTimeoutMS As Integer = 1000) As Integer
        Dim iRead As Integer
        Dim iNumBytes As Integer = 0

        If m_bHandlerCreated Then
            RemoveHandler m_serialPort.DataReceived, AddressOf SerialPort_DataReceived
        End If

        m_serialPort.ReadTimeout = iTimeoutMS
        baRecv = Nothing
        If Not m_serialPort.IsOpen Then
            Try
                m_serialPort.Open()
            Catch ex As Exception
                'so much for that idea
            End Try
            If Not m_serialPort.IsOpen Then
                If m_bHandlerCreated Then AddHandler m_serialPort.DataReceived, AddressOf SerialPort_DataReceived
                Return -1
            End If
        End If

        Try
            If baSend IsNot Nothing Then
                m_serialPort.Write(baSend, 0, baSend.Length)
            End If

            ' This blocks until the first byte arrives or ReadTimeout runs out, then waits 50 ms
            ' for the rest. A timeout or a write or read error returns -1 and leaves baRecv as Nothing.
            iRead = m_serialPort.ReadByte()
            Thread.Sleep(50)
            ' The +1 covers the byte already taken by ReadByte. For example, if ReadByte returns
            ' 0x02 and 4 more bytes are waiting, iNumBytes is 5, baRecv(0) is 0x02, and Read fills
            ' slots 1 to 4.
            iNumBytes = m_serialPort.BytesToRead + 1
            ReDim Preserve baRecv(0 To iNumBytes - 1)
            baRecv(0) = iRead
            If m_serialPort.BytesToRead > 0 Then 'Does not throw exception if 0 bytes?
                m_serialPort.Read(baRecv, 1, iNumBytes - 1)
            End If
        Catch ex As Exception
            iNumBytes = -1
        End Try

        If m_bHandlerCreated Then
            AddHandler m_serialPort.DataReceived, AddressOf SerialPort_DataReceived
        End If

        Return iNumBytes
    End Function

    ''' <summary>
    ''' ASCII wrapper around the byte overload; the return value keeps the same meaning.
    ''' </summary>
    Public Function SerialSend(sSend As String, ByRef sRecv As String, Optional iTimeoutMS As Integer = 1000) As Integer
        Dim baRecv As Byte() = Nothing
        Dim baSend = StringToByteArrayASCII(sSend)
        Dim Result As Integer = SerialSend(baSend, baRecv, iTimeoutMS)
        sRecv = ByteArrayToString(baRecv, 0, -1)
        Return Result
    End Function


    ''' <summary>
    ''' Runs on the port's event thread for each arrival. It sleeps so the message can finish
    ''' arriving, reads everything buffered in one go, and reports empty or partial reads as
    ''' CommsError. It drops a lone null byte when DropSoloNulls is set and drops messages shorter
    ''' than the configured minimum. Anything left goes to the handler for the current OpMode.
    ''' </summary>
    Public Overridable Sub SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        If e.EventType = SerialData.Eof Then Return

        ' GET MULTIREAD FROM FERMAT -HOW MANY BYTES IN BUFFER NEXT CALL AFTER READ IS THE AMOUNT JUST READ

        ' Wait for all Data to Read in from hard serial read.. I don't like this
        If m_bSingleCommand Then
            System.Threading.Thread.Sleep(1200)
        Else
            System.Threading.Thread.Sleep(MillisecondSleep)
        End If


        If m_serialPort.IsOpen = False Then Return


        Dim iBytes As Integer = m_serialPort.BytesToRead
        If iBytes < 1 Then
            RaiseEvent CommsError("Zero bytes reported as in serial buffer.")
            Return
        End If

        Dim baRecv(0 To iBytes - 1) As Byte
        Dim iRead As Integer = m_serialPort.Read(baRecv, 0, iBytes)

        If iRead = 0 Then
            RaiseEvent CommsError("Zero bytes received in from serial read.")
            Return
        ElseIf iRead <> iBytes Then
            RaiseEvent CommsError("Could not read all bytes reported in buffer.")
            Return
        End If

        ' Are we stuck dropping "dropped messages from readers"? Lets Stop That.
        If DropSoloNulls And iRead = 1 And baRecv(0) = 0 Then Return

        If iRead < DropMessagesShorterThan Then
            RaiseEvent CommsError("Dropped Message: " & ByteArrayToHexStr(baRecv))
            Return
        End If

        If OpMode = ModeSRW.Identify Then
            ProcessCardUID(baRecv)
        Else
            ' In sequence mode the raw reply is kept on the current command before it is
            ' processed.
            If CurrentCommand IsNot Nothing Then CurrentCommand.baResponse = baRecv
            ProcessRecvData(baRecv)
        End If
    End Sub

    ''' <summary>
    ''' Static locals keep the last UID and its stopwatch across calls on the same instance. Steps
    ''' are: strip leading nulls, optionally reverse, extract the Wiegand bits from CurrentCommand,
    ''' optionally prefix the bit count, wrap with Prefix and Postfix, suppress quick repeats, and
    ''' raise CardFound.
    ''' </summary>
    Public Overridable Sub ProcessCardUID(ba As Byte())
        Static sLastUID As String = ""
        Static sw As New Stopwatch
        Dim uid As String = ""

        Try

            ' Idea For No Repeat
            'NoRepeatMilliseconds

            Dim baOriginal As Byte() = ba
            Dim i As Integer
            Dim dropCount As Integer = 0

            ' Finds the first non-zero byte; for [0,0,5,7] dropCount becomes 2.
            If DropLeadingNulls And ba(0) = 0 Then
                For i = 0 To ba.Length - 1
                    If ba(i) <> 0 Then
                        dropCount = i
                        Exit For
                    End If
                Next
                ' If no non-zero byte was found, the loop ran to completion and left i equal to
                ' ba.Length.
                If i = ba.Length Then Exit Sub 'all nulls
            End If


            If ReverseUidBytes Then
                ' The reversed copy is shorter by dropCount and is filled from the end of the
                ' original, so the dropped leading nulls never reach it: [0,0,5,7] becomes [7,5].
                ReDim ba(0 To ba.Length - 1 - dropCount)
                For i = 0 To ba.Length - 1
                    ba(i) = baOriginal(baOriginal.Length - 1 - i)
                Next
            ElseIf dropCount > 0 Then
                ba = baOriginal.Skip(dropCount).ToArray()
            End If

            uid = CurrentCommand.MakeWiegandHexString(ba)
            If PrefixWithWiegandLength Then
                ' The bit count is written as two hex digits: 26 becomes "1A" and 8 becomes "08".
                If CurrentCommand.Bits < 16 Then
                    uid = "0" & Hex(CurrentCommand.Bits) & uid
                Else
                    uid = Hex(CurrentCommand.Bits) & uid
                End If
            End If
            uid = Me.Prefix & uid & Me.Postfix

            ' The comparison uses the full text, including Prefix and Postfix. With 2000 ms, a
            ' repeat after 500 ms is dropped, while a repeat after 2100 ms is raised and restarts
            ' the window; a different UID always restarts it.
            If NoRepeatMilliseconds > 0 Then
                If uid <> sLastUID Then
                    sw.Reset()
                    sw.Start()
                    sLastUID = uid
                Else
                    ' we have the same tag/number
                    If sw.ElapsedMilliseconds < NoRepeatMilliseconds Then
                        Exit Sub
                    Else
                        sw.Reset()
                        sw.Start()
                    End If
                End If
            End If

            RaiseEvent CardFound(uid)
            If BeepOnRead Then Beep()
        Catch ex As Exception
            RaiseEvent CommsError("ProcessCardUID: " & ex.Message)
        End Try
    End Sub

    Public Function CommandListAndIndexValid(Optional iIndex As Integer = -1) As Boolean
        Dim bGoodData As Boolean = True
        ' The index (CommandIndex unless one is given) must point at an entry that holds at least one comma.
        If iIndex < 0 Then iIndex = CommandIndex
        If CommandList Is Nothing Then
            bGoodData = False
        ElseIf iIndex > CommandList.Count - 1 Then
            bGoodData = False
        ElseIf Not CommandList.Item(iIndex).Contains(",") Then
            'need to require at least one ",":  not sure this is the best way to do it:
            bGoodData = False
        End If
        Return bGoodData
    End Function

    ''' <summary>
    ''' One-off replies, and replies that arrive while the list or index is invalid, go out as
    ''' SerialRecv and stop the timeout watch. Otherwise, a valid reply with no Wiegand spec moves
    ''' on to the next command. A valid reply with a spec produces a card, then the sequence
    ''' restarts at 0. An invalid reply, a missing CurrentCommand or an exception also restarts at 0
    ''' when sequencing is on.
    ''' </summary>
    Public Overridable Sub ProcessRecvData(ba As Byte())
        If m_bSingleCommand = True Or Not CommandListAndIndexValid() Then
            m_bSingleCommand = False
            swTimeout.Reset()
            RaiseEvent SerialRecv(ba)
        Else
            Dim bGoodData As Boolean = False
            Try

                If CurrentCommand Is Nothing Then
                    bGoodData = True
                ElseIf CurrentCommand.CheckValidResponse(ba) Then
                    If CurrentCommand.VerifyWiegand = "" Then
                        If SequenceEnabled Then
                            ' Past the last entry, SendCommand sends nothing. The watch it
                            ' restarted then lets the timer resend command 0 after 2 s.
                            SendCommand(CommandIndex + 1)
                        End If
                    Else
                        ProcessCardUID(ba)
                        bGoodData = True
                    End If
                Else
                    bGoodData = True
                End If
            Catch ex As Exception
                bGoodData = True
                RaiseEvent CommsError("ProcessRecvData: " & ex.Message)
            End Try
            If bGoodData And SequenceEnabled Then SendCommand(0)
        End If
    End Sub


    ''' <summary>
    ''' The timeout watch is restarted even when the index is invalid. For a valid index the entry
    ''' is parsed into CurrentCommand, its bytes are written when the hex part is non-empty, and
    ''' CommandIndex is updated.
    ''' </summary>
    Private Sub SendCommand(iCommand As Integer)
        Static s_iNext As Integer = -1

        swTimeout.Reset()
        swTimeout.Start()
        If CommandListAndIndexValid(iCommand) Then
            CurrentCommand = New SerialCommand(CommandList.Item(iCommand))

            If iCommand = 0 Then
                swTimeToRead.Reset()
                swTimeToRead.Start()
            End If
            If CurrentCommand.HexCmd.Length > 0 Then
                m_serialPort.Write(CurrentCommand.baCmd, 0, CurrentCommand.baCmd.Length)
            End If
            CommandIndex = iCommand
            s_iNext = iCommand

        End If
    End Sub

    ''' <summary>
    ''' The text is parsed as hex, then sent as a one-off command.
    ''' </summary>
    Public Sub SerialSend(sCmd As String)
        Dim ba As Byte() = HexStringToByteArray(sCmd)
        SerialSend(ba)
    End Sub
    ''' <summary>
    ''' Marks the send as one-off and looks for a list entry containing the lowercase hex of the
    ''' bytes. For example, 0x01,0xAB is searched as "01ab" anywhere in the line, and the first
    ''' match becomes CurrentCommand; with no match CurrentCommand stays Nothing.
    ''' </summary>
    Public Sub SerialSend(baCmd As Byte())
        If baCmd Is Nothing Then Return
        swTimeout.Reset()
        swTimeout.Start()
        m_bSingleCommand = True

        ' Find the command in the command list to set current command instead of 
        ' next command in the list

        If CommandList IsNot Nothing Then
            CurrentCommand = Nothing
            For i As Integer = 0 To CommandList.Count - 1
                Dim sItem As String = ByteArrayToHexStr(baCmd)
                If CommandList.Item(i).Contains(sItem) Then
                    CurrentCommand = New SerialCommand(CommandList.Item(i))
                    Exit For
                End If
            Next
        End If

        m_serialPort.Write(baCmd, 0, baCmd.Length)
    End Sub

#Region "Sequence Handling"
    ''' <summary>
    ''' Enabling sends command 0 at once, so the port must already be open or the write throws to
    ''' the caller. Disabling stops the timeout watch, so the timer stops resending.
    ''' </summary>
    Public Overridable Property SequenceEnabled As Boolean
        Set(bEnabled As Boolean)
            m_bSequenceEnabled = bEnabled
            If m_bSequenceEnabled Then
                Me.SendCommand(0)
            Else
                swTimeout.Reset()
            End If
        End Set
        Get
            Return m_bSequenceEnabled
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Two lowercase digits per byte with no separators; 0xAB gives "ab".
    ''' </summary>
    Public Shared Function ByteArrayToHexStr(ba As Byte()) As String
        Dim sb As New StringBuilder(ba.Length * 2)
        For Each b As Byte In ba
            sb.AppendFormat("{0:x2}", b)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Spaces are removed, then each hex digit becomes 4 bits, so "a5" gives "10100101"; a non-hex
    ''' character throws.
    ''' </summary>
    Public Shared Function HexStrToBinStr(sHex As String) As String
        Dim chars As Char() = sHex.Replace(" ", "").ToCharArray
        Dim sResult As String = ""
        For i As Integer = 0 To chars.Length - 1
            Dim iVal As Integer = Convert.ToInt32(chars(i), 16)
            sResult &= Convert.ToString(iVal, 2).PadLeft(4, "0")
        Next
        Return sResult
    End Function

    Public Overridable Property PowerDB As Integer
        Set(value As Integer)
            m_iPowerDB = value
        End Set
        Get
            Return m_iPowerDB
        End Get
    End Property

    Public Overridable Function StartReadingRFID()
        Throw New Exception("Not Implemented")
    End Function

    Public Overridable Function StopReadingRFID()
        Throw New Exception("Not Implemented")
    End Function

    Public Overridable Property MultiRead As Boolean
        Set(value As Boolean)
            m_bMultiRead = value
        End Set
        Get
            Return m_bMultiRead
        End Get
    End Property

    Public Property EnabledOutput As Boolean
        Set(value As Boolean)
            m_EnabledOutput = value
        End Set
        Get
            Return m_EnabledOutput
        End Get
    End Property


End Class
