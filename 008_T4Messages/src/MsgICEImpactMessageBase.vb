' Provides the shared base and the field codecs for a family of fixed-layout binary messages.
' Subclasses write their fields in order onto a BinaryWriter through the Encode helpers. They read
' the fields back through the Decode helpers, at byte offsets they work out themselves. Each
' Encode call therefore needs a Decode partner of the same width at the matching offset. Integers
' travel big-endian, booleans as one 'Y' or 'N' byte, and text as a zero-padded field of fixed
' width.
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices

Public MustInherit Class MsgICEImpactMessageBase
    Inherits Message

    'This version constant is incremented every time a properties is
    'added to this message. It represents the version that this message
    'has been defined AND implemented to
    Private Const mciMessageVersion As Int16 = 1

    ''' <summary>
    ''' Used when building an outgoing message, so Message receives only this class's own version.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory, MsgICEImpactMessageBase.mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Used for received bytes. Message gets the version the payload arrived with, this class's own
    ''' version and the raw data.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, _
          MsgICEImpactMessageBase.mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' Empty, but each subclass's InitMessageData calls it, so code placed here runs for every
    ''' message.
    ''' </summary>
    Protected Overridable Sub BaseInitMessageData()

    End Sub

    Protected Sub EncodeBooleanValue(ByVal pbValue As Boolean, ByVal poWriter As System.IO.BinaryWriter)
        If pbValue Then 'Translate boolean to string
            poWriter.Write("Y"c)
        Else
            poWriter.Write("N"c)
        End If
    End Sub

    ''' <summary>
    ''' Always writes exactly piLength characters. Longer text is cut and shorter text is padded
    ''' with zero bytes: with width 4, "AB" gives 'A','B',0,0 and "ABCDE" gives "ABCD". Parser
    ''' offsets assume one byte per character, which BinaryWriter's default UTF-8 encoding gives for
    ''' ASCII text.
    ''' </summary>
    Protected Sub EncodeStringValue(ByVal psValue As String, ByVal piLength As Integer, ByVal poWriter As System.IO.BinaryWriter)
        psValue = IfNull(psValue, "")
        Dim liIdx As Integer
        For liIdx = 0 To piLength - 1
            If liIdx < psValue.Length Then
                poWriter.Write(psValue.Chars(liIdx))
            Else
                poWriter.Write(Chr(0)) 'Null terminator
            End If
        Next
    End Sub

    Protected Sub EncodeByteValue(ByVal piValue As Byte, ByVal poWriter As System.IO.BinaryWriter)
        ' One byte, as DecodeByteValue reads it; a byte has no byte order.
        poWriter.Write(piValue)
    End Sub

    Protected Sub EncodeShortValue(ByVal piValue As Int16, ByVal poWriter As System.IO.BinaryWriter)
        ' On a little-endian host the value is swapped first, so the stream holds big-endian bytes
        ' whatever the host: 258 (0x0102) is written as 01 02.
        If BitConverter.IsLittleEndian Then
            poWriter.Write(IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    Protected Sub EncodeIntegerValue(ByVal piValue As Int32, ByVal poWriter As System.IO.BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    Protected Sub EncodeLongValue(ByVal plValue As Int64, ByVal poWriter As System.IO.BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(IPAddress.HostToNetworkOrder(plValue))
        Else
            poWriter.Write(plValue)
        End If
    End Sub

    Protected Function DecodeBooleanValue(ByVal pbData() As Byte, ByVal piOffset As Integer) As Boolean
        Dim lbValue As Boolean

        ' Only 'Y' or 'y' gives True; any other byte, including zero, gives False.
        If Text.Encoding.ASCII.GetString(pbData, piOffset, 1).ToUpper = "Y" Then
            lbValue = True
        End If

        Return lbValue
    End Function

    Protected Function DecodeStringValue(ByVal pbData() As Byte, ByVal piOffset As Integer, ByVal piLength As Integer) As String
        ' Starts at the full width and shrinks to the position of the first zero byte. The padded
        ' "AB",0,0 decodes back to "AB", and a field with no zero byte returns all piLength
        ' characters.
        Dim liLength As Integer = piLength
        Dim liIdx As Integer
        For liIdx = 0 To piLength - 1
            If pbData(piOffset + liIdx) = 0 Then 'Null terminator
                liLength = liIdx
                Exit For
            End If
        Next

        Return Text.Encoding.ASCII.GetString(pbData, piOffset, liLength)
    End Function

    Protected Function DecodeByteValue(ByVal pbData() As Byte, ByVal piOffset As Integer) As Byte
        Return pbData(piOffset)
    End Function

    Protected Function DecodeShortValue(ByVal pbData() As Byte, ByVal piOffset As Integer) As Int16
        ' BitConverter reads in host order, so on a little-endian host the value is swapped back
        ' from the big-endian layout the Encode helpers produce: bytes 01 02 give 258.
        Dim lsValue As Int16 = BitConverter.ToInt16(pbData, piOffset)
        If BitConverter.IsLittleEndian Then lsValue = IPAddress.NetworkToHostOrder(lsValue)
        Return lsValue
    End Function

    Protected Function DecodeIntegerValue(ByVal pbData() As Byte, ByVal piOffset As Integer) As Int32
        Dim liValue As Int32 = BitConverter.ToInt32(pbData, piOffset)
        If BitConverter.IsLittleEndian Then liValue = IPAddress.NetworkToHostOrder(liValue)
        Return liValue
    End Function

    Protected Function DecodeLongValue(ByVal pbData() As Byte, ByVal piOffset As Integer) As Int64
        Dim llValue As Int64 = BitConverter.ToInt64(pbData, piOffset)
        If BitConverter.IsLittleEndian Then llValue = IPAddress.NetworkToHostOrder(llValue)
        Return llValue
    End Function

End Class
