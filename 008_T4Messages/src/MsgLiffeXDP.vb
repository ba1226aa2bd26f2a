' Defines Liffe XDP packet classes. A shared base writes and reads a 16-byte big-endian header.
' Subclasses add request and response packets for heartbeats, refreshes and retransmissions, a
' pass-through packet that keeps its raw bytes, and a tag-based exchange text message. Outgoing
' binary packets write their body from offset 16 first and then seek back to write the header,
' because the header's length field is taken from the stream's length at that moment. Incoming
' packets are read strictly in sequence: header first, then body fields in the order they are
' written.
Imports System.IO
Imports System.Xml
Imports System.Text

''' <summary>
''' Keeps a received packet whole. Only its header is decoded, and only for XML; the full byte array
''' is returned unchanged when the message is built again.
''' </summary>
Public Class MsgLiffeXDPGenericDerivativesMessage
    Inherits MsgLiffeXDPMessageBase

    Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Raw packet bytes from the last parse, header included.
    ''' </summary>
    Private MsgPacket() As Byte

    ' Constructors:
#Region "Constructors"
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPGenericDerivativesMessage, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPGenericDerivativesMessage, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.InitMessageData()

        ' ReDim to -1 leaves a zero-length array, so a message built without parsing yields no
        ' bytes rather than Nothing.
        ReDim MsgPacket(-1)
    End Sub

    ''' <summary>
    ''' Returns the stored packet as it is, so header fields changed after parsing are not written
    ''' back into these bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Fields available in all versions of this message
        Return MsgPacket
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim dataStream As New MemoryStream(pbData, 0, pbData.Length)
        Dim reader As New BinaryReader(dataStream)

        ' Only the 16 header bytes are decoded; the body stays undecoded in MsgPacket.
        ParseHeader(reader)

        reader.Close()

        ' Keeps a reference to the caller's array, not a copy, so later changes to that array show
        ' up in the rebuilt bytes.
        MsgPacket = pbData ' Store all the data.
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        ' Only header fields appear in the XML; the stored body is not rendered.
        HeaderToXML(rootNode)

        Return rootNode.OuterXml
    End Function
#End Region

End Class


''' <summary>
''' Header-only packet: 16 bytes with packet type 2 and no message entries.
''' </summary>
Public Class MsgLiffeXDPHeartbeat
    Inherits MsgLiffeXDPMessageBase

#Region "Constructors"

    ' Constructors:
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPHeartbeat, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.InitMessageData()

        PacketType = 2
        DeliveryFlag = 0
        NumberMsgEntries = 0
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim dataStream As New MemoryStream()
        Dim writer As New BinaryWriter(dataStream)

        ' Fields available in all versions of this message
        dataStream.SetLength(16)
        ' SetLength(16) has to come first. WriteHeader takes the length field from the stream's
        ' current length, so without it the header would report 0 instead of 16.
        WriteHeader(writer)
        Return dataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim dataStream As New MemoryStream(pbData, 0, pbData.Length)
        Dim reader As New BinaryReader(dataStream)

        ' Reads the header only; any bytes after the first 16 are ignored.
        ParseHeader(reader)

        reader.Close()

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        HeaderToXML(rootNode)

        Return rootNode.OuterXml
    End Function
#End Region

End Class

''' <summary>
''' Consists of the header followed by a 20-character SourceID, 36 bytes in all.
''' </summary>
Public Class MsgLiffeXDPHeartbeatResponse
    Inherits MsgLiffeXDPMessageBase


#Region "Version 1"
    Public SourceID As String
#End Region


#Region "Constructors"

    ' Constructors:
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPHeartbeatResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPHeartbeatResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.InitMessageData()
        ' Packet type 24 is the value WriteHeader puts in the second header field.
        PacketType = 24

        SourceID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim dataStream As New MemoryStream()
        Dim writer As New BinaryWriter(dataStream)

        ' Fields available in all versions of this message
        writer.Seek(16, SeekOrigin.Begin)
        ' The body is written first after seeking to 16. MemoryStream fills the skipped gap with
        ' zeros, and WriteHeader later overwrites those bytes.
        EncodeStringValue(SourceID, 20, writer)

        ' The header goes last so that its length field counts the body: 16 + 20 = 36.
        WriteHeader(writer)

        Return dataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim dataStream As New MemoryStream(pbData, 0, pbData.Length)
        Dim reader As New BinaryReader(dataStream)

        ParseHeader(reader)

        ' Reads exactly 20 bytes and cuts the text at the first zero byte.
        SourceID = DecodeStringValue(reader, 20)

        reader.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        HeaderToXML(rootNode)

        ' Version 1 fields:
        XMLUtil.SaveAttribute(rootNode, "SourceID", SourceID)

        Return rootNode.OuterXml
    End Function
#End Region

End Class

''' <summary>
''' Holds the six fields of the 16-byte XDP packet header (2+2+4+4+2+1+1 bytes) and the big-endian
''' helpers that the subclasses use to write and read it.
''' </summary>
Public Class MsgLiffeXDPMessageBase
    Inherits Message

    Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Each request and response subclass sets its own value here in InitMessageData: 2, or 20 to
    ''' 24.
    ''' </summary>
    Public PacketType As Short
    Public PacketSeqNum As Integer
    Public SendTime As Integer
    Public ServiceID As Short
    Public DeliveryFlag As Byte
    Public NumberMsgEntries As Byte


    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory, mciMessageVersion)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' Zeroes every header field except NumberMsgEntries.
    ''' </summary>
    Protected Overridable Sub BaseInitMessageData()
        PacketType = 0
        PacketSeqNum = 0
        SendTime = 0
        ServiceID = 0
        DeliveryFlag = 0
    End Sub

    ''' <summary>
    ''' Must be called after the body is written. It seeks to 0, writes the stream's current length
    ''' as the first field, and then overwrites bytes 0 to 15. For example, a 36-byte refresh
    ''' request gets bytes 00 24 first. CShort throws OverflowException for lengths above 32767.
    ''' </summary>
    Protected Sub WriteHeader(ByVal poWriter As BinaryWriter)
        poWriter.Seek(0, SeekOrigin.Begin)
        EncodeShortValue(CShort(poWriter.BaseStream.Length), poWriter)
        EncodeShortValue(PacketType, poWriter)

        EncodeIntegerValue(PacketSeqNum, poWriter)
        EncodeIntegerValue(SendTime, poWriter)
        EncodeShortValue(ServiceID, poWriter)

        EncodeByteValue(DeliveryFlag, poWriter)
        EncodeByteValue(NumberMsgEntries, poWriter)

    End Sub

    ''' <summary>
    ''' Reads the 16 header bytes in the same order WriteHeader writes them. The length field is
    ''' read only to move past it and is not stored, so after this call the reader sits at the first
    ''' body byte.
    ''' </summary>
    Protected Sub ParseHeader(ByVal poReader As BinaryReader)
        Dim liLength As Short

        liLength = DecodeShortValue(poReader)
        PacketType = DecodeShortValue(poReader)
        PacketSeqNum = DecodeIntegerValue(poReader)
        SendTime = DecodeIntegerValue(poReader)
        ServiceID = DecodeShortValue(poReader)

        DeliveryFlag = DecodeByteValue(poReader)
        NumberMsgEntries = DecodeByteValue(poReader)

    End Sub

    Protected Sub HeaderToXML(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "PacketType", PacketType.ToString)
        XMLUtil.SaveAttribute(poRoot, "PacketSeqNum", PacketSeqNum.ToString)
        XMLUtil.SaveAttribute(poRoot, "SendTime", SendTime.ToString)
        XMLUtil.SaveAttribute(poRoot, "ServiceID", ServiceID.ToString)

        XMLUtil.SaveAttribute(poRoot, "DeliveryFlag", DeliveryFlag.ToString)
        XMLUtil.SaveAttribute(poRoot, "NumberMsgEntries", NumberMsgEntries)

    End Sub

    ''' <summary>
    ''' Writes exactly piLength characters: longer strings are cut and shorter ones are padded with
    ''' zeros, so "AB" at length 4 gives A, B, 0, 0. psValue must not be Nothing, since its Length
    ''' is read. Each Char goes through the writer's encoding, so only ASCII characters are sure to
    ''' take one byte each.
    ''' </summary>
    Protected Sub EncodeStringValue(ByVal psValue As String, ByVal piLength As Int32, ByVal poWriter As BinaryWriter)
        ' Encode character by character except padded space characters will appear as null terminators
        For liIndex As Int32 = 0 To piLength - 1
            If liIndex < psValue.Length Then
                poWriter.Write(psValue.Chars(liIndex))
            Else
                poWriter.Write(Chr(0))
            End If
        Next liIndex
    End Sub

    Protected Sub EncodeByteValue(ByVal piValue As Byte, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    ''' <summary>
    ''' Writes big-endian: on little-endian hosts the value is byte-swapped first, so 36 becomes
    ''' bytes 00 24.
    ''' </summary>
    Protected Sub EncodeShortValue(ByVal piValue As Int16, ByVal poWriter As BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(System.Net.IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    Protected Sub EncodeIntegerValue(ByVal piValue As Int32, ByVal poWriter As BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(System.Net.IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads piLength bytes and returns the ASCII text before the first zero byte, or all of them
    ''' if none is zero. If the stream ends early and no zero byte was found, the count passed to
    ''' GetString exceeds the bytes read and GetString throws.
    ''' </summary>
    Protected Function DecodeStringValue(ByVal poReader As BinaryReader, ByVal piLength As Int32) As String
        Dim lbBytes() As Byte
        Dim liIndex As Int32
        Dim liNullLocation As Int32

        lbBytes = poReader.ReadBytes(piLength)
        liNullLocation = piLength
        For liIndex = 0 To lbBytes.Length - 1
            If lbBytes(liIndex) = 0 Then
                liNullLocation = liIndex
                Exit For
            End If
        Next liIndex
        Return System.Text.Encoding.ASCII.GetString(lbBytes, 0, liNullLocation)
    End Function

    Protected Function DecodeByteValue(ByVal poReader As BinaryReader) As Byte
        Return poReader.ReadByte
    End Function

    ''' <summary>
    ''' Mirrors EncodeShortValue: reads two bytes and swaps them back to host order on little-endian
    ''' machines.
    ''' </summary>
    Protected Function DecodeShortValue(ByVal poReader As BinaryReader) As Int16
        If BitConverter.IsLittleEndian Then
            Return System.Net.IPAddress.NetworkToHostOrder(poReader.ReadInt16)
        Else
            Return poReader.ReadInt16
        End If
    End Function

    Protected Function DecodeIntegerValue(ByVal poReader As BinaryReader) As Int32
        If BitConverter.IsLittleEndian Then
            Return System.Net.IPAddress.NetworkToHostOrder(poReader.ReadInt32)
        Else
            Return poReader.ReadInt32
        End If
    End Function

End Class

''' <summary>
''' Consists of the header plus a 20-character SourceID, 36 bytes, with packet type 22 and one entry
''' declared in the header.
''' </summary>
Public Class MsgLiffeXDPRefreshRequest
    Inherits MsgLiffeXDPMessageBase

    Public SourceID As String

#Region "Constructors"

    ' Constructors:
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPRefreshRequest, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPRefreshRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.InitMessageData()
        PacketType = 22
        NumberMsgEntries = 1

        SourceID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim dataStream As New MemoryStream()
        Dim writer As New BinaryWriter(dataStream)

        ' Fields available in all versions of this message
        writer.Seek(16, SeekOrigin.Begin)
        EncodeStringValue(SourceID, 20, writer)

        ' Written last so the length field reads 36.
        WriteHeader(writer)

        Return dataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim dataStream As New MemoryStream(pbData, 0, pbData.Length)
        Dim reader As New BinaryReader(dataStream)

        ParseHeader(reader)
        SourceID = DecodeStringValue(reader, 20)

        reader.Close()

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        HeaderToXML(rootNode)

        ' Version 1 fields:
        XMLUtil.SaveAttribute(rootNode, "SourceID", SourceID)

        Return rootNode.OuterXml
    End Function
#End Region

End Class

''' <summary>
''' The body after the header is a 4-byte SourceSeqNum, a 20-character SourceID, a one-character
''' Status, one RejectReason byte and 2 filler characters, 44 bytes in all with the header.
''' </summary>
Public Class MsgLiffeXDPRefreshResponse
    Inherits MsgLiffeXDPMessageBase

    Public SourceSeqNum As Integer
    Public SourceID As String
    Public Status As String
    Public RejectReason As Byte
    Public Filler As String

#Region "Constructors"

    ' Constructors:
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPRefreshResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPRefreshResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.InitMessageData()
        PacketType = 23
        NumberMsgEntries = 1

        SourceID = ""
        Status = ""
        RejectReason = 0
        Filler = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim dataStream As New MemoryStream()
        Dim writer As New BinaryWriter(dataStream)

        ' Fields available in all versions of this message
        writer.Seek(16, SeekOrigin.Begin)
        EncodeIntegerValue(SourceSeqNum, writer)
        EncodeStringValue(SourceID, 20, writer)
        EncodeStringValue(Status, 1, writer)
        EncodeByteValue(RejectReason, writer)
        EncodeStringValue(Filler, 2, writer)

        ' Written last so the length field reads 16 + 4 + 20 + 1 + 1 + 2 = 44.
        WriteHeader(writer)

        Return dataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim dataStream As New MemoryStream(pbData, 0, pbData.Length)
        Dim reader As New BinaryReader(dataStream)

        ParseHeader(reader)

        ' Fields are read in exactly the order BuildMessageBytes writes them; reordering either
        ' side shifts every later field.
        SourceSeqNum = DecodeIntegerValue(reader)
        SourceID = DecodeStringValue(reader, 20)
        Status = DecodeStringValue(reader, 1)
        RejectReason = DecodeByteValue(reader)
        Filler = DecodeStringValue(reader, 2)

        reader.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        HeaderToXML(rootNode)

        ' Version 1 fields:
        XMLUtil.SaveAttribute(rootNode, "SourceSeqNum", SourceSeqNum)
        XMLUtil.SaveAttribute(rootNode, "SourceID", SourceID)
        XMLUtil.SaveAttribute(rootNode, "Status", Status)
        XMLUtil.SaveAttribute(rootNode, "RejectReason", RejectReason)
        XMLUtil.SaveAttribute(rootNode, "Filler", Filler, False)

        Return rootNode.OuterXml
    End Function
#End Region

End Class

''' <summary>
''' Carries BeginSeqNum and EndSeqNum as 4-byte big-endian values, then a 20-character SourceID, 44
''' bytes with the header and packet type 20.
''' </summary>
Public Class MsgLiffeXDPRetransmissionRequest
    Inherits MsgLiffeXDPMessageBase

    Public BeginSeqNum As Integer
    Public EndSeqNum As Integer
    Public SourceID As String

#Region "Constructors"

    ' Constructors:
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPRetransmissionRequest, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPRetransmissionRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.InitMessageData()
        PacketType = 20
        NumberMsgEntries = 1


        BeginSeqNum = 0
        EndSeqNum = 0
        SourceID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim dataStream As New MemoryStream()
        Dim writer As New BinaryWriter(dataStream)

        ' Fields available in all versions of this message
        writer.Seek(16, SeekOrigin.Begin)
        EncodeIntegerValue(BeginSeqNum, writer)
        EncodeIntegerValue(EndSeqNum, writer)
        EncodeStringValue(SourceID, 20, writer)

        ' Written last so the length field reads 16 + 4 + 4 + 20 = 44.
        WriteHeader(writer)

        Return dataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim dataStream As New MemoryStream(pbData, 0, pbData.Length)
        Dim reader As New BinaryReader(dataStream)

        ParseHeader(reader)

        BeginSeqNum = DecodeIntegerValue(reader)
        EndSeqNum = DecodeIntegerValue(reader)
        SourceID = DecodeStringValue(reader, 20)

        reader.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        HeaderToXML(rootNode)

        ' Version 1 fields:
        XMLUtil.SaveAttribute(rootNode, "BeginSeqNum", BeginSeqNum)
        XMLUtil.SaveAttribute(rootNode, "EndSeqNum", EndSeqNum)
        XMLUtil.SaveAttribute(rootNode, "SourceID", SourceID)

        Return rootNode.OuterXml
    End Function
#End Region

End Class

''' <summary>
''' Has the same 44-byte layout as MsgLiffeXDPRefreshResponse, with packet type 21 instead of 23.
''' </summary>
Public Class MsgLiffeXDPRetransmissionResponse
    Inherits MsgLiffeXDPMessageBase

    Public SourceSeqNum As Integer
    Public SourceID As String
    Public Status As String
    Public RejectReason As Byte
    Public Filler As String

#Region "Constructors"

    ' Constructors:
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPRetransmissionResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPRetransmissionResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.InitMessageData()
        PacketType = 21
        NumberMsgEntries = 1

        SourceID = ""
        Status = ""
        RejectReason = 0
        Filler = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim dataStream As New MemoryStream()
        Dim writer As New BinaryWriter(dataStream)

        ' Fields available in all versions of this message
        writer.Seek(16, SeekOrigin.Begin)
        EncodeIntegerValue(SourceSeqNum, writer)
        EncodeStringValue(SourceID, 20, writer)
        EncodeStringValue(Status, 1, writer)
        EncodeByteValue(RejectReason, writer)
        EncodeStringValue(Filler, 2, writer)

        WriteHeader(writer)

        Return dataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim dataStream As New MemoryStream(pbData, 0, pbData.Length)
        Dim reader As New BinaryReader(dataStream)

        ParseHeader(reader)

        SourceSeqNum = DecodeIntegerValue(reader)
        SourceID = DecodeStringValue(reader, 20)
        Status = DecodeStringValue(reader, 1)
        RejectReason = DecodeByteValue(reader)
        Filler = DecodeStringValue(reader, 2)

        reader.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        HeaderToXML(rootNode)

        ' Version 1 fields:
        XMLUtil.SaveAttribute(rootNode, "SourceSeqNum", SourceSeqNum)
        XMLUtil.SaveAttribute(rootNode, "SourceID", SourceID)
        XMLUtil.SaveAttribute(rootNode, "Status", Status)
        XMLUtil.SaveAttribute(rootNode, "RejectReason", RejectReason)
        XMLUtil.SaveAttribute(rootNode, "Filler", Filler, False)

        Return rootNode.OuterXml
    End Function
#End Region

End Class

''' <summary>
''' Unlike the binary packets above, builds ASCII text from numbered tags on top of BaseBuildMessage
''' and receives its values one tag at a time through ParseTag.
''' </summary>
Public Class MsgLiffeXDPExchangeMessage
    Inherits MsgLiffeXDPRealTimeBase

    Public SourceTime As String
    Public InfoBlockType As String
    Public InfoBlock As String
    Public ExchangeMessages As List(Of ExchangeMessage)

    ' Constructors:
#Region "Constructors"
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPExchangeMessage, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPExchangeMessage, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub
#End Region

#Region "Overrides"
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        SourceTime = ""
        InfoBlockType = ""
        InfoBlock = ""
        ' Starts with an empty list so that ParseTag can append entries as tag 5 arrives.
        ExchangeMessages = New List(Of ExchangeMessage)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder

        sb.Append(BaseBuildMessage())

        AddTag(sb, "1", SourceTime, False)
        AddTag(sb, "2", InfoBlockType, False)
        AddTag(sb, "3", InfoBlock, False)
        ' Tag 4 carries the entry count. Each entry then follows as tags 5 to 8 in that order,
        ' which is the order ParseTag depends on.
        AddTag(sb, "4", CStr(ExchangeMessages.Count), False)

        For Each loExchangeMessage As ExchangeMessage In ExchangeMessages
            AddTag(sb, "5", loExchangeMessage.ExchangeMsgType, False)
            AddTag(sb, "6", loExchangeMessage.Importance, False)
            AddTag(sb, "7", loExchangeMessage.TextFormat, False)
            AddTag(sb, "8", loExchangeMessage.Text, False)
        Next

        ' Encoding.ASCII turns any non-ASCII character into '?'.
        Return Encoding.ASCII.GetBytes(sb.ToString())
    End Function

    ''' <summary>
    ''' Tag 5 opens a new entry and tags 6 to 8 fill the most recent one. So a tag 6, 7 or 8 that
    ''' arrives before any tag 5 indexes -1 and throws ArgumentOutOfRangeException.
    ''' </summary>
    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)
        Select Case piTag
            Case 1
                SourceTime = psValue
            Case 2
                InfoBlockType = psValue
            Case 3
                InfoBlock = psValue
            ' The count in tag 4 is not used, because entries are counted as each tag 5 arrives.
            Case 4
                ' Nothing to do here.
            Case 5
                ExchangeMessages.Add(New ExchangeMessage)
                ExchangeMessages(ExchangeMessages.Count - 1).ExchangeMsgType = psValue
            Case 6
                ExchangeMessages(ExchangeMessages.Count - 1).Importance = psValue
            Case 7
                ExchangeMessages(ExchangeMessages.Count - 1).TextFormat = psValue
            Case 8
                ExchangeMessages(ExchangeMessages.Count - 1).Text = psValue
            ' Unknown tags are traced only when they carry a value; empty ones are dropped without
            ' a trace.
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPExchangeMessage.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim rootNode As XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        SaveBaseAttributes(rootNode)

        XMLUtil.SaveAttribute(rootNode, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(rootNode, "InfoBlockType", InfoBlockType, False)
        XMLUtil.SaveAttribute(rootNode, "InfoBlock", InfoBlock, False)

        ' Each entry becomes its own child element under the root, in list order.
        For Each loExchangeMessage As ExchangeMessage In ExchangeMessages
            Dim node As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "ExchangeMessage", "")
            rootNode.AppendChild(node)
            XMLUtil.SaveAttribute(node, "ExchangeMsgType", loExchangeMessage.ExchangeMsgType)
            XMLUtil.SaveAttribute(node, "Importance", loExchangeMessage.Importance)
            XMLUtil.SaveAttribute(node, "TextFormat", loExchangeMessage.TextFormat)
            XMLUtil.SaveAttribute(node, "Text", loExchangeMessage.Text)
        Next

        Return rootNode.OuterXml
    End Function

    ''' <summary>
    ''' One entry of the exchange text list; all four values are kept as the raw tag strings.
    ''' </summary>
    Public Class ExchangeMessage
        Public ExchangeMsgType As String
        Public Importance As String
        Public TextFormat As String
        Public Text As String
    End Class
#End Region

End Class
