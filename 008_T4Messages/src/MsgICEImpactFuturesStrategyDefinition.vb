' Holds a strategy definition: one market's fixed trading fields plus a variable list of legs. It
' converts this between three forms: a binary body written by BuildMessageBytes, the same body
' read back by ParseMessageBytes, and an XML element produced by BuildMessageXML. The parser reads
' the fixed part at hard-coded offsets and then walks length-prefixed leg entries, so it must
' match the builder's field order and widths exactly. InitMessageData sets the strings to empty
' and creates an empty Legs list, and the parser calls it first so every parse starts from that
' state.
Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactFuturesStrategyDefinition

    Public Class MsgICEImpactFuturesStrategyDefinition
        Inherits MsgICEImpactMessageBase

        Public Sub New()
            MyBase.New(MessageType.ICEImpactFuturesStrategyDefinition, MessageCategory.Misc)
        End Sub

        ''' <summary>
        ''' Takes the message version and the raw body bytes as received and passes them, with this
        ''' type and category, to the base class.
        ''' </summary>
        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactFuturesStrategyDefinition, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        ''' <summary>
        ''' The strings start empty and Legs starts as a fresh list, so BuildMessageBytes and
        ''' BuildMessageXML can call members on them before any data has been set.
        ''' </summary>
        Protected Overrides Sub InitMessageData()
            BaseInitMessageData()
            Me.ContractSymbol = ""
            Me.TradingStatus = ""
            Me.OrderPriceDenominator = ""

            Me.Legs = New List(Of StrategyLeg)
        End Sub


        Public RequestSeqID As Int32
        Public RequestMarketType As Int16
        Public NumOfMarkets As Int16
        Public MarketID As Int32
        Public ContractSymbol As String
        Public TradingStatus As String
        Public OrderPriceDenominator As String
        Public IncrementPrice As Int32
        Public IncrementQty As Int32
        Public MinQty As Int32

        ''' <summary>
        ''' One leg of the strategy. On the wire each leg takes eight bytes: a length byte,
        ''' LegMarketID (4 bytes), LegRatio (2 bytes) and one character of LegSide.
        ''' </summary>
        Public Class StrategyLeg
            Public LegMarketID As Int32
            Public LegRatio As Int16
            Public LegSide As String

            ''' <summary>
            ''' Written as each leg's length prefix. It counts the prefix byte itself, so 1 + 4 + 2
            ''' + 1 = 8 matches what the builder writes for a leg.
            ''' </summary>
            Public Shared ReadOnly LegBodyLen As Byte = 8
        End Class

        ''' <summary>
        ''' Filled in wire order by ParseMessageBytes. Its count is sent as a single byte, so at
        ''' most 255 legs can be encoded.
        ''' </summary>
        Public Legs As List(Of StrategyLeg)

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)


            ' The fields must be written in exactly this order and width, because
            ' ParseMessageBytes finds them by fixed offsets rather than by any tag.
            EncodeIntegerValue(Me.RequestSeqID, lBinaryWriter)
            EncodeShortValue(Me.RequestMarketType, lBinaryWriter)
            EncodeShortValue(Me.NumOfMarkets, lBinaryWriter)
            EncodeIntegerValue(Me.MarketID, lBinaryWriter)
            EncodeStringValue(Me.ContractSymbol, 35, lBinaryWriter)
            EncodeStringValue(Me.TradingStatus, 1, lBinaryWriter)
            EncodeStringValue(Me.OrderPriceDenominator, 1, lBinaryWriter)
            EncodeIntegerValue(Me.IncrementPrice, lBinaryWriter)
            EncodeIntegerValue(Me.IncrementQty, lBinaryWriter)
            EncodeIntegerValue(Me.MinQty, lBinaryWriter)
            ' CByte raises an OverflowException when there are more than 255 legs, so such a list
            ' cannot be built into bytes.
            EncodeByteValue(CByte(Me.Legs.Count), lBinaryWriter)

            For Each lRepeatingGroupEntry As StrategyLeg In Me.Legs
                ' Each leg starts with its own length, which lets the parser step to the next leg
                ' by that amount instead of assuming a size.
                EncodeByteValue(StrategyLeg.LegBodyLen, lBinaryWriter)
                EncodeIntegerValue(lRepeatingGroupEntry.LegMarketID, lBinaryWriter)
                EncodeShortValue(lRepeatingGroupEntry.LegRatio, lBinaryWriter)
                EncodeStringValue(lRepeatingGroupEntry.LegSide, 1, lBinaryWriter)

            Next

            Return lMemoryStream.ToArray()

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            ' Initialize the message data
            InitMessageData()

            Dim liIter As Int32 ' Used for repeating group loops

            ' The fixed part is read at set offsets, in the order the builder writes it.
            ' ContractSymbol spans 12 to 46, so TradingStatus is at 47 and MinQty ends at 60.
            Me.RequestSeqID = DecodeIntegerValue(pbData, 0)
            Me.RequestMarketType = DecodeShortValue(pbData, 4)
            Me.NumOfMarkets = DecodeShortValue(pbData, 6)
            Me.MarketID = DecodeIntegerValue(pbData, 8)
            Me.ContractSymbol = DecodeStringValue(pbData, 12, 35)
            Me.TradingStatus = DecodeStringValue(pbData, 47, 1)
            Me.OrderPriceDenominator = DecodeStringValue(pbData, 48, 1)
            Me.IncrementPrice = DecodeIntegerValue(pbData, 49)
            Me.IncrementQty = DecodeIntegerValue(pbData, 53)
            ' MinQty occupies bytes 57 to 60, so a body with the count byte at 61 and no legs is
            ' 62 bytes long.
            Me.MinQty = DecodeIntegerValue(pbData, 57)

            Dim lNumEntries As Int32 = 0
            Dim lRepeatingGroupSize As Int32 = 0
            Dim lCurrentOffset As Int32 = 0
            Dim lNewRepeatingGroupEntry As StrategyLeg

            ' The leg count is at 61 and the first leg starts at 62. A count of zero leaves Legs
            ' empty.
            lNumEntries = DecodeByteValue(pbData, 61)
            lCurrentOffset = 62

            ' Worked example: with two legs whose length bytes are 8, the first leg is read at 62
            ' (market 63, ratio 67, side 69) and the second at 70 (market 71, ratio 75, side 77).
            For liIter = 1 To lNumEntries
                lRepeatingGroupSize = DecodeByteValue(pbData, lCurrentOffset)
                lNewRepeatingGroupEntry = New StrategyLeg()

                ' Offsets inside a leg count from its length byte: +1 for LegMarketID, +5 after
                ' those four bytes for LegRatio, and +7 after the two-byte ratio for LegSide.
                lNewRepeatingGroupEntry.LegMarketID = DecodeIntegerValue(pbData, lCurrentOffset + 1)
                lNewRepeatingGroupEntry.LegRatio = DecodeShortValue(pbData, lCurrentOffset + 5)
                lNewRepeatingGroupEntry.LegSide = DecodeStringValue(pbData, lCurrentOffset + 7, 1)
                Me.Legs.Add(lNewRepeatingGroupEntry)

                ' Because the parser advances by the decoded size rather than LegBodyLen, any
                ' bytes in a leg beyond the three known fields are skipped.
                lCurrentOffset += lRepeatingGroupSize
            Next
        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            ' The root element is named after the message type, and each fixed field becomes one
            ' of its attributes.
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            XMLUtil.SaveAttribute(lXMLMsg, "RequestSeqID", Me.RequestSeqID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "RequestMarketType", Me.RequestMarketType.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "NumOfMarkets", Me.NumOfMarkets.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "MarketID", Me.MarketID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "ContractSymbol", Me.ContractSymbol.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "TradingStatus", Me.TradingStatus.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "OrderPriceDenominator", Me.OrderPriceDenominator.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "IncrementPrice", Me.IncrementPrice.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "IncrementQty", Me.IncrementQty.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "MinQty", Me.MinQty.ToString())

            Dim lXMLRptNode As XmlNode = Nothing
            For Each lRepeatingGroupEntry As StrategyLeg In Me.Legs
                ' Each leg becomes its own StrategyLeg child element, in list order, carrying the
                ' three leg fields as attributes.
                lXMLRptNode = lXMLDoc.CreateNode(XmlNodeType.Element, "StrategyLeg", "")
                lXMLMsg.AppendChild(lXMLRptNode)

                XMLUtil.SaveAttribute(lXMLRptNode, "LegMarketID", lRepeatingGroupEntry.LegMarketID)
                XMLUtil.SaveAttribute(lXMLRptNode, "LegRatio", lRepeatingGroupEntry.LegRatio)
                XMLUtil.SaveAttribute(lXMLRptNode, "LegSide", lRepeatingGroupEntry.LegSide)

            Next

            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactFuturesStrategyDefinition

