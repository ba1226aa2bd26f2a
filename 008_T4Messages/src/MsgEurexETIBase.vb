' Gives message classes a shared layer for encoding and decoding fixed-width binary fields and the
' common header blocks that open each message body. Every scalar reader and writer maps Nothing to
' an in-band sentinel value: the minimum for signed types and the maximum for unsigned types.
' Those primitives are reused by typed aliases such as price, quantity and sequence number. They
' are also used by the header Read, Write and Trace triples, which all read and store the same set
' of public header fields. A subclass must call the Read and Write methods of a header block in
' the same order, or the byte positions drift and every later field is decoded wrongly.
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml


''' <summary>
''' Abstract Eurex ETI Message class.
''' Impplements low level ETI messages reading and writing.
''' </summary>
<CLSCompliant(False)> _
Public MustInherit Class MsgEurexETIBase : Inherits T4.Messages.Message
#Region "Fields"
    ''' <summary>
    ''' Header fields are nullable so that a field absent on the wire (its sentinel value) becomes
    ''' Nothing, and a Nothing field is written back as that same sentinel.
    ''' </summary>
    Public MsgSeqNum As UInt32?
    Public SenderSubID As UInt32?
    Public TrdRegTSTimeIn As Date?
    Public TrdRegTSTimeOut As Date?
    Public RequestTime As Date?
    Public SendingTime As Date?
    Public RequestOut As Date?
    Public ResponseIn As Date?
    Public ApplSubID As UInt32?
    Public ApplSeqNum As UInt64?
    ''' <summary>
    ''' Travels as a fixed 16-byte block; a block of all zero bytes reads back as Nothing, and
    ''' Nothing writes as 16 zero bytes.
    ''' </summary>
    Public ApplMsgID() As Byte
    Public ApplID As Byte?
    Public ApplResendFlag As Byte?
    Public LastFragment As Byte?
    Public PartitionID As UInt16?
#End Region

    ''' <summary>
    ''' Timestamps are counted from this UTC instant in nanoseconds, so a raw value of 0 is exactly
    ''' 2000-01-01 00:00:00 UTC.
    ''' </summary>
    Private Shared ReadOnly mdEpoch As New Date(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' The version the first constructor stamps on new messages; the header methods that switch on
    ''' MessageVersion recognise only 1 and 2.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1

    ''' <summary>
    ''' Subclasses override this to return True; the base default is False.
    ''' </summary>
    Public Overridable ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Constructor"
    ''' <summary>
    ''' Builds a new outgoing message stamped with the current version 1.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Builds a message from received bytes, handing the base both the version the data carries and
    ''' this class's current version; the two True flags are passed through to the base unchanged.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub
#End Region

#Region "Message Overrides"
    ''' <summary>
    ''' Resets every header field to Nothing, so each one is written as its sentinel until a caller
    ''' assigns it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MsgSeqNum = Nothing
        SenderSubID = Nothing
        TrdRegTSTimeIn = Nothing
        TrdRegTSTimeOut = Nothing
        RequestTime = Nothing
        SendingTime = Nothing
        RequestOut = Nothing
        ResponseIn = Nothing
        ApplSubID = Nothing
        ApplMsgID = Nothing
        ApplID = Nothing
        ApplResendFlag = Nothing
        ApplSeqNum = Nothing
        PartitionID = Nothing
        LastFragment = Nothing
    End Sub
#End Region

#Region "ETI Readers/Writers"
    ''' <summary>
    ''' A byte of SByte.MinValue (-128) is the null marker, so -128 itself cannot be carried as a
    ''' real value.
    ''' </summary>
    Protected Function ETIReadInt8(ByVal poReader As BinaryReader) As SByte?
        Dim sbyteValue As SByte = poReader.ReadSByte()
        If sbyteValue = SByte.MinValue Then Return Nothing
        Return sbyteValue
    End Function

    ''' <summary>
    ''' The sentinel pairing is symmetric with ETIReadInt8: Nothing goes out as -128 and comes back
    ''' as Nothing.
    ''' </summary>
    Protected Sub ETIWriteInt8(ByVal poWriter As BinaryWriter, ByVal piValue As SByte?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(SByte.MinValue)
        End If
    End Sub

    ''' <summary>
    ''' An unsigned byte uses 255 as its null marker, so the usable range is 0 to 254.
    ''' </summary>
    Protected Function ETIReadUInt8(ByVal poReader As BinaryReader) As Byte?
        Dim byteValue As Byte = poReader.ReadByte()
        If byteValue = Byte.MaxValue Then Return Nothing
        Return byteValue
    End Function

    Protected Sub ETIWriteUInt8(ByVal poWriter As BinaryWriter, ByVal piValue As Byte?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(Byte.MaxValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads 2 little-endian bytes; -32768 maps to Nothing.
    ''' </summary>
    Protected Function ETIReadInt16(ByVal poReader As BinaryReader) As Int16?
        Dim value As Int16 = poReader.ReadInt16()
        If value = Int16.MinValue Then Return Nothing
        Return value
    End Function

    Protected Sub ETIWriteInt16(ByVal poWriter As BinaryWriter, ByVal piValue As Int16?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(Int16.MinValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads 2 little-endian bytes; 65535 maps to Nothing, leaving 0 to 65534 as real values.
    ''' </summary>
    Protected Function ETIReadUInt16(ByVal poReader As BinaryReader) As UInt16?
        Dim value As UInt16 = poReader.ReadUInt16()
        If value = UInt16.MaxValue Then Return Nothing
        Return value
    End Function

    Protected Sub ETIWriteUInt16(ByVal poWriter As BinaryWriter, ByVal piValue As UInt16?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(UInt16.MaxValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads 4 bytes; Int32.MinValue is the null marker.
    ''' </summary>
    Protected Function ETIReadInt32(ByVal poReader As BinaryReader) As Int32?
        Dim value As Int32 = poReader.ReadInt32()
        If value = Int32.MinValue Then Return Nothing
        Return value
    End Function

    Protected Sub ETIWriteInt32(ByVal poWriter As BinaryWriter, ByVal piValue As Int32?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(Int32.MinValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads 4 bytes; UInt32.MaxValue (4294967295) is the null marker.
    ''' </summary>
    Protected Function ETIReadUInt32(ByVal poReader As BinaryReader) As UInt32?
        Dim value As UInt32 = poReader.ReadUInt32()
        If value = UInt32.MaxValue Then Return Nothing
        Return value
    End Function

    Protected Sub ETIWriteUInt32(ByVal poWriter As BinaryWriter, ByVal piValue As UInt32?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(UInt32.MaxValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads 8 bytes; Int64.MinValue is the null marker.
    ''' </summary>
    Protected Function ETIReadInt64(ByVal poReader As BinaryReader) As Int64?
        Dim value As Int64 = poReader.ReadInt64()
        If value = Int64.MinValue Then Return Nothing
        Return value
    End Function

    Protected Sub ETIWriteInt64(ByVal poWriter As BinaryWriter, ByVal piValue As Int64?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(Int64.MinValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads 8 bytes; UInt64.MaxValue is the null marker, and ETIReadUTCTimestamp relies on this
    ''' mapping for its own nulls.
    ''' </summary>
    Protected Function ETIReadUInt64(ByVal poReader As BinaryReader) As UInt64?
        Dim value As UInt64 = poReader.ReadUInt64()
        If value = UInt64.MaxValue Then Return Nothing
        Return value
    End Function

    Protected Sub ETIWriteUInt64(ByVal poWriter As BinaryWriter, ByVal piValue As UInt64?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(UInt64.MaxValue)
        End If
    End Sub

    ''' <summary>
    ''' Decimals travel as a signed 64-bit fixed-point integer with 8 implied decimal places, so a
    ''' raw 1234567890000 reads as 12345.6789. The null marker is Int64.MinValue.
    ''' </summary>
    Protected Function ETIReadFloat(ByVal poReader As BinaryReader) As Double?
        Dim lValue As Int64 = poReader.ReadInt64()
        If lValue = Int64.MinValue Then Return Nothing
        Return Convert.ToDouble(lValue) / 100000000.0
    End Function

    ''' <summary>
    ''' Scales by 10^8 before converting, so 12.5 is written as 1250000000. Convert.ToInt64 rounds
    ''' any digits past the eighth decimal place, and it throws OverflowException once the scaled
    ''' value leaves the Int64 range, which is roughly beyond ±92,233,720,368.
    ''' </summary>
    Protected Sub ETIWriteFloat(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
        If piValue.HasValue Then
            poWriter.Write(Convert.ToInt64(piValue.Value * 100000000.0))
        Else
            poWriter.Write(Int64.MinValue)
        End If
    End Sub

    ''' <summary>
    ''' Always consumes piLength bytes when piLength is positive. A leading zero byte means an empty
    ''' field and yields Nothing; otherwise the field is decoded as ASCII and trailing NULs and
    ''' whitespace are trimmed, so "AB" followed by padding returns "AB". A length of zero or less
    ''' reads nothing.
    ''' </summary>
    Protected Function ETIReadString(ByVal poReader As BinaryReader, ByVal piLength As Int32) As String
        If piLength <= 0 Then Return Nothing

        Dim bytes() As Byte = poReader.ReadBytes(piLength)
        If bytes(0) = 0 Then Return Nothing

        Dim value As String = Encoding.ASCII.GetString(bytes)
        Return value.Trim(ControlChars.NullChar).Trim()
    End Function

    ''' <summary>
    ''' Always emits exactly piLength bytes. Nothing becomes an all-zero block, a longer string is
    ''' cut to piLength, and a shorter one is padded with spaces, so "AB" in a 5-byte field becomes
    ''' A, B and three spaces.
    ''' </summary>
    Protected Sub ETIWriteString(ByVal poWriter As BinaryWriter, ByVal psValue As String, ByVal piLength As Int32)
        If piLength <= 0 Then Return

        If psValue Is Nothing Then
            ' A new VB array is already zero-filled; the explicit zero in the first byte is what
            ' ETIReadString tests to detect an absent value.
            Dim bytes(piLength - 1) As Byte
            bytes(0) = 0
            poWriter.Write(bytes)
            Return
        End If

        Dim value As String
        If psValue.Length > piLength Then
            value = psValue.Substring(0, piLength)
        Else
            value = psValue.PadRight(piLength)
        End If

        ' ASCII encoding gives one byte per character, so the byte count matches the padded
        ' length.
        poWriter.Write(Encoding.ASCII.GetBytes(value))
    End Sub

    ''' <summary>
    ''' Like ETIReadString, but decoding stops at the first zero byte. Bytes after a terminator are
    ''' ignored, so A, B, 0, X, Y reads as "AB" rather than "ABXY".
    ''' </summary>
    Protected Function ETIReadTerminableString(ByVal poReader As BinaryReader, ByVal piLength As Int32) As String
        If piLength <= 0 Then Return Nothing

        Dim bytes() As Byte = poReader.ReadBytes(piLength)
        If bytes(0) = 0 Then Return Nothing

        Dim i As Int32
        For i = 0 To piLength - 1
            If bytes(i) = 0 Then
                Return Encoding.ASCII.GetString(bytes).Substring(0, i).Trim()
            End If
        Next

        Dim sValue As String = Encoding.ASCII.GetString(bytes)
        Return sValue.Trim(ControlChars.NullChar).Trim()
    End Function

    ''' <summary>
    ''' Writes the text and then fills the rest of the field with zero bytes instead of spaces. "AB"
    ''' in a 5-byte field becomes A, B and three zero bytes, which ETIReadTerminableString reads
    ''' back as "AB".
    ''' </summary>
    Protected Sub ETIWriteTerminableString(ByVal poWriter As BinaryWriter, ByVal psValue As String, ByVal piLength As Int32)
        If piLength <= 0 Then Return

        If psValue Is Nothing Then
            Dim bytes(piLength - 1) As Byte
            bytes(0) = 0
            poWriter.Write(bytes)
            Return
        End If

        Dim value As String
        If psValue.Length > piLength Then
            value = psValue.Substring(0, piLength)
        Else
            value = psValue
        End If

        poWriter.Write(Encoding.ASCII.GetBytes(value))
        If value.Length < piLength Then
            ' The remainder has piLength - value.Length bytes; for "AB" in 5 that is an array with
            ' upper bound 2, which holds 3 zeros.
            Dim bytes(piLength - value.Length - 1) As Byte
            bytes(0) = 0
            poWriter.Write(bytes)
        End If
    End Sub

    ''' <summary>
    ''' These aliases fix each wire type to its primitive and size: Counter8 is 1 unsigned byte,
    ''' Counter16 is 2 bytes, LocalMktDate is 4 unsigned bytes, PriceType is the 8-byte fixed-point
    ''' form, Qty is 4 signed bytes and SeqNum is 8 unsigned bytes. They also inherit the matching
    ''' null sentinels.
    ''' </summary>
    Protected Function ETIReadCounter8(ByVal poReader As BinaryReader) As Byte?
        Return ETIReadUInt8(poReader)
    End Function

    Protected Sub ETIWriteCounter8(ByVal poWriter As BinaryWriter, ByVal piValue As Byte?)
        Call ETIWriteUInt8(poWriter, piValue)
    End Sub

    Protected Function ETIReadCounter16(ByVal poReader As BinaryReader) As UInt16?
        Return ETIReadUInt16(poReader)
    End Function

    Protected Sub ETIWriteCounter16(ByVal poWriter As BinaryWriter, ByVal piValue As UInt16?)
        Call ETIWriteUInt16(poWriter, piValue)
    End Sub

    ''' <summary>
    ''' The date is returned as the raw 32-bit integer; no conversion to Date is done here.
    ''' </summary>
    Protected Function ETIReadLocalMktDate(ByVal poReader As BinaryReader) As UInt32?
        Return ETIReadUInt32(poReader)
    End Function

    Protected Sub ETIWriteLocalMktDate(ByVal poWriter As BinaryWriter, ByVal piValue As UInt32?)
        Call ETIWriteUInt32(poWriter, piValue)
    End Sub

    Protected Function ETIReadPriceType(ByVal poReader As BinaryReader) As Double?
        Return ETIReadFloat(poReader)
    End Function

    Protected Sub ETIWritePriceType(ByVal poWriter As BinaryWriter, ByVal piValue As Double?)
        Call ETIWriteFloat(poWriter, piValue)
    End Sub

    Protected Function ETIReadQty(ByVal poReader As BinaryReader) As Int32?
        Return ETIReadInt32(poReader)
    End Function

    Protected Sub ETIWriteQty(ByVal poWriter As BinaryWriter, ByVal piValue As Int32?)
        Call ETIWriteInt32(poWriter, piValue)
    End Sub

    Protected Function ETIReadSeqNum(ByVal poReader As BinaryReader) As UInt64?
        Return ETIReadUInt64(poReader)
    End Function

    Protected Sub ETIWriteSeqNum(ByVal poWriter As BinaryWriter, ByVal piValue As UInt64?)
        Call ETIWriteUInt64(poWriter, piValue)
    End Sub

    ''' <summary>
    ''' The raw value is nanoseconds since mdEpoch. Dividing by 100 converts it to .NET ticks of 100
    ''' ns each, so 1,000,000,000 ns becomes 10,000,000 ticks, one second after the epoch. Sub-100
    ''' ns precision is rounded away, and a raw UInt64.MaxValue yields Nothing.
    ''' </summary>
    Protected Function ETIReadUTCTimestamp(ByVal poReader As BinaryReader) As Date?
        Dim value As UInt64? = ETIReadUInt64(poReader)
        If value.HasValue Then
            Return mdEpoch.AddTicks(Convert.ToInt64(value / 100))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Works in the other direction: ticks since the epoch are multiplied by 100 to get
    ''' nanoseconds. Date.Subtract ignores DateTimeKind, so the value must already be in UTC. A date
    ''' before the epoch gives negative ticks, and Convert.ToUInt64 rejects those with an
    ''' OverflowException.
    ''' </summary>
    Protected Sub ETIWriteUTCTimestamp(ByVal poWriter As BinaryWriter, ByVal pdValue As Date?)
        If pdValue.HasValue Then
            Dim ts As TimeSpan = pdValue.Value.Subtract(mdEpoch)
            Dim value As UInt64? = Convert.ToUInt64(ts.Ticks * 100)
            Call ETIWriteUInt64(poWriter, value)
        Else
            ETIWriteUInt64(poWriter, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' BinaryReader.ReadChar decodes with the reader's encoding and may consume more than one byte
    ''' for non-ASCII data; a NUL character is treated as absent.
    ''' </summary>
    Protected Function ETIReadChar(ByVal poReader As BinaryReader) As Char?
        Dim value As Char = poReader.ReadChar()
        If value = Char.MinValue Then Return Nothing
        Return value
    End Function

    ''' <summary>
    ''' Nothing writes a single zero byte, which ETIReadChar decodes as NUL and so as Nothing again.
    ''' </summary>
    Protected Sub ETIWriteChar(ByVal poWriter As BinaryWriter, ByVal piValue As Char?)
        If piValue.HasValue Then
            poWriter.Write(piValue.Value)
        Else
            poWriter.Write(Byte.MinValue)
        End If
    End Sub

    ''' <summary>
    ''' Returns the raw block unless every byte is zero, in which case it returns Nothing. An ID
    ''' that is legitimately all zeros therefore cannot be told apart from an absent one.
    ''' </summary>
    Protected Function ETIReadData(ByVal poReader As BinaryReader, ByVal piLength As Int32) As Byte()
        If piLength <= 0 Then Return Nothing

        Dim bytes() As Byte = poReader.ReadBytes(piLength)
        For Each b As Byte In bytes
            If b <> Byte.MinValue Then Return bytes
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Always emits piLength bytes: Nothing becomes all zeros, a longer array is cut to piLength,
    ''' and a shorter one is zero-filled at the end.
    ''' </summary>
    Protected Sub ETIWriteData(ByVal poWriter As BinaryWriter, ByVal pbValue() As Byte, ByVal piLength As Int32)
        If piLength <= 0 Then Return
        Dim i As Int32

        If pbValue Is Nothing Then
            For i = 0 To piLength - 1
                poWriter.Write(Byte.MinValue)
            Next
            Return
        End If

        If pbValue.Length > piLength Then
            poWriter.Write(pbValue, 0, piLength)
        Else
            poWriter.Write(pbValue)
        End If

        ' When pbValue is at least piLength long this loop runs zero times, so the field is never
        ' over-written.
        For i = pbValue.Length To piLength - 1
            poWriter.Write(Byte.MinValue)
        Next
    End Sub

    ''' <summary>
    ''' Reads and discards piLength filler bytes through ETIReadString purely to advance the stream
    ''' by the right amount.
    ''' </summary>
    Protected Sub ETIReadPad(ByVal poReader As BinaryReader, ByVal piLength As Int32)
        Call ETIReadString(poReader, piLength)
    End Sub

    ''' <summary>
    ''' A string of piLength NUL characters encodes in ASCII to piLength zero bytes, which keeps
    ''' every header block aligned.
    ''' </summary>
    Protected Sub ETIWritePad(ByVal poWriter As BinaryWriter, ByVal piLength As Int32)
        Call ETIWriteString(poWriter, New String(ControlChars.NullChar, piLength), piLength)
    End Sub
#End Region

#Region "Messeage Header Segments"
    ' Request Header Segment
    Protected Sub WriteRequestHeader(ByVal poWriter As BinaryWriter)
        ' 8-byte request block: the message sequence number, then the sender sub ID.
        ETIWriteUInt32(poWriter, MsgSeqNum)
        ETIWriteUInt32(poWriter, SenderSubID)
    End Sub

    Protected Sub ReadRequestHeader(ByVal poReader As BinaryReader)
        MsgSeqNum = ETIReadUInt32(poReader)
        SenderSubID = ETIReadUInt32(poReader)
    End Sub

    ''' <summary>
    ''' Trace methods mirror the readers, copying the same fields into XML attributes on poRoot for
    ''' logging; they do not touch the stream.
    ''' </summary>
    Protected Sub TraceRequestHeader(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", MsgSeqNum)
        XMLUtil.SaveAttribute(poRoot, "SenderSubID", SenderSubID)
    End Sub

    ' Response Header Segment
    Protected Sub WriteResponseHeader(ByVal poWriter As BinaryWriter)
        ' 24-byte response block: two 8-byte timestamps, a 4-byte sequence number and 4 bytes of
        ' filler.
        ETIWriteUTCTimestamp(poWriter, RequestTime)
        ETIWriteUTCTimestamp(poWriter, SendingTime)
        ETIWriteUInt32(poWriter, MsgSeqNum)
        ETIWritePad(poWriter, 4)
    End Sub

    Protected Sub ReadResponseHeader(ByVal poReader As BinaryReader)
        RequestTime = ETIReadUTCTimestamp(poReader)
        SendingTime = ETIReadUTCTimestamp(poReader)
        MsgSeqNum = ETIReadUInt32(poReader)
        ETIReadPad(poReader, 4)
    End Sub

    Protected Sub TraceResponseHeader(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "RequestTime", RequestTime)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
        XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", MsgSeqNum)
    End Sub

    ' Notification Header Segment
    Protected Sub WriteNotifHeader(ByVal poWriter As BinaryWriter)
        ' The notification block is a single 8-byte sending timestamp.
        ETIWriteUTCTimestamp(poWriter, SendingTime)
    End Sub

    Protected Sub ReadNotifHeader(ByVal poReader As BinaryReader)
        SendingTime = ETIReadUTCTimestamp(poReader)
    End Sub

    Protected Sub TraceNotifHeader(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
    End Sub

    ' RBC Header
    Protected Sub WriteRBCHeader(ByVal poWriter As BinaryWriter)
        ' 32-byte block: timestamp 8, application sequence number 8, sub ID 4, partition 2, three
        ' single-byte flags and 7 filler bytes. The fields must keep this order on both read and
        ' write.
        ETIWriteUTCTimestamp(poWriter, SendingTime)
        ETIWriteUInt64(poWriter, ApplSeqNum)
        ETIWriteUInt32(poWriter, ApplSubID)
        ETIWriteUInt16(poWriter, PartitionID)
        ETIWriteUInt8(poWriter, ApplResendFlag)
        ETIWriteUInt8(poWriter, ApplID)
        ETIWriteUInt8(poWriter, LastFragment)
        ETIWritePad(poWriter, 7)
    End Sub

    Protected Sub ReadRBCHeader(ByVal poReader As BinaryReader)
        SendingTime = ETIReadUTCTimestamp(poReader)
        ApplSeqNum = ETIReadUInt64(poReader)
        ApplSubID = ETIReadUInt32(poReader)
        PartitionID = ETIReadUInt16(poReader)
        ApplResendFlag = ETIReadUInt8(poReader)
        ApplID = ETIReadUInt8(poReader)
        LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 7)
    End Sub

    Protected Sub TraceRBCHeader(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
        XMLUtil.SaveAttribute(poRoot, "ApplSeqNum", ApplSeqNum)
        XMLUtil.SaveAttribute(poRoot, "ApplSubID", ApplSubID)
        XMLUtil.SaveAttribute(poRoot, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(poRoot, "ApplResendFlag", ApplResendFlag)
        XMLUtil.SaveAttribute(poRoot, "ApplID", ApplID)
        XMLUtil.SaveAttribute(poRoot, "LastFragment", LastFragment)
    End Sub

    ' RBC Header ME
    Protected Sub WriteRBCHeaderME(ByVal poWriter As BinaryWriter)
        ' 48-byte block: two timestamps (16 bytes), sub ID 4, partition 2, the 16-byte message ID,
        ' three 1-byte fields and 7 filler bytes. Its field order differs from WriteRBCHeader,
        ' with ApplID coming before ApplResendFlag here.
        ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeOut)
        ETIWriteUTCTimestamp(poWriter, SendingTime)
        ETIWriteUInt32(poWriter, ApplSubID)
        ETIWriteUInt16(poWriter, PartitionID)
        ETIWriteData(poWriter, ApplMsgID, 16)
        ETIWriteUInt8(poWriter, ApplID)
        ETIWriteUInt8(poWriter, ApplResendFlag)
        ETIWriteUInt8(poWriter, LastFragment)
        ETIWritePad(poWriter, 7)
    End Sub

    Protected Sub ReadRBCHeaderME(ByVal poReader As BinaryReader)
        TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
        SendingTime = ETIReadUTCTimestamp(poReader)
        ApplSubID = ETIReadUInt32(poReader)
        PartitionID = ETIReadUInt16(poReader)
        ApplMsgID = ETIReadData(poReader, 16)
        ApplID = ETIReadUInt8(poReader)
        ApplResendFlag = ETIReadUInt8(poReader)
        LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 7)
    End Sub

    Protected Sub TraceRBCHeaderME(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", TrdRegTSTimeOut)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
        XMLUtil.SaveAttribute(poRoot, "ApplSubID", ApplSubID)
        XMLUtil.SaveAttribute(poRoot, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(poRoot, "ApplMsgID", ApplMsgID)
        XMLUtil.SaveAttribute(poRoot, "ApplID", ApplID)
        XMLUtil.SaveAttribute(poRoot, "ApplResendFlag", ApplResendFlag)
        XMLUtil.SaveAttribute(poRoot, "LastFragment", LastFragment)
    End Sub

    ' NRBC Header
    Protected Sub WriteNRBCHeader(ByVal poWriter As BinaryWriter)
        ' 16-byte block: timestamp 8, sub ID 4, two 1-byte fields and 2 filler bytes.
        ETIWriteUTCTimestamp(poWriter, SendingTime)
        ETIWriteUInt32(poWriter, ApplSubID)
        ETIWriteUInt8(poWriter, ApplID)
        ETIWriteUInt8(poWriter, LastFragment)
        ETIWritePad(poWriter, 2)
    End Sub

    Protected Sub ReadNRBCHeader(ByVal poReader As BinaryReader)
        SendingTime = ETIReadUTCTimestamp(poReader)
        ApplSubID = ETIReadUInt32(poReader)
        ApplID = ETIReadUInt8(poReader)
        LastFragment = ETIReadUInt8(poReader)
        ETIReadPad(poReader, 2)
    End Sub

    Protected Sub TraceNRBCHeader(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
        XMLUtil.SaveAttribute(poRoot, "ApplSubID", ApplSubID)
        XMLUtil.SaveAttribute(poRoot, "ApplID", ApplID)
        XMLUtil.SaveAttribute(poRoot, "LastFragment", LastFragment)
    End Sub

    ' Response Header Segment
    Protected Sub WriteNRResponseHeaderME(ByVal poWriter As BinaryWriter)
        ' The layout depends on MessageVersion. Version 1 is 40 bytes (four timestamps, sequence
        ' number, last-fragment flag, 3 filler bytes); any other version reads and writes no bytes
        ' at all.
        Select Case MessageVersion
            Case 1
                ETIWriteUTCTimestamp(poWriter, RequestTime)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeIn)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeOut)
                ETIWriteUTCTimestamp(poWriter, SendingTime)
                ETIWriteUInt32(poWriter, MsgSeqNum)
                ETIWriteUInt8(poWriter, LastFragment)
                ETIWritePad(poWriter, 3)
            ' Version 2 inserts RequestOut and ResponseIn timestamps, growing the block to 56
            ' bytes; the reader below must use the same version to stay in step.
            Case 2
                ETIWriteUTCTimestamp(poWriter, RequestTime)
                ETIWriteUTCTimestamp(poWriter, RequestOut)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeIn)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeOut)
                ETIWriteUTCTimestamp(poWriter, ResponseIn)
                ETIWriteUTCTimestamp(poWriter, SendingTime)
                ETIWriteUInt32(poWriter, MsgSeqNum)
                ETIWriteUInt8(poWriter, LastFragment)
                ETIWritePad(poWriter, 3)
        End Select
    End Sub

    Protected Sub ReadNRResponseHeaderME(ByVal poReader As BinaryReader)
        Select Case MessageVersion
            Case 1
                RequestTime = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
                SendingTime = ETIReadUTCTimestamp(poReader)
                MsgSeqNum = ETIReadUInt32(poReader)
                LastFragment = ETIReadUInt8(poReader)
                ETIReadPad(poReader, 3)
            Case 2
                RequestTime = ETIReadUTCTimestamp(poReader)
                RequestOut = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
                ResponseIn = ETIReadUTCTimestamp(poReader)
                SendingTime = ETIReadUTCTimestamp(poReader)
                MsgSeqNum = ETIReadUInt32(poReader)
                LastFragment = ETIReadUInt8(poReader)
                ETIReadPad(poReader, 3)
        End Select
    End Sub

    ''' <summary>
    ''' Emits every timestamp attribute regardless of version; under version 1 RequestOut and
    ''' ResponseIn are never read from the stream, so their values come from elsewhere.
    ''' </summary>
    Protected Sub TraceNRResponseHeaderME(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "RequestTime", RequestTime)
        XMLUtil.SaveAttribute(poRoot, "RequestOut", RequestOut)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeIn", TrdRegTSTimeIn)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", TrdRegTSTimeOut)
        XMLUtil.SaveAttribute(poRoot, "ResponseIn", ResponseIn)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
        XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", MsgSeqNum)
        XMLUtil.SaveAttribute(poRoot, "LastFragment", LastFragment)
    End Sub

    ' Response Header Segment
    Protected Sub WriteResponseHeaderME(ByVal poWriter As BinaryWriter)
        ' Unlike the NR variant, this block carries partition, ApplID and the 16-byte message ID
        ' and has no trailing filler. That makes it 56 bytes in version 1 and 72 bytes in version
        ' 2.
        Select Case MessageVersion
            Case 1
                ETIWriteUTCTimestamp(poWriter, RequestTime)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeIn)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeOut)
                ETIWriteUTCTimestamp(poWriter, SendingTime)
                ETIWriteUInt32(poWriter, MsgSeqNum)
                ETIWriteUInt16(poWriter, PartitionID)
                ETIWriteUInt8(poWriter, ApplID)
                ETIWriteData(poWriter, ApplMsgID, 16)
                ETIWriteUInt8(poWriter, LastFragment)
            Case 2
                ETIWriteUTCTimestamp(poWriter, RequestTime)
                ETIWriteUTCTimestamp(poWriter, RequestOut)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeIn)
                ETIWriteUTCTimestamp(poWriter, TrdRegTSTimeOut)
                ETIWriteUTCTimestamp(poWriter, ResponseIn)
                ETIWriteUTCTimestamp(poWriter, SendingTime)
                ETIWriteUInt32(poWriter, MsgSeqNum)
                ETIWriteUInt16(poWriter, PartitionID)
                ETIWriteUInt8(poWriter, ApplID)
                ETIWriteData(poWriter, ApplMsgID, 16)
                ETIWriteUInt8(poWriter, LastFragment)
        End Select
    End Sub

    ''' <summary>
    ''' Must read the fields in exactly the order WriteResponseHeaderME writes them for the same
    ''' MessageVersion; other versions consume nothing.
    ''' </summary>
    Protected Sub ReadResponseHeaderME(ByVal poReader As BinaryReader)
        Select Case MessageVersion
            Case 1
                RequestTime = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
                SendingTime = ETIReadUTCTimestamp(poReader)
                MsgSeqNum = ETIReadUInt32(poReader)
                PartitionID = ETIReadUInt16(poReader)
                ApplID = ETIReadUInt8(poReader)
                ApplMsgID = ETIReadData(poReader, 16)
                LastFragment = ETIReadUInt8(poReader)
            Case 2
                RequestTime = ETIReadUTCTimestamp(poReader)
                RequestOut = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeIn = ETIReadUTCTimestamp(poReader)
                TrdRegTSTimeOut = ETIReadUTCTimestamp(poReader)
                ResponseIn = ETIReadUTCTimestamp(poReader)
                SendingTime = ETIReadUTCTimestamp(poReader)
                MsgSeqNum = ETIReadUInt32(poReader)
                PartitionID = ETIReadUInt16(poReader)
                ApplID = ETIReadUInt8(poReader)
                ApplMsgID = ETIReadData(poReader, 16)
                LastFragment = ETIReadUInt8(poReader)
        End Select
    End Sub

    ''' <summary>
    ''' Includes ApplMsgID and PartitionID in addition to the NR trace fields, matching what
    ''' ReadResponseHeaderME fills in.
    ''' </summary>
    Protected Sub TraceResponseHeaderME(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "RequestTime", RequestTime)
        XMLUtil.SaveAttribute(poRoot, "RequestOut", RequestOut)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeIn", TrdRegTSTimeIn)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", TrdRegTSTimeOut)
        XMLUtil.SaveAttribute(poRoot, "ResponseIn", ResponseIn)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
        XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", MsgSeqNum)
        XMLUtil.SaveAttribute(poRoot, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(poRoot, "ApplID", ApplID)
        XMLUtil.SaveAttribute(poRoot, "ApplMsgID", ApplMsgID)
        XMLUtil.SaveAttribute(poRoot, "LastFragment", LastFragment)
    End Sub
#End Region

End Class
