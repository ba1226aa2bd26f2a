' Defines binary wire messages for an ICE Impact feed. Each class maps its public fields to a
' fixed-offset byte payload and to a single XML element. Each class has a default constructor and
' one that passes a message version and raw bytes to its base. It overrides InitMessageData for
' defaults, BuildMessageBytes to write fields through a BinaryWriter, ParseMessageBytes to read
' them back by absolute offset, and BuildMessageXML to emit attributes. In each class, the parse
' offsets are the running sum of the widths written before them: 4 bytes per Integer, 2 per Short,
' 8 per Long, 1 per Boolean or Byte, and the declared width per string. Adding, removing or
' reordering a field therefore means changing both byte methods together.
#Region "Imports"

Imports System.IO
Imports System.Xml

Imports T4.Serialization

#End Region

#Region "Base Classes"

#Region "MsgICEImpactRequestMessageBase"

''' <summary>
''' Adds the request sequence number for request messages; in MsgICEImpactProductDefintion it sits
''' at offset 0 of the payload.
''' </summary>
Public Class MsgICEImpactRequestMessageBase
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' InitMessageData in this class sets it to -1, so a number that was never assigned reads as -1
    ''' rather than 0.
    ''' </summary>
    Public RequestSeqID As Integer

    ''' <summary>
    ''' Takes only the type and category; the caller fills the fields afterwards.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory)
    End Sub

    ''' <summary>
    ''' Passes the version and raw payload unchanged to the base; subclasses fix the type and
    ''' category through this overload.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the shared base initialisation first, then resets the sequence number.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        RequestSeqID = -1
    End Sub
End Class

#End Region
#End Region

#Region "MsgICEImpactProductDefintion"

''' <summary>
''' Product-definition request whose byte layout depends on MessageVersion. Version 1 is 6 bytes,
''' and version 2 appends a one-byte SecurityType.
''' </summary>
Public Class MsgICEImpactProductDefintion
    Inherits MsgICEImpactRequestMessageBase

    Public MarketType As Short
    ''' <summary>
    ''' Present on the wire only from version 2; under version 1 it is neither written nor read.
    ''' </summary>
    Public SecurityType As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactProductDefintion, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactProductDefintion, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#Region "Serialization Methods"

    ''' <summary>
    ''' Calls BaseInitMessageData directly rather than MyBase.InitMessageData, so only MarketType
    ''' and SecurityType get their starting values here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        MarketType = -1
        SecurityType = ""
    End Sub

    ''' <summary>
    ''' Writes fields in wire order for the current MessageVersion. For example, version 2 gives 4
    ''' bytes of RequestSeqID, 2 of MarketType and 1 of SecurityType, 7 bytes in all.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loMemoryStream)

        ' A version other than 1 or 2 matches no case, so nothing is written and ToArray returns
        ' an empty array.
        Select Case MessageVersion
            Case 1
                EncodeIntegerValue(RequestSeqID, loWriter)
                EncodeShortValue(MarketType, loWriter)
            Case 2
                EncodeIntegerValue(RequestSeqID, loWriter)
                EncodeShortValue(MarketType, loWriter)
                EncodeStringValue(SecurityType, 1, loWriter)
        End Select

        Return loMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' Offsets mirror BuildMessageBytes: MarketType starts at 4 because the Integer before it takes
    ''' 4 bytes, and SecurityType starts at 6 after MarketType's 2 bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' An unknown version matches no case, so every field keeps the value it had before the
        ' call.
        Select Case MessageVersion
            Case 1
                RequestSeqID = DecodeIntegerValue(pbData, 0)
                MarketType = DecodeShortValue(pbData, 4)
            Case 2
                RequestSeqID = DecodeIntegerValue(pbData, 0)
                MarketType = DecodeShortValue(pbData, 4)
                SecurityType = DecodeStringValue(pbData, 6, 1)
        End Select
    End Sub

#End Region

#Region "MsgXML"
    ''' <summary>
    ''' Creates an element named after MessageType with an empty namespace and appends it as the
    ''' document root so attributes can be attached. Only that element's markup is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New XmlDocument

        Dim loElement As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loElement)

        XMLUtil.SaveAttribute(loElement, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(loElement, "MarketType", MarketType.ToString)
        ' Written for every version, so a version 1 message still carries a SecurityType attribute
        ' holding whatever value the field last had.
        XMLUtil.SaveAttribute(loElement, "SecurityType", SecurityType)

        Return loElement.OuterXml
    End Function
#End Region

End Class

#End Region

#Region "MsgICEImpactStripInfo"

''' <summary>
''' Strip description with a fixed 84-byte layout. It holds an ID, a 20-byte type, begin and end
''' dates as separate year, month and day Shorts, and a 50-byte name.
''' </summary>
Public Class MsgICEImpactStripInfo
    Inherits MsgICEImpactMessageBase

    Public StripID As Short
    Public StripType As String
    Public BeginYear As Short
    Public BeginMonth As Short
    Public BeginDay As Short
    Public EndYear As Short
    Public EndMonth As Short
    Public EndDay As Short
    Public StripName As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactStripInfo, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactStripInfo, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


#Region "Serialization Methods"

    ''' <summary>
    ''' Strings start as empty rather than Nothing; the Short fields are not touched here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        StripType = String.Empty
        StripName = String.Empty
    End Sub

    ''' <summary>
    ''' Writes 2 + 20 + 6×2 + 50 = 84 bytes. The offsets in ParseMessageBytes assume each string
    ''' fills exactly its declared width.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loMemoryStream)

        EncodeShortValue(StripID, loWriter)
        EncodeStringValue(StripType, 20, loWriter)
        EncodeShortValue(BeginYear, loWriter)
        EncodeShortValue(BeginMonth, loWriter)
        EncodeShortValue(BeginDay, loWriter)
        EncodeShortValue(EndYear, loWriter)
        EncodeShortValue(EndMonth, loWriter)
        EncodeShortValue(EndDay, loWriter)
        EncodeStringValue(StripName, 50, loWriter)

        Return loMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' StripType covers offsets 2 through 21, so BeginYear is at 22. Each date part then adds 2,
    ''' bringing StripName to 34.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        StripID = DecodeShortValue(pbData, 0)
        StripType = DecodeStringValue(pbData, 2, 20)
        BeginYear = DecodeShortValue(pbData, 22)
        BeginMonth = DecodeShortValue(pbData, 24)
        BeginDay = DecodeShortValue(pbData, 26)
        EndYear = DecodeShortValue(pbData, 28)
        EndMonth = DecodeShortValue(pbData, 30)
        EndDay = DecodeShortValue(pbData, 32)
        StripName = DecodeStringValue(pbData, 34, 50)
    End Sub

#End Region

    ''' <summary>
    ''' One attribute per field, in the same order as the wire layout.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New XmlDocument

        Dim loElement As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loElement)
        XMLUtil.SaveAttribute(loElement, "StripID", StripID)
        XMLUtil.SaveAttribute(loElement, "StripType", StripType)
        XMLUtil.SaveAttribute(loElement, "BeginYear", BeginYear)
        XMLUtil.SaveAttribute(loElement, "BeginMonth", BeginMonth)
        XMLUtil.SaveAttribute(loElement, "BeginDay", BeginDay)
        XMLUtil.SaveAttribute(loElement, "EndYear", EndYear)
        XMLUtil.SaveAttribute(loElement, "EndMonth", EndMonth)
        XMLUtil.SaveAttribute(loElement, "EndDay", EndDay)
        XMLUtil.SaveAttribute(loElement, "StripName", StripName)
        Return loElement.OuterXml
    End Function


End Class

#End Region

#Region "MsgICEImpactSystemText"

''' <summary>
''' System text notice: a 200-byte text, an 8-byte timestamp and an 800-byte extra text, 1008 bytes
''' in all.
''' </summary>
Public Class MsgICEImpactSystemText
    Inherits MsgICEImpactMessageBase

    Public TextMessage As String
    ''' <summary>
    ''' The brackets let the field use the name DateTime; inside this class an unbracketed DateTime
    ''' resolves to this field, not to the System type.
    ''' </summary>
    Public [DateTime] As Long
    Public TextMessageExtra As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSystemText, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactSystemText, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


#Region "Serialization Methods"

    ''' <summary>
    ''' Only the two strings receive starting values; the timestamp is not set here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        TextMessage = String.Empty
        TextMessageExtra = String.Empty
    End Sub

    ''' <summary>
    ''' The order is text, timestamp, extra text; moving any field shifts every later offset in
    ''' ParseMessageBytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loMemoryStream)

        EncodeStringValue(TextMessage, 200, loWriter)
        EncodeLongValue(DateTime, loWriter)
        EncodeStringValue(TextMessageExtra, 800, loWriter)

        Return loMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' The timestamp starts at 200, right after the full-width text, and the extra text starts at
    ''' 208 = 200 + 8.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        TextMessage = DecodeStringValue(pbData, 0, 200)
        [DateTime] = DecodeLongValue(pbData, 200)
        TextMessageExtra = DecodeStringValue(pbData, 208, 800)
    End Sub

#End Region


    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New XmlDocument

        Dim loElement As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loElement)

        XMLUtil.SaveAttribute(loElement, "TextMessage", TextMessage)
        ' The timestamp goes into the XML as the raw Long digits, with no date formatting.
        XMLUtil.SaveAttribute(loElement, "DateTime", DateTime.ToString)
        XMLUtil.SaveAttribute(loElement, "TextMessageExtra", TextMessageExtra)

        Return loElement.OuterXml
    End Function


End Class

#End Region

#Region "MsgICEImpactSnapshotPriceLevel"

''' <summary>
''' One price level of a market snapshot, keyed by the MarketID inherited from
''' MsgICEImpactMarketMessage, in a 26-byte layout.
''' </summary>
Public Class MsgICEImpactSnapshotPriceLevel
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' A one-character code that takes a single byte on the wire at offset 4.
    ''' </summary>
    Public Side As String
    Public PriceLevelPosition As Byte
    Public Price As Long
    Public Quantity As Integer
    Public OrderCount As Short
    Public ImpliedQuantity As Integer
    Public ImpliedOrderCount As Short

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSnapshotPriceLevel, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactSnapshotPriceLevel, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


#Region "Serialization Methods"

    ''' <summary>
    ''' Sets nothing beyond what BaseInitMessageData does.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Writes 4 + 1 + 1 + 8 + 4 + 2 + 4 + 2 = 26 bytes, with the inherited MarketID first.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loMemoryStream)

        EncodeIntegerValue(MarketID, loWriter)
        EncodeStringValue(Side, 1, loWriter)
        EncodeByteValue(PriceLevelPosition, loWriter)
        EncodeLongValue(Price, loWriter)
        EncodeIntegerValue(Quantity, loWriter)
        EncodeShortValue(OrderCount, loWriter)
        EncodeIntegerValue(ImpliedQuantity, loWriter)
        EncodeShortValue(ImpliedOrderCount, loWriter)

        Return loMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' Price starts at 6 because Side and PriceLevelPosition take one byte each after the 4-byte
    ''' MarketID. ImpliedQuantity at 20 follows the 2-byte OrderCount at 18.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)
        Side = DecodeStringValue(pbData, 4, 1)
        PriceLevelPosition = DecodeByteValue(pbData, 5)
        Price = DecodeLongValue(pbData, 6)
        Quantity = DecodeIntegerValue(pbData, 14)
        OrderCount = DecodeShortValue(pbData, 18)
        ImpliedQuantity = DecodeIntegerValue(pbData, 20)
        ImpliedOrderCount = DecodeShortValue(pbData, 24)
    End Sub

#End Region

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New XmlDocument

        Dim loElement As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loElement)

        XMLUtil.SaveAttribute(loElement, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loElement, "Side", Side)
        ' PriceLevelPosition is converted to text here, while most other numeric fields in this
        ' method go to SaveAttribute without ToString.
        XMLUtil.SaveAttribute(loElement, "PriceLevelPosition", PriceLevelPosition.ToString)
        XMLUtil.SaveAttribute(loElement, "Price", Price)
        XMLUtil.SaveAttribute(loElement, "Quantity", Quantity)
        XMLUtil.SaveAttribute(loElement, "OrderCount", OrderCount)
        XMLUtil.SaveAttribute(loElement, "ImpliedQuantity", ImpliedQuantity)
        XMLUtil.SaveAttribute(loElement, "ImpliedOrderCount", ImpliedOrderCount)

        Return loElement.OuterXml
    End Function

End Class

#End Region

#Region "MsgICEImpactSettlementPrice"

''' <summary>
''' Settlement price for one market in a 29-byte layout, with a one-byte official flag between two
''' timestamps.
''' </summary>
Public Class MsgICEImpactSettlementPrice
    Inherits MsgICEImpactMarketMessage

    Public SettlementPrice As Long
    Public [DateTime] As Long
    ''' <summary>
    ''' Takes a single byte on the wire, which places the following Long at the odd offset 21.
    ''' </summary>
    Public IsOfficial As Boolean
    Public ValuationDateTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSettlementPrice, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactSettlementPrice, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


#Region "Serialization Methods"

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Writes 4 + 8 + 8 + 1 + 8 = 29 bytes, with MarketID leading as in the other market messages.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loMemoryStream)

        EncodeIntegerValue(MarketID, loWriter)
        EncodeLongValue(SettlementPrice, loWriter)
        EncodeLongValue(DateTime, loWriter)
        EncodeBooleanValue(IsOfficial, loWriter)
        EncodeLongValue(ValuationDateTime, loWriter)

        Return loMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' ValuationDateTime is read at 21 = 20 + 1 because the Boolean before it occupies one byte.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)
        SettlementPrice = DecodeLongValue(pbData, 4)
        DateTime = DecodeLongValue(pbData, 12)
        IsOfficial = DecodeBooleanValue(pbData, 20)
        ValuationDateTime = DecodeLongValue(pbData, 21)
    End Sub

#End Region

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New XmlDocument

        Dim loElement As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loElement)

        XMLUtil.SaveAttribute(loElement, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(loElement, "SettlementPrice", SettlementPrice.ToString)
        XMLUtil.SaveAttribute(loElement, "DateTime", DateTime.ToString)
        XMLUtil.SaveAttribute(loElement, "IsOfficial", IsOfficial.ToString)
        XMLUtil.SaveAttribute(loElement, "ValuationDateTime", ValuationDateTime.ToString)

        Return loElement.OuterXml
    End Function

End Class

#End Region

#Region "MsgICEImpactProductDefinitionResponse"

''' <summary>
''' Product definition reply describing a single market. It has a 520-byte base layout followed by
''' tail fields that ParseMessageBytes reads only when the payload is long enough.
''' </summary>
Public Class MsgICEImpactProductDefinitionResponse
    Inherits MsgICEImpactMessageBase

    Public RequestSeqID As Integer
    Public RequestMarketType As Short
    Public NumOfMarkets As Short
    Public MarketID As Integer
    Public ContractSymbol As String
    Public TradingStatus As String
    Public OrderPriceDenominator As String
    Public IncrementPrice As Integer
    Public IncrementQty As Integer
    Public LotSize As Integer
    Public MarketDesc As String
    Public MaturityYear As Short
    Public MaturityMonth As Short
    Public MaturityDay As Short
    Public IsSpread As Boolean
    Public IsCrackSpread As Boolean
    Public PrimaryMarketID As Integer
    Public SecondaryMarketID As Integer
    Public IsOptions As Boolean
    Public OptionType As String
    Public StrikePrice As Long
    Public SecondStrike As Long
    Public DealPriceDenominator As String
    Public MinQty As Integer
    Public UnitQuantity As Integer
    Public Currency As String
    Public MinStrikePrice As Long
    Public MaxStrikePrice As Long
    Public IncrementStrikePrice As Integer
    Public NumDecimalsStrikePrice As String
    Public MinOptionsPrice As Long
    Public MaxOptionsPrice As Long
    Public IncrementOptionsPrice As Integer
    Public NumDecimalsOptionsPrice As String
    Public TickValue As Long
    Public AllowOptions As Boolean
    Public ClearedAlias As String
    Public AllowImplied As Boolean
    Public OptionsExpirationYear As Short
    Public OptionsExpirationMonth As Short
    Public OptionsExpirationDay As Short
    Public MinPrice As Long
    Public MaxPrice As Long
    Public ProductID As Short
    Public ProductName As String
    Public HubID As Short
    Public HubAlias As String
    Public StripID As Short
    Public StripName As String
    ''' <summary>
    ''' Written at offset 520 by BuildMessageBytes, but ParseMessageBytes starts reading the tail at
    ''' 521 and never decodes it.
    ''' </summary>
    Public ReservedField1 As String
    Public IsSerialOptionsSupported As String
    Public IsTradable As String
    Public SettlePriceDenominator As String
    Public MICCode As String
    Public UnitQtyDenominator As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactProductDefinitionResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactProductDefinitionResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


#Region "Serialization Methods"

    ''' <summary>
    ''' Sets nothing beyond BaseInitMessageData, so any field that ParseMessageBytes skips keeps the
    ''' value it already had.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Always writes the full 529-byte layout, including the tail. For example, MarketDesc begins
    ''' at 12 + 35 + 1 + 1 + 3×4 = 61, after ContractSymbol, two one-byte codes and three Integers.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loMemoryStream)

        EncodeIntegerValue(RequestSeqID, loWriter)
        EncodeShortValue(RequestMarketType, loWriter)
        EncodeShortValue(NumOfMarkets, loWriter)
        EncodeIntegerValue(MarketID, loWriter)
        EncodeStringValue(ContractSymbol, 35, loWriter)
        EncodeStringValue(TradingStatus, 1, loWriter)
        EncodeStringValue(OrderPriceDenominator, 1, loWriter)
        EncodeIntegerValue(IncrementPrice, loWriter)
        EncodeIntegerValue(IncrementQty, loWriter)
        EncodeIntegerValue(LotSize, loWriter)
        EncodeStringValue(MarketDesc, 120, loWriter)

        EncodeShortValue(MaturityYear, loWriter)
        EncodeShortValue(MaturityMonth, loWriter)
        EncodeShortValue(MaturityDay, loWriter)
        EncodeBooleanValue(IsSpread, loWriter)
        EncodeBooleanValue(IsCrackSpread, loWriter)
        EncodeIntegerValue(PrimaryMarketID, loWriter)
        EncodeIntegerValue(SecondaryMarketID, loWriter)
        EncodeBooleanValue(IsOptions, loWriter)
        EncodeStringValue(OptionType, 1, loWriter)
        EncodeLongValue(StrikePrice, loWriter)
        EncodeLongValue(SecondStrike, loWriter)

        EncodeStringValue(DealPriceDenominator, 1, loWriter)
        EncodeIntegerValue(MinQty, loWriter)
        EncodeIntegerValue(UnitQuantity, loWriter)

        EncodeStringValue(Currency, 20, loWriter)
        EncodeLongValue(MinStrikePrice, loWriter)
        EncodeLongValue(MaxStrikePrice, loWriter)
        EncodeIntegerValue(IncrementStrikePrice, loWriter)
        EncodeStringValue(NumDecimalsStrikePrice, 1, loWriter)
        EncodeLongValue(MinOptionsPrice, loWriter)
        EncodeLongValue(MaxOptionsPrice, loWriter)
        EncodeIntegerValue(IncrementOptionsPrice, loWriter)
        EncodeStringValue(NumDecimalsOptionsPrice, 1, loWriter)
        EncodeLongValue(TickValue, loWriter)
        EncodeBooleanValue(AllowOptions, loWriter)
        EncodeStringValue(ClearedAlias, 15, loWriter)
        EncodeBooleanValue(AllowImplied, loWriter)

        EncodeShortValue(OptionsExpirationYear, loWriter)
        EncodeShortValue(OptionsExpirationMonth, loWriter)
        EncodeShortValue(OptionsExpirationDay, loWriter)
        EncodeLongValue(MinPrice, loWriter)
        EncodeLongValue(MaxPrice, loWriter)
        EncodeShortValue(ProductID, loWriter)
        EncodeStringValue(ProductName, 62, loWriter)
        EncodeShortValue(HubID, loWriter)
        EncodeStringValue(HubAlias, 80, loWriter)
        EncodeShortValue(StripID, loWriter)
        EncodeStringValue(StripName, 39, loWriter)
        ' InitMessageData and a short parse leave the tail strings unset, so each one goes through
        ' Message.IfNull with an empty-string fallback before encoding.
        EncodeStringValue(Message.IfNull(ReservedField1, ""), 1, loWriter)
        EncodeStringValue(Message.IfNull(IsSerialOptionsSupported, ""), 1, loWriter)
        EncodeStringValue(Message.IfNull(IsTradable, ""), 1, loWriter)
        EncodeStringValue(Message.IfNull(SettlePriceDenominator, ""), 1, loWriter)
        EncodeStringValue(Message.IfNull(MICCode, ""), 4, loWriter)
        EncodeStringValue(Message.IfNull(UnitQtyDenominator, ""), 1, loWriter)

        Return loMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the base fields at fixed offsets with no length check, so the payload is expected to
    ''' hold at least 520 bytes; only the tail is guarded.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        RequestMarketType = DecodeShortValue(pbData, 4)
        NumOfMarkets = DecodeShortValue(pbData, 6)
        MarketID = DecodeIntegerValue(pbData, 8)
        ContractSymbol = DecodeStringValue(pbData, 12, 35)
        TradingStatus = DecodeStringValue(pbData, 47, 1)
        OrderPriceDenominator = DecodeStringValue(pbData, 48, 1)
        IncrementPrice = DecodeIntegerValue(pbData, 49)
        IncrementQty = DecodeIntegerValue(pbData, 53)
        LotSize = DecodeIntegerValue(pbData, 57)
        MarketDesc = DecodeStringValue(pbData, 61, 120)
        MaturityYear = DecodeShortValue(pbData, 181)
        MaturityMonth = DecodeShortValue(pbData, 183)
        MaturityDay = DecodeShortValue(pbData, 185)
        IsSpread = DecodeBooleanValue(pbData, 187)
        IsCrackSpread = DecodeBooleanValue(pbData, 188)
        PrimaryMarketID = DecodeIntegerValue(pbData, 189)
        SecondaryMarketID = DecodeIntegerValue(pbData, 193)
        IsOptions = DecodeBooleanValue(pbData, 197)
        OptionType = DecodeStringValue(pbData, 198, 1)
        ' StrikePrice at 199 follows the one-byte OptionType at 198. Longs in this layout sit at
        ' unaligned offsets, and the offset arithmetic must keep it that way.
        StrikePrice = DecodeLongValue(pbData, 199)
        SecondStrike = DecodeLongValue(pbData, 207)

        DealPriceDenominator = DecodeStringValue(pbData, 215, 1)
        MinQty = DecodeIntegerValue(pbData, 216)
        UnitQuantity = DecodeIntegerValue(pbData, 220)

        ' Currency spans offsets 224 through 243, which puts MinStrikePrice at 244.
        Currency = DecodeStringValue(pbData, 224, 20)
        MinStrikePrice = DecodeLongValue(pbData, 244)
        MaxStrikePrice = DecodeLongValue(pbData, 252)
        IncrementStrikePrice = DecodeIntegerValue(pbData, 260)
        NumDecimalsStrikePrice = DecodeStringValue(pbData, 264, 1)
        MinOptionsPrice = DecodeLongValue(pbData, 265)
        MaxOptionsPrice = DecodeLongValue(pbData, 273)
        IncrementOptionsPrice = DecodeIntegerValue(pbData, 281)
        NumDecimalsOptionsPrice = DecodeStringValue(pbData, 285, 1)
        TickValue = DecodeLongValue(pbData, 286)
        AllowOptions = DecodeBooleanValue(pbData, 294)
        ClearedAlias = DecodeStringValue(pbData, 295, 15)
        AllowImplied = DecodeBooleanValue(pbData, 310)

        ' The three expiration parts take 2 bytes each from 311, which puts MinPrice at 317.
        OptionsExpirationYear = DecodeShortValue(pbData, 311)
        OptionsExpirationMonth = DecodeShortValue(pbData, 313)
        OptionsExpirationDay = DecodeShortValue(pbData, 315)

        MinPrice = DecodeLongValue(pbData, 317)
        MaxPrice = DecodeLongValue(pbData, 325)
        ProductID = DecodeShortValue(pbData, 333)
        ProductName = DecodeStringValue(pbData, 335, 62)
        HubID = DecodeShortValue(pbData, 397)
        HubAlias = DecodeStringValue(pbData, 399, 80)
        StripID = DecodeShortValue(pbData, 479)
        ' StripName runs from 481 through 519; byte 520 belongs to ReservedField1 and is not read.
        StripName = DecodeStringValue(pbData, 481, 39)

        ' A length of at least 523 guarantees that offsets 521 and 522 exist. A payload of 520 to
        ' 522 bytes leaves both flags unchanged.
        If (pbData.Length >= 523) Then
            IsSerialOptionsSupported = DecodeStringValue(pbData, 521, 1)
            IsTradable = DecodeStringValue(pbData, 522, 1)
        End If

        ' 529 = 528 + 1 covers UnitQtyDenominator's byte, and MICCode spans 524 through 527. A
        ' payload of 523 to 528 bytes gets only the first tail group.
        If (pbData.Length >= 529) Then
            SettlePriceDenominator = DecodeStringValue(pbData, 523, 1)
            MICCode = DecodeStringValue(pbData, 524, 4)
            UnitQtyDenominator = DecodeStringValue(pbData, 528, 1)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Root element named after MessageType, with one attribute per field from RequestSeqID through
    ''' IsTradable.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New XmlDocument

        Dim loElement As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loElement)

        XMLUtil.SaveAttribute(loElement, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(loElement, "RequestMarketType", RequestMarketType.ToString)
        XMLUtil.SaveAttribute(loElement, "NumOfMarkets", NumOfMarkets.ToString)
        XMLUtil.SaveAttribute(loElement, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(loElement, "ContractSymbol", ContractSymbol)
        XMLUtil.SaveAttribute(loElement, "TradingStatus", TradingStatus)
        XMLUtil.SaveAttribute(loElement, "OrderPriceDenominator", OrderPriceDenominator)
        XMLUtil.SaveAttribute(loElement, "IncrementPrice", IncrementPrice.ToString)
        XMLUtil.SaveAttribute(loElement, "IncrementQty", IncrementQty.ToString)
        XMLUtil.SaveAttribute(loElement, "LotSize", LotSize.ToString)
        XMLUtil.SaveAttribute(loElement, "MarketDesc", MarketDesc)
        XMLUtil.SaveAttribute(loElement, "MaturityYear", MaturityYear.ToString)
        XMLUtil.SaveAttribute(loElement, "MaturityMonth", MaturityMonth.ToString)
        XMLUtil.SaveAttribute(loElement, "MaturityDay", MaturityDay.ToString)
        XMLUtil.SaveAttribute(loElement, "IsSpread", IsSpread.ToString)
        XMLUtil.SaveAttribute(loElement, "IsCrackSpread", IsCrackSpread.ToString)
        XMLUtil.SaveAttribute(loElement, "PrimaryMarketID", PrimaryMarketID.ToString)
        XMLUtil.SaveAttribute(loElement, "SecondaryMarketID", SecondaryMarketID.ToString)
        XMLUtil.SaveAttribute(loElement, "IsOptions", IsOptions.ToString)
        XMLUtil.SaveAttribute(loElement, "OptionType", OptionType)
        XMLUtil.SaveAttribute(loElement, "StrikePrice", StrikePrice.ToString)
        XMLUtil.SaveAttribute(loElement, "SecondStrike", SecondStrike.ToString)

        XMLUtil.SaveAttribute(loElement, "DealPriceDenominator", DealPriceDenominator)
        XMLUtil.SaveAttribute(loElement, "MinQty", MinQty.ToString)
        XMLUtil.SaveAttribute(loElement, "UnitQuantity", UnitQuantity.ToString)
        XMLUtil.SaveAttribute(loElement, "Currency", Currency)
        XMLUtil.SaveAttribute(loElement, "MinStrikePrice", MinStrikePrice.ToString)
        XMLUtil.SaveAttribute(loElement, "MaxStrikePrice", MaxStrikePrice.ToString)
        XMLUtil.SaveAttribute(loElement, "IncrementStrikePrice", IncrementStrikePrice.ToString)
        XMLUtil.SaveAttribute(loElement, "NumDecimalsStrikePrice", NumDecimalsStrikePrice)
        XMLUtil.SaveAttribute(loElement, "MinOptionsPrice", MinOptionsPrice.ToString)
        XMLUtil.SaveAttribute(loElement, "MaxOptionsPrice", MaxOptionsPrice.ToString)
        XMLUtil.SaveAttribute(loElement, "IncrementOptionsPrice", IncrementOptionsPrice.ToString)
        XMLUtil.SaveAttribute(loElement, "NumDecimalsOptionsPrice", NumDecimalsOptionsPrice)
        XMLUtil.SaveAttribute(loElement, "TickValue", TickValue.ToString)
        XMLUtil.SaveAttribute(loElement, "AllowOptions", AllowOptions.ToString)
        XMLUtil.SaveAttribute(loElement, "ClearedAlias", ClearedAlias)
        XMLUtil.SaveAttribute(loElement, "AllowImplied", AllowImplied.ToString)
        XMLUtil.SaveAttribute(loElement, "OptionsExpirationYear", OptionsExpirationYear.ToString)
        XMLUtil.SaveAttribute(loElement, "OptionsExpirationMonth", OptionsExpirationMonth.ToString)
        XMLUtil.SaveAttribute(loElement, "OptionsExpirationDay", OptionsExpirationDay.ToString)
        XMLUtil.SaveAttribute(loElement, "MinPrice", MinPrice.ToString)
        XMLUtil.SaveAttribute(loElement, "MaxPrice", MaxPrice.ToString)
        XMLUtil.SaveAttribute(loElement, "ProductID", ProductID.ToString)
        XMLUtil.SaveAttribute(loElement, "ProductName", ProductName)
        XMLUtil.SaveAttribute(loElement, "HubID", HubID.ToString)
        XMLUtil.SaveAttribute(loElement, "HubAlias", HubAlias)
        XMLUtil.SaveAttribute(loElement, "StripID", StripID.ToString)
        XMLUtil.SaveAttribute(loElement, "StripName", StripName)
        XMLUtil.SaveAttribute(loElement, "IsSerialOptionsSupported", IsSerialOptionsSupported)
        XMLUtil.SaveAttribute(loElement, "IsTradable", IsTradable)
        Return loElement.OuterXml
    End Function

End Class

#End Region
