' Holds an option strategy definition message and converts it three ways: into a binary payload
' (BuildMessageBytes), back from that payload (ParseMessageBytes), and into an XML element
' (BuildMessageXML). The payload has a fixed 65-byte header, then a one-byte leg count and the
' legs, then a one-byte hedge count and the hedges. Each leg and each hedge starts with its own
' length byte. Build and Parse must agree field for field on order and width, so a change to one
' needs the same change in the other. Legs and HedgeLegs are shared by all three directions, and
' InitMessageData creates them empty.
Imports System.Xml
Imports System.IO

Public Class MsgICEImpactOptionStrategyDefinition
    Inherits MsgICEImpactMessageBase

    Public RequestSeqID As Integer
    Public RequestMarketType As Short
    Public NumOfMarkets As Short
    Public MarketID As Integer
    Public UnderlyingMarketID As Integer
    ''' <summary>
    ''' ContractSymbol takes a fixed 35-byte slot at offsets 16–50, and TradingStatus and
    ''' OrderPriceDenominator take one byte each, at 51 and 52.
    ''' </summary>
    Public ContractSymbol As String
    Public TradingStatus As String
    Public OrderPriceDenominator As String
    Public IncrementPrice As Integer
    Public IncrementQty As Integer
    Public MinQty As Integer

    ''' <summary>
    ''' Each list is written with a one-byte count, so it can hold 0 to 255 entries; an empty list
    ''' writes a single zero byte and no entries.
    ''' </summary>
    Public Legs As List(Of StrategyLeg)
    Public HedgeLegs As List(Of HedgeDefinition)

    Public Class StrategyLeg
        Public LegMarketID As Integer
        Public LegUnderlyingMarketID As Integer
        Public LegRatio As Short
        Public LegSide As String
        ''' <summary>
        ''' The length includes the leading length byte itself: 1 + 4 (market) + 4 (underlying) + 2
        ''' (ratio) + 1 (side) = 12.
        ''' </summary>
        Public Shared ReadOnly LegBodyLen As Byte = 12
    End Class

    Public Class HedgeDefinition
        Public HedgeMarketID As Integer
        Public HedgeSecurityType As String
        Public HedgeSide As String
        Public HedgePrice As Long
        Public HedgePriceDenominator As String
        Public HedgeDelta As Short
        ''' <summary>
        ''' Again the length byte counts itself: 1 + 4 market + 1 security type + 1 side + 8 price +
        ''' 1 denominator + 2 delta = 18.
        ''' </summary>
        Public Shared ReadOnly HedgeBodyLen As Byte = 18
    End Class

    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionStrategyDefinition, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactOptionStrategyDefinition, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Sets the string fields to empty so the XML builder can call ToString on them. Creates fresh
    ''' lists so a parse never appends to entries left from earlier use.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ContractSymbol = ""
        TradingStatus = ""
        OrderPriceDenominator = ""

        Legs = New List(Of StrategyLeg)
        HedgeLegs = New List(Of HedgeDefinition)
    End Sub

    ''' <summary>
    ''' Writes the header in the order and widths that ParseMessageBytes reads at fixed offsets,
    ''' then writes each list as a count byte followed by length-prefixed entries.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream = New MemoryStream
        Dim oBinaryWriter = New BinaryWriter(MemStream)

        EncodeIntegerValue(RequestSeqID, oBinaryWriter)
        EncodeShortValue(RequestMarketType, oBinaryWriter)
        EncodeShortValue(NumOfMarkets, oBinaryWriter)
        EncodeIntegerValue(MarketID, oBinaryWriter)
        EncodeIntegerValue(UnderlyingMarketID, oBinaryWriter)
        EncodeStringValue(ContractSymbol, 35, oBinaryWriter)
        EncodeStringValue(TradingStatus, 1, oBinaryWriter)
        EncodeStringValue(OrderPriceDenominator, 1, oBinaryWriter)
        EncodeIntegerValue(IncrementPrice, oBinaryWriter)
        EncodeIntegerValue(IncrementQty, oBinaryWriter)
        EncodeIntegerValue(MinQty, oBinaryWriter)
        ' The count is stored in one byte, so more than 255 legs cannot be represented.
        EncodeByteValue(CType(Legs.Count, Byte), oBinaryWriter)
        For Each oStrategyLeg As StrategyLeg In Legs
            ' A constant body length is written here, not a measured one, so it must match the
            ' bytes the next four calls actually write.
            EncodeByteValue(StrategyLeg.LegBodyLen, oBinaryWriter)
            EncodeIntegerValue(oStrategyLeg.LegMarketID, oBinaryWriter)
            EncodeIntegerValue(oStrategyLeg.LegUnderlyingMarketID, oBinaryWriter)
            EncodeShortValue(oStrategyLeg.LegRatio, oBinaryWriter)
            EncodeStringValue(oStrategyLeg.LegSide, 1, oBinaryWriter)
        Next
        EncodeByteValue(CType(HedgeLegs.Count, Byte), oBinaryWriter)
        For Each oHedge As HedgeDefinition In HedgeLegs
            ' Each hedge is prefixed with the constant 18, which lets a reader step over the entry
            ' by its length alone.
            EncodeByteValue(HedgeDefinition.HedgeBodyLen, oBinaryWriter)
            EncodeIntegerValue(oHedge.HedgeMarketID, oBinaryWriter)
            EncodeStringValue(oHedge.HedgeSecurityType, 1, oBinaryWriter)
            EncodeStringValue(oHedge.HedgeSide, 1, oBinaryWriter)
            EncodeLongValue(oHedge.HedgePrice, oBinaryWriter)
            EncodeStringValue(oHedge.HedgePriceDenominator, 1, oBinaryWriter)
            EncodeShortValue(oHedge.HedgeDelta, oBinaryWriter)
        Next
        Return MemStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the header at fixed offsets, then walks both variable lists with a running cursor.
    ''' InitMessageData runs first so the lists are empty before entries are added.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim lmLegsCount As Integer
        Dim liLegFinish As Integer
        Dim lmLegBodyLen As Integer
        Dim lmIndex As Integer
        Dim oStrategyLeg As StrategyLeg

        Dim lmHedgeCount As Integer
        Dim liHedgeFinish As Integer
        Dim lmHedgeBodyLen As Integer
        Dim lmHedgeIndex As Integer
        Dim oHedge As HedgeDefinition

        InitMessageData()

        RequestSeqID = DecodeIntegerValue(pbData, 0)
        RequestMarketType = DecodeShortValue(pbData, 4)
        NumOfMarkets = DecodeShortValue(pbData, 6)
        MarketID = DecodeIntegerValue(pbData, 8)
        UnderlyingMarketID = DecodeIntegerValue(pbData, 12)
        ContractSymbol = DecodeStringValue(pbData, 16, 35)
        TradingStatus = DecodeStringValue(pbData, 51, 1)
        OrderPriceDenominator = DecodeStringValue(pbData, 52, 1)
        IncrementPrice = DecodeIntegerValue(pbData, 53)
        IncrementQty = DecodeIntegerValue(pbData, 57)
        MinQty = DecodeIntegerValue(pbData, 61)
        lmLegsCount = DecodeByteValue(pbData, 65)
        ' Example: with two legs the cursor moves 66 → 78 → 90, so the hedge count is read at 90
        ' and the first hedge starts at 91.
        liLegFinish = 66
        For lmIndex = 1 To lmLegsCount
            lmLegBodyLen = DecodeByteValue(pbData, liLegFinish)
            oStrategyLeg = New StrategyLeg
            oStrategyLeg.LegMarketID = DecodeIntegerValue(pbData, liLegFinish + 1)
            oStrategyLeg.LegUnderlyingMarketID = DecodeIntegerValue(pbData, liLegFinish + 5)
            oStrategyLeg.LegRatio = DecodeShortValue(pbData, liLegFinish + 9)
            oStrategyLeg.LegSide = DecodeStringValue(pbData, liLegFinish + 11, 1)
            Legs.Add(oStrategyLeg)
            ' The cursor advances by the length byte found in the data, not by LegBodyLen, so any
            ' extra bytes beyond the 12 read here are skipped. With zero legs the cursor stays at
            ' 66.
            liLegFinish = liLegFinish + lmLegBodyLen
        Next
        lmHedgeCount = DecodeByteValue(pbData, liLegFinish + 0)
        liHedgeFinish = liLegFinish + 1
        For lmHedgeIndex = 1 To lmHedgeCount
            lmHedgeBodyLen = DecodeByteValue(pbData, liHedgeFinish + 0)
            oHedge = New HedgeDefinition
            oHedge.HedgeMarketID = DecodeIntegerValue(pbData, liHedgeFinish + 1)
            oHedge.HedgeSecurityType = DecodeStringValue(pbData, liHedgeFinish + 5, 1)
            oHedge.HedgeSide = DecodeStringValue(pbData, liHedgeFinish + 6, 1)
            oHedge.HedgePrice = DecodeLongValue(pbData, liHedgeFinish + 7)
            oHedge.HedgePriceDenominator = DecodeStringValue(pbData, liHedgeFinish + 15, 1)
            oHedge.HedgeDelta = DecodeShortValue(pbData, liHedgeFinish + 16)
            Me.HedgeLegs.Add(oHedge)
            ' Hedges follow the same rule: the cursor steps by the received body length.
            liHedgeFinish = liHedgeFinish + lmHedgeBodyLen
        Next
    End Sub

    ''' <summary>
    ''' Builds one element named after the message type, with the header fields as attributes and
    ''' one StrategyLeg or HedgeDefinition child per list entry. List counts are not written,
    ''' because they follow from the number of children.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument
        Dim oMessageNode As XmlNode
        Dim oStrategyLegNode As XmlNode
        Dim oHedgeDefnNode As XmlNode

        oMessageNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "RequestMarketType", RequestMarketType.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "NumOfMarkets", NumOfMarkets.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "UnderlyingMarketID", UnderlyingMarketID.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "ContractSymbol", ContractSymbol.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "TradingStatus", TradingStatus.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "OrderPriceDenominator", OrderPriceDenominator.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "IncrementPrice", IncrementPrice.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "IncrementQty", IncrementQty.ToString)
        XMLUtil.SaveAttribute(oMessageNode, "MinQty", MinQty.ToString)
        For Each oStrategyLeg As StrategyLeg In Legs
            oStrategyLegNode = oDoc.CreateNode(XmlNodeType.Element, "StrategyLeg", "")
            oMessageNode.AppendChild(oStrategyLegNode)
            XMLUtil.SaveAttribute(oStrategyLegNode, "LegMarketID", oStrategyLeg.LegMarketID)
            XMLUtil.SaveAttribute(oStrategyLegNode, "LegUnderlyingMarketID", oStrategyLeg.LegUnderlyingMarketID)
            XMLUtil.SaveAttribute(oStrategyLegNode, "LegRatio", oStrategyLeg.LegRatio)
            XMLUtil.SaveAttribute(oStrategyLegNode, "LegSide", oStrategyLeg.LegSide)
        Next
        For Each oHedge As HedgeDefinition In HedgeLegs
            oHedgeDefnNode = oDoc.CreateNode(XmlNodeType.Element, "HedgeDefinition", "")
            oMessageNode.AppendChild(oHedgeDefnNode)
            XMLUtil.SaveAttribute(oHedgeDefnNode, "HedgeMarketID", oHedge.HedgeMarketID)
            XMLUtil.SaveAttribute(oHedgeDefnNode, "HedgeSecurityType", oHedge.HedgeSecurityType)
            XMLUtil.SaveAttribute(oHedgeDefnNode, "HedgeSide", oHedge.HedgeSide)
            XMLUtil.SaveAttribute(oHedgeDefnNode, "HedgePrice", oHedge.HedgePrice)
            XMLUtil.SaveAttribute(oHedgeDefnNode, "HedgePriceDenominator", oHedge.HedgePriceDenominator)
            XMLUtil.SaveAttribute(oHedgeDefnNode, "HedgeDelta", oHedge.HedgeDelta)
        Next
        Return oMessageNode.OuterXml
    End Function

End Class
