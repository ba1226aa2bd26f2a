''' <summary>
''' Holds groups of message values as plain strings and writes each group into an XML tree as one
''' element, with the values as attributes. Every class follows the same path: AddMessageXML creates
''' an element through the owner document of the node it is given, appends it to that node, then
''' hands each field to XMLUtil.SaveAttribute under an attribute named exactly like the field.
''' FIXMarketSegment is the one class that nests others; it passes its new element down to each
''' FIXPriceRangeRule so they become its children. The classes keep no state beyond their public
''' fields, so callers fill the fields first and then call AddMessageXML.
''' </summary>
Public Class FIXChartData
	''' <summary>
	''' Every ChartData value, whether a time, a count or a price in ticks, is kept as text that
	''' starts empty, so nothing here parses, checks or converts it; the string set by the caller is
	''' what reaches SaveAttribute.
	''' </summary>
	Public Change As String = ""
	Public TradeDate As String = ""
	''' <summary>
	''' Most values come in pairs of a time field and the value it stamps, such as MarketModeTime
	''' with MarketMode; the two are independent strings and nothing keeps them in step.
	''' </summary>
	Public MarketModeTime As String = ""
	Public MarketMode As String = ""
	Public SettlementTime As String = ""
	Public Settlement As String = ""
	Public HeldSettlementTime As String = ""
	Public HeldSettlement As String = ""
	Public OpenInterestTime As String = ""
	Public OpenInterest As String = ""
	Public ClearedVolumeTime As String = ""
	Public ClearedVolume As String = ""
	Public VWAPTime As String = ""
	Public VWAP As String = ""
	Public QuoteTime As String = ""
	Public BidTicks As String = ""
	Public BidRealVolume As String = ""
	Public BidImpliedVolume As String = ""
	Public OfferTicks As String = ""
	Public OfferRealVolume As String = ""
	Public OfferImpliedVolume As String = ""
	Public TPOStartTime As String = ""
	Public TPOTicks As String = ""
	Public TPOVolume As String = ""
	Public TPOVolumeAtBid As String = ""
	Public TPOVolumeAtOffer As String = ""
	Public TPOIsOpening As String = ""
	Public TPOIsClosing As String = ""
	Public TradeTime As String = ""
	Public TradeTicks As String = ""
	Public TradeVolume As String = ""
	Public TradeTickValue As String = ""
	Public TotalTradedVolume As String = ""
	Public DueToSpread As String = ""
	Public AtBidOrOffer As String = ""
	Public BarStartTime As String = ""
	Public BarCloseTime As String = ""
	Public BarOpenTicks As String = ""
	Public BarHighTicks As String = ""
	Public BarLowTicks As String = ""
	Public BarCloseTicks As String = ""
	Public BarVolume As String = ""
	Public BarBidVolume As String = ""
	Public BarOfferVolume As String = ""
	Public BarTradeCount As String = ""
	Public BarTradesAtBid As String = ""
	Public BarTradesAtOffer As String = ""
	Public TickChangeStartTime As String = ""
	Public TickChangeCloseTime As String = ""
	Public TickChangeVolume As String = ""
	Public TickChangeBidVolume As String = ""
	Public TickChangeOfferVolume As String = ""
	Public TickChangeTradeCount As String = ""
	Public TickChangeTradesAtBid As String = ""
	Public TickChangeTradesAtOffer As String = ""
	Public RFQTime As String = ""
	Public BuySell As String = ""
	Public Volume As String = ""
	Public Numerator As String = ""
	Public Denominator As String = ""
	Public PriceCode As String = ""
	Public TickValue As String = ""

	''' <summary>
	''' Builds one ChartData element under poRoot and writes all sixty-two fields to it in
	''' declaration order. Each call appends a new element and never looks for one already there, so
	''' calling it twice on the same root leaves two ChartData siblings.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		' The element is made by poRoot's OwnerDocument, so poRoot must be a node inside a
		' document; an XmlDocument passed as poRoot has no owner document and this line would
		' fail. The empty namespace argument puts the element in no namespace.
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "ChartData", "")
		' Appending before any attribute is set is fine because loNode is a reference to the same
		' node now in the tree, so the attributes written below still show up in the output.
		poRoot.AppendChild(loNode)

		' Change is the only ChartData attribute written with the three-argument form of
		' SaveAttribute; every other ChartData attribute passes False, and what that flag changes
		' is decided inside XMLUtil.
		XMLUtil.SaveAttribute(loNode, "Change", Change)
		' From here to the end of the method each call passes False; adding a new ChartData field
		' means adding both the field and a matching call here, or it never reaches the XML.
		XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate, False)
		XMLUtil.SaveAttribute(loNode, "MarketModeTime", MarketModeTime, False)
		XMLUtil.SaveAttribute(loNode, "MarketMode", MarketMode, False)
		XMLUtil.SaveAttribute(loNode, "SettlementTime", SettlementTime, False)
		XMLUtil.SaveAttribute(loNode, "Settlement", Settlement, False)
		XMLUtil.SaveAttribute(loNode, "HeldSettlementTime", HeldSettlementTime, False)
		XMLUtil.SaveAttribute(loNode, "HeldSettlement", HeldSettlement, False)
		XMLUtil.SaveAttribute(loNode, "OpenInterestTime", OpenInterestTime, False)
		XMLUtil.SaveAttribute(loNode, "OpenInterest", OpenInterest, False)
		XMLUtil.SaveAttribute(loNode, "ClearedVolumeTime", ClearedVolumeTime, False)
		XMLUtil.SaveAttribute(loNode, "ClearedVolume", ClearedVolume, False)
		XMLUtil.SaveAttribute(loNode, "VWAPTime", VWAPTime, False)
		XMLUtil.SaveAttribute(loNode, "VWAP", VWAP, False)
		XMLUtil.SaveAttribute(loNode, "QuoteTime", QuoteTime, False)
		XMLUtil.SaveAttribute(loNode, "BidTicks", BidTicks, False)
		XMLUtil.SaveAttribute(loNode, "BidRealVolume", BidRealVolume, False)
		XMLUtil.SaveAttribute(loNode, "BidImpliedVolume", BidImpliedVolume, False)
		XMLUtil.SaveAttribute(loNode, "OfferTicks", OfferTicks, False)
		XMLUtil.SaveAttribute(loNode, "OfferRealVolume", OfferRealVolume, False)
		XMLUtil.SaveAttribute(loNode, "OfferImpliedVolume", OfferImpliedVolume, False)
		XMLUtil.SaveAttribute(loNode, "TPOStartTime", TPOStartTime, False)
		XMLUtil.SaveAttribute(loNode, "TPOTicks", TPOTicks, False)
		XMLUtil.SaveAttribute(loNode, "TPOVolume", TPOVolume, False)
		XMLUtil.SaveAttribute(loNode, "TPOVolumeAtBid", TPOVolumeAtBid, False)
		XMLUtil.SaveAttribute(loNode, "TPOVolumeAtOffer", TPOVolumeAtOffer, False)
		XMLUtil.SaveAttribute(loNode, "TPOIsOpening", TPOIsOpening, False)
		XMLUtil.SaveAttribute(loNode, "TPOIsClosing", TPOIsClosing, False)
		XMLUtil.SaveAttribute(loNode, "TradeTime", TradeTime, False)
		XMLUtil.SaveAttribute(loNode, "TradeTicks", TradeTicks, False)
		XMLUtil.SaveAttribute(loNode, "TradeVolume", TradeVolume, False)
		XMLUtil.SaveAttribute(loNode, "TradeTickValue", TradeTickValue, False)
		XMLUtil.SaveAttribute(loNode, "TotalTradedVolume", TotalTradedVolume, False)
		XMLUtil.SaveAttribute(loNode, "DueToSpread", DueToSpread, False)
		XMLUtil.SaveAttribute(loNode, "AtBidOrOffer", AtBidOrOffer, False)
		XMLUtil.SaveAttribute(loNode, "BarStartTime", BarStartTime, False)
		XMLUtil.SaveAttribute(loNode, "BarCloseTime", BarCloseTime, False)
		XMLUtil.SaveAttribute(loNode, "BarOpenTicks", BarOpenTicks, False)
		XMLUtil.SaveAttribute(loNode, "BarHighTicks", BarHighTicks, False)
		XMLUtil.SaveAttribute(loNode, "BarLowTicks", BarLowTicks, False)
		XMLUtil.SaveAttribute(loNode, "BarCloseTicks", BarCloseTicks, False)
		XMLUtil.SaveAttribute(loNode, "BarVolume", BarVolume, False)
		XMLUtil.SaveAttribute(loNode, "BarBidVolume", BarBidVolume, False)
		XMLUtil.SaveAttribute(loNode, "BarOfferVolume", BarOfferVolume, False)
		XMLUtil.SaveAttribute(loNode, "BarTradeCount", BarTradeCount, False)
		XMLUtil.SaveAttribute(loNode, "BarTradesAtBid", BarTradesAtBid, False)
		XMLUtil.SaveAttribute(loNode, "BarTradesAtOffer", BarTradesAtOffer, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeStartTime", TickChangeStartTime, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeCloseTime", TickChangeCloseTime, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeVolume", TickChangeVolume, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeBidVolume", TickChangeBidVolume, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeOfferVolume", TickChangeOfferVolume, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeTradeCount", TickChangeTradeCount, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeTradesAtBid", TickChangeTradesAtBid, False)
		XMLUtil.SaveAttribute(loNode, "TickChangeTradesAtOffer", TickChangeTradesAtOffer, False)
		XMLUtil.SaveAttribute(loNode, "RFQTime", RFQTime, False)
		XMLUtil.SaveAttribute(loNode, "BuySell", BuySell, False)
		XMLUtil.SaveAttribute(loNode, "Volume", Volume, False)
		XMLUtil.SaveAttribute(loNode, "Numerator", Numerator, False)
		XMLUtil.SaveAttribute(loNode, "Denominator", Denominator, False)
		XMLUtil.SaveAttribute(loNode, "PriceCode", PriceCode, False)
		XMLUtil.SaveAttribute(loNode, "TickValue", TickValue, False)
	End Sub
End Class

''' <summary>
''' Carries one event as a type plus separate date and time strings and writes them as an Event
''' element.
''' </summary>
Public Class FIXEvent
	Public EventType As String = ""
	Public EventDate As String = ""
	Public EventTime As String = ""

	''' <summary>
	''' Appends a new Event element under poRoot each time it is called and writes the three fields
	''' with the default form of SaveAttribute, unlike most of ChartData.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Event", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "EventType", EventType)
		XMLUtil.SaveAttribute(loNode, "EventDate", EventDate)
		XMLUtil.SaveAttribute(loNode, "EventTime", EventTime)
	End Sub
End Class

''' <summary>
''' Groups the settings of one market data feed, including a primary and a secondary line each with
''' its own ID and sub-ID, and writes them as a Feed element.
''' </summary>
Public Class FIXFeed
	Public MDFeedType As String = ""
	Public MDBookType As String = ""
	Public MarketDepth As String = ""
	Public MarketDepthTimeInterval As String = ""
	Public MDRecoveryTimeInterval As String = ""
	Public MDPrimaryFeedLineID As String = ""
	Public MDPrimaryFeedLineSubID As String = ""
	Public MDSecondaryFeedLineID As String = ""
	Public MDSecondaryFeedLineSubID As String = ""

	''' <summary>
	''' Writes all nine fields with the default SaveAttribute form, in the order they are declared;
	''' poRoot must belong to a document, as for every AddMessageXML here.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Feed", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "MDFeedType", MDFeedType)
		XMLUtil.SaveAttribute(loNode, "MDBookType", MDBookType)
		XMLUtil.SaveAttribute(loNode, "MarketDepth", MarketDepth)
		XMLUtil.SaveAttribute(loNode, "MarketDepthTimeInterval", MarketDepthTimeInterval)
		XMLUtil.SaveAttribute(loNode, "MDRecoveryTimeInterval", MDRecoveryTimeInterval)
		XMLUtil.SaveAttribute(loNode, "MDPrimaryFeedLineID", MDPrimaryFeedLineID)
		XMLUtil.SaveAttribute(loNode, "MDPrimaryFeedLineSubID", MDPrimaryFeedLineSubID)
		XMLUtil.SaveAttribute(loNode, "MDSecondaryFeedLineID", MDSecondaryFeedLineID)
		XMLUtil.SaveAttribute(loNode, "MDSecondaryFeedLineSubID", MDSecondaryFeedLineSubID)
	End Sub
End Class

''' <summary>
''' Shares the MDFeedType and MarketDepth names with FIXFeed but writes them under a separate
''' FeedType element, so the two classes produce different XML even when the values match.
''' </summary>
Public Class FIXFeedType
	Public MDFeedType As String = ""
	Public MarketDepth As String = ""

	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "FeedType", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "MDFeedType", MDFeedType)
		XMLUtil.SaveAttribute(loNode, "MarketDepth", MarketDepth)
	End Sub
End Class

''' <summary>
''' Holds one fill as strings for its execution ID, price, quantity, liquidity indicator and match
''' ID; price and quantity are not parsed, so any text set by the caller is written as it stands.
''' </summary>
Public Class FIXFill
	Public FillExecID As String = ""
	Public FillPx As String = ""
	Public FillQty As String = ""
	Public FillLiquidityInd As String = ""
	Public FillMatchID As String = ""

	''' <summary>
	''' Each call adds one Fill element; a message with several fills needs one FIXFill per fill,
	''' each called against the same root.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Fill", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "FillExecID", FillExecID)
		XMLUtil.SaveAttribute(loNode, "FillPx", FillPx)
		XMLUtil.SaveAttribute(loNode, "FillQty", FillQty)
		XMLUtil.SaveAttribute(loNode, "FillLiquidityInd", FillLiquidityInd)
		XMLUtil.SaveAttribute(loNode, "FillMatchID", FillMatchID)
	End Sub
End Class

''' <summary>
''' Pairs a product complex with an eligibility indicator and writes them together as one FlexRule
''' element.
''' </summary>
Public Class FIXFlexRule
	Public FlexProductEligibilityComplex As String = ""
	Public FlexProductEligibilityIndicator As String = ""

	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "FlexRule", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "FlexProductEligibilityComplex", FlexProductEligibilityComplex)
		XMLUtil.SaveAttribute(loNode, "FlexProductEligibilityIndicator", FlexProductEligibilityIndicator)
	End Sub
End Class

''' <summary>
''' Records one hop as a comp ID, sending time and reference ID and writes them as a Hop element;
''' the order of Hop elements follows the order of the calls.
''' </summary>
Public Class FIXHop
	Public HopCompID As String = ""
	Public HopSendingTime As String = ""
	Public HopRefID As String = ""

	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Hop", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "HopCompID", HopCompID)
		XMLUtil.SaveAttribute(loNode, "HopSendingTime", HopSendingTime)
		XMLUtil.SaveAttribute(loNode, "HopRefID", HopRefID)
	End Sub
End Class

''' <summary>
''' Wraps a single qualifier string so it can be written as its own InquiryQualifier element.
''' </summary>
Public Class FIXInquiryQualifier
	Public CollInquiryQualifier As String = ""

	''' <summary>
	''' The empty constructor leaves the qualifier as an empty string, so the value must be set on
	''' the field before AddMessageXML is called.
	''' </summary>
	Sub New()
		CollInquiryQualifier = ""
	End Sub

	''' <summary>
	''' Lets a caller create and fill the qualifier in one step; the string is stored as given.
	''' </summary>
	Sub New(ByVal psCollInquiryQualifier As String)
		CollInquiryQualifier = psCollInquiryQualifier
	End Sub

	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "InquiryQualifier", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "CollInquiryQualifier", CollInquiryQualifier)
	End Sub
End Class

''' <summary>
''' Holds one type and value pair and writes it as an InstAttrib element; several attributes on one
''' instrument mean several instances.
''' </summary>
Public Class FIXInstAttrib
	Public InstAttribType As String = ""
	Public InstAttribValue As String = ""

	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "InstAttrib", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "InstAttribType", InstAttribType)
		XMLUtil.SaveAttribute(loNode, "InstAttribValue", InstAttribValue)
	End Sub
End Class

''' <summary>
''' Describes one instrument leg by its prompt type, rolling prompt, maturity date and average
''' prompt, written as an InstrumentLeg element.
''' </summary>
Public Class FIXInstrumentLeg
	''' <summary>
	''' Unlike the fields of every other class shown, these four have no initializer, so they hold
	''' Nothing rather than an empty string until set, and SaveAttribute receives Nothing for any
	''' left unset.
	''' </summary>
	Public PromptType As String
	Public MaturityRollingPrompt As String
	Public MaturityDate As String
	Public MaturityAveragePrompt As String

	''' <summary>
	''' Writes the four fields in declaration order with the default SaveAttribute form under a new
	''' InstrumentLeg element.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "InstrumentLeg", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "PromptType", PromptType)
		XMLUtil.SaveAttribute(loNode, "MaturityRollingPrompt", MaturityRollingPrompt)
		XMLUtil.SaveAttribute(loNode, "MaturityDate", MaturityDate)
		XMLUtil.SaveAttribute(loNode, "MaturityAveragePrompt", MaturityAveragePrompt)
	End Sub
End Class

''' <summary>
''' Holds the twenty-one values of one leg, from symbol and ratio through strike, delta, exchange
''' and account, and writes them as a Leg element.
''' </summary>
Public Class FIXLeg
	Public LegSymbol As String = ""
	Public LegRatioQty As String = ""
	Public LegSide As String = ""
	Public LegCFICode As String = ""
	Public LegSecurityType As String = ""
	Public LegSecuritySubType As String = ""
	Public LegSecurityID As String = ""
	Public LegSecurityIDSource As String = ""
	Public LegCurrency As String = ""
	Public LegMaturityMonthYearFormat As String = ""
	Public LegMaturityMonthYear As String = ""
	Public LegStrikePrice As String = ""
	Public LegStrikeCurrency As String = ""
	Public LegPrice As String = ""
	Public LegPutOrCall As String = ""
	Public LegOptionDelta As String = ""
	Public LegSecurityExchange As String = ""
	Public LegSecurityGroup As String = ""
	Public LegSecurityDesc As String = ""
	Public LegPositionEffect As String = ""
	Public LegAccount As String = ""

	''' <summary>
	''' Every field goes through the default SaveAttribute form in declaration order; a caller
	''' builds a multi-leg message by calling this once per FIXLeg on the same root.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "LegSymbol", LegSymbol)
		XMLUtil.SaveAttribute(loNode, "LegRatioQty", LegRatioQty)
		XMLUtil.SaveAttribute(loNode, "LegSide", LegSide)
		XMLUtil.SaveAttribute(loNode, "LegCFICode", LegCFICode)
		XMLUtil.SaveAttribute(loNode, "LegSecurityType", LegSecurityType)
		XMLUtil.SaveAttribute(loNode, "LegSecuritySubType", LegSecuritySubType)
		XMLUtil.SaveAttribute(loNode, "LegSecurityID", LegSecurityID)
		XMLUtil.SaveAttribute(loNode, "LegSecurityIDSource", LegSecurityIDSource)
		XMLUtil.SaveAttribute(loNode, "LegCurrency", LegCurrency)
		XMLUtil.SaveAttribute(loNode, "LegMaturityMonthYearFormat", LegMaturityMonthYearFormat)
		XMLUtil.SaveAttribute(loNode, "LegMaturityMonthYear", LegMaturityMonthYear)
		XMLUtil.SaveAttribute(loNode, "LegStrikePrice", LegStrikePrice)
		XMLUtil.SaveAttribute(loNode, "LegStrikeCurrency", LegStrikeCurrency)
		XMLUtil.SaveAttribute(loNode, "LegPrice", LegPrice)
		XMLUtil.SaveAttribute(loNode, "LegPutOrCall", LegPutOrCall)
		XMLUtil.SaveAttribute(loNode, "LegOptionDelta", LegOptionDelta)
		XMLUtil.SaveAttribute(loNode, "LegSecurityExchange", LegSecurityExchange)
		XMLUtil.SaveAttribute(loNode, "LegSecurityGroup", LegSecurityGroup)
		XMLUtil.SaveAttribute(loNode, "LegSecurityDesc", LegSecurityDesc)
		XMLUtil.SaveAttribute(loNode, "LegPositionEffect", LegPositionEffect)
		XMLUtil.SaveAttribute(loNode, "LegAccount", LegAccount)
	End Sub
End Class

''' <summary>
''' Pairs a lot type with its minimum size; the element and one of its attributes are both named
''' LotType, which XML keeps apart.
''' </summary>
Public Class FIXLotType
	Public LotType As String = ""
	Public MinLotSize As String = ""

	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "LotType", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "LotType", LotType)
		XMLUtil.SaveAttribute(loNode, "MinLotSize", MinLotSize)
	End Sub
End Class

''' <summary>
''' Holds one set of values for exposure duration, cumulative quantity, percent count, delta, vega
''' and product complex, written as a MarketMakerParameter element.
''' </summary>
Public Class FIXMarketMakerParameter
	Public ExposureDuration As String = ""
	Public CumQty As String = ""
	Public PctCount As String = ""
	Public Delta As String = ""
	Public Vega As String = ""
	Public ProductComplex As String = ""

	''' <summary>
	''' Writes the six fields in declaration order with the default SaveAttribute form.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "MarketMakerParameter", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "ExposureDuration", ExposureDuration)
		XMLUtil.SaveAttribute(loNode, "CumQty", CumQty)
		XMLUtil.SaveAttribute(loNode, "PctCount", PctCount)
		XMLUtil.SaveAttribute(loNode, "Delta", Delta)
		XMLUtil.SaveAttribute(loNode, "Vega", Vega)
		XMLUtil.SaveAttribute(loNode, "ProductComplex", ProductComplex)
	End Sub
End Class

''' <summary>
''' Describes one market segment and owns a list of price range rules that are written as child
''' elements of its own element.
''' </summary>
Public Class FIXMarketSegment
	Public MarketSegmentID As String = ""
	Public ImpliedMarketIndicator As String = ""
	Public MultilegModel As String = ""
	''' <summary>
	''' The list is created with the instance, so it starts empty rather than Nothing; an empty list
	''' simply produces a MarketSegment element with no children.
	''' </summary>
	Public PriceRangeRules As New List(Of FIXPriceRangeRule)

	''' <summary>
	''' Writes the segment's attributes first and then each rule beneath the new element, so the
	''' element is complete in the tree by the time the rules attach to it.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		Dim loElement As FIXPriceRangeRule
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "MarketSegment", "")
		poRoot.AppendChild(loNode)

		' MarketSegmentID uses the default SaveAttribute form while the next two pass False, the
		' same split ChartData makes between Change and its other fields.
		XMLUtil.SaveAttribute(loNode, "MarketSegmentID", MarketSegmentID)
		XMLUtil.SaveAttribute(loNode, "ImpliedMarketIndicator", ImpliedMarketIndicator, False)
		XMLUtil.SaveAttribute(loNode, "MultilegModel", MultilegModel, False)
		' Each rule receives loNode rather than poRoot, so rules nest inside this segment; they
		' come out in list order, and a rule added twice to the list is written twice.
		For Each loElement In PriceRangeRules
			loElement.AddMessageXML(loNode)
		Next loElement
	End Sub
End Class

''' <summary>
''' Pairs a product complex with a match algorithm and match type and writes them as one MatchRule
''' element.
''' </summary>
Public Class FIXMatchRule
	Public MatchRuleProductComplex As String = ""
	Public MatchAlgorithm As String = ""
	Public MatchType As String = ""

	''' <summary>
	''' Appends a new MatchRule element under poRoot on each call and writes all three fields with
	''' the default SaveAttribute form.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim loNode As Xml.XmlNode
		loNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "MatchRule", "")
		poRoot.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "MatchRuleProductComplex", MatchRuleProductComplex)
		XMLUtil.SaveAttribute(loNode, "MatchAlgorithm", MatchAlgorithm)
		XMLUtil.SaveAttribute(loNode, "MatchType", MatchType)
	End Sub
End Class
