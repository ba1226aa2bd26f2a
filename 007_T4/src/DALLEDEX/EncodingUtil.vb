Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Collections.Generic
Imports System.IO

Namespace DALLEDEX
''' <summary>
''' Packs integers 7 bits per byte, lowest bits first, and a set high bit means another byte
''' follows. For example, 300 (0x12C) encodes as AC 02: 0x2C with the high bit set, then 300
''' &gt;&gt; 7 = 2.
''' </summary>
Public NotInheritable Class EncodingUtil

    Private Sub New()
        'Don't allow Instantiation
    End Sub

    ''' <summary>
    ''' Encodes Integer into a variable-length sequence of bytes
    ''' When the leading bit is set then the following byte is needed for the value
    ''' </summary>
    Public Shared Function Encode7BitInt(ByVal value As Integer) As Byte()
        Dim bytes As New List(Of Byte)
        Dim lValue As UInt32
        If value >= 0 Then
            lValue = Convert.ToUInt32(value)
        Else
            ' Builds the two's-complement bit pattern without overflowing Convert.ToUInt32.
            ' Negative values therefore always take 5 bytes, and -1 encodes as FF FF FF FF 0F.
            lValue = CUInt(value And Int32.MaxValue)
            lValue = lValue Or &H80000000UI
        End If

        Do While lValue >= &H80
            ' The mask keeps CByte in range. Without it, converting a value of 256 or more
            ' overflows.
            bytes.Add(CByte((lValue Or &H80) And &HFF))
            lValue = (lValue >> 7)
        Loop
        ' Fewer than 8 bits remain here, so the last byte has its high bit clear.
        bytes.Add(CByte(lValue And &HFF))
        Return bytes.ToArray()
    End Function

    ''' <summary>
    ''' Encodes Integer into a variable-length sequence of bytes to the stream
    ''' When the leading bit is set then the following byte is needed for the value
    ''' </summary>
    Public Shared Sub Encode7BitInt(ByVal value As Integer, ByVal writer As BinaryWriter)
        Dim lValue As UInt32
        If value >= 0 Then
            lValue = Convert.ToUInt32(value)
        Else
            lValue = CUInt(value And Int32.MaxValue)
            lValue = lValue Or &H80000000UI
        End If

        Do While (lValue >= &H80)
            writer.Write(CByte((lValue Or &H80) And &HFF))
            lValue = (lValue >> 7)
        Loop
        writer.Write(CByte(lValue))
    End Sub

    Public Shared Function Decode7BitInt(ByVal bytes() As Byte) As Integer
        ' Only the first value is decoded and trailing bytes are ignored. A truncated sequence
        ' throws EndOfStreamException from ReadByte.
        Using stream As New MemoryStream(bytes, False)
            Using reader As New BinaryReader(stream)
                Return Decode7BitInt(reader)
            End Using
        End Using
    End Function

    Public Shared Function Decode7BitInt(ByVal rdr As BinaryReader) As Integer
        Dim iValue As Integer = 0
        Dim lShift As Integer = 0
        Dim lByte As Byte
        Do
            lByte = rdr.ReadByte()
            ' At shift 28 the top 4 bits land in the sign bit, which restores negative values.
            iValue = iValue Or ((lByte And &H7F) << lShift)
            lShift += 7
        Loop While (lByte And &H80) > 0
        Return iValue
    End Function

    ''' <summary>
    ''' Encodes Long into a variable-length sequence of bytes
    ''' When the leading bit is set then the following byte is needed for the value
    ''' </summary>
    Public Shared Function Encode7BitLong(ByVal value As Long) As Byte()
        Dim lValue As UInt64
        Dim lBytes As New List(Of Byte)
        If value >= 0 Then
            lValue = Convert.ToUInt64(value)
        Else
            ' As with Integer, negative values always take 10 bytes: -1 is nine FF bytes followed
            ' by 01.
            lValue = Convert.ToUInt64(value And Int64.MaxValue)
            lValue = lValue Or &H8000000000000000UL
        End If

        Do While (lValue >= &H80)
            lBytes.Add(CByte((lValue Or &H80UL) And &HFFUL))
            lValue = (lValue >> 7)
        Loop
        lBytes.Add(CByte(lValue))
        Return lBytes.ToArray()
    End Function

    ''' <summary>
    ''' Encodes Long into a variable-length sequence of bytes to the stream
    ''' When the leading bit is set then the following byte is needed for the value
    ''' </summary>
    Public Shared Sub Encode7BitLong(ByVal value As Long, ByVal writer As BinaryWriter)
        Dim lValue As UInt64
        If value >= 0 Then
            lValue = Convert.ToUInt64(value)
        Else
            lValue = Convert.ToUInt64(value And Int64.MaxValue)
            lValue = lValue Or &H8000000000000000UL
        End If

        Do While (lValue >= &H80)
            writer.Write(CByte((lValue Or &H80UL) And &HFFUL))
            lValue = (lValue >> 7)
        Loop
        writer.Write(CByte(lValue))
    End Sub

    Public Shared Function Decode7BitLong(ByVal bytes() As Byte) As Long
        Using stream As New MemoryStream(bytes, False)
            Using reader As New BinaryReader(stream)
                Return Decode7BitLong(reader)
            End Using
        End Using
    End Function

    Public Shared Function Decode7BitLong(ByVal rdr As BinaryReader) As Long
        Dim lValue As Long = 0
        Dim lShift As Integer = 0
        Dim lByte As Byte
        Do
            lByte = rdr.ReadByte()
            ' CLng before the shift keeps shifts of 32 and more from being masked to the 32-bit
            ' range. At shift 63 the last bit becomes the sign bit.
            lValue = lValue Or (CLng(lByte And &H7F) << lShift)
            lShift += 7
        Loop While (lByte And &H80) > 0
        Return lValue
    End Function
End Class
End Namespace
