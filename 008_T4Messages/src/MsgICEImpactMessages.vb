' Defines one class per message kind. Each holds public fields plus three overrides:
' BuildMessageBytes writes the fields in a fixed order through the base Encode helpers, and
' ParseMessageBytes reads them back from hard-coded byte offsets. BuildMessageXML renders the same
' fields as attributes of one element named after the message type. Each parser offset is the
' running sum of the widths written before it (Int32 4, Int64 8, Int16 2, Byte and Boolean 1, text
' its declared width), so adding, resizing or reordering a field means changing both byte methods
' together. The parameterless constructor serves messages being built and the (version, bytes)
' constructor serves received ones.
#Region " Imports "

Imports System
Imports System.Xml
Imports System.IO

#End Region

''' <summary>
''' Declares its own MarketID because it derives directly from MsgICEImpactMessageBase. Its payload
''' is a fixed 88 bytes.
''' </summary>
Public Class MsgICEImpactAddModifyOptionOrder
    Inherits MsgICEImpactMessageBase

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactAddModifyOptionOrder, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactAddModifyOptionOrder, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public MarketID As Integer
    Public OrderID As Long
    Public OrderSequenceID As Short
    Public Side As String
    Public Price As Long
    Public Quantity As Integer
    Public IsRFQ As Boolean
    Public OrderEntryDateTime As Long
    Public OptionType As String
    Public StrikePrice As Long
    Public ContractSymbol As String
    Public SentTime As Long

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout: MarketID 0-3, OrderID 4-11, OrderSequenceID 12-13, Side 14, Price 15-22, Quantity
    ''' 23-26, IsRFQ 27, OrderEntryDateTime 28-35, OptionType 36, StrikePrice 37-44, ContractSymbol
    ''' 45-79, SentTime 80-87.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeLongValue(OrderID, moBinaryWriter)
        EncodeShortValue(OrderSequenceID, moBinaryWriter)
        ' Only the first character of Side is sent. Empty text becomes one zero byte and parses
        ' back as an empty string.
        EncodeStringValue(Side, 1, moBinaryWriter)
        EncodeLongValue(Price, moBinaryWriter)
        EncodeIntegerValue(Quantity, moBinaryWriter)
        EncodeBooleanValue(IsRFQ, moBinaryWriter)
        EncodeLongValue(OrderEntryDateTime, moBinaryWriter)
        EncodeStringValue(OptionType, 1, moBinaryWriter)
        EncodeLongValue(StrikePrice, moBinaryWriter)
        ' ContractSymbol always takes 35 bytes. A shorter symbol is zero-padded and a longer one
        ' is truncated, so SentTime always lands at offset 80.
        EncodeStringValue(ContractSymbol, 35, moBinaryWriter)
        EncodeLongValue(SentTime, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs at least 88 bytes, and a shorter array makes a decoder throw. Each offset adds the
    ''' previous field's width to the previous offset; for example, Price at 15 is Side at 14 plus 1
    ''' byte.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        OrderSequenceID = DecodeShortValue(pbData, 12)
        Side = DecodeStringValue(pbData, 14, 1)
        Price = DecodeLongValue(pbData, 15)
        Quantity = DecodeIntegerValue(pbData, 23)
        IsRFQ = DecodeBooleanValue(pbData, 27)
        OrderEntryDateTime = DecodeLongValue(pbData, 28)
        OptionType = DecodeStringValue(pbData, 36, 1)
        StrikePrice = DecodeLongValue(pbData, 37)
        ContractSymbol = DecodeStringValue(pbData, 45, 35)
        SentTime = DecodeLongValue(pbData, 80)
        ' ............................................................
    End Sub

    ''' <summary>
    ''' The XmlDocument only creates the node. The result is just that element's OuterXml, with
    ''' every field as a string attribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderID", OrderID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderSequenceID", OrderSequenceID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Side", Side)
        XMLUtil.SaveAttribute(moXMLNode, "Price", Price.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Quantity", Quantity.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "IsRFQ", IsRFQ.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderEntryDateTime", OrderEntryDateTime.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(moXMLNode, "StrikePrice", StrikePrice.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "ContractSymbol", ContractSymbol)
        XMLUtil.SaveAttribute(moXMLNode, "SentTime", SentTime.ToString())
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Takes MarketID from its base and adds IsImplied after Quantity, which shifts every later field
''' by one byte compared with the option variant. Its payload length depends on MessageVersion.
''' </summary>
Public Class MsgICEImpactAddModifyOrder
    Inherits MsgICEImpactMarketMessage

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactAddModifyOrder, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactAddModifyOrder, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public OrderID As Long
    Public OrderSequenceID As Short
    Public Side As String
    Public Price As Long
    Public Quantity As Integer
    Public IsImplied As Boolean
    Public IsRFQ As Boolean
    Public OrderEntryDateTime As Long
    Public SentTime As Long

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout: MarketID 0-3, OrderID 4-11, OrderSequenceID 12-13, Side 14, Price 15-22, Quantity
    ''' 23-26, IsImplied 27, IsRFQ 28, OrderEntryDateTime 29-36, then SentTime 37-44 only for
    ''' version 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeLongValue(OrderID, moBinaryWriter)
        EncodeShortValue(OrderSequenceID, moBinaryWriter)
        EncodeStringValue(Side, 1, moBinaryWriter)
        EncodeLongValue(Price, moBinaryWriter)
        EncodeIntegerValue(Quantity, moBinaryWriter)
        EncodeBooleanValue(IsImplied, moBinaryWriter)
        EncodeBooleanValue(IsRFQ, moBinaryWriter)
        EncodeLongValue(OrderEntryDateTime, moBinaryWriter)
        ' Version 1 appends SentTime, giving 45 bytes. Version 2 and any version not listed stop
        ' after OrderEntryDateTime at 37 bytes.
        Select Case Me.MessageVersion
            Case 1
                EncodeLongValue(SentTime, moBinaryWriter)
            Case 2
                ' Intentially left empty.. No changes now.
        End Select
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs 37 bytes, plus 8 more when the version is 1.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        OrderSequenceID = DecodeShortValue(pbData, 12)
        Side = DecodeStringValue(pbData, 14, 1)
        Price = DecodeLongValue(pbData, 15)
        Quantity = DecodeIntegerValue(pbData, 23)
        IsImplied = DecodeBooleanValue(pbData, 27)
        IsRFQ = DecodeBooleanValue(pbData, 28)
        OrderEntryDateTime = DecodeLongValue(pbData, 29)
        ' Branches on the same version as BuildMessageBytes, so SentTime is read at 37 only when
        ' it was written there. When it is skipped, SentTime keeps whatever value it already held.
        Select Case Me.MessageVersion
            Case 1
                SentTime = DecodeLongValue(pbData, 37)
            Case 2
                ' Intentially left empty.. No changes now.
        End Select
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderID", OrderID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderSequenceID", OrderSequenceID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Side", Side.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Price", Price.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Quantity", Quantity.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "IsImplied", IsImplied.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "IsRFQ", IsRFQ.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderEntryDateTime", OrderEntryDateTime.ToString())
        ' SentTime is written here for every version, so for payloads that lack it the attribute
        ' shows the field's current value.
        XMLUtil.SaveAttribute(moXMLNode, "SentTime", SentTime.ToString())
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Describes one price level on one side of the book, as a fixed 26-byte payload.
''' </summary>
Public Class MsgICEImpactAddPriceLevel
    Inherits MsgICEImpactMarketMessage

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactAddPriceLevel, Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactAddPriceLevel, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public Side As String
    Public PriceLevelPosition As Byte
    Public Price As Long
    Public Quantity As Integer
    Public OrderCount As Short
    Public ImpliedQuantity As Integer
    Public ImpliedOrderCount As Short

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout: MarketID 0-3, Side 4, PriceLevelPosition 5, Price 6-13, Quantity 14-17, OrderCount
    ''' 18-19, ImpliedQuantity 20-23, ImpliedOrderCount 24-25.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeStringValue(Side, 1, moBinaryWriter)
        ' PriceLevelPosition is one unsigned byte, so positions run from 0 to 255.
        EncodeByteValue(PriceLevelPosition, moBinaryWriter)
        EncodeLongValue(Price, moBinaryWriter)
        EncodeIntegerValue(Quantity, moBinaryWriter)
        EncodeShortValue(OrderCount, moBinaryWriter)
        EncodeIntegerValue(ImpliedQuantity, moBinaryWriter)
        EncodeShortValue(ImpliedOrderCount, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs at least 26 bytes. OrderCount and ImpliedOrderCount are Int16, so they cover -32768 to
    ''' 32767.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        Side = DecodeStringValue(pbData, 4, 1)
        PriceLevelPosition = DecodeByteValue(pbData, 5)
        Price = DecodeLongValue(pbData, 6)
        Quantity = DecodeIntegerValue(pbData, 14)
        OrderCount = DecodeShortValue(pbData, 18)
        ImpliedQuantity = DecodeIntegerValue(pbData, 20)
        ImpliedOrderCount = DecodeShortValue(pbData, 24)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(moXMLNode, "Side", Side)
        XMLUtil.SaveAttribute(moXMLNode, "PriceLevelPosition", PriceLevelPosition.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Price", Price)
        XMLUtil.SaveAttribute(moXMLNode, "Quantity", Quantity)
        XMLUtil.SaveAttribute(moXMLNode, "OrderCount", OrderCount)
        XMLUtil.SaveAttribute(moXMLNode, "ImpliedQuantity", ImpliedQuantity)
        XMLUtil.SaveAttribute(moXMLNode, "ImpliedOrderCount", ImpliedOrderCount)
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Declares its own MarketID because it derives directly from MsgICEImpactMessageBase. Its payload
''' is a fixed 77 bytes with no SentTime.
''' </summary>
Public Class MsgICEImpactCancelledOptionTrade
    Inherits MsgICEImpactMessageBase

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactCancelledOptionTrade, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactCancelledOptionTrade, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public MarketID As Integer
    Public OrderID As Long
    Public Price As Long
    Public Quantity As Integer
    Public BlockTradeType As String
    Public DateTime As Long
    Public OptionType As String
    Public StrikePrice As Long
    Public ContractSymbol As String

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout: MarketID 0-3, OrderID 4-11, Price 12-19, Quantity 20-23, BlockTradeType 24, DateTime
    ''' 25-32, OptionType 33, StrikePrice 34-41, ContractSymbol 42-76.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeLongValue(OrderID, moBinaryWriter)
        EncodeLongValue(Price, moBinaryWriter)
        EncodeIntegerValue(Quantity, moBinaryWriter)
        ' BlockTradeType and OptionType are each one character, so only their first character
        ' survives.
        EncodeStringValue(BlockTradeType, 1, moBinaryWriter)
        EncodeLongValue(DateTime, moBinaryWriter)
        EncodeStringValue(OptionType, 1, moBinaryWriter)
        EncodeLongValue(StrikePrice, moBinaryWriter)
        EncodeStringValue(ContractSymbol, 35, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs at least 77 bytes. ContractSymbol is read as 35 bytes from 42 and trimmed at its first
    ''' zero byte.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        Price = DecodeLongValue(pbData, 12)
        Quantity = DecodeIntegerValue(pbData, 20)
        BlockTradeType = DecodeStringValue(pbData, 24, 1)
        DateTime = DecodeLongValue(pbData, 25)
        OptionType = DecodeStringValue(pbData, 33, 1)
        StrikePrice = DecodeLongValue(pbData, 34)
        ContractSymbol = DecodeStringValue(pbData, 42, 35)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderID", OrderID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Price", Price.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Quantity", Quantity.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "BlockTradeType", BlockTradeType)
        XMLUtil.SaveAttribute(moXMLNode, "DateTime", DateTime.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(moXMLNode, "StrikePrice", StrikePrice.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "ContractSymbol", ContractSymbol)
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Uses the same first 33 bytes as the cancelled option trade and stops after DateTime.
''' </summary>
Public Class MsgICEImpactCancelledTrade
    Inherits MsgICEImpactMarketMessage

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactCancelledTrade, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactCancelledTrade, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public OrderID As Long
    Public Price As Long
    Public Quantity As Integer
    Public BlockTradeType As String
    Public DateTime As Long

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout: MarketID 0-3, OrderID 4-11, Price 12-19, Quantity 20-23, BlockTradeType 24, DateTime
    ''' 25-32.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeLongValue(OrderID, moBinaryWriter)
        EncodeLongValue(Price, moBinaryWriter)
        EncodeIntegerValue(Quantity, moBinaryWriter)
        EncodeStringValue(BlockTradeType, 1, moBinaryWriter)
        EncodeLongValue(DateTime, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs at least 33 bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        Price = DecodeLongValue(pbData, 12)
        Quantity = DecodeIntegerValue(pbData, 20)
        BlockTradeType = DecodeStringValue(pbData, 24, 1)
        DateTime = DecodeLongValue(pbData, 25)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderID", OrderID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Price", Price.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Quantity", Quantity.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "BlockTradeType", BlockTradeType)
        XMLUtil.SaveAttribute(moXMLNode, "DateTime", DateTime.ToString())
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Its byte layout and parser offsets match MsgICEImpactAddPriceLevel field for field, 26 bytes in
''' all.
''' </summary>
Public Class MsgICEImpactChangePriceLevel
    Inherits MsgICEImpactMarketMessage

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactChangePriceLevel, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactChangePriceLevel, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public Side As String
    Public PriceLevelPosition As Byte
    Public Price As Long
    Public Quantity As Integer
    Public OrderCount As Short
    Public ImpliedQuantity As Integer
    Public ImpliedOrderCount As Short

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout: MarketID 0-3, Side 4, PriceLevelPosition 5, Price 6-13, Quantity 14-17, OrderCount
    ''' 18-19, ImpliedQuantity 20-23, ImpliedOrderCount 24-25.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeStringValue(Side, 1, moBinaryWriter)
        EncodeByteValue(PriceLevelPosition, moBinaryWriter)
        EncodeLongValue(Price, moBinaryWriter)
        EncodeIntegerValue(Quantity, moBinaryWriter)
        EncodeShortValue(OrderCount, moBinaryWriter)
        EncodeIntegerValue(ImpliedQuantity, moBinaryWriter)
        EncodeShortValue(ImpliedOrderCount, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs at least 26 bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        Side = DecodeStringValue(pbData, 4, 1)
        PriceLevelPosition = DecodeByteValue(pbData, 5)
        Price = DecodeLongValue(pbData, 6)
        Quantity = DecodeIntegerValue(pbData, 14)
        OrderCount = DecodeShortValue(pbData, 18)
        ImpliedQuantity = DecodeIntegerValue(pbData, 20)
        ImpliedOrderCount = DecodeShortValue(pbData, 24)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(moXMLNode, "Side", Side)
        XMLUtil.SaveAttribute(moXMLNode, "PriceLevelPosition", PriceLevelPosition.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Price", Price)
        XMLUtil.SaveAttribute(moXMLNode, "Quantity", Quantity)
        XMLUtil.SaveAttribute(moXMLNode, "OrderCount", OrderCount)
        XMLUtil.SaveAttribute(moXMLNode, "ImpliedQuantity", ImpliedQuantity)
        XMLUtil.SaveAttribute(moXMLNode, "ImpliedOrderCount", ImpliedOrderCount)
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' The whole payload is the 4-byte big-endian RequestSeqID, which this class takes from its base
''' and does not declare.
''' </summary>
Public Class MsgICEImpactDebug
    Inherits MsgICEImpactRequestMessageBase

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactDebug, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactDebug, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(RequestSeqID, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Reads the only field at offset 0, so it needs at least 4 bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        RequestSeqID = DecodeIntegerValue(pbData, 0)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "RequestSeqID", RequestSeqID.ToString())
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Declares its own RequestSeqID because it derives directly from MsgICEImpactMessageBase. Its
''' payload is 64 bytes: RequestSeqID 0-3 and Text 4-63.
''' </summary>
Public Class MsgICEImpactDebugResponse
    Inherits MsgICEImpactMessageBase

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactDebugResponse, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactDebugResponse, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public RequestSeqID As Integer
    Public Text As String

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(RequestSeqID, moBinaryWriter)
        ' Text longer than 60 characters is dropped past the sixtieth. Shorter text is
        ' zero-padded, and that padding is trimmed again when parsed.
        EncodeStringValue(Text, 60, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        ' Needs at least 64 bytes. A Text made entirely of padding parses as an empty string.
        Text = DecodeStringValue(pbData, 4, 60)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "RequestSeqID", RequestSeqID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Text", Text)
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Takes MarketID from its base. Its payload is 12 bytes, or 21 when the version is 1.
''' </summary>
Public Class MsgICEImpactDeleteOrder
    Inherits MsgICEImpactMarketMessage

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactDeleteOrder, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactDeleteOrder, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public OrderID As Long
    Public SentTime As Long
    Public SecurityType As String

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
        ' SecurityType starts as empty text rather than Nothing, so an unset value is encoded as a
        ' single zero byte.
        SecurityType = String.Empty
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeLongValue(OrderID, moBinaryWriter)
        ' Version 1 appends SentTime at 12-19 and a one-character SecurityType at 20. Version 2
        ' and any version not listed end after OrderID.
        Select Case Me.MessageVersion
            Case 1
                EncodeLongValue(SentTime, moBinaryWriter)
                EncodeStringValue(SecurityType, 1, moBinaryWriter)
            Case 2
                ' Intentially left empty.. No changes now.
        End Select
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        ' Mirrors the version branch in BuildMessageBytes, so offsets 12 and 20 are read only when
        ' they were written. Otherwise SentTime and SecurityType keep their current values.
        Select Case Me.MessageVersion
            Case 1
                SentTime = DecodeLongValue(pbData, 12)
                SecurityType = DecodeStringValue(pbData, 20, 1)
            Case 2
                ' Intentially left empty.. No changes now.
        End Select
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "OrderID", OrderID.ToString())
        ' SentTime and SecurityType are written for every version, whether or not the payload
        ' carried them.
        XMLUtil.SaveAttribute(moXMLNode, "SentTime", SentTime.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "SecurityType", SecurityType)
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Identifies a level only by side and position, with no price, in a fixed 6-byte payload: MarketID
''' 0-3, Side 4, PriceLevelPosition 5.
''' </summary>
Public Class MsgICEImpactDeletePriceLevel
    Inherits MsgICEImpactMarketMessage

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactDeletePriceLevel, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactDeletePriceLevel, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public Side As String
    Public PriceLevelPosition As Byte

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeStringValue(Side, 1, moBinaryWriter)
        EncodeByteValue(PriceLevelPosition, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs at least 6 bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        Side = DecodeStringValue(pbData, 4, 1)
        PriceLevelPosition = DecodeByteValue(pbData, 5)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(moXMLNode, "Side", Side)
        XMLUtil.SaveAttribute(moXMLNode, "PriceLevelPosition", PriceLevelPosition.ToString())
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Takes MarketID from its base. Its payload is a fixed 72 bytes: five Int32 values, five Int64
''' prices, an Int32 and an Int64.
''' </summary>
Public Class MsgICEImpactEndOfDayMarketSummary
    Inherits MsgICEImpactMarketMessage

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactEndOfDayMarketSummary, Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactEndOfDayMarketSummary, Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public Volume As Integer
    Public BlockVolume As Integer
    Public EFSVolume As Integer
    Public EFPVolume As Integer
    Public OpeningPrice As Long
    Public High As Long
    Public Low As Long
    Public VWAP As Long
    Public SettlementPrice As Long
    Public OpenInterest As Integer
    Public DateTime As Long

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout: MarketID 0-3, Volume 4-7, BlockVolume 8-11, EFSVolume 12-15, EFPVolume 16-19,
    ''' OpeningPrice 20-27, High 28-35, Low 36-43, VWAP 44-51, SettlementPrice 52-59, OpenInterest
    ''' 60-63, DateTime 64-71.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(MarketID, moBinaryWriter)
        EncodeIntegerValue(Volume, moBinaryWriter)
        EncodeIntegerValue(BlockVolume, moBinaryWriter)
        EncodeIntegerValue(EFSVolume, moBinaryWriter)
        EncodeIntegerValue(EFPVolume, moBinaryWriter)
        EncodeLongValue(OpeningPrice, moBinaryWriter)
        EncodeLongValue(High, moBinaryWriter)
        EncodeLongValue(Low, moBinaryWriter)
        EncodeLongValue(VWAP, moBinaryWriter)
        EncodeLongValue(SettlementPrice, moBinaryWriter)
        EncodeIntegerValue(OpenInterest, moBinaryWriter)
        EncodeLongValue(DateTime, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Needs at least 72 bytes. The offsets step by 4 through the volumes, then by 8 through the
    ''' prices, then by 4 for OpenInterest and 8 for DateTime.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        MarketID = DecodeIntegerValue(pbData, 0)
        Volume = DecodeIntegerValue(pbData, 4)
        BlockVolume = DecodeIntegerValue(pbData, 8)
        EFSVolume = DecodeIntegerValue(pbData, 12)
        EFPVolume = DecodeIntegerValue(pbData, 16)
        OpeningPrice = DecodeLongValue(pbData, 20)
        High = DecodeLongValue(pbData, 28)
        Low = DecodeLongValue(pbData, 36)
        VWAP = DecodeLongValue(pbData, 44)
        SettlementPrice = DecodeLongValue(pbData, 52)
        OpenInterest = DecodeIntegerValue(pbData, 60)
        DateTime = DecodeLongValue(pbData, 64)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(moXMLNode, "Volume", Volume)
        XMLUtil.SaveAttribute(moXMLNode, "BlockVolume", BlockVolume)
        XMLUtil.SaveAttribute(moXMLNode, "EFSVolume", EFSVolume)
        XMLUtil.SaveAttribute(moXMLNode, "EFPVolume", EFPVolume)
        XMLUtil.SaveAttribute(moXMLNode, "OpeningPrice", OpeningPrice)
        XMLUtil.SaveAttribute(moXMLNode, "High", High)
        XMLUtil.SaveAttribute(moXMLNode, "Low", Low)
        XMLUtil.SaveAttribute(moXMLNode, "VWAP", VWAP)
        XMLUtil.SaveAttribute(moXMLNode, "SettlementPrice", SettlementPrice)
        XMLUtil.SaveAttribute(moXMLNode, "OpenInterest", OpenInterest)
        XMLUtil.SaveAttribute(moXMLNode, "DateTime", DateTime)
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Declares its own RequestSeqID because it derives directly from MsgICEImpactMessageBase. Its
''' payload is a fixed 105 bytes.
''' </summary>
Public Class MsgICEImpactErrorResponse
    Inherits MsgICEImpactMessageBase

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ICEImpactErrorResponse, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ICEImpactErrorResponse, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Content Fields "

    Public RequestSeqID As Integer
    Public Code As String
    Public Text As String

#End Region

#Region " Parent Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream)
        ' ......................................................
        EncodeIntegerValue(RequestSeqID, moBinaryWriter)
        ' Code keeps only its first character. Text then takes a fixed 100 bytes, truncated or
        ' zero-padded.
        EncodeStringValue(Code, 1, moBinaryWriter)
        EncodeStringValue(Text, 100, moBinaryWriter)
        ' ......................................................
        Return moMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' ............................................................
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        ' Needs at least 105 bytes. Code sits at 4, directly after the 4-byte RequestSeqID.
        Code = DecodeStringValue(pbData, 4, 1)
        ' Text starts at 5 because Code takes one byte, and it runs to offset 104.
        Text = DecodeStringValue(pbData, 5, 100)
        ' ............................................................
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moXmlDoc As New XmlDocument
        Dim moXMLNode As XmlNode
        ' ......................................................
        moXMLNode = moXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moXMLNode)
        ' ......................................................
        XMLUtil.SaveAttribute(moXMLNode, "RequestSeqID", RequestSeqID.ToString())
        XMLUtil.SaveAttribute(moXMLNode, "Code", Code)
        XMLUtil.SaveAttribute(moXMLNode, "Text", Text)
        ' ......................................................
        Return moXMLNode.OuterXml
    End Function

#End Region

End Class
