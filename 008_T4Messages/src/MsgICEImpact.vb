' Converts ICE Impact market and request messages between public fields, fixed-offset binary
' payloads and XML. Each class writes its fields in order through a BinaryWriter in
' BuildMessageBytes and reads them back in ParseMessageBytes at hard-coded byte offsets, so the
' write order, each field's width and the offsets must always change together. Every
' InitMessageData calls BaseInitMessageData first. Market-scoped classes share MarketID and
' MsgSequenceNumber through MsgICEImpactMarketMessage, while the request classes encode a
' RequestSeqID they inherit. The snapshot and snapshot order classes choose between two layouts by
' MessageVersion, and each BuildMessageXML returns one element named after the MessageType with
' one attribute per field.
Imports T4.Network.Serialization

#Region "ICE Impact Messages"
''' <summary>
''' Per-market index price record in a 60-byte layout: MarketID at 0, Price at 4, ShortName in a
''' 30-character field at 12, PublishedDateTime at 42 and ValuationDate in a 10-character field at
''' 50.
''' </summary>
Public Class MsgICEImpactMarkerIndexPrices
    Inherits MsgICEImpactMarketMessage

    Public Price As Long
    Public ShortName As String
    Public PublishedDateTime As Long
    Public ValuationDate As String

    ''' <summary>
    ''' The parameterless constructor is for building an outgoing message; the second hands a
    ''' received version and payload to the base, with the same type and category.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarkerIndexPrices, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarkerIndexPrices, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Base fields are reset first, then both strings are set so that BuildMessageBytes and
    ''' BuildMessageXML get empty text instead of Nothing when a caller never assigns them.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        '' ShortName and ValuationDate are string and hence can be initial null
        ShortName = String.Empty
        ValuationDate = String.Empty
    End Sub

    ''' <summary>
    ''' The offsets in ParseMessageBytes show the encoded widths: 4 bytes per Integer, 8 per Long, 2
    ''' per Short, 1 per Boolean, and the given width for each string. For example, 12 + 30 puts
    ''' PublishedDateTime at 42.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)
        EncodeIntegerValue(MarketID, bw)
        EncodeLongValue(Price, bw)
        EncodeStringValue(ShortName, 30, bw)
        EncodeLongValue(PublishedDateTime, bw)
        EncodeStringValue(ValuationDate, 10, bw)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Offsets are absolute positions in pbData, so inserting or widening a field in
    ''' BuildMessageBytes means shifting every later offset here to match.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        MarketID = DecodeIntegerValue(pbData, 0)
        Price = DecodeLongValue(pbData, 4)
        ShortName = DecodeStringValue(pbData, 12, 30)
        PublishedDateTime = DecodeLongValue(pbData, 42)
        ValuationDate = DecodeStringValue(pbData, 50, 10)
    End Sub

    ''' <summary>
    ''' Creates a standalone element named after the MessageType value and returns only that
    ''' element's OuterXml, with no XML declaration; the XmlDocument is discarded afterwards.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        XMLUtil.SaveAttribute(objMsgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(objMsgNode, "Price", Price)
        XMLUtil.SaveAttribute(objMsgNode, "ShortName", ShortName)
        XMLUtil.SaveAttribute(objMsgNode, "PublishedDateTime", PublishedDateTime)
        XMLUtil.SaveAttribute(objMsgNode, "ValuationDate", ValuationDate)

        Return objMsgNode.OuterXml
    End Function
End Class


''' <summary>
''' Request that names markets by an ID list. Its 707-byte layout has RequestSeqID at 0, the
''' comma-joined IDs in a 700-character field at 4, MarketDepth at 704 and GetOptionMessages at 706.
''' </summary>
Public Class MsgICEImpactMarketDataByMarketID
    Inherits MsgICEImpactRequestMessageBase

    ''' <summary>
    ''' Each entry must be a String, because both BuildMessageBytes and BuildMessageXML cast the
    ''' entries to String.
    ''' </summary>
    Public MarketIDs As ArrayList
    Public MarketDepth As Short
    Public GetOptionMessages As Boolean

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketDataByMarketID, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketDataByMarketID, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' Starting with an empty list lets BuildMessageBytes join it without a null check; an
        ' empty list joins to an empty string.
        MarketIDs = New ArrayList
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        EncodeIntegerValue(RequestSeqID, bw)

        ' ArrayList.ToArray with the String type throws InvalidCastException if any entry is not a
        ' String, such as a boxed Integer. The IDs "101" and "205" join to "101,205".
        Dim strMarket As String = String.Join(",", DirectCast(MarketIDs.ToArray(GetType(String)), String()))

        ' All the IDs share this one 700-character field, so it is the combined length of the IDs
        ' plus their commas that counts against that width. For example, 100 seven-digit IDs come
        ' to 799 characters.
        EncodeStringValue(strMarket, 700, bw)
        EncodeShortValue(MarketDepth, bw)
        EncodeBooleanValue(GetOptionMessages, bw)

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' A fresh list replaces whatever list the field held, so any outside reference to the old
        ' MarketIDs does not see the parsed values.
        MarketIDs = New ArrayList
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        Dim strMarket As String = DecodeStringValue(pbData, 4, 700)

        'Split the comma separated data into individual entries in the array.
        MarketIDs.Clear()
        ' Split gives one entry per comma-separated ID. A decoded empty string yields a single
        ' empty entry rather than an empty list, so an empty request comes back as one blank ID.
        MarketIDs.AddRange(strMarket.Split(","c))
        MarketDepth = DecodeShortValue(pbData, 704)
        GetOptionMessages = DecodeBooleanValue(pbData, 706)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        XMLUtil.SaveAttribute(objMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketDepth", MarketDepth.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "GetOptionMessages", GetOptionMessages.ToString)

        ' Each ID becomes a MarketID child element carrying an id attribute. The For Each
        ' conversion to String fails on non-string entries, just as the byte encoding does.
        For Each marketid As String In MarketIDs
            Dim objChildNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, "MarketID", "")
            objMsgNode.AppendChild(objChildNode)

            XMLUtil.SaveAttribute(objChildNode, "id", marketid)
        Next

        Return objMsgNode.OuterXml
    End Function
End Class

''' <summary>
''' Request that selects markets by type instead of by ID. Its 9-byte layout has RequestSeqID at 0,
''' MarketTypeID at 4, MarketDepth at 6 and GetOptionMessages at 8.
''' </summary>
Public Class MsgICEImpactMarketDataByMarketType
    Inherits MsgICEImpactRequestMessageBase

    Public MarketTypeID As Short
    Public MarketDepth As Short
    Public GetOptionMessages As Boolean

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketDataByMarketType, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketDataByMarketType, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only the base reset runs; the three request fields keep their .NET defaults of 0 and False
    ''' until assigned or parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        EncodeIntegerValue(RequestSeqID, bw)
        EncodeShortValue(MarketTypeID, bw)
        EncodeShortValue(MarketDepth, bw)
        EncodeBooleanValue(GetOptionMessages, bw)

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        RequestSeqID = DecodeIntegerValue(pbData, 0)
        MarketTypeID = DecodeShortValue(pbData, 4)
        MarketDepth = DecodeShortValue(pbData, 6)
        GetOptionMessages = DecodeBooleanValue(pbData, 8)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        XMLUtil.SaveAttribute(objMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketTypeID", MarketTypeID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketDepth", MarketDepth.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "GetOptionMessages", GetOptionMessages.ToString)
        Return objMsgNode.OuterXml
    End Function
End Class


''' <summary>
''' Market event notice in 13 bytes: MarketID at 0, a one-character EventType at 4 and DateTime at
''' 5.
''' </summary>
Public Class MsgICEImpactMarketEvent
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' InitMessageData gives EventType no default, so it stays Nothing until it is assigned or
    ''' parsed.
    ''' </summary>
    Public EventType As String
    ''' <summary>
    ''' Inside this class the name DateTime refers to this Long field, so code here that needs the
    ''' System.DateTime type has to use its full name.
    ''' </summary>
    Public DateTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketEvent, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketEvent, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        EncodeIntegerValue(MarketID, bw)
        EncodeStringValue(EventType, 1, bw)
        EncodeLongValue(DateTime, bw)

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)
        EventType = DecodeStringValue(pbData, 4, 1)
        ' DateTime starts at 5 because the layout is packed: the one-byte EventType field at 4 is
        ' followed directly by the 8-byte value.
        DateTime = DecodeLongValue(pbData, 5)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)


        XMLUtil.SaveAttribute(objMsgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(objMsgNode, "EventType", EventType)
        XMLUtil.SaveAttribute(objMsgNode, "DateTime", DateTime)

        Return objMsgNode.OuterXml
    End Function
End Class

''' <summary>
''' Shared base for market-scoped messages. It adds MarketID and MsgSequenceNumber and resets both
''' in BaseInitMessageData, which every subclass here calls at the start of its InitMessageData.
''' </summary>
Public MustInherit Class MsgICEImpactMarketMessage
    Inherits MsgICEImpactMessageBase


    Public MarketID As Integer
    ''' <summary>
    ''' No byte layout or XML output in this file writes MsgSequenceNumber.
    ''' </summary>
    Public MsgSequenceNumber As Integer

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The inherited reset runs first, then MarketID becomes 0 and MsgSequenceNumber becomes -1.
    ''' </summary>
    Protected Overrides Sub BaseInitMessageData()
        MyBase.BaseInitMessageData()

        MarketID = 0
        MsgSequenceNumber = -1
    End Sub
End Class


''' <summary>
''' Market summary snapshot in the Depth category with two layouts chosen by MessageVersion. Version
''' 1 starts with RequestSeqID and ends at byte 103. Version 2 drops RequestSeqID, starts with
''' MarketID and appends four fields, reaching 116 bytes.
''' </summary>
Public Class MsgICEImpactMarketSnapshot
    Inherits MsgICEImpactMarketMessage


    ''' <summary>
    ''' Only the version 1 layout carries RequestSeqID, so a version 2 parse never sets it.
    ''' </summary>
    Public RequestSeqID As Integer
    Public MarketType As Short
    Public TradingStatus As String
    Public Volume As Integer
    Public BlockVolume As Integer
    Public EFSVolume As Integer
    Public EFPVolume As Integer
    Public OpenInterest As Integer
    Public OpeningPrice As Long
    Public SettlementPrice As Long
    Public High As Long
    Public Low As Long
    Public VWAP As Long
    Public NumOfOrderEntries As Integer
    Public LastTradePrice As Long
    Public LastTradeQuantity As Integer
    Public LastTradeDateTime As Long
    Public SettlementPriceDateTime As Long

    ' Members added for Version 2
    Public LastMessageSequenceID As Integer
    ''' <summary>
    ''' Like LastMessageSequenceID, these fields exist only in version 2 and are not set when a
    ''' version 1 payload is parsed. OpenInterestDate takes a 10-character field and
    ''' IsSettlePriceOfficial a single character.
    ''' </summary>
    Public ReservedField1 As Short
    Public OpenInterestDate As String
    Public IsSettlePriceOfficial As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketSnapshot, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketSnapshot, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' The value is -1 rather than the default 0. Version 2 payloads have no RequestSeqID, so
        ' only a version 1 parse or the caller replaces it.
        RequestSeqID = -1
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        ' Only versions 1 and 2 write anything. With no Case Else, any other MessageVersion gives
        ' an empty byte array.
        Select Case MessageVersion
            Case = 1
                EncodeIntegerValue(RequestSeqID, bw)
                EncodeShortValue(MarketType, bw)
                EncodeIntegerValue(MarketID, bw)
                EncodeStringValue(TradingStatus, 1, bw)
                EncodeIntegerValue(Volume, bw)
                EncodeIntegerValue(BlockVolume, bw)
                EncodeIntegerValue(EFSVolume, bw)
                EncodeIntegerValue(EFPVolume, bw)
                EncodeIntegerValue(OpenInterest, bw)
                EncodeLongValue(OpeningPrice, bw)
                EncodeLongValue(SettlementPrice, bw)
                EncodeLongValue(High, bw)
                EncodeLongValue(Low, bw)
                EncodeLongValue(VWAP, bw)
                EncodeIntegerValue(NumOfOrderEntries, bw)

                EncodeLongValue(LastTradePrice, bw)
                EncodeIntegerValue(LastTradeQuantity, bw)
                EncodeLongValue(LastTradeDateTime, bw)

                EncodeLongValue(SettlementPriceDateTime, bw)
            ' Version 2 order is MarketID, then MarketType, then the version 1 body from
            ' TradingStatus through SettlementPriceDateTime, followed by the four version 2
            ' fields.
            Case = 2
                EncodeIntegerValue(MarketID, bw)
                EncodeShortValue(MarketType, bw)
                EncodeStringValue(TradingStatus, 1, bw)
                EncodeIntegerValue(Volume, bw)
                EncodeIntegerValue(BlockVolume, bw)
                EncodeIntegerValue(EFSVolume, bw)
                EncodeIntegerValue(EFPVolume, bw)
                EncodeIntegerValue(OpenInterest, bw)
                EncodeLongValue(OpeningPrice, bw)
                EncodeLongValue(SettlementPrice, bw)
                EncodeLongValue(High, bw)
                EncodeLongValue(Low, bw)
                EncodeLongValue(VWAP, bw)
                EncodeIntegerValue(NumOfOrderEntries, bw)
                EncodeLongValue(LastTradePrice, bw)
                EncodeIntegerValue(LastTradeQuantity, bw)
                EncodeLongValue(LastTradeDateTime, bw)
                EncodeLongValue(SettlementPriceDateTime, bw)
                EncodeIntegerValue(LastMessageSequenceID, bw)
                EncodeShortValue(ReservedField1, bw)
                EncodeStringValue(OpenInterestDate, 10, bw)
                EncodeStringValue(IsSettlePriceOfficial, 1, bw)
        End Select
        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Each case must mirror BuildMessageBytes for the same version. An unknown version leaves
        ' every field as it was.
        Select Case MessageVersion
            Case = 1
                RequestSeqID = DecodeIntegerValue(pbData, 0)
                MarketType = DecodeShortValue(pbData, 4)
                MarketID = DecodeIntegerValue(pbData, 6)
                ' Traced offsets: 4-byte integers at 0 and 6 with the 2-byte MarketType between
                ' them put the one-character TradingStatus at 10 and Volume at 11.
                TradingStatus = DecodeStringValue(pbData, 10, 1)
                Volume = DecodeIntegerValue(pbData, 11)
                BlockVolume = DecodeIntegerValue(pbData, 15)
                EFSVolume = DecodeIntegerValue(pbData, 19)
                EFPVolume = DecodeIntegerValue(pbData, 23)
                OpenInterest = DecodeIntegerValue(pbData, 27)
                OpeningPrice = DecodeLongValue(pbData, 31)
                SettlementPrice = DecodeLongValue(pbData, 39)
                High = DecodeLongValue(pbData, 47)
                Low = DecodeLongValue(pbData, 55)
                VWAP = DecodeLongValue(pbData, 63)
                NumOfOrderEntries = DecodeIntegerValue(pbData, 71)
                LastTradePrice = DecodeLongValue(pbData, 75)
                LastTradeQuantity = DecodeIntegerValue(pbData, 83)
                LastTradeDateTime = DecodeLongValue(pbData, 87)
                SettlementPriceDateTime = DecodeLongValue(pbData, 95)
            Case = 2
                ' Version 2 has no leading 4-byte RequestSeqID and swaps MarketID and MarketType,
                ' so every shared field from TradingStatus onward sits 4 bytes earlier. For
                ' example, Volume is at 7 instead of 11, and SettlementPriceDateTime at 91 instead
                ' of 95.
                MarketID = DecodeIntegerValue(pbData, 0)
                MarketType = DecodeShortValue(pbData, 4)
                TradingStatus = DecodeStringValue(pbData, 6, 1)
                Volume = DecodeIntegerValue(pbData, 7)
                BlockVolume = DecodeIntegerValue(pbData, 11)
                EFSVolume = DecodeIntegerValue(pbData, 15)
                EFPVolume = DecodeIntegerValue(pbData, 19)
                OpenInterest = DecodeIntegerValue(pbData, 23)
                OpeningPrice = DecodeLongValue(pbData, 27)
                SettlementPrice = DecodeLongValue(pbData, 35)
                High = DecodeLongValue(pbData, 43)
                Low = DecodeLongValue(pbData, 51)
                VWAP = DecodeLongValue(pbData, 59)
                NumOfOrderEntries = DecodeIntegerValue(pbData, 67)
                LastTradePrice = DecodeLongValue(pbData, 71)
                LastTradeQuantity = DecodeIntegerValue(pbData, 79)
                LastTradeDateTime = DecodeLongValue(pbData, 83)
                SettlementPriceDateTime = DecodeLongValue(pbData, 91)
                LastMessageSequenceID = DecodeIntegerValue(pbData, 99)
                ' The fields after LastMessageSequenceID, which ends at byte 103, are read inside
                ' Try so that a version 2 payload that stops there still parses. If reading them
                ' throws, ReservedField1 becomes 0 and OpenInterestDate empty, while
                ' IsSettlePriceOfficial keeps the value it already held.
                Try
                    ReservedField1 = DecodeShortValue(pbData, 103)
                    OpenInterestDate = DecodeStringValue(pbData, 105, 10)
                    IsSettlePriceOfficial = DecodeStringValue(pbData, 115, 1)
                Catch ex As Exception
                    ReservedField1 = 0
                    OpenInterestDate = ""
                End Try
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        ' Every field is written whatever the MessageVersion, so fields that the current version
        ' does not carry appear with whatever value they hold.
        XMLUtil.SaveAttribute(objMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketType", MarketType.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "TradingStatus", TradingStatus)
        XMLUtil.SaveAttribute(objMsgNode, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "BlockVolume", BlockVolume.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "EFSVolume", EFSVolume.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "EFPVolume", EFPVolume.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OpenInterest", OpenInterest.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OpeningPrice", OpeningPrice.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "SettlementPrice", SettlementPrice.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "High", High.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "Low", Low.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "VWAP", VWAP.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "NumOfOrderEntries", NumOfOrderEntries.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "LastTradePrice", LastTradePrice.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "LastTradeQuantity", LastTradeQuantity.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "LastTradeDateTime", LastTradeDateTime.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "SettlementPriceDateTime", SettlementPriceDateTime.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "LastMessageSequenceID", LastMessageSequenceID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "ReservedField1", ReservedField1.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OpenInterestDate", OpenInterestDate)
        XMLUtil.SaveAttribute(objMsgNode, "IsSettlePriceOfficial", IsSettlePriceOfficial)

        Return objMsgNode.OuterXml
    End Function

End Class

''' <summary>
''' Option order entry for a depth snapshot, with a single 86-byte layout and no version switch. It
''' derives from MsgICEImpactMessageBase rather than MsgICEImpactMarketMessage, so it declares its
''' own MarketID, and that MarketID is not reset by the market base.
''' </summary>
Public Class MsgICEImpactMarketSnapshotOptionOrder
    Inherits MsgICEImpactMessageBase


    Public RequestSeqID As Integer
    Public MarketType As Short
    Public MarketID As Integer
    Public OrderID As Long
    Public OrderSequenceID As Short
    Public Side As String
    Public Price As Long
    Public Quantity As Integer
    Public IsRFQ As Boolean
    Public OrderEntryDateTime As Long

    ' Members added for optionsdepth
    Public OptionType As String
    ''' <summary>
    ''' These option fields follow OrderEntryDateTime at offsets 42, 43 and 51. OptionType is one
    ''' character, and ContractSymbol is a 35-character field ending at byte 86.
    ''' </summary>
    Public StrikePrice As Long
    Public ContractSymbol As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketSnapshotOptionOrder, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketSnapshotOptionOrder, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        RequestSeqID = -1
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)


        ' Up to Quantity this matches the version 1 snapshot order layout, but it has only one
        ' boolean (IsRFQ), so OrderEntryDateTime lands at 34 rather than 35.
        EncodeIntegerValue(RequestSeqID, bw)
        EncodeShortValue(MarketType, bw)
        EncodeIntegerValue(MarketID, bw)
        EncodeLongValue(OrderID, bw)
        EncodeShortValue(OrderSequenceID, bw)
        EncodeStringValue(Side, 1, bw)
        EncodeLongValue(Price, bw)
        EncodeIntegerValue(Quantity, bw)
        EncodeBooleanValue(IsRFQ, bw)
        EncodeLongValue(OrderEntryDateTime, bw)

        EncodeStringValue(OptionType, 1, bw)
        EncodeLongValue(StrikePrice, bw)
        EncodeStringValue(ContractSymbol, 35, bw)

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        MarketType = DecodeShortValue(pbData, 4)
        MarketID = DecodeIntegerValue(pbData, 6)
        OrderID = DecodeLongValue(pbData, 10)
        OrderSequenceID = DecodeShortValue(pbData, 18)
        Side = DecodeStringValue(pbData, 20, 1)
        Price = DecodeLongValue(pbData, 21)
        Quantity = DecodeIntegerValue(pbData, 29)
        IsRFQ = DecodeBooleanValue(pbData, 33)
        OrderEntryDateTime = DecodeLongValue(pbData, 34)

        OptionType = DecodeStringValue(pbData, 42, 1)
        StrikePrice = DecodeLongValue(pbData, 43)
        ContractSymbol = DecodeStringValue(pbData, 51, 35)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        XMLUtil.SaveAttribute(objMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketType", MarketType.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OrderID", OrderID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OrderSequenceID", OrderSequenceID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "Side", Side)
        XMLUtil.SaveAttribute(objMsgNode, "Price", Price.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "Quantity", Quantity.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "IsRFQ", IsRFQ.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OrderEntryDateTime", OrderEntryDateTime.ToString)

        XMLUtil.SaveAttribute(objMsgNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(objMsgNode, "StrikePrice", StrikePrice.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "ContractSymbol", ContractSymbol)

        Return objMsgNode.OuterXml
    End Function

End Class

''' <summary>
''' Order entry within a market snapshot, with two layouts chosen by MessageVersion. Version 1 is 43
''' bytes and starts with RequestSeqID, MarketType and MarketID. Version 2 is 37 bytes and carries
''' neither RequestSeqID nor MarketType.
''' </summary>
Public Class MsgICEImpactMarketSnapshotOrder
    Inherits MsgICEImpactMarketMessage

    Public RequestSeqID As Integer
    Public MarketType As Short
    Public OrderID As Long
    Public OrderSequenceID As Short
    Public Side As String
    Public Price As Long
    Public Quantity As Integer
    Public IsImplied As Boolean
    Public IsRFQ As Boolean
    Public OrderEntryDateTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketSnapshotOrder, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketSnapshotOrder, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        RequestSeqID = -1
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        ' As in the snapshot class, any MessageVersion other than 1 or 2 writes nothing and
        ' returns an empty array.
        Select Case MessageVersion
            Case = 1
                EncodeIntegerValue(RequestSeqID, bw)
                EncodeShortValue(MarketType, bw)
                EncodeIntegerValue(MarketID, bw)
                EncodeLongValue(OrderID, bw)
                EncodeShortValue(OrderSequenceID, bw)
                EncodeStringValue(Side, 1, bw)
                EncodeLongValue(Price, bw)
                EncodeIntegerValue(Quantity, bw)
                EncodeBooleanValue(IsImplied, bw)
                EncodeBooleanValue(IsRFQ, bw)
                EncodeLongValue(OrderEntryDateTime, bw)
            ' Version 2 starts directly with MarketID. From OrderID on, each field sits 6 bytes
            ' earlier than in version 1 (4 for RequestSeqID plus 2 for MarketType), so OrderID is
            ' at 4 instead of 10.
            Case = 2
                EncodeIntegerValue(MarketID, bw)
                EncodeLongValue(OrderID, bw)
                EncodeShortValue(OrderSequenceID, bw)
                EncodeStringValue(Side, 1, bw)
                EncodeLongValue(Price, bw)
                EncodeIntegerValue(Quantity, bw)
                EncodeBooleanValue(IsImplied, bw)
                EncodeBooleanValue(IsRFQ, bw)
                EncodeLongValue(OrderEntryDateTime, bw)
        End Select
        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' A version 2 parse leaves RequestSeqID and MarketType untouched because their bytes are
        ' absent; an unknown version changes no field.
        Select Case MessageVersion
            Case = 1
                RequestSeqID = DecodeIntegerValue(pbData, 0)
                MarketType = DecodeShortValue(pbData, 4)
                MarketID = DecodeIntegerValue(pbData, 6)
                OrderID = DecodeLongValue(pbData, 10)
                OrderSequenceID = DecodeShortValue(pbData, 18)
                Side = DecodeStringValue(pbData, 20, 1)
                Price = DecodeLongValue(pbData, 21)
                Quantity = DecodeIntegerValue(pbData, 29)
                IsImplied = DecodeBooleanValue(pbData, 33)
                IsRFQ = DecodeBooleanValue(pbData, 34)
                OrderEntryDateTime = DecodeLongValue(pbData, 35)
            Case = 2
                MarketID = DecodeIntegerValue(pbData, 0)
                OrderID = DecodeLongValue(pbData, 4)
                OrderSequenceID = DecodeShortValue(pbData, 12)
                Side = DecodeStringValue(pbData, 14, 1)
                Price = DecodeLongValue(pbData, 15)
                Quantity = DecodeIntegerValue(pbData, 23)
                IsImplied = DecodeBooleanValue(pbData, 27)
                IsRFQ = DecodeBooleanValue(pbData, 28)
                OrderEntryDateTime = DecodeLongValue(pbData, 29)
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        ' RequestSeqID and MarketType are emitted for every version, even though version 2
        ' payloads do not carry them.
        XMLUtil.SaveAttribute(objMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketType", MarketType.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OrderID", OrderID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OrderSequenceID", OrderSequenceID.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "Side", Side)
        XMLUtil.SaveAttribute(objMsgNode, "Price", Price.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "Quantity", Quantity.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "IsImplied", IsImplied.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "IsRFQ", IsRFQ.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "OrderEntryDateTime", OrderEntryDateTime.ToString)

        Return objMsgNode.OuterXml
    End Function

End Class

''' <summary>
''' Trading status change for one market. It has the same 13-byte shape as MsgICEImpactMarketEvent:
''' MarketID at 0, a one-character TradingStatus at 4 and DateTime at 5.
''' </summary>
Public Class MsgICEImpactMarketStateChange
    Inherits MsgICEImpactMarketMessage

    Public TradingStatus As String
    Public DateTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketStateChange, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketStateChange, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' InitMessageData gives TradingStatus no default, so it stays Nothing until it is assigned or
    ''' parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        EncodeIntegerValue(MarketID, bw)
        EncodeStringValue(TradingStatus, 1, bw)
        EncodeLongValue(DateTime, bw)

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)
        TradingStatus = DecodeStringValue(pbData, 4, 1)
        DateTime = DecodeLongValue(pbData, 5)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        XMLUtil.SaveAttribute(objMsgNode, "MarketID", MarketID.ToString)
        ' ToString is called on the TradingStatus field itself, so the field must hold a value
        ' before this runs.
        XMLUtil.SaveAttribute(objMsgNode, "TradingStatus", TradingStatus.ToString)
        XMLUtil.SaveAttribute(objMsgNode, "DateTime", DateTime.ToString)

        Return objMsgNode.OuterXml
    End Function

End Class

''' <summary>
''' Logout request whose entire payload is the 4-byte RequestSeqID it inherits, so both the encoded
''' form and the XML carry only that one value.
''' </summary>
Public Class MsgICEImpactLogoutRequest
    Inherits MsgICEImpactRequestMessageBase
    Public Sub New()
        MyBase.New(MessageType.ICEImpactLogoutRequest, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactLogoutRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        EncodeIntegerValue(RequestSeqID, bw)

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        RequestSeqID = DecodeIntegerValue(pbData, 0)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New Xml.XmlDocument
        Dim objMsgNode As Xml.XmlNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        objXMLDoc.AppendChild(objMsgNode)

        XMLUtil.SaveAttribute(objMsgNode, "RequestSeqID", RequestSeqID.ToString)

        Return objMsgNode.OuterXml
    End Function
End Class

#End Region
