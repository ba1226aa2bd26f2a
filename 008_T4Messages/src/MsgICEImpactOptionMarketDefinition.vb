' Encodes and decodes one fixed-layout binary record describing an options market, and renders the
' same fields as a single XML element. BuildMessageBytes writes the public fields in a set order,
' and ParseMessageBytes reads them back from hard-coded byte offsets. The two methods must stay in
' step: the offsets assume 4-byte integers, 8-byte longs, 2-byte shorts and fixed-width strings
' packed with no padding, for 275 bytes in all. Unlike the classes that inherit
' MsgICEImpactMarketMessage, this one derives from MsgICEImpactMessageBase and is filed under the
' Misc category.
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' MsgICEImpactOptionMarketDefinition
''' </summary>
Public Class MsgICEImpactOptionMarketDefinition
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' Declared here rather than inherited, because MsgICEImpactMessageBase does not supply the
    ''' MarketID that MsgICEImpactMarketMessage subclasses use.
    ''' </summary>
    Public MarketID As Int32
    Public UnderlyingMarketID As Int32
    Public ContractSymbol As String
    Public TradingStatus As String
    Public OrderPriceDenominator As String
    Public IncrementQty As Int32
    Public LotSize As Int32
    Public MarketDesc As String
    Public OptionType As String
    Public StrikePrice As Int64
    Public DealPriceDenominator As String
    Public MinQty As Int32
    Public Currency As String
    Public NumDecimalsStrikePrice As String
    Public MinOptionsPrice As Int64
    Public MaxOptionsPrice As Int64
    Public IncrementPremiumPrice As Int32
    ''' <summary>
    ''' The expiration date is kept as three separate shorts at offsets 263, 265 and 267, not as one
    ''' packed value.
    ''' </summary>
    Public OptionsExpirationYear As Int16
    Public OptionsExpirationMonth As Int16
    Public OptionsExpirationDay As Int16
    Public OptionsSettlementType As String
    Public OptionsExpirationType As String
    Public SerialUnderlyingMarketID As Int32

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionMarketDefinition, MessageCategory.Misc)
    End Sub

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionMarketDefinition, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Set Message Version specific defaults for the message fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' No defaults specific to this type are added after the base defaults.
        Me.BaseInitMessageData()
        'START UserCode(InitMessageData)

        'END UserCode
    End Sub

    ''' <summary>
    ''' Builds the message in to a byte array to be sent from this class's public instance
    ''' variables. Overrides method in base class.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        'START UserCode(BuildMessageBytes)
        Dim oStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oStream)

        ' The write order is the wire layout, and ParseMessageBytes depends on it. Reordering a
        ' line or changing a string width shifts every later offset. For example, ContractSymbol
        ' fills 70 bytes from offset 8, so TradingStatus starts at 78.
        Me.EncodeIntegerValue(Me.MarketID, oWriter)   'Base
        Me.EncodeIntegerValue(Me.UnderlyingMarketID, oWriter)
        ' The width is fixed at 70 bytes. ParseMessageBytes reads exactly this span, so both sides
        ' must change together.
        Me.EncodeStringValue(Me.ContractSymbol, 70, oWriter)
        Me.EncodeStringValue(Me.TradingStatus, 1, oWriter)
        Me.EncodeStringValue(Me.OrderPriceDenominator, 1, oWriter)
        Me.EncodeIntegerValue(Me.IncrementQty, oWriter)
        Me.EncodeIntegerValue(Me.LotSize, oWriter)
        ' This fills the 120-byte slot from offset 88 to 207, which puts OptionType at 208.
        Me.EncodeStringValue(Me.MarketDesc, 120, oWriter)
        Me.EncodeStringValue(Me.OptionType, 1, oWriter)
        ' The long comes straight after the 1-byte OptionType, so it sits at the unaligned offset
        ' 209. Nothing pads it to a multiple of eight.
        Me.EncodeLongValue(Me.StrikePrice, oWriter)
        Me.EncodeStringValue(Me.DealPriceDenominator, 1, oWriter)
        Me.EncodeIntegerValue(Me.MinQty, oWriter)
        Me.EncodeStringValue(Me.Currency, 20, oWriter)
        Me.EncodeStringValue(Me.NumDecimalsStrikePrice, 1, oWriter)
        ' Min and max option prices are adjacent 8-byte values at 243 and 251, ending at 259.
        Me.EncodeLongValue(Me.MinOptionsPrice, oWriter)
        Me.EncodeLongValue(Me.MaxOptionsPrice, oWriter)
        Me.EncodeIntegerValue(Me.IncrementPremiumPrice, oWriter)
        Me.EncodeShortValue(Me.OptionsExpirationYear, oWriter)
        Me.EncodeShortValue(Me.OptionsExpirationMonth, oWriter)
        Me.EncodeShortValue(Me.OptionsExpirationDay, oWriter)
        Me.EncodeStringValue(Me.OptionsSettlementType, 1, oWriter)
        Me.EncodeStringValue(Me.OptionsExpirationType, 1, oWriter)
        ' This is the last field: 4 bytes at offset 271, so a complete record is 275 bytes long.
        Me.EncodeIntegerValue(Me.SerialUnderlyingMarketID, oWriter)

        Return oStream.ToArray
        'END UserCode
    End Function

    ''' <summary>
    ''' Parse the message data in the specified byte array and load it into the
    ''' corresponding local public instance variables. Overrides base class.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'START UserCode(ParseMessageBytes)
        Me.MarketID = Me.DecodeIntegerValue(pbData, 0)
        Me.UnderlyingMarketID = Me.DecodeIntegerValue(pbData, 4)
        ' Each offset is the previous offset plus the previous field's width. Here, 4 + 4 = 8 for
        ' the 70-byte symbol.
        Me.ContractSymbol = Me.DecodeStringValue(pbData, 8, 70)
        Me.TradingStatus = Me.DecodeStringValue(pbData, 78, 1)
        Me.OrderPriceDenominator = Me.DecodeStringValue(pbData, 79, 1)
        Me.IncrementQty = Me.DecodeIntegerValue(pbData, 80)
        Me.LotSize = Me.DecodeIntegerValue(pbData, 84)
        Me.MarketDesc = Me.DecodeStringValue(pbData, 88, 120)
        Me.OptionType = Me.DecodeStringValue(pbData, 208, 1)
        ' This offset is 208 plus the 1-byte OptionType. It has to match the unaligned position
        ' that the builder writes.
        Me.StrikePrice = Me.DecodeLongValue(pbData, 209)
        Me.DealPriceDenominator = Me.DecodeStringValue(pbData, 217, 1)
        ' 217 + 1 = 218. Currency then takes 20 bytes from 222, so NumDecimalsStrikePrice lands at
        ' 242.
        Me.MinQty = Me.DecodeIntegerValue(pbData, 218)
        Me.Currency = Me.DecodeStringValue(pbData, 222, 20)
        Me.NumDecimalsStrikePrice = Me.DecodeStringValue(pbData, 242, 1)
        Me.MinOptionsPrice = Me.DecodeLongValue(pbData, 243)
        Me.MaxOptionsPrice = Me.DecodeLongValue(pbData, 251)
        Me.IncrementPremiumPrice = Me.DecodeIntegerValue(pbData, 259)
        ' 259 + 4 = 263. The three shorts advance by two bytes each, and the two 1-byte codes
        ' follow at 269 and 270.
        Me.OptionsExpirationYear = Me.DecodeShortValue(pbData, 263)
        Me.OptionsExpirationMonth = Me.DecodeShortValue(pbData, 265)
        Me.OptionsExpirationDay = Me.DecodeShortValue(pbData, 267)
        Me.OptionsSettlementType = Me.DecodeStringValue(pbData, 269, 1)
        Me.OptionsExpirationType = Me.DecodeStringValue(pbData, 270, 1)
        ' This read needs bytes 271 through 274, so the input must hold at least 275 bytes for the
        ' parse to complete.
        Me.SerialUnderlyingMarketID = Me.DecodeIntegerValue(pbData, 271)
        'END UserCode
    End Sub

    ''' <summary>
    ''' Parse the public instance variables of the message as XML.
    ''' Overrides base class.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        'START UserCode(BuildMessageXml)
        Dim XMLDoc As New XmlDocument
        ' The root element takes the MessageType name and has no namespace. Only this node's
        ' OuterXml is returned, so the output carries no XML declaration.
        Dim MsgNode As XmlNode = XMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        XMLDoc.AppendChild(MsgNode)

        ' Attributes are added in wire order. Numeric fields go straight to SaveAttribute here,
        ' without an explicit ToString call.
        XMLUtil.SaveAttribute(MsgNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(MsgNode, "UnderlyingMarketID", Me.UnderlyingMarketID)
        XMLUtil.SaveAttribute(MsgNode, "ContractSymbol", Me.ContractSymbol)
        XMLUtil.SaveAttribute(MsgNode, "TradingStatus", Me.TradingStatus)
        XMLUtil.SaveAttribute(MsgNode, "OrderPriceDenominator", Me.OrderPriceDenominator)
        XMLUtil.SaveAttribute(MsgNode, "IncrementQty", Me.IncrementQty)
        XMLUtil.SaveAttribute(MsgNode, "LotSize", Me.LotSize)
        XMLUtil.SaveAttribute(MsgNode, "MarketDesc", Me.MarketDesc)
        XMLUtil.SaveAttribute(MsgNode, "OptionType", Me.OptionType)
        XMLUtil.SaveAttribute(MsgNode, "StrikePrice", Me.StrikePrice)
        XMLUtil.SaveAttribute(MsgNode, "DealPriceDenominator", Me.DealPriceDenominator)
        XMLUtil.SaveAttribute(MsgNode, "MinQty", Me.MinQty)
        XMLUtil.SaveAttribute(MsgNode, "Currency", Me.Currency)
        XMLUtil.SaveAttribute(MsgNode, "NumDecimalsStrikePrice", Me.NumDecimalsStrikePrice)
        XMLUtil.SaveAttribute(MsgNode, "MinOptionsPrice", Me.MinOptionsPrice)
        XMLUtil.SaveAttribute(MsgNode, "MaxOptionsPrice", Me.MaxOptionsPrice)
        XMLUtil.SaveAttribute(MsgNode, "IncrementPremiumPrice", Me.IncrementPremiumPrice)
        XMLUtil.SaveAttribute(MsgNode, "OptionsExpirationYear", Me.OptionsExpirationYear)
        XMLUtil.SaveAttribute(MsgNode, "OptionsExpirationMonth", Me.OptionsExpirationMonth)
        XMLUtil.SaveAttribute(MsgNode, "OptionsExpirationDay", Me.OptionsExpirationDay)
        XMLUtil.SaveAttribute(MsgNode, "OptionsSettlementType", Me.OptionsSettlementType)
        XMLUtil.SaveAttribute(MsgNode, "OptionsExpirationType", Me.OptionsExpirationType)
        XMLUtil.SaveAttribute(MsgNode, "SerialUnderlyingMarketID", Me.SerialUnderlyingMarketID)
        Return MsgNode.OuterXml
        'END UserCode
    End Function

End Class
