' Carries one option trade: market, order id, price, quantity, block trade type, time, status,
' option type, strike price and contract symbol. BuildMessageBytes writes these in a 78-byte
' layout, and ParseMessageBytes reads them back at fixed offsets, so both methods must keep the
' same order and widths. BuildMessageXML writes the fields as attributes of an element named after
' the message type.
Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactInvestigatedOptionTrade

    Public Class MsgICEImpactInvestigatedOptionTrade
        Inherits MsgICEImpactMessageBase

        Public Sub New()
            MyBase.New(MessageType.ICEImpactInvestigatedOptionTrade, MessageCategory.Misc)
        End Sub

        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactInvestigatedOptionTrade, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        ''' <summary>
        ''' Only the base data is set up here. The string fields stay Nothing until they are set or
        ''' parsed, while the numeric fields of a new instance start at zero.
        ''' </summary>
        Protected Overrides Sub InitMessageData()
            BaseInitMessageData()
        End Sub


        ''' <summary>
        ''' Declared here because this class derives from MsgICEImpactMessageBase and not from the
        ''' market message base whose MarketID other messages use.
        ''' </summary>
        Public MarketID As Int32
        Public OrderID As Int64
        Public Price As Int64
        Public Quantity As Int32
        Public BlockTradeType As String
        Public DateTime As Int64
        Public Status As String
        Public OptionType As String
        Public StrikePrice As Int64
        Public ContractSymbol As String


        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)


            EncodeIntegerValue(Me.MarketID, lBinaryWriter)
            EncodeLongValue(Me.OrderID, lBinaryWriter)
            EncodeLongValue(Me.Price, lBinaryWriter)
            EncodeIntegerValue(Me.Quantity, lBinaryWriter)
            ' The one-character fields are packed between 64-bit values, which is why the parser
            ' reads DateTime at offset 25.
            EncodeStringValue(Me.BlockTradeType, 1, lBinaryWriter)
            EncodeLongValue(Me.DateTime, lBinaryWriter)
            EncodeStringValue(Me.Status, 1, lBinaryWriter)
            EncodeStringValue(Me.OptionType, 1, lBinaryWriter)
            EncodeLongValue(Me.StrikePrice, lBinaryWriter)
            ' The symbol comes last, at bytes 43 to 77, in a 35-character slot.
            EncodeStringValue(Me.ContractSymbol, 35, lBinaryWriter)

            Return lMemoryStream.ToArray()

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            Me.MarketID = DecodeIntegerValue(pbData, 0)
            Me.OrderID = DecodeLongValue(pbData, 4)
            ' Price and StrikePrice are read as raw 64-bit integers, with no decimal scaling
            ' applied here.
            Me.Price = DecodeLongValue(pbData, 12)
            Me.Quantity = DecodeIntegerValue(pbData, 20)
            Me.BlockTradeType = DecodeStringValue(pbData, 24, 1)
            Me.DateTime = DecodeLongValue(pbData, 25)
            Me.Status = DecodeStringValue(pbData, 33, 1)
            Me.OptionType = DecodeStringValue(pbData, 34, 1)
            Me.StrikePrice = DecodeLongValue(pbData, 35)
            Me.ContractSymbol = DecodeStringValue(pbData, 43, 35)


        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            XMLUtil.SaveAttribute(lXMLMsg, "MarketID", Me.MarketID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "OrderID", Me.OrderID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "Price", Me.Price.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "Quantity", Me.Quantity.ToString())
            ' The string fields go to SaveAttribute without ToString, so a message whose strings
            ' were never set passes Nothing for them.
            XMLUtil.SaveAttribute(lXMLMsg, "BlockTradeType", Me.BlockTradeType)
            XMLUtil.SaveAttribute(lXMLMsg, "DateTime", Me.DateTime.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "Status", Me.Status)
            XMLUtil.SaveAttribute(lXMLMsg, "OptionType", Me.OptionType)
            XMLUtil.SaveAttribute(lXMLMsg, "StrikePrice", Me.StrikePrice.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "ContractSymbol", Me.ContractSymbol)


            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactInvestigatedOptionTrade

