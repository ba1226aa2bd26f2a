' Abstract base that adds shared helpers for a fixed-width binary format with the most significant
' byte first. Decode functions read from a byte array at an offset, and Encode subs write to a
' BinaryWriter. Each multi-byte helper reverses the bytes around BitConverter, so the order is
' big-endian on a little-endian host. The two constructors only forward their arguments to
' Message.
Imports System.IO

Public MustInherit Class MsgCBOECSM
    Inherits Message

    ''' <summary>
    ''' Width in bytes of a one-byte unsigned field.
    ''' </summary>
    Protected Const LEN_UINT8 As Integer = 1

    Public Sub New(ByVal penType As MessageType, _
      ByVal penCategory As MessageCategory, _
      ByVal piMessageVersion As Short)

        MyBase.New(penType, penCategory, piMessageVersion)

    End Sub

    Public Sub New(ByVal penType As MessageType, _
      ByVal penCategory As MessageCategory, _
      ByVal piReadMessageVersion As Short, _
      ByVal piLatestMessageVersion As Short, _
      ByVal pbData() As Byte, _
      Optional ByVal pbParse As Boolean = True, _
      Optional ByVal pbKeepBinary As Boolean = False)

        MyBase.New(penType, penCategory, piReadMessageVersion, _
          piLatestMessageVersion, pbData, pbParse, pbKeepBinary)

    End Sub

    <CLSCompliant(False)> _
    Public Shared Function DecodeUint16(ByVal pbBuf() As Byte, ByVal piStartIndex As Integer) As UInt16

        ' Copies the two bytes in reverse before BitConverter reads them: bytes 01 02 at
        ' piStartIndex become {02, 01} and decode to 258.
        Dim bTemp As Byte() = New Byte(1) {0, 0}
        For i As Integer = 0 To 1
            bTemp(i) = pbBuf(piStartIndex + 2 - 1 - i)
        Next
        Return BitConverter.ToUInt16(bTemp, 0)

    End Function

    <CLSCompliant(False)> _
    Public Shared Function DecodeUint32(ByVal pbBuf() As Byte, ByVal piStartIndex As Integer) As UInt32

        Dim bTemp As Byte() = New Byte(3) {0, 0, 0, 0}
        For i As Integer = 0 To 3
            bTemp(i) = pbBuf(piStartIndex + 4 - 1 - i)
        Next
        Return BitConverter.ToUInt32(bTemp, 0)

    End Function

    <CLSCompliant(False)> _
    Public Shared Function DecodeUint64(ByVal pbBuf() As Byte, _
      ByVal piStartIndex As Integer) As UInt64

        ' Same reversal over eight bytes, so the byte at piStartIndex ends up most significant.
        Dim bTemp As Byte() = New Byte(7) {0, 0, 0, 0, 0, 0, 0, 0}
        For i As Integer = 0 To 7
            bTemp(i) = pbBuf(piStartIndex + 8 - 1 - i)
        Next
        Return BitConverter.ToUInt64(bTemp, 0)

    End Function

    ''' <summary>
    ''' Reads five bytes: a signed power-of-ten scale, then a big-endian Int32 mantissa. For
    ''' example, FE 00 00 04 D2 gives scale -2 and mantissa 1234, so the result is 12.34.
    ''' </summary>
    Public Shared Function DecodeDecimal(ByVal pbBuf() As Byte, ByVal piStartIndex As Integer) As Decimal

        Dim scale As SByte
        Dim num As Byte = pbBuf(piStartIndex)
        ' Maps the raw byte into -128..127, so 254 becomes -2.
        scale = CSByte(IIf(num < 128, num, num - 256))
        Dim bTemp As Byte() = New Byte(3) {0, 0, 0, 0}
        For i As Integer = 0 To 3
            ' As i runs from 0 to 3, this takes bytes piStartIndex+4 down to piStartIndex+1,
            ' reversing the mantissa.
            bTemp(i) = pbBuf(piStartIndex + 4 - i)
        Next

        Dim temp As Decimal = CDec(BitConverter.ToInt32(bTemp, 0))
        temp *= CDec(Math.Pow(10, scale))

        Return temp

    End Function

    Public Shared Sub EncodeUint8(ByVal pVal As Integer, ByVal poWriter As BinaryWriter)

        Dim valByte As Byte
        valByte = CByte(pVal)
        poWriter.Write(valByte)
    End Sub

    Public Shared Sub EncodeUint32(ByVal pVal As Integer, ByVal poWriter As BinaryWriter)

        Dim valBytes As Byte()
        ' Writes exactly four bytes, reversed from BitConverter's order. The Long overload below
        ' also writes only four.
        valBytes = System.BitConverter.GetBytes(CUInt(pVal))
        Array.Reverse(valBytes)
        poWriter.Write(valBytes, 0, 4)
    End Sub

    Public Shared Sub EncodeInt32(ByVal pVal As Integer, ByVal poWriter As BinaryWriter)

        Dim valBytes As Byte()
        valBytes = System.BitConverter.GetBytes(pVal)
        Array.Reverse(valBytes)
        poWriter.Write(valBytes, 0, 4)
    End Sub
    Public Shared Sub EncodeUint32(ByVal pVal As Long, ByVal poWriter As BinaryWriter)

        Dim valBytes As Byte()
        valBytes = System.BitConverter.GetBytes(CUInt(pVal))
        Array.Reverse(valBytes)
        poWriter.Write(valBytes, 0, 4)
    End Sub

    Public Shared Sub EncodeUInt64(ByVal pVal As Long, ByVal poWriter As BinaryWriter)

        Dim valBytes As Byte()
        valBytes = System.BitConverter.GetBytes(CULng(pVal))
        Array.Reverse(valBytes)
        poWriter.Write(valBytes, 0, 8)
    End Sub

    Public Shared Sub EncodeDecimal(ByVal pVal As Decimal, ByVal poWriter As BinaryWriter)

        ' Decimal.GetBits element 3 holds the scale in bits 16 to 23. The mask keeps 0..31, which
        ' covers the 0..28 a Decimal allows.
        Dim iDecParts As Integer() = Decimal.GetBits(pVal)
        ' Exponent is bits 16-23
        Dim exponent As SByte = (iDecParts(3) >> 16) And &H1F
        ' Inverse of DecodeDecimal: 12.340 has scale 3, so -3 is written, then 12.340 × 1000 =
        ' 12340 becomes the mantissa. The mantissa must fit in an Int32.
        poWriter.Write(CSByte(0 - exponent))
        pVal = CDec(pVal * Math.Pow(10, CDbl(exponent)))
        EncodeInt32(CInt(pVal), poWriter)
    End Sub


    Public Shared Sub EncodeString(ByVal pVal As String, ByVal poWriter As BinaryWriter)

        ' Leading length byte followed by char data
        Dim length As Byte
        ' The length byte counts characters, which equals the byte count only when each character
        ' encodes to one byte in the writer's encoding. At most 255 characters fit.
        length = CByte(pVal.Length)
        poWriter.Write(length)
        For i As Integer = 0 To pVal.Length - 1
            poWriter.Write(pVal(i))
        Next

    End Sub

    Public Shared Sub EncodeSBString(ByVal pVal As String, ByVal poWriter As BinaryWriter)

        ' Single byte only
        If pVal.Length > 0 Then
            poWriter.Write(pVal(0))
        Else
            poWriter.Write(ControlChars.NullChar)
        End If

    End Sub

End Class
