' Wraps a serial port as a reader that turns each burst of received bytes into a CardFound event
' carrying a text form of the data. The constructor or the two-argument Open applies a settings
' string through SetupSerial, and Open then opens the port, reports the result through SetOpen,
' and attaches SerialPort_DataReceived only on success. That handler reads everything the port
' reports as buffered, raises CommsError for empty or short reads, drops a lone zero byte, and
' formats the rest according to Mode.
Imports System.Runtime.InteropServices
Imports System.IO.Ports

Public Class cSerialStream

    Inherits cSerialReaderWriter

    Public Event CommsError(ByRef sError As String)

    Public Event CardFound(sCard As String)
    Private m_sMode As String = "HEX"
    Public Property Mode() As String
        Get
            Return m_sMode
        End Get
        Set(ByVal value As String)

            ' Only "HEX", "HEX2" and "ASC" are kept, matched case-sensitively; anything else, such
            ' as "hex", becomes "HEX".
            If Array.IndexOf("HEX,HEX2,ASC".Split(","c), value) >= 0 Then
                m_sMode = value
            Else
                m_sMode = "HEX"
            End If
        End Set
    End Property

    Public Sub New(Optional sSettings As String = "COM9,9600,8N1")
      SetupSerial(m_serialPort, sSettings)
    End Sub

    Public Overrides Sub SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)

        If e.EventType = SerialData.Eof Then  'just wait for data...
            Return
        End If

        ' Pausing before BytesToRead is sampled gives more of the incoming bytes time to reach the
        ' buffer.
        Threading.Thread.Sleep(MillisecondSleep)

        If m_serialPort.IsOpen = False Then
            Return
        End If

        Dim iNumBytesToRead As Integer = m_serialPort.BytesToRead

        If iNumBytesToRead < 1 Then 'should be greater than one - sloppy read if buffer. can grab zeros
            RaiseEvent CommsError("Zero bytes reported as in serial buffer.")
            Return
        End If

        Dim ba(iNumBytesToRead - 1) As Byte
        Dim iNumBytesActuallyRead As Integer = m_serialPort.Read(ba, 0, iNumBytesToRead)

        If iNumBytesActuallyRead = 0 Then
            RaiseEvent CommsError("Zero bytes received in from serial read.")
            Return
        End If

        If iNumBytesActuallyRead <> iNumBytesToRead Then
            RaiseEvent CommsError("Could not read all bytes reported in buffer.")
            Return
        End If

        If DropSoloNulls And
           iNumBytesActuallyRead = 1 And
           ba(0) = 0 Then
            Return
        End If

        ' This repeats the check above without DropSoloNulls, so a single zero byte never reaches
        ' CardFound.
        If ba.Length = 1 And ba(0) = 0 Then  'this means readexisting received nothing
            Return
        End If

        If m_sMode = "HEX" Then
            RaiseEvent CardFound(ByteArrayToHexString(ba, True, -1L, -1L))
        ElseIf m_sMode = "HEX2" Then
            RaiseEvent CardFound(ByteArrayToHexString(ba, False, -1L, -1L))
        Else
            ' Any mode other than the two hex ones, which in practice means "ASC", takes this
            ' branch.
            RaiseEvent CardFound(ByteArrayToString(ba, 0, -1))
        End If

    End Sub

    Public Overrides Function Open(ByRef sErr As String, sSettings As String) As Boolean

        SetupSerial(m_serialPort, sSettings)

        Return Open(sErr)

    End Function

    Public Overrides Function Open(ByRef sErr As String) As Boolean

        Try
            m_serialPort.Open()
        Catch ex2 As Exception
            sErr = ex2.Message
            If m_serialPort.IsOpen Then
                m_serialPort.Close()
            End If
        End Try

        SetOpen(m_serialPort.IsOpen)

        If m_serialPort.IsOpen = False Then
            ' A caught exception message is kept, and the generic text is used only when none was
            ' set.
            If String.IsNullOrEmpty(sErr) Then sErr = "Initialize String Failed"
            Return False
        End If

        AddHandler m_serialPort.DataReceived, AddressOf SerialPort_DataReceived

        Return IsOpen

    End Function


End Class
