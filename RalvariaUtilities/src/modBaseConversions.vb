Option Explicit On
Option Infer Off


Imports System.Text

''' <summary>
'''  A set of classes that convert between number bases.  There are four classes:<br />
'''  <br /><br />
'''      Conversions: conversion functions<br />
'''      Decimal:    base 10 calculations used by the converter functions<br />
'''      Bits:       base 2 calculations used by the converter functions<br />
'''      Hex:        base 16 calculations used by the converter functions<br />
''' </summary>
Public Module modBaseConversions
    Public Class Conversions

        '*******************************************************************************
        ' Conversions:  Conversion functions
        '*******************************************************************************
        Public Shared Function IntToBin(ByVal number As Integer, _
        ByVal numBits As Integer) As String

            ' convert integer to binary string
            Dim bitValue As New Bits(number, numBits)

            Return bitValue.ToString

        End Function

        <CLSCompliant(False)> _
        Public Shared Function UIntToBin(ByVal number As UInt32, _
        ByVal numBits As Integer) As String

            ' convert unsigned integer to binary string
            Dim bitValue As New Bits(number, numBits)

            Return bitValue.ToString

        End Function

        Public Shared Function HexToBin(ByVal hexData As String) As String

            ' convert hexadecimal string to binary string
            Dim bitValue As Bits = New Bits(New Hex(hexData).ToBytes)

            Return bitValue.ToString

        End Function

        Public Shared Function BinToInt(ByVal binData As String) As Integer

            ' convert binary string to integer
            Dim bitValue As New Bits(binData)

            Return bitValue.ToInt

        End Function

        <CLSCompliant(False)> _
        Public Shared Function BinToUInt(ByVal binData As String) As UInt32

            ' convert binary string to unsigned integer
            Dim bitValue As New Bits(binData)

            Return bitValue.ToUInt

        End Function

        <CLSCompliant(False)> _
        Public Shared Function BinToULong(ByVal binData As String) As UInt64

            ' convert binary string to unsigned long
            Dim bitValue As New Bits(binData)

            Return bitValue.ToULng

        End Function

        Public Shared Function BinToHex(ByVal binData As String) As String

            ' convert binary string to hexadecimal string
            Dim hexValue As Hex = New Hex(New Bits(binData).ToBytes)

            Return hexValue.ToString

        End Function

        Public Shared Function HexToInt(ByVal hexData As String) As Integer

            ' convert hexadecimal string to integer
            Dim hexValue As New Hex(hexData)

            Return hexValue.ToInt

        End Function

        <CLSCompliant(False)> _
        Public Shared Function HexToUInt(ByVal hexData As String) As UInt32

            ' convert hexadecimal string to unsigned integer
            Dim hexValue As New Hex(hexData)

            Return hexValue.ToUInt

        End Function

        <CLSCompliant(False)> _
        Public Shared Function HexToULng(ByVal hexData As String) As UInt64

            ' convert hexadecimal string to unsigned long
            Dim hexValue As New Hex(hexData)

            Return hexValue.ToULng

        End Function

        Public Shared Function IntToHex(ByVal data As Integer, _
        ByVal numBytes As Integer) As String

            ' convert integer to hexadecimal string
            Dim hexValue As New Hex(data, numBytes)

            Return hexValue.ToString

        End Function

        <CLSCompliant(False)> _
        Public Shared Function UIntToHex(ByVal data As UInteger, _
        ByVal numBytes As Integer) As String

            ' convert unsigned integer to hexadecimal string
            Dim hexValue As New Hex(data, numBytes)

            Return hexValue.ToString

        End Function

        <CLSCompliant(False)> _
        Public Shared Function UIntToInt(ByVal data As UInt32, _
        ByVal numBits As Integer) As Integer

            ' convert unsigned integer to integer
            ' where the unsigned integer holds the
            ' total number of bits considered for
            ' the conversion

            Dim outVal As Int64 = data
            Dim maxPosInt As Int64 = Convert.ToInt32(Math.Pow(2, numBits - 1) - 1)

            If data > maxPosInt Then
                outVal = outVal - Convert.ToInt64(Math.Pow(2, numBits))
            End If

            Return Convert.ToInt32(outVal)

        End Function

        <CLSCompliant(False)> _
        Public Shared Function IntToUInt(ByVal data As Integer, _
        ByVal numBits As Integer) As UInt32

            ' convert integer to unsigned integer
            ' where the unsigned integer allocates
            ' all of its bits for the converted
            ' value

            Dim outVal As UInt32 = 0
            Dim maxUInt As UInt32 = Convert.ToUInt32(Math.Pow(2, numBits) - 1)

            If data < 0 Then
                outVal = Convert.ToUInt32(data + maxUInt + 1)
            Else
                outVal = Convert.ToUInt32(data)
            End If

            Return outVal

        End Function

    End Class

    ''' <summary>This class models a hexadecimal value</summary>
    Private Class Hex
        ' object to hold hex value
        Private bytes As Byte()

        Public ReadOnly Property Count() As Integer
            Get
                ' get number of hex bytes
                Count = If(bytes Is Nothing, 0, bytes.Length)
            End Get
        End Property

        Public Sub New()

            ' empty Hex
            bytes = Nothing

        End Sub

        Public Sub New(ByVal hexData As Hex)

            ' copy existing hex data
            bytes = hexData.ToBytes

        End Sub

        Public Sub New(ByVal data As String)

            ' create Hex from hexadecimal string
            bytes = ParseByteString(data)

        End Sub

        Public Sub New(ByVal byteArray As Byte())

            ' create Hex from byte array
            bytes = CopyBytes(byteArray)

        End Sub

        Public Sub New(ByVal data As UInteger, ByVal numBytes As Integer)

            ' create Hex from an unsigned integer
            ' specifying the number of bytes
            Dim formatString As String = String.Format("X{0}", numBytes * 2)
            Dim byteString As String = data.ToString(formatString)

            bytes = ParseByteString(byteString)

        End Sub

        Public Sub New(ByVal data As Integer, ByVal numBytes As Integer)

            ' create Hex from an integer
            ' specifying the number of bytes
            Dim formatString As String = String.Format("X{0}", numBytes * 2)
            Dim byteString As String

            If data < 0 AndAlso numBytes < 4 Then
                data = data + CInt(Math.Pow(2, numBytes * 8))
            End If

            byteString = data.ToString(formatString)

            bytes = ParseByteString(byteString)

        End Sub

        Public Overloads Overrides Function ToString() As String
            ' convert hex object to string
            Dim hexString As New StringBuilder()

            If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                For i As Integer = 0 To bytes.Length - 1
                    ' Return each byte, padded with leading zero if needed
                    hexString.Append(bytes(i).ToString("X2"))
                Next
            End If

            Return hexString.ToString()
        End Function

        Public Function ToUInt() As UInt32

            ' convert hex object to unsigned integer
            Return New Bits(ToBytes).ToUInt

        End Function

        Public Function ToULng() As UInt64

            ' convert hex object to unsigned long
            Return New Bits(ToBytes).ToULng

        End Function

        Public Function ToInt() As Integer

            ' convert hex object to integer
            Return New Bits(ToBytes).ToInt

        End Function

        Public Function ToBytes() As Byte()

            ' convert hex object to byte array
            Dim returnBytes As Byte() = Nothing

            If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                ReDim returnBytes(bytes.Length - 1)

                For i As Integer = 0 To bytes.Length - 1
                    returnBytes(i) = bytes(i)
                Next
            End If

            Return returnBytes

        End Function

        Private Function ParseByteString(ByVal data As String) As Byte()

            ' parse hexadecimal string into
            ' an array of bytes
            Dim thisByteString As String

            Dim returnBytes As Byte() = Nothing
            Dim numBytes As Integer = 0

            If data IsNot Nothing AndAlso data.Length > 0 Then
                If data.Length Mod 2 <> 0 Then
                    ' if odd number of characters, 
                    ' insert leading zero
                    data = "0" & data
                End If

                ' number of bytes in hexadecimal string
                numBytes = data.Length \ 2
                ReDim returnBytes(numBytes - 1)

                For i As Integer = 0 To numBytes - 1
                    ' get one byte
                    thisByteString = data.Substring(i * 2, 2)

                    ' convert to numerical value
                    returnBytes(i) = Convert.ToByte(thisByteString, 16)
                Next
            End If

            Return returnBytes

        End Function

        Private Function CopyBytes(ByVal byteArray As Byte()) As Byte()

            ' create a copy of a byte array
            Dim returnBytes As Byte() = Nothing
            Dim numBytes As Integer = byteArray.Length

            If numBytes > 0 Then
                ReDim returnBytes(numBytes - 1)

                For i As Integer = 0 To returnBytes.Length - 1
                    returnBytes(i) = byteArray(i)
                Next
            End If

            Return returnBytes

        End Function

    End Class

    ''' <summary>This class models binary bits</summary>
    Private Class Bits
        ' object to hold bit data
        Private _bitArray As Boolean()

        Public ReadOnly Property Count() As Integer
            Get
                ' get number of bits
                Count = If(_bitArray Is Nothing, 0, _bitArray.Length)
            End Get
        End Property

        Private Sub New()

            ' no default constructor
            ' for this class
        End Sub

        Public Sub New(ByVal byteArray As Byte())

            ' initialize object from array of bytes
            If byteArray.Length > 0 Then
                Call createArray(byteArray)
            Else
                Throw New ApplicationException("Can't convert to bits a zero length array of bytes")
            End If

        End Sub

        Public Sub New(ByVal data As UInteger, ByVal numBits As Integer)

            ' initialize object from unsigned
            ' integer, specifying total number
            ' of bits
            Dim andCompare As UInteger

            If numBits = 0 Then
                Throw New ApplicationException("Can't initialize bits when number of bits is 0")
            Else
                ' create new bit array
                ReDim _bitArray(numBits - 1)

                ' start with counter at zero
                Dim bitCounter As Integer = 0

                ' initial compare value
                andCompare = Convert.ToUInt32(Math.Pow(2, numBits - 1))

                ' iterate through each bit of
                ' and compare value
                For bitPosition As Integer = numBits - 1 To 0 Step -1

                    ' compare with data
                    If (data And andCompare) > 0 Then
                        _bitArray(bitCounter) = True
                    Else
                        _bitArray(bitCounter) = False
                    End If

                    ' increment counter
                    bitCounter += 1

                    ' shift bit pattern of 
                    ' compare value 
                    andCompare = andCompare >> 1
                Next
            End If

        End Sub

        Public Sub New(ByVal data As Integer, ByVal numBits As Integer)

            ' initialize object from integer,
            ' specifying total number of bits
            Dim andCompare As Long

            If numBits = 0 Then
                Throw New ApplicationException("Can't initialize bits when number of bits is 0")
            Else
                If data < 0 AndAlso numBits < 32 Then
                    ' convert negative values to positive
                    data = data + Convert.ToInt32(Math.Pow(2, numBits))
                End If

                ' create new bit array
                ReDim _bitArray(numBits - 1)

                ' start with counter at zero
                Dim bitCounter As Integer = 0

                ' initial compare value
                andCompare = Convert.ToInt64(Math.Pow(2, numBits - 1))

                ' iterate through each bit of
                ' and compare value
                For bitPosition As Integer = numBits - 1 To 0 Step -1

                    ' compare with data
                    If (data And andCompare) > 0 Then
                        _bitArray(bitCounter) = True
                    Else
                        _bitArray(bitCounter) = False
                    End If

                    ' increment counter
                    bitCounter += 1

                    ' shift bit pattern of 
                    ' compare value 
                    andCompare = andCompare >> 1
                Next
            End If

        End Sub

        Public Sub New(ByVal hexData As Hex)

            ' initialize object from Hex object
            Call createArray(hexData.ToBytes)

        End Sub

        Public Sub New(ByVal data As String)

            ' initialize object from binary string
            If ValidBitString(data) Then

                ' create bit array of proper length
                ReDim _bitArray(data.Length - 1)

                ' assign each element to bit literal
                For bitCounter As Integer = 0 To data.Length - 1
                    If (data(bitCounter) = "1"c) Then
                        _bitArray(bitCounter) = True
                    Else
                        _bitArray(bitCounter) = False
                    End If
                Next
            Else
                Throw New ApplicationException("Invalid binary number: " & data)
            End If
        End Sub

        Public Sub New(ByVal boolBits As Boolean())

            ' initialize object from boolean array
            If boolBits.Length > 0 Then

                ' create new array of correct size
                ReDim _bitArray(boolBits.Length - 1)

                ' copy boolean data into bit array
                For i As Integer = 0 To _bitArray.Length - 1
                    _bitArray(i) = boolBits(i)
                Next
            Else
                Throw New ApplicationException("Can't initialize Bits because the input arry of boolBits can't be zero length")
            End If

        End Sub

        Public Function ToUInt() As UInt32

            ' convert bit object to unsigned integer
            Dim uintVal As UInt32 = 0

            If Not _bitArray Is Nothing Then
                For bitCounter As Integer = 0 To _bitArray.Length - 1
                    uintVal = uintVal << 1
                    If _bitArray(bitCounter) Then uintVal = uintVal Or CType(1, UInt32)
                Next
            End If

            Return uintVal

        End Function

        Public Function ToULng() As UInt64

            ' convert bit object to unsigned long
            Dim ulngVal As UInt64 = 0

            If Not _bitArray Is Nothing Then
                For bitCounter As Integer = 0 To _bitArray.Length - 1
                    ulngVal = ulngVal << 1
                    If _bitArray(bitCounter) Then ulngVal = ulngVal Or CType(1, UInt64)
                Next
            End If

            Return ulngVal

        End Function

        Public Function ToInt() As Integer

            ' convert bit object to integer
            Dim intVal As Int64 = Me.ToUInt
            Dim numBits As Integer = _bitArray.Length
            Dim maxPosInt As Integer = Convert.ToInt32(Math.Pow(2, numBits - 1) - 1)

            If intVal > maxPosInt Then
                intVal = intVal - Convert.ToInt64(Math.Pow(2, numBits))
            End If

            Return intVal

        End Function

        Public Function ToBytes() As Byte()

            ' convert bits object to array of bytes
            Dim returnBytes As Byte() = Nothing

            If Not _bitArray Is Nothing Then

                Dim compVal As Byte = 0
                Dim numBytes As Integer = (_bitArray.Length - 1) \ 8 + 1
                Dim bitCounter As Integer = 0
                Dim byteCounter As Integer = 0

                ReDim returnBytes(numBytes - 1)

                For bitPosition As Integer = _bitArray.Length - 1 To 0 Step -1

                    ' shift the bit pattern of compare value
                    compVal = compVal >> 1

                    If _bitArray(bitPosition) Then
                        compVal = compVal Or 128
                    End If

                    ' increment bit counter
                    bitCounter += 1

                    If (bitCounter Mod 8 = 0) Then
                        ' store byte value when bit counter
                        ' equals 8 bits 
                        returnBytes(byteCounter) = compVal
                        compVal = 0
                        byteCounter += 1
                    End If

                Next

                If bitCounter Mod 8 <> 0 Then
                    compVal = CByte(compVal >> ((8 - (bitCounter Mod 8)) And 7))
                End If

                If byteCounter < numBytes Then
                    returnBytes(byteCounter) = compVal
                End If

                ' reverse order of array
                Array.Reverse(returnBytes)
            End If

            Return returnBytes

        End Function

        Public Function ToHex() As Hex
            ' convert bit object to hex object
            Return New Hex(ToBytes)

        End Function

        Public Overloads Overrides Function ToString() As String

            ' convert bit object to binary string
            Dim bitString As New StringBuilder

            If _bitArray.Length > 0 Then
                For i As Integer = 0 To _bitArray.Length - 1
                    If _bitArray(i) = True Then
                        bitString.Append("1"c)
                    Else
                        bitString.Append("0"c)
                    End If
                Next
            End If
            Return bitString.ToString

        End Function

        Public Function ToBoolArray() As Boolean()

            ' convert bit object to boolean array
            Dim returnBits As Boolean() = Nothing

            If _bitArray.Length > 0 Then
                ReDim returnBits(_bitArray.Length - 1)

                For i As Integer = 0 To _bitArray.Length - 1
                    returnBits(i) = _bitArray(i)
                Next
            End If
            Return returnBits

        End Function

        Public Function GetBits(ByVal bytePosition As Integer, _
        ByVal bitPosition As Integer, ByVal numBits As Integer) As Bits

            ' pull a set of bits from a Bits object
            Dim byteEndBit As Integer
            Dim endBit As Integer
            Dim startBit As Integer
            Dim returnBits As Boolean()

            byteEndBit = (bytePosition + 1) * 8 - 1
            startBit = byteEndBit - (bitPosition + numBits) + 1
            endBit = byteEndBit - bitPosition

            If (startBit < 0 OrElse _
            endBit > _bitArray.Length - 1) Then
                Throw New ApplicationException("Unable to extract bits because " & _
                    "the combination of byte position, bit position, and number of bits " & _
                    "is not valid")
            End If

            ReDim returnBits(numBits - 1)

            Dim j As Integer = 0

            For i As Integer = startBit To endBit
                ' extract individual bit
                returnBits(j) = _bitArray(i)

                ' increment counter for returned bits
                j += 1
            Next

            Return New Bits(returnBits)

        End Function

        Public Function ValidBitString(ByVal data As String) As Boolean

            ' determines whether a string contains
            ' only 1's and 0's
            Dim validString As Boolean = True

            If data IsNot Nothing Then
                For i As Integer = 0 To data.Length - 1
                    If data(i) <> "0"c AndAlso data(i) <> "1"c Then
                        ' test fails
                        validString = False
                        Exit For
                    End If
                Next
            End If
            Return validString

        End Function

        Private Sub createArray(ByVal byteArray As Byte())

            ' create an array of bit objects
            ' from an array of bytes
            Dim compVal As Byte
            Dim andCompare As Byte
            Dim bitCounter As Integer

            ReDim _bitArray(byteArray.Length * 8 - 1)

            bitCounter = 0

            For byteCounter As Integer = 0 To byteArray.Length - 1
                ' iterate through the bytes
                compVal = byteArray(byteCounter)
                andCompare = 128

                For bytePosition As Integer = 7 To 0 Step -1
                    ' compare each byte with a compare value
                    ' starting with 10000000 and shifting right
                    If (compVal And andCompare) > 0 Then
                        ' convert each of the 8 bits to
                        ' a boolean value in a Bits array
                        _bitArray(bitCounter) = True
                    Else
                        _bitArray(bitCounter) = False
                    End If

                    ' increment the bit counter for the returned array
                    bitCounter += 1

                    andCompare = andCompare >> 1
                Next
            Next
        End Sub

    End Class

End Module
