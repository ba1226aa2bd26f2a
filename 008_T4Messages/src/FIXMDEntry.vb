''' <summary>
''' Holds one market data entry as a flat set of string fields plus two nested lists, and writes it
''' as an MDEntry XML element under a parent node the caller supplies. Every scalar field starts as
''' an empty string, so serialization can read each one without a null check. Values are stored
''' already formatted, and nothing here parses or validates them. AddMessageXML creates the element,
''' appends it, and writes one attribute per scalar field in a fixed order. It then hands the same
''' element to each instrument leg and each chart data item, so they nest their own elements inside
''' it. A second call appends a second MDEntry element.
''' </summary>
Public Class FIXMDEntry
    Public MDUpdateAction As String = ""
    Public DeleteReason As String = ""
    Public MDEntryType As String = ""
    Public Symbol As String = ""
    Public MDEntryPx As String = ""
    Public MDEntryPxType As String = ""
    Public MDEntrySize As String = ""
    Public MDEntryDate As String = ""
    Public MDEntryTime As String = ""
    Public TimeInForce As String = ""
    Public OrderID As String = ""
    Public OrdType As String = ""
    Public TradeType As String = ""
    Public OrderState As String = ""
    Public SequenceId As String = ""
    Public ImpliedIndicator As String = ""
    Public TotalVolumeTraded As String = ""
    Public Text As String = ""
    Public OpenCloseSettleFlag As String = ""
    Public RptSeq As String = ""
    Public QuoteCondition As String = ""
    Public TradeCondition As String = ""
    Public MDPriceLevel As String = ""
    Public NumberOfOrders As String = ""
    Public SecurityID As String = ""
    Public SecurityIDSource As String = ""
    Public TradingSessionID As String = ""
    Public TickDirection As String = ""
    Public NetChgPrevDay As String = ""
    Public TradeVolume As String = ""
    Public MDQuoteType As String = ""
    Public AggressorSide As String = ""
    Public MatchEventIndicator As String = ""
    Public SettlDate As String = ""
    Public FixingBracket As String = ""
    Public MDEntryPositionNo As String = ""
    Public MDEntryID As String = ""
    Public MDMkt As String = ""
    Public LocationID As String = ""
    Public DeskID As String = ""
    Public ExecInst As String = ""
    Public SellerDays As String = ""
    Public CustomerSize As String = ""
    Public ProfessionalSize As String = ""
    Public HighPx As String = ""
    Public LowPx As String = ""
    Public Currency As String = ""
    Public MDEntryPriceDifferential As String = ""
    Public MDEntryPremium As String = ""
    Public MDEntryMarketMakerID As String = ""
    Public TradeSeqNoSeries As String = ""
    Public TradeSeqNo As String = ""
    Public TradeDate As String = ""
    Public TradeTime As String = ""
    Public MatchType As String = ""
    Public MDEntrySession As String = ""
    Public MDSource As String = ""
    Public CFICode As String = ""
    ''' <summary>
    ''' Created along with the instance, so AddMessageXML can loop over it without a null check. An
    ''' empty list adds no child elements, and legs are written in list order.
    ''' </summary>
    Public InstrumentLegs As New List(Of FIXInstrumentLeg)
    Public StrikePrice As String = ""
    Public TradingSessionSubID As String = ""
    Public FastMarketIndicator As String = ""
    Public SecurityTradingStatus As String = ""
    Public MDGapIndicator As String = ""
    Public AggressorTimestamp As String = ""
    Public NumberOfBuyOrders As String = ""
    Public NumberOfSellOrders As String = ""
    Public EncodedTextLength As String = ""
    Public EncodedText As String = ""
    Public EncodedTextCRC As String = ""
    ''' <summary>
    ''' Also created with the instance and written in list order, after all instrument legs.
    ''' </summary>
    Public ChartData As New List(Of FIXChartData)
    Public TradeID As String = ""

    ''' <summary>
    ''' Builds the element through the document that owns poRoot, because an XmlNode created by a
    ''' different document can't be appended to it. poRoot must be a node inside a document, not the
    ''' XmlDocument itself: that object's OwnerDocument is Nothing, and the call would throw. The
    ''' result is the new child under poRoot; nothing is returned.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        ' The empty namespace URI makes MDEntry an unqualified element. It is appended before its
        ' attributes are set, which changes nothing, because oNode stays the same live node either
        ' way.
        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "MDEntry", "")
        poRoot.AppendChild(oNode)

        ' Each field becomes an attribute named after it, in the order of these calls. The string
        ' is passed as held, so an MDEntryPx set to "101.25" is handed over as that exact text.
        XMLUtil.SaveAttribute(oNode, "MDUpdateAction", Me.MDUpdateAction)
        XMLUtil.SaveAttribute(oNode, "DeleteReason", Me.DeleteReason)
        XMLUtil.SaveAttribute(oNode, "MDEntryType", Me.MDEntryType)
        XMLUtil.SaveAttribute(oNode, "Symbol", Me.Symbol)
        XMLUtil.SaveAttribute(oNode, "MDEntryPx", Me.MDEntryPx)
        XMLUtil.SaveAttribute(oNode, "MDEntryPxType", Me.MDEntryPxType)
        XMLUtil.SaveAttribute(oNode, "MDEntrySize", Me.MDEntrySize)
        XMLUtil.SaveAttribute(oNode, "MDEntryDate", Me.MDEntryDate)
        XMLUtil.SaveAttribute(oNode, "MDEntryTime", Me.MDEntryTime)
        XMLUtil.SaveAttribute(oNode, "TimeInForce", Me.TimeInForce)
        XMLUtil.SaveAttribute(oNode, "OrderID", Me.OrderID)
        XMLUtil.SaveAttribute(oNode, "OrdType", Me.OrdType)
        XMLUtil.SaveAttribute(oNode, "TradeType", Me.TradeType)
        XMLUtil.SaveAttribute(oNode, "OrderState", Me.OrderState)
        XMLUtil.SaveAttribute(oNode, "SequenceId", Me.SequenceId)
        XMLUtil.SaveAttribute(oNode, "ImpliedIndicator", Me.ImpliedIndicator)
        XMLUtil.SaveAttribute(oNode, "TotalVolumeTraded", Me.TotalVolumeTraded)
        XMLUtil.SaveAttribute(oNode, "Text", Me.Text)
        XMLUtil.SaveAttribute(oNode, "OpenCloseSettleFlag", Me.OpenCloseSettleFlag)
        XMLUtil.SaveAttribute(oNode, "RptSeq", Me.RptSeq)
        XMLUtil.SaveAttribute(oNode, "QuoteCondition", Me.QuoteCondition)
        XMLUtil.SaveAttribute(oNode, "TradeCondition", Me.TradeCondition)
        XMLUtil.SaveAttribute(oNode, "MDPriceLevel", Me.MDPriceLevel)
        XMLUtil.SaveAttribute(oNode, "NumberOfOrders", Me.NumberOfOrders)
        XMLUtil.SaveAttribute(oNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oNode, "SecurityIDSource", Me.SecurityIDSource)
        XMLUtil.SaveAttribute(oNode, "TradingSessionID", Me.TradingSessionID)
        XMLUtil.SaveAttribute(oNode, "TickDirection", Me.TickDirection)
        XMLUtil.SaveAttribute(oNode, "NetChgPrevDay", Me.NetChgPrevDay)
        XMLUtil.SaveAttribute(oNode, "TradeVolume", Me.TradeVolume)
        XMLUtil.SaveAttribute(oNode, "MDQuoteType", Me.MDQuoteType)
        XMLUtil.SaveAttribute(oNode, "AggressorSide", Me.AggressorSide)
        XMLUtil.SaveAttribute(oNode, "MatchEventIndicator", Me.MatchEventIndicator)
        XMLUtil.SaveAttribute(oNode, "SettlDate", Me.SettlDate)
        XMLUtil.SaveAttribute(oNode, "FixingBracket", Me.FixingBracket)
        XMLUtil.SaveAttribute(oNode, "MDEntryPositionNo", Me.MDEntryPositionNo)
        XMLUtil.SaveAttribute(oNode, "MDEntryID", Me.MDEntryID)
        XMLUtil.SaveAttribute(oNode, "MDMkt", Me.MDMkt)
        XMLUtil.SaveAttribute(oNode, "LocationID", Me.LocationID)
        XMLUtil.SaveAttribute(oNode, "DeskID", Me.DeskID)
        XMLUtil.SaveAttribute(oNode, "ExecInst", Me.ExecInst)
        XMLUtil.SaveAttribute(oNode, "SellerDays", Me.SellerDays)
        XMLUtil.SaveAttribute(oNode, "CustomerSize", Me.CustomerSize)
        XMLUtil.SaveAttribute(oNode, "ProfessionalSize", Me.ProfessionalSize)
        XMLUtil.SaveAttribute(oNode, "HighPx", Me.HighPx)
        XMLUtil.SaveAttribute(oNode, "LowPx", Me.LowPx)
        XMLUtil.SaveAttribute(oNode, "Currency", Me.Currency)
        XMLUtil.SaveAttribute(oNode, "MDEntryPriceDifferential", Me.MDEntryPriceDifferential)
        XMLUtil.SaveAttribute(oNode, "MDEntryPremium", Me.MDEntryPremium)
        XMLUtil.SaveAttribute(oNode, "MDEntryMarketMakerID", Me.MDEntryMarketMakerID)
        XMLUtil.SaveAttribute(oNode, "TradeSeqNoSeries", Me.TradeSeqNoSeries)
        XMLUtil.SaveAttribute(oNode, "TradeSeqNo", Me.TradeSeqNo)
        XMLUtil.SaveAttribute(oNode, "TradeDate", Me.TradeDate)
        XMLUtil.SaveAttribute(oNode, "TradeTime", Me.TradeTime)
        XMLUtil.SaveAttribute(oNode, "MatchType", Me.MatchType)
        XMLUtil.SaveAttribute(oNode, "MDEntrySession", Me.MDEntrySession)
        XMLUtil.SaveAttribute(oNode, "MDSource", Me.MDSource)
        ' CFICode and StrikePrice are the only two calls in this method that pass False as a third
        ' argument to XMLUtil.SaveAttribute. Keep that argument with them if these lines are moved
        ' or copied.
        XMLUtil.SaveAttribute(oNode, "CFICode", Me.CFICode, False)
        XMLUtil.SaveAttribute(oNode, "StrikePrice", Me.StrikePrice, False)
        XMLUtil.SaveAttribute(oNode, "TradingSessionSubID", Me.TradingSessionSubID)
        XMLUtil.SaveAttribute(oNode, "FastMarketIndicator", Me.FastMarketIndicator)
        XMLUtil.SaveAttribute(oNode, "SecurityTradingStatus", Me.SecurityTradingStatus)
        XMLUtil.SaveAttribute(oNode, "MDGapIndicator", Me.MDGapIndicator)
        XMLUtil.SaveAttribute(oNode, "AggressorTimestamp", Me.AggressorTimestamp)
        XMLUtil.SaveAttribute(oNode, "NumberOfBuyOrders", Me.NumberOfBuyOrders)
        XMLUtil.SaveAttribute(oNode, "NumberOfSellOrders", Me.NumberOfSellOrders)
        XMLUtil.SaveAttribute(oNode, "EncodedTextLength", Me.EncodedTextLength)
        XMLUtil.SaveAttribute(oNode, "EncodedText", Me.EncodedText)
        XMLUtil.SaveAttribute(oNode, "EncodedTextCRC", Me.EncodedTextCRC)
        ' TradeID is written last among the attributes even though it is declared after ChartData.
        ' Attribute order therefore follows these calls, not the field order.
        XMLUtil.SaveAttribute(oNode, "TradeID", Me.TradeID)


        ' Children are nested after all attributes are set. Each leg receives oNode as its root,
        ' so its element lands inside this MDEntry rather than beside it.
        For Each o As FIXInstrumentLeg In Me.InstrumentLegs
            o.AddMessageXML(oNode)
        Next

        ' Chart data follows the legs, so inside MDEntry every leg element comes before every
        ' chart data element.
        For Each o As FIXChartData In Me.ChartData
            o.AddMessageXML(oNode)
        Next


    End Sub

End Class
