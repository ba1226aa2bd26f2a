Imports System.Xml
Imports System.IO

''' <summary>
''' Product definition reply for one option market. Fields sit at fixed offsets, so
''' BuildMessageBytes and ParseMessageBytes must list them in the same order and with the same
''' widths.
''' </summary>
Public Class MsgICEImpactOptionsProductDefinitionResponse
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' These public fields have no checks of their own. In this class their only tie to the wire is
    ''' the order and widths in BuildMessageBytes and ParseMessageBytes, so a field added here must
    ''' go into both at matching offsets, and into BuildMessageXML.
    ''' </summary>
    Public RequestSeqID As Integer
    Public RequestMarketType As Short
    Public MarketID As Integer
    Public UnderlyingMarketID As Integer
    Public ContractSymbol As String
    Public TradingStatus As String
    Public OrderPriceDenominator As String
    Public IncrementQty As Integer
    Public LotSize As Integer
    Public MarketDesc As String
    Public OptionType As String
    Public StrikePrice As Long
    Public DealPriceDenominator As String
    Public MinQty As Integer
    Public Currency As String
    Public NumDecimalsStrikePrice As String
    Public MinOptionsPrice As Long
    Public MaxOptionsPrice As Long
    Public IncrementPremiumPrice As Integer
    Public OptionsExpirationYear As Short
    Public OptionsExpirationMonth As Short
    Public OptionsExpirationDay As Short
    Public OptionsSettlementType As String
    Public OptionsExpirationType As String
    Public NumOfMarkets As Integer
    Public SerialUnderlyingMarketID As Integer
    Public ContractSymbolExtra As String

    ''' <summary>
    ''' Sets only the type and category. Every field of this class stays at its default, 0 or
    ''' Nothing, unless it is set afterwards.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionsProductDefinitionResponse, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Hands the version and raw body to the base constructor. Within this class, only
    ''' ParseMessageBytes turns such bytes into field values, indexing pbData from 0.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactOptionsProductDefinitionResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Adds no step beyond the base one, so none of this class's own fields are reset here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' With each string at its stated width, the body is 287 bytes. The first 244 bytes are the
    ''' base fields, then NumOfMarkets is at 244, SerialUnderlyingMarketID at 248 and
    ''' ContractSymbolExtra at 252 to 286.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream = New MemoryStream
        Dim oBinaryWriter = New BinaryWriter(MemStream)

        ' The order of these calls is the layout: RequestSeqID at 0 to 3, RequestMarketType at 4
        ' to 5, padding at 6 to 7, MarketID at 8, UnderlyingMarketID at 12 and ContractSymbol at
        ' 16 to 50. Moving one line shifts every field written after it.
        EncodeIntegerValue(RequestSeqID, oBinaryWriter)
        EncodeShortValue(RequestMarketType, oBinaryWriter)
        ' These two bytes keep MarketID at offset 8. ParseMessageBytes reads this slot as a
        ' short NumOfMarkets, so a message built here carries 0 there.
        EncodeShortValue(0, oBinaryWriter) 'Padding
        EncodeIntegerValue(MarketID, oBinaryWriter)
        EncodeIntegerValue(UnderlyingMarketID, oBinaryWriter)
        EncodeStringValue(ContractSymbol, 35, oBinaryWriter)
        EncodeStringValue(TradingStatus, 1, oBinaryWriter)
        EncodeStringValue(OrderPriceDenominator, 1, oBinaryWriter)
        ' IncrementQty starts at 53 because ContractSymbol at 16 plus 35 gives 51, and the two
        ' 1-byte strings fill 51 and 52. LotSize follows at 57.
        EncodeIntegerValue(IncrementQty, oBinaryWriter)
        EncodeIntegerValue(LotSize, oBinaryWriter)
        EncodeStringValue(MarketDesc, 120, oBinaryWriter)
        EncodeStringValue(OptionType, 1, oBinaryWriter)
        ' StrikePrice takes 8 bytes, 182 to 189, so DealPriceDenominator lands at 190 and MinQty
        ' at 191 to 194.
        EncodeLongValue(StrikePrice, oBinaryWriter)
        EncodeStringValue(DealPriceDenominator, 1, oBinaryWriter)
        EncodeIntegerValue(MinQty, oBinaryWriter)
        EncodeStringValue(Currency, 20, oBinaryWriter)
        EncodeStringValue(NumDecimalsStrikePrice, 1, oBinaryWriter)
        ' Currency at 195 plus 20 ends at 214, and NumDecimalsStrikePrice takes 215. That puts the
        ' two 8-byte prices at 216 and 224, and IncrementPremiumPrice at 232.
        EncodeLongValue(MinOptionsPrice, oBinaryWriter)
        EncodeLongValue(MaxOptionsPrice, oBinaryWriter)
        EncodeIntegerValue(IncrementPremiumPrice, oBinaryWriter)
        ' Year, month and day are three separate shorts at 236, 238 and 240, written as given with
        ' no range check.
        EncodeShortValue(OptionsExpirationYear, oBinaryWriter)
        EncodeShortValue(OptionsExpirationMonth, oBinaryWriter)
        EncodeShortValue(OptionsExpirationDay, oBinaryWriter)
        EncodeStringValue(OptionsSettlementType, 1, oBinaryWriter)
        EncodeStringValue(OptionsExpirationType, 1, oBinaryWriter)
        ' NumOfMarkets is written here as a 4-byte integer at 244, the slot ParseMessageBytes
        ' prefers over the 2-byte slot at 6.
        EncodeIntegerValue(NumOfMarkets, oBinaryWriter)
        EncodeIntegerValue(SerialUnderlyingMarketID, oBinaryWriter)
        EncodeStringValue(ContractSymbolExtra, 35, oBinaryWriter)
        ' ToArray copies everything written, whatever the stream's position. With strings at their
        ' stated widths, this gives the 287-byte body described above.
        Return MemStream.ToArray
    End Function

    ''' <summary>
    ''' Offsets assume every string takes exactly its stated width. Changing one width shifts
    ''' every later offset, for example MarketDesc at 61 plus 120 gives OptionType at 181.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        ' Every offset here must equal the running total of widths in BuildMessageBytes. The reads
        ' are absolute, so a width that changes on one side only shows up as shifted values, not
        ' as a shorter read.
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        RequestMarketType = DecodeShortValue(pbData, 4)
        ' This is a first value taken from the slot written as padding. It is replaced by the
        ' 4-byte NumOfMarkets at 244 whenever the body reaches past 244 bytes.
        NumOfMarkets = DecodeShortValue(pbData, 6)
        MarketID = DecodeIntegerValue(pbData, 8)
        UnderlyingMarketID = DecodeIntegerValue(pbData, 12)
        ContractSymbol = DecodeStringValue(pbData, 16, 35)
        TradingStatus = DecodeStringValue(pbData, 51, 1)
        OrderPriceDenominator = DecodeStringValue(pbData, 52, 1)
        IncrementQty = DecodeIntegerValue(pbData, 53)
        LotSize = DecodeIntegerValue(pbData, 57)
        MarketDesc = DecodeStringValue(pbData, 61, 120)
        OptionType = DecodeStringValue(pbData, 181, 1)
        ' The long read spans 182 to 189, which is why the next read starts at 190.
        StrikePrice = DecodeLongValue(pbData, 182)
        DealPriceDenominator = DecodeStringValue(pbData, 190, 1)
        MinQty = DecodeIntegerValue(pbData, 191)
        Currency = DecodeStringValue(pbData, 195, 20)
        NumDecimalsStrikePrice = DecodeStringValue(pbData, 215, 1)
        ' MinOptionsPrice and MaxOptionsPrice are two 8-byte reads, at 216 and 224, so
        ' IncrementPremiumPrice follows at 232.
        MinOptionsPrice = DecodeLongValue(pbData, 216)
        MaxOptionsPrice = DecodeLongValue(pbData, 224)
        IncrementPremiumPrice = DecodeIntegerValue(pbData, 232)
        OptionsExpirationYear = DecodeShortValue(pbData, 236)
        OptionsExpirationMonth = DecodeShortValue(pbData, 238)
        OptionsExpirationDay = DecodeShortValue(pbData, 240)
        OptionsSettlementType = DecodeStringValue(pbData, 242, 1)
        OptionsExpirationType = DecodeStringValue(pbData, 243, 1)
        ' The last three fields are optional so that a 244-byte body, ending at
        ' OptionsExpirationType, still parses. Fields it lacks are not assigned by this
        ' method.
        If (pbData.Length > 244) Then
            ' For a 287-byte body from BuildMessageBytes, NumOfMarkets first takes the 0 written
            ' as padding, then this integer. For a 244-byte body it keeps the short read from
            ' offset 6.
            NumOfMarkets = DecodeIntegerValue(pbData, 244)
        End If
        If (pbData.Length > 248) Then
            ' SerialUnderlyingMarketID keeps its earlier value unless the body extends past 248.
            SerialUnderlyingMarketID = DecodeIntegerValue(pbData, 248)
        End If
        If (pbData.Length > 252) Then
            ' ContractSymbolExtra spans 252 to 286, ending at the last byte of a full 287-byte
            ' body.
            ContractSymbolExtra = DecodeStringValue(pbData, 252, 35)
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument
        Dim oMessageNode As XmlNode
        ' The root element is named from the MessageType string with an empty namespace. Each
        ' attribute below is added to it in call order.
        oMessageNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "RequestSeqID", RequestSeqID)
        XMLUtil.SaveAttribute(oMessageNode, "RequestMarketType", RequestMarketType)
        ' Attributes follow the read order of ParseMessageBytes, so NumOfMarkets comes right after
        ' RequestMarketType, where its first value is read.
        XMLUtil.SaveAttribute(oMessageNode, "NumOfMarkets", NumOfMarkets)
        XMLUtil.SaveAttribute(oMessageNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oMessageNode, "UnderlyingMarketID", UnderlyingMarketID)
        XMLUtil.SaveAttribute(oMessageNode, "ContractSymbol", ContractSymbol)
        XMLUtil.SaveAttribute(oMessageNode, "TradingStatus", TradingStatus)
        XMLUtil.SaveAttribute(oMessageNode, "OrderPriceDenominator", OrderPriceDenominator)
        XMLUtil.SaveAttribute(oMessageNode, "IncrementQty", IncrementQty)
        XMLUtil.SaveAttribute(oMessageNode, "LotSize", LotSize)
        XMLUtil.SaveAttribute(oMessageNode, "MarketDesc", MarketDesc)
        XMLUtil.SaveAttribute(oMessageNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(oMessageNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(oMessageNode, "DealPriceDenominator", DealPriceDenominator)
        XMLUtil.SaveAttribute(oMessageNode, "MinQty", MinQty)
        XMLUtil.SaveAttribute(oMessageNode, "Currency", Currency)
        XMLUtil.SaveAttribute(oMessageNode, "NumDecimalsStrikePrice", NumDecimalsStrikePrice)
        XMLUtil.SaveAttribute(oMessageNode, "MinOptionsPrice", MinOptionsPrice)
        XMLUtil.SaveAttribute(oMessageNode, "MaxOptionsPrice", MaxOptionsPrice)
        XMLUtil.SaveAttribute(oMessageNode, "IncrementPremiumPrice", IncrementPremiumPrice)
        XMLUtil.SaveAttribute(oMessageNode, "OptionsExpirationYear", OptionsExpirationYear)
        XMLUtil.SaveAttribute(oMessageNode, "OptionsExpirationMonth", OptionsExpirationMonth)
        XMLUtil.SaveAttribute(oMessageNode, "OptionsExpirationDay", OptionsExpirationDay)
        XMLUtil.SaveAttribute(oMessageNode, "OptionsSettlementType", OptionsSettlementType)
        XMLUtil.SaveAttribute(oMessageNode, "OptionsExpirationType", OptionsExpirationType)
        XMLUtil.SaveAttribute(oMessageNode, "NumOfMarkets", NumOfMarkets)
        XMLUtil.SaveAttribute(oMessageNode, "SerialUnderlyingMarketID", SerialUnderlyingMarketID)
        XMLUtil.SaveAttribute(oMessageNode, "ContractSymbolExtra", ContractSymbolExtra)
        ' Returns only the element's markup. The document has no XML declaration node, so none is
        ' included.
        Return oMessageNode.OuterXml
    End Function

End Class
