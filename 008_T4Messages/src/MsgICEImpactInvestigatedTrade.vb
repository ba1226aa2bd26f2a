Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactInvestigatedTrade

    Public Class MsgICEImpactInvestigatedTrade
        Inherits MsgICEImpactMarketMessage

        ''' <summary>
        ''' Builds an empty investigated-trade message to fill in, filed under MessageCategory.Misc.
        ''' </summary>
        Public Sub New()
            MyBase.New(MessageType.ICEImpactInvestigatedTrade, MessageCategory.Misc)
        End Sub

        ''' <summary>
        ''' Takes a message version and the raw body bytes, and hands them to the market-message
        ''' base with the type and category.
        ''' </summary>
        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactInvestigatedTrade, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        ''' <summary>
        ''' No field is defaulted here, so the two string fields stay Nothing until assigned or
        ''' parsed.
        ''' </summary>
        Protected Overrides Sub InitMessageData()
            BaseInitMessageData()
        End Sub


        ''' <summary>
        ''' OrderID and Price are eight bytes each, at offsets 4 and 12.
        ''' </summary>
        Public OrderID As Int64
        Public Price As Int64
        ''' <summary>
        ''' Quantity is four bytes at offset 20, just before the one-character BlockTradeType.
        ''' </summary>
        Public Quantity As Int32
        Public BlockTradeType As String
        Public DateTime As Int64
        Public Status As String


        ''' <summary>
        ''' MarketID comes from MsgICEImpactMarketMessage. Layout: 4 + 8 + 8 + 4 + 1 + 8 + 1 = 34
        ''' bytes, which MsgICEImpactInvestigatedOptionTrade repeats as its prefix.
        ''' </summary>
        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)


            ' MarketID is declared in the base but is written here, first, taking bytes 0 to 3.
            EncodeIntegerValue(Me.MarketID, lBinaryWriter)
            EncodeLongValue(Me.OrderID, lBinaryWriter)
            EncodeLongValue(Me.Price, lBinaryWriter)
            EncodeIntegerValue(Me.Quantity, lBinaryWriter)
            ' Each string field is written one character wide, so the eight-byte DateTime that
            ' follows starts at the odd offset 25.
            EncodeStringValue(Me.BlockTradeType, 1, lBinaryWriter)
            EncodeLongValue(Me.DateTime, lBinaryWriter)
            EncodeStringValue(Me.Status, 1, lBinaryWriter)

            ' ToArray returns exactly the bytes written, which is 34 for this layout.
            Return lMemoryStream.ToArray()

        End Function

        ''' <summary>
        ''' BlockTradeType is one byte at 24, so DateTime spans 25 to 32 and Status ends the body at
        ''' 33.
        ''' </summary>
        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            ' Every field, including the inherited MarketID, is overwritten from the body and
            ' InitMessageData is not called, so no value from an earlier parse survives.
            Me.MarketID = DecodeIntegerValue(pbData, 0)
            Me.OrderID = DecodeLongValue(pbData, 4)
            Me.Price = DecodeLongValue(pbData, 12)
            Me.Quantity = DecodeIntegerValue(pbData, 20)
            Me.BlockTradeType = DecodeStringValue(pbData, 24, 1)
            Me.DateTime = DecodeLongValue(pbData, 25)
            ' Status is the last byte read, so the body needs at least 34 bytes for every field to
            ' come from it.
            Me.Status = DecodeStringValue(pbData, 33, 1)


        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            ' Numbers are turned into text with ToString, while the two strings are passed as they
            ' stand.
            XMLUtil.SaveAttribute(lXMLMsg, "MarketID", Me.MarketID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "OrderID", Me.OrderID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "Price", Me.Price.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "Quantity", Me.Quantity.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "BlockTradeType", Me.BlockTradeType)
            XMLUtil.SaveAttribute(lXMLMsg, "DateTime", Me.DateTime.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "Status", Me.Status)


            ' The returned text is the message element alone, with its attributes in wire order.
            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactInvestigatedTrade

