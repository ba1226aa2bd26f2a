' Defines two market-data messages, a summary and a ticker. Each carries a class key, security ID
' and price type followed by a list of nested entries. Each class encodes its fields with the
' shared MsgCBOECSM helpers in BuildMessageBytes and decodes them in ParseMessageBytes by walking
' a running byte offset. It also renders the fields as XML, with one child element per entry.
' Encoding and decoding must keep the same field order and widths, because the parser moves
' forward by fixed byte counts for every field except the ticker's trade condition.
' InitMessageData resets each field and replaces the entry list.
Imports System.IO

''' <summary>
''' Holds fixed numeric fields plus a list of typed prices. In wire form it is 28 fixed bytes
''' followed by 6 bytes per entry.
''' </summary>
Public Class MsgCBOECSMSummary
    Inherits MsgCBOECSM

#Region "**** Constructors, destructors, and other. ****"

    ''' <summary>
    ''' Format version of this layout, handed to the base constructors alongside the version
    ''' received from the wire.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1

    Public Property ClassKey As Int32
    Public Property SecurityID As Int32
    Public Property PriceType As Int32
    Public Property TradeVolume As Int32
    Public Property OpenInterest As Int32
    Public Property NetChgPrevDay As Decimal
    Public Property UnderlyingPrice As Decimal
    ''' <summary>
    ''' Public field rather than a property. BuildMessageBytes and BuildMessageXML enumerate it, so
    ''' it must not be Nothing when they run; ParseMessageBytes replaces it with a fresh list.
    ''' </summary>
    Public MDEntries As List(Of MDEntry)

    Public Sub New()
        MyBase.New(MessageType.CBOECSMSummary, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Rebuilds a message from received bytes. The base constructor gets the received version, this
    ''' class's own version and the payload.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.CBOECSMSummary, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        PriceType = 0
        TradeVolume = 0
        OpenInterest = 0
        NetChgPrevDay = 0D
        UnderlyingPrice = 0D
        MDEntries = New List(Of MDEntry)
    End Sub

#End Region

#Region "**** MsgCBOECSMSummary Exclusive methods. ****"

    ''' <summary>
    ''' Writes the fields in the exact order ParseMessageBytes reads them: two 32-bit values, a
    ''' one-byte price type, two more 32-bit values, two decimals, a one-byte entry count, then type
    ''' and price per entry.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream As New MemoryStream
        Dim BinWriter As New BinaryWriter(MemStream)

        MsgCBOECSM.EncodeUint32(ClassKey, BinWriter)
        MsgCBOECSM.EncodeUint32(SecurityID, BinWriter)
        MsgCBOECSM.EncodeUint8(PriceType, BinWriter)
        MsgCBOECSM.EncodeUint32(TradeVolume, BinWriter)
        MsgCBOECSM.EncodeUint32(OpenInterest, BinWriter)
        MsgCBOECSM.EncodeDecimal(NetChgPrevDay, BinWriter)
        MsgCBOECSM.EncodeDecimal(UnderlyingPrice, BinWriter)
        ' The receiver reads this count from a single byte, so the list should hold no more than
        ' 255 entries.
        MsgCBOECSM.EncodeUint8(MDEntries.Count, BinWriter)
        For Each Entry As MDEntry In MDEntries
            MsgCBOECSM.EncodeSBString(Entry.MDEntryType, BinWriter)
            MsgCBOECSM.EncodeDecimal(Entry.MDEntryPx, BinWriter)
        Next

        Return MemStream.ToArray()
    End Function

    ''' <summary>
    ''' Walks pbData with a manual offset, and each Pos increment must equal the width the matching
    ''' Encode call wrote. For example, with two entries the fixed part ends at offset 28 and each
    ''' entry takes 1 + 5 bytes, so the payload is 40 bytes. A shorter array throws when an index
    ''' runs past its end.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim Pos As Int32 = 0

        ' Convert.ToInt32 throws OverflowException if the decoded value exceeds Int32.MaxValue.
        ClassKey = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, Pos))
        Pos += 4
        SecurityID = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, Pos))
        Pos += 4
        PriceType = Convert.ToInt32(pbData(Pos))
        Pos += 1
        TradeVolume = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, Pos))
        Pos += 4
        OpenInterest = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, Pos))
        Pos += 4
        NetChgPrevDay = MsgCBOECSM.DecodeDecimal(pbData, Pos)
        ' Decimals take five bytes on the wire, matching every other DecodeDecimal step in this
        ' file.
        Pos += 5
        UnderlyingPrice = MsgCBOECSM.DecodeDecimal(pbData, Pos)
        Pos += 5
        Dim EntryCount As Int32 = Convert.ToInt32(pbData(Pos))
        Pos += 1
        MDEntries = New List(Of MDEntry)
        For i As Int32 = 0 To EntryCount - 1
            ' The entry type is taken as exactly one ASCII character.
            Dim EntryType As String = System.Text.Encoding.ASCII.GetString(pbData, Pos, 1)
            Pos += 1
            Dim EntryPx As Decimal = MsgCBOECSM.DecodeDecimal(pbData, Pos)
            Pos += 5
            MDEntries.Add(New MDEntry(EntryType, EntryPx))
        Next
    End Sub

    ''' <summary>
    ''' Produces a root element named after the message type, with scalar attributes and one MDEntry
    ''' child per entry. The price attribute is named MDEntryPrice, not MDEntryPx.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim XmlNode As System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        XmlDoc.AppendChild(XmlNode)
        XMLUtil.SaveAttribute(XmlNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(XmlNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(XmlNode, "PriceType", PriceType)
        XMLUtil.SaveAttribute(XmlNode, "TradeVolume", TradeVolume)
        XMLUtil.SaveAttribute(XmlNode, "OpenInterest", OpenInterest)
        XMLUtil.SaveAttribute(XmlNode, "NetChgPrevDay", NetChgPrevDay)
        XMLUtil.SaveAttribute(XmlNode, "UnderlyingPrice", UnderlyingPrice)
        For Each Entry As MDEntry In MDEntries
            Dim N As System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element, "MDEntry", "")
            XmlNode.AppendChild(N)
            XMLUtil.SaveAttribute(N, "MDEntryType", Entry.MDEntryType)
            XMLUtil.SaveAttribute(N, "MDEntryPrice", Entry.MDEntryPx)
        Next
        Return XmlNode.OuterXml()
    End Function

#End Region

    ''' <summary>
    ''' Pairs a one-character type code with a price; its only constructor takes both.
    ''' </summary>
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal

        Public Sub New(psMDEntryType As String, pdMDEntryPx As Decimal)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
        End Sub
    End Class

End Class

''' <summary>
''' Shares the summary message's header but has no volume or price fields. Each entry adds a size
''' and a variable-length trade condition, so entries are not a fixed width.
''' </summary>
Public Class MsgCBOECSMTicker
    Inherits MsgCBOECSM

#Region "**** Constructors, destructors, and other. ****"

    Private Const mciMessageVersion As Int16 = 1

    Public Property ClassKey As Int32
    Public Property SecurityID As Int32
    Public Property PriceType As Int32
    Public MDEntries As List(Of MDEntry)

    Public Sub New()
        MyBase.New(MessageType.CBOECSMTicker, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.CBOECSMTicker, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        PriceType = 0
        MDEntries = New List(Of MDEntry)
    End Sub

#End Region

#Region "**** MsgCBOECSMTicker Exclusive methods. ****"

    ''' <summary>
    ''' Entry layout is a one-character type, a five-byte decimal, a 32-bit size, then the condition
    ''' string, matching ParseMessageBytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream As New MemoryStream
        Dim BinWriter As New BinaryWriter(MemStream)

        MsgCBOECSM.EncodeUint32(ClassKey, BinWriter)
        MsgCBOECSM.EncodeUint32(SecurityID, BinWriter)
        MsgCBOECSM.EncodeUint8(PriceType, BinWriter)
        MsgCBOECSM.EncodeUint8(MDEntries.Count, BinWriter)
        For Each Entry As MDEntry In MDEntries
            MsgCBOECSM.EncodeSBString(Entry.MDEntryType, BinWriter)
            MsgCBOECSM.EncodeDecimal(Entry.MDEntryPx, BinWriter)
            MsgCBOECSM.EncodeUint32(Entry.MDEntrySize, BinWriter)
            MsgCBOECSM.EncodeString(Entry.TradeCondition, BinWriter)
        Next

        Return MemStream.ToArray()
    End Function

    ''' <summary>
    ''' The fixed header is 10 bytes (4 + 4 + 1 + 1). Each entry is 11 bytes plus its condition
    ''' length, so a two-character condition makes the entry 1 + 5 + 4 + 1 + 2 = 13 bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim Pos As Int32 = 0

        ClassKey = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, Pos))
        Pos += 4
        SecurityID = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, Pos))
        Pos += 4
        PriceType = Convert.ToInt32(pbData(Pos))
        Pos += 1
        Dim EntryCount As Int32 = Convert.ToInt32(pbData(Pos))
        Pos += 1
        MDEntries = New List(Of MDEntry)
        For i As Int32 = 0 To EntryCount - 1
            Dim EntryType As String = System.Text.Encoding.ASCII.GetString(pbData, Pos, 1)
            Pos += 1
            Dim EntryPx As Decimal = MsgCBOECSM.DecodeDecimal(pbData, Pos)
            Pos += 5
            Dim EntrySize As Int32 = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, Pos))
            Pos += 4
            ' The condition is a one-byte length followed by that many ASCII bytes, read starting
            ' at Pos + 1.
            Dim Condition As String = System.Text.Encoding.ASCII.GetString(pbData, Pos + 1, pbData(Pos))
            ' Reads the length byte again before moving, so Pos skips the length byte plus the
            ' text; an empty condition advances Pos by one.
            Pos += pbData(Pos) + 1
            MDEntries.Add(New MDEntry(EntryType, EntryPx, EntrySize, Condition))
        Next
    End Sub

    ''' <summary>
    ''' Renders each entry, including its size and trade condition, as an MDEntry child of the root.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim XmlNode As System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        XmlDoc.AppendChild(XmlNode)
        XMLUtil.SaveAttribute(XmlNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(XmlNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(XmlNode, "PriceType", PriceType)
        For Each Entry As MDEntry In MDEntries
            Dim N As System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element, "MDEntry", "")
            XmlNode.AppendChild(N)
            XMLUtil.SaveAttribute(N, "MDEntryType", Entry.MDEntryType)
            XMLUtil.SaveAttribute(N, "MDEntryPrice", Entry.MDEntryPx)
            XMLUtil.SaveAttribute(N, "MDEntrySize", Entry.MDEntrySize)
            XMLUtil.SaveAttribute(N, "TradeCondition", Entry.TradeCondition)
        Next
        Return XmlNode.OuterXml()
    End Function

#End Region

    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Int32
        Public Property TradeCondition As String

        Public Sub New(psMDEntryType As String, pdMDEntryPx As Decimal, piMDEntrySize As Int32, psTradeCondition As String)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
            MDEntrySize = piMDEntrySize
            TradeCondition = psTradeCondition
        End Sub
    End Class

End Class
