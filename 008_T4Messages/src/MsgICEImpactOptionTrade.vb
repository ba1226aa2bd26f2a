' Holds a single option trade message and converts it into a fixed 85-byte binary payload, back
' from that payload, and into an XML element. BuildMessageBytes and ParseMessageBytes must keep
' the same field order and widths, because parsing reads each field at a hard-coded offset.
Imports System.Xml
Imports System.IO

Public Class MsgICEImpactOptionTrade
    Inherits MsgICEImpactMessageBase

    Public MarketID As Integer
    Public OrderID As Long
    Public Price As Long
    Public Quantity As Integer
    Public BlockTradeType As String
    Public TransactionDateTime As Long
    Public OptionType As String
    Public StrikePrice As Long
    Public ContractSymbol As String
    Public SentTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionTrade, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactOptionTrade, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only the base state is reset; the string fields stay unset until they are assigned or
    ''' parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Layout by offset: MarketID 0 (4 bytes), OrderID 4 (8), Price 12 (8), Quantity 20 (4),
    ''' BlockTradeType 24 (1), TransactionDateTime 25 (8), OptionType 33 (1), StrikePrice 34 (8),
    ''' ContractSymbol 42 (35), SentTime 77 (8), ending at 85.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream = New MemoryStream
        Dim oBinaryWriter = New BinaryWriter(MemStream)

        EncodeIntegerValue(MarketID, oBinaryWriter)
        EncodeLongValue(OrderID, oBinaryWriter)
        EncodeLongValue(Price, oBinaryWriter)
        EncodeIntegerValue(Quantity, oBinaryWriter)
        EncodeStringValue(BlockTradeType, 1, oBinaryWriter)
        EncodeLongValue(TransactionDateTime, oBinaryWriter)
        EncodeStringValue(OptionType, 1, oBinaryWriter)
        EncodeLongValue(StrikePrice, oBinaryWriter)
        EncodeStringValue(ContractSymbol, 35, oBinaryWriter)
        EncodeLongValue(SentTime, oBinaryWriter)
        Return MemStream.ToArray
    End Function

    ''' <summary>
    ''' Each offset is the previous offset plus the previous field's width; for example,
    ''' ContractSymbol starts at 42 and spans 35 bytes, so SentTime starts at 77. Every field is
    ''' assigned here, so no reset is needed first.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        Price = DecodeLongValue(pbData, 12)
        Quantity = DecodeIntegerValue(pbData, 20)
        BlockTradeType = DecodeStringValue(pbData, 24, 1)
        TransactionDateTime = DecodeLongValue(pbData, 25)
        OptionType = DecodeStringValue(pbData, 33, 1)
        StrikePrice = DecodeLongValue(pbData, 34)
        ContractSymbol = DecodeStringValue(pbData, 42, 35)
        SentTime = DecodeLongValue(pbData, 77)
    End Sub

    ''' <summary>
    ''' Numeric fields become attributes through ToString, while the three string fields are passed
    ''' as they are.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument
        Dim oMessageNode As XmlNode
        oMessageNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMessageNode)
        XMLUtil.SaveAttribute(oMessageNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "OrderID", OrderID.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "Price", Price.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "Quantity", Quantity.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "BlockTradeType", BlockTradeType)
        XMLUtil.SaveAttribute(oMessageNode, "TransactionDateTime", TransactionDateTime.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(oMessageNode, "StrikePrice", StrikePrice.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "ContractSymbol", ContractSymbol)
        XMLUtil.SaveAttribute(oMessageNode, "SentTime", SentTime.ToString)

        Return oMessageNode.OuterXml
    End Function

End Class
