' Holds FIX message data as plain string fields and lists, and writes it into an XML tree as
' nested elements. Each AddMessageXML builds one element from the OwnerDocument of the node it is
' given, appends it under that node, writes its scalar fields as attributes through
' XMLUtil.SaveAttribute, then calls AddMessageXML on each object in its child lists with the new
' element as the parent, so the element nesting follows the object nesting. FIXSymbol is the root
' of the largest tree, with FIXUnderlying and its stipulations below it. The node passed in must
' sit inside a document, because an XmlDocument's own OwnerDocument is Nothing. FIXTag and
' FIXTradeLeg carry data only and have no XML output here.
Option Strict Off
''' <summary>
''' A single FIX tag number with its value kept as text.
''' </summary>
Public Class FIXTag
	''' <summary>
	''' The -1 initializer never survives construction, because the only constructor takes a tag and
	''' assigns it after the field initializers run.
	''' </summary>
	Public Tag As Integer = -1
	Public Value As String = ""
	Public Sub New(ByVal piTag As Integer, ByVal psValue As String)
		Tag = piTag
		Value = psValue
	End Sub
End Class
''' <summary>
''' Unlike the other classes here, these fields have no initializers, so any leg field not set stays
''' Nothing rather than an empty string.
''' </summary>
Public Class FIXTradeLeg
	Public LegSecurityIDSource As String
	Public LegSecurityID As String
	Public LegSymbol As String
	Public LegCFICode As String
	Public LegPromptType As String
	Public LegMaturityDate As String
	Public LegMaturityRollingPrompt As String
	Public LegLastPx As String
	Public LegLastQty As String
	Public LegSide As String
	Public LegExecID As String
	''' <summary>
	''' Kept as a string like every other field, so any numeric use needs an explicit conversion by
	''' the caller.
	''' </summary>
	Public NoFillsIndex As String
End Class
''' <summary>
''' A trade sequence number paired with the series it belongs to, emitted as one attribute-only
''' element.
''' </summary>
Public Class FixTradeSeqNoSeries
	Public TradeSeqNoSeries As String = ""
	Public TradeSeqNo As String = ""

	''' <summary>
	''' Leaves both fields at their empty-string defaults for callers that fill them in afterwards.
	''' </summary>
	Public Sub New()

	End Sub
	Public Sub New(ByVal psSeries As String, ByVal psSeqNo As String)
		Me.TradeSeqNoSeries = psSeries
		Me.TradeSeqNo = psSeqNo
	End Sub

	''' <summary>
	''' Adds a TradeSeqNoSeries element under poRoot whose two attributes carry the series and
	''' number; the element and one attribute share the name TradeSeqNoSeries.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim toNode As Xml.XmlNode
		' An empty namespace URI gives an element with no namespace, matching every other element
		' created in this file.
		toNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "TradeSeqNoSeries", "")
		' The element is attached before its attributes are written, so if a SaveAttribute call
		' throws, a partly filled element is already in the tree.
		poRoot.AppendChild(toNode)

		XMLUtil.SaveAttribute(toNode, "TradeSeqNoSeries", TradeSeqNoSeries)
		XMLUtil.SaveAttribute(toNode, "TradeSeqNo", TradeSeqNo)
	End Sub
End Class
''' <summary>
''' One instrument definition: scalar fields all default to empty strings and every repeating group
''' starts as an empty list, so a freshly built symbol serializes to a Symbol element with no child
''' elements.
''' </summary>
Public Class FIXSymbol
	Public Symbol As String = ""
	Public OrderQty As String = ""
	Public Side As String = ""
	Public TransactTime As String = ""
	Public SecurityID As String = ""
	Public SecurityIDSource As String = ""
	Public QuoteType As String = ""
	Public ProductComplex As String = ""
	Public CFICode As String = ""
	Public PromptType As String = ""
	Public MaturityDate As String = ""
	Public MaturityRollingPrompt As String = ""
	Public RollingPromptDate As String = ""
	Public MaturityAveragePrompt As String = ""
	Public SecurityStrikeType As String = ""
	Public PutOrCall As String = ""
	Public StrikePrice As String = ""
	Public StrikePricePrecision As String = ""
	Public PricePrecision As String = ""
	''' <summary>
	''' Declared among the scalar fields, but its strikes are written near the end of AddMessageXML,
	''' after the security alternate IDs.
	''' </summary>
	Public Strikes As New System.Collections.Generic.List(Of FIXStrike)
	Public LowExercisePriceOptionIndicator As String = ""
	Public BlockTradeEligibilityIndicator As String = ""
	Public ValuationMethod As String = ""
	Public SettlMethod As String = ""
	Public SettlSubMethod As String = ""
	Public SecurityType As String = ""
	Public Text As String = ""
	Public Currency As String = ""
	Public TotalNumSecurities As String = ""
	Public TotNumReports As String = ""
	Public TradingReferencePrice As String = ""
	Public SettlPriceType As String = ""
	Public HighLimitPrice As String = ""
	Public LowLimitPrice As String = ""
	Public SecurityGroup As String = ""
	Public ApplID As String = ""
	Public UserDefinedInstrument As String = ""
	Public SecurityDesc As String = ""
	Public TradingSessionID As String = ""
	Public SecurityExchange As String = ""
	Public UnderlyingProduct As String = ""
	Public ExpirationCycle As String = ""
	Public UnitOfMeasureQty As String = ""
	Public StrikeCurrency As String = ""
	Public MinTradeVol As String = ""
	Public MaxTradeVol As String = ""
	Public SettlCurrency As String = ""
	Public MatchAlgorithm As String = ""
	Public SecuritySubType As String = ""
	Public MaxPriceVariation As String = ""
	Public MaturityMonthYear As String = ""
	Public MaturityDay As String = ""
    Public MinPriceIncrement As String = ""

    Public MinPriceIncrementAmount As String = ""
	Public DisplayFactor As String = ""
	Public MinCabPrice As String = ""

    Public PriceRatio As String = ""
    Public ContractMultiplierUnit As String = ""
    Public FlowScheduleType As String = ""
    Public ContractMultiplier As String = ""
    Public UnitofMeasure As String = ""
    Public DecayQuantity As String = ""
    Public DecayStartDate As String = ""
    Public OriginalContractSize As String = ""
    Public TradingReferenceDate As String = ""
    Public OpenInterestQty As String = ""
    Public ClearedVolume As String = ""
    Public SecurityUpdateAction As String = ""
    Public Product As String = ""
    Public OptPayoutType As String = ""
    Public CapPrice As String = ""
    Public FloorPrice As String = ""
    Public PremPriceTickBreakPoint As String = ""
    Public PremPriceTickAbove As String = ""
    Public PremPriceTickBelow As String = ""
    Public IsMonthlyContract As String = ""
    Public OptAttribute As String = ""
    Public ExerciseStyle As String = ""
    Public OrigStrikePrice As String = ""
    Public ContractGenerationNumber As String = ""
    Public SecurityStatus As String = ""
    Public SecurityTradingStatus As String = ""

	''' <summary>
	''' Each list below is written as a run of child elements under the Symbol element, in the order
	''' the loops in AddMessageXML visit them, not in this declaration order.
	''' </summary>
	Public Events As New System.Collections.Generic.List(Of FIXEvent)
	Public FeedTypes As New System.Collections.Generic.List(Of FIXFeedType)
	Public Underlyings As New System.Collections.Generic.List(Of FIXUnderlying)
    Public InstAttribs As New System.Collections.Generic.List(Of FIXInstAttrib)
    Public Legs As New System.Collections.Generic.List(Of FIXLeg)
    Public LotTypes As New System.Collections.Generic.List(Of FIXLotType)

    ' FIXSecurityAltID
    Public SecurityAltIDs As New System.Collections.Generic.List(Of FIXSecurityAltID)

    ' FIXMarketSegment
    Public MarketSegments As New System.Collections.Generic.List(Of FIXMarketSegment)

	''' <summary>
	''' Creates a Symbol element under poNode, writes every scalar field as an attribute, then
	''' appends the child elements of each repeating group. Attribute order follows these calls
	''' rather than the field declarations, for example MaturityDay comes straight after
	''' MaturityDate and IsMonthlyContract after Currency, which changes the text of the output but
	''' not its XML meaning.
	''' </summary>
	Public Sub AddMessageXML(ByVal poNode As Xml.XmlNode)
		Dim toNode As Xml.XmlNode
		toNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Symbol", "")
		' Appended first, so the attribute calls and child loops below all work on a node that is
		' already part of poNode's subtree.
		poNode.AppendChild(toNode)

		' Values are handed to SaveAttribute exactly as stored, with no parsing or range checks,
		' so a malformed price or date reaches the XML unchanged.
		XMLUtil.SaveAttribute(toNode, "Symbol", Symbol)
		XMLUtil.SaveAttribute(toNode, "OrderQty", OrderQty)
		XMLUtil.SaveAttribute(toNode, "Side", Side)
		XMLUtil.SaveAttribute(toNode, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(toNode, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(toNode, "SecurityIDSource", SecurityIDSource)
		XMLUtil.SaveAttribute(toNode, "QuoteType", QuoteType)
		XMLUtil.SaveAttribute(toNode, "CFICode", CFICode)
		XMLUtil.SaveAttribute(toNode, "PromptType", PromptType)
		XMLUtil.SaveAttribute(toNode, "MaturityDate", MaturityDate)
        XMLUtil.SaveAttribute(toNode, "MaturityDay", MaturityDay)
		XMLUtil.SaveAttribute(toNode, "MaturityRollingPrompt", MaturityRollingPrompt)
		XMLUtil.SaveAttribute(toNode, "RollingPromptDate", RollingPromptDate)
		XMLUtil.SaveAttribute(toNode, "MaturityAveragePrompt", MaturityAveragePrompt)
		XMLUtil.SaveAttribute(toNode, "SecurityStrikeType", SecurityStrikeType)
		XMLUtil.SaveAttribute(toNode, "PutOrCall", PutOrCall)
		XMLUtil.SaveAttribute(toNode, "StrikePrice", StrikePrice)
		XMLUtil.SaveAttribute(toNode, "StrikePricePrecision", StrikePricePrecision)
		XMLUtil.SaveAttribute(toNode, "PricePrecision", PricePrecision)
		XMLUtil.SaveAttribute(toNode, "ProductComplex", ProductComplex)
		XMLUtil.SaveAttribute(toNode, "LowExercisePriceOptionIndicator", LowExercisePriceOptionIndicator)
		XMLUtil.SaveAttribute(toNode, "BlockTradeEligibilityIndicator", BlockTradeEligibilityIndicator)
		XMLUtil.SaveAttribute(toNode, "ValuationMethod", ValuationMethod)
		XMLUtil.SaveAttribute(toNode, "SettlMethod", SettlMethod)
		XMLUtil.SaveAttribute(toNode, "SettlSubMethod", SettlSubMethod)
		XMLUtil.SaveAttribute(toNode, "SecurityType", SecurityType)
		XMLUtil.SaveAttribute(toNode, "Text", Text)
		XMLUtil.SaveAttribute(toNode, "Currency", Currency)
        XMLUtil.SaveAttribute(toNode, "IsMonthlyContract", IsMonthlyContract)
        XMLUtil.SaveAttribute(toNode, "TotalNumSecurities", TotalNumSecurities)
		XMLUtil.SaveAttribute(toNode, "TotNumReports", TotNumReports)
		XMLUtil.SaveAttribute(toNode, "TradingReferencePrice", TradingReferencePrice)
		XMLUtil.SaveAttribute(toNode, "SettlPriceType", SettlPriceType)
		XMLUtil.SaveAttribute(toNode, "HighLimitPrice", HighLimitPrice)
		XMLUtil.SaveAttribute(toNode, "LowLimitPrice", LowLimitPrice)
		XMLUtil.SaveAttribute(toNode, "SecurityGroup", SecurityGroup)
		XMLUtil.SaveAttribute(toNode, "ApplID", ApplID)
		XMLUtil.SaveAttribute(toNode, "UserDefinedInstrument", UserDefinedInstrument)
		XMLUtil.SaveAttribute(toNode, "SecurityDesc", SecurityDesc)
		XMLUtil.SaveAttribute(toNode, "TradingSessionID", TradingSessionID)
		XMLUtil.SaveAttribute(toNode, "SecurityExchange", SecurityExchange)
		XMLUtil.SaveAttribute(toNode, "UnderlyingProduct", UnderlyingProduct)
		XMLUtil.SaveAttribute(toNode, "ExpirationCycle", ExpirationCycle)
		XMLUtil.SaveAttribute(toNode, "UnitOfMeasureQty", UnitOfMeasureQty)
		XMLUtil.SaveAttribute(toNode, "StrikeCurrency", StrikeCurrency)
		XMLUtil.SaveAttribute(toNode, "MinTradeVol", MinTradeVol)
		XMLUtil.SaveAttribute(toNode, "MaxTradeVol", MaxTradeVol)
		XMLUtil.SaveAttribute(toNode, "SettlCurrency", SettlCurrency)
		XMLUtil.SaveAttribute(toNode, "MatchAlgorithm", MatchAlgorithm)
		XMLUtil.SaveAttribute(toNode, "SecuritySubType", SecuritySubType)
		XMLUtil.SaveAttribute(toNode, "MaxPriceVariation", MaxPriceVariation)
        XMLUtil.SaveAttribute(toNode, "MaturityMonthYear", MaturityMonthYear)
		XMLUtil.SaveAttribute(toNode, "MinPriceIncrement", MinPriceIncrement)
        XMLUtil.SaveAttribute(toNode, "MinPriceIncrementAmount", MinPriceIncrementAmount)
		XMLUtil.SaveAttribute(toNode, "DisplayFactor", DisplayFactor)
		XMLUtil.SaveAttribute(toNode, "MinCabPrice", MinCabPrice)
        XMLUtil.SaveAttribute(toNode, "PriceRatio", PriceRatio)
        XMLUtil.SaveAttribute(toNode, "ContractMultiplierUnit", ContractMultiplierUnit)
        XMLUtil.SaveAttribute(toNode, "FlowScheduleType", FlowScheduleType)
        XMLUtil.SaveAttribute(toNode, "ContractMultiplier", ContractMultiplier)
        XMLUtil.SaveAttribute(toNode, "UnitofMeasure", UnitofMeasure)
        XMLUtil.SaveAttribute(toNode, "DecayQuantity", DecayQuantity)
        XMLUtil.SaveAttribute(toNode, "DecayStartDate", DecayStartDate)
        XMLUtil.SaveAttribute(toNode, "OriginalContractSize", OriginalContractSize)
        XMLUtil.SaveAttribute(toNode, "TradingReferenceDate", TradingReferenceDate)
        XMLUtil.SaveAttribute(toNode, "OpenInterestQty", OpenInterestQty)
        XMLUtil.SaveAttribute(toNode, "ClearedVolume", ClearedVolume)
        XMLUtil.SaveAttribute(toNode, "SecurityUpdateAction", SecurityUpdateAction)
        XMLUtil.SaveAttribute(toNode, "Product", Product)
        XMLUtil.SaveAttribute(toNode, "OptPayoutType", OptPayoutType)
        XMLUtil.SaveAttribute(toNode, "CapPrice", CapPrice)
        XMLUtil.SaveAttribute(toNode, "FloorPrice", FloorPrice)
        XMLUtil.SaveAttribute(toNode, "PremPriceTickBreakPoint", PremPriceTickBreakPoint)
        XMLUtil.SaveAttribute(toNode, "PremPriceTickAbove", PremPriceTickAbove)
        XMLUtil.SaveAttribute(toNode, "PremPriceTickBelow", PremPriceTickBelow)
        ' These four calls pass an explicit False as an extra argument to SaveAttribute while the
        ' others use its default; a new field of the same kind needs the same argument to be
        ' treated alike.
        XMLUtil.SaveAttribute(toNode, "OptAttribute", OptAttribute, False)
        XMLUtil.SaveAttribute(toNode, "ExerciseStyle", ExerciseStyle, False)
        XMLUtil.SaveAttribute(toNode, "OrigStrikePrice", OrigStrikePrice, False)
        XMLUtil.SaveAttribute(toNode, "ContractGenerationNumber", ContractGenerationNumber, False)
        XMLUtil.SaveAttribute(toNode, "SecurityStatus", SecurityStatus)
        XMLUtil.SaveAttribute(toNode, "SecurityTradingStatus", SecurityTradingStatus)

		' Child groups follow all attributes in a fixed order: events, feed types, underlyings,
		' instrument attributes, legs, lot types, alternate IDs, strikes, then market segments.
		' Within a group the list order is kept, and an empty list adds nothing. The loop variable
		' is named loLeg in every loop whatever the element type.
		For Each loLeg As FIXEvent In Events
			loLeg.AddMessageXML(toNode)
		Next

		For Each loLeg As FIXFeedType In FeedTypes
			loLeg.AddMessageXML(toNode)
		Next

		' Each FIXUnderlying writes its own stipulations and alternate IDs beneath it, so this
		' loop can add several levels of elements.
		For Each loLeg As FIXUnderlying In Underlyings
			loLeg.AddMessageXML(toNode)
		Next
        For Each loLeg As FIXInstAttrib In InstAttribs
            loLeg.AddMessageXML(toNode)
        Next
        For Each loLeg As FIXLeg In Legs
            loLeg.AddMessageXML(toNode)
        Next
        For Each loLeg As FIXLotType In LotTypes
            loLeg.AddMessageXML(toNode)
        Next

        ' The same FIXSecurityAltID type is written under Underlying elements too, so identical
        ' element shapes can appear at two depths.
        For Each loLeg As FIXSecurityAltID In SecurityAltIDs
            loLeg.AddMessageXML(toNode)
        Next
        ' Strikes are emitted here even though the field is declared near the top of the class.
        For Each loLeg As FIXStrike In Strikes
            loLeg.AddMessageXML(toNode)
        Next

        For Each loLeg As FIXMarketSegment In MarketSegments
            loLeg.AddMessageXML(toNode)
        Next


	End Sub
    ''' <summary>
    ''' Gives a one-line summary from four identifying fields for logging and display; a symbol with
    ''' only Symbol set to XYZ prints "Symbol: XYZ, CFICode: , PromptType: , MaturityDate: " because
    ''' the other fields default to empty strings.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Symbol: {0}, CFICode: {1}, PromptType: {2}, MaturityDate: {3}", Symbol, CFICode, PromptType, MaturityDate)
    End Function
End Class
''' <summary>
''' One underlying instrument of a symbol, serialized as an Underlying element with attributes
''' followed by its stipulation and alternate ID children.
''' </summary>
Public Class FIXUnderlying
    Public UnderlyingSymbol As String = ""
    Public UnderlyingSecurityType As String = ""
    Public UnderlyingSecurityDes As String = ""
    Public UnderlyingMaturityMonthYear As String = ""
    Public UnderlyingMaturityDay As String = ""
    Public UnderlyingPutOrCall As String = ""
    Public UnderlyingStrikePrice As String = ""
    Public UnderlyingSecurityExchange As String = ""
    Public RatioQty As String = ""
    Public UnderlyingContractMultiplier As String = ""
    Public Side As String = ""
    Public TradingGroupInfo As String = ""
    Public SecurityTradingStatus As String = ""
    Public IncrementPrice As String = ""
    Public IncrementQty As String = ""
    Public LotSize As String = ""
    Public NumOfDecimalPrice As String = ""
    Public NumOfDecimalQty As String = ""
    Public BaseNumLots As String = ""
    Public NumBlocks As String = ""
    Public TickValue As String = ""
	Public ProductId As String = ""
    Public ClearedAlias As String = ""
    Public Denominator As String = ""
    Public InitialMargin As String = ""
    Public LotMultiplier As String = ""
    Public ProductType As String = ""
    Public ImpliedType As String = ""
    Public PrimaryLegSymbol As String = ""
    Public SecondaryLegSymbol As String = ""

    ''' <summary>
    ''' These three are written after the other attributes, at the end of the attribute list.
    ''' </summary>
    Public UnderlyingSecurityID As String = ""
    Public UnderlyingSecurityIDSource As String = ""
    Public UnderlyingEndValue As String = ""

    ''' <summary>
    ''' Written before UnderlyingSecurityAltID in AddMessageXML, so stipulation elements always
    ''' precede alternate ID elements under an Underlying.
    ''' </summary>
    Public UnderlyingStips As New System.Collections.Generic.List(Of FIXUnderlyingStip)
    ''' <summary>
    ''' Holds several entries despite the singular name, and reuses the alternate ID type that
    ''' FIXSymbol uses for its own SecurityAltIDs.
    ''' </summary>
    Public UnderlyingSecurityAltID As New System.Collections.Generic.List(Of FIXSecurityAltID)


	''' <summary>
	''' Same pattern as FIXSymbol.AddMessageXML: create the Underlying element from poRoot's
	''' document, attach it, write the scalars, then let each child object append itself under it.
	''' </summary>
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim toNode As Xml.XmlNode
		toNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Underlying", "")
		' Attaching before filling means the element stays in the tree even if a later attribute
		' or child write fails.
		poRoot.AppendChild(toNode)

        XMLUtil.SaveAttribute(toNode, "UnderlyingSymbol", UnderlyingSymbol)
        XMLUtil.SaveAttribute(toNode, "UnderlyingSecurityType", UnderlyingSecurityType)
        XMLUtil.SaveAttribute(toNode, "UnderlyingSecurityDes", UnderlyingSecurityDes)
        XMLUtil.SaveAttribute(toNode, "UnderlyingMaturityMonthYear", UnderlyingMaturityMonthYear)
        XMLUtil.SaveAttribute(toNode, "UnderlyingMaturityDay", UnderlyingMaturityDay)
        XMLUtil.SaveAttribute(toNode, "UnderlyingPutOrCall", UnderlyingPutOrCall)
        XMLUtil.SaveAttribute(toNode, "UnderlyingStrikePrice", UnderlyingStrikePrice)
        XMLUtil.SaveAttribute(toNode, "UnderlyingSecurityExchange", UnderlyingSecurityExchange)
        XMLUtil.SaveAttribute(toNode, "RatioQty", RatioQty)
        XMLUtil.SaveAttribute(toNode, "UnderlyingContractMultiplier", UnderlyingContractMultiplier)
        XMLUtil.SaveAttribute(toNode, "Side", Side)
        XMLUtil.SaveAttribute(toNode, "TradingGroupInfo", TradingGroupInfo)
        XMLUtil.SaveAttribute(toNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(toNode, "IncrementPrice", IncrementPrice)
        XMLUtil.SaveAttribute(toNode, "IncrementQty", IncrementQty)
        XMLUtil.SaveAttribute(toNode, "LotSize", LotSize)
        XMLUtil.SaveAttribute(toNode, "NumOfDecimalPrice", NumOfDecimalPrice)
        XMLUtil.SaveAttribute(toNode, "NumOfDecimalQty", NumOfDecimalQty)
        XMLUtil.SaveAttribute(toNode, "BaseNumLots", BaseNumLots)
        XMLUtil.SaveAttribute(toNode, "NumBlocks", NumBlocks)
        XMLUtil.SaveAttribute(toNode, "TickValue", TickValue)
        XMLUtil.SaveAttribute(toNode, "ProductId", ProductId)
        XMLUtil.SaveAttribute(toNode, "ClearedAlias", ClearedAlias)
        XMLUtil.SaveAttribute(toNode, "Denominator", Denominator)
        XMLUtil.SaveAttribute(toNode, "InitialMargin", InitialMargin)
        XMLUtil.SaveAttribute(toNode, "LotMultiplier", LotMultiplier)
        XMLUtil.SaveAttribute(toNode, "ProductType", ProductType)
        XMLUtil.SaveAttribute(toNode, "ImpliedType", ImpliedType)
        XMLUtil.SaveAttribute(toNode, "PrimaryLegSymbol", PrimaryLegSymbol)
        XMLUtil.SaveAttribute(toNode, "SecondaryLegSymbol", SecondaryLegSymbol)

        XMLUtil.SaveAttribute(toNode, "UnderlyingSecurityID", UnderlyingSecurityID)
        XMLUtil.SaveAttribute(toNode, "UnderlyingSecurityIDSource", UnderlyingSecurityIDSource)
        XMLUtil.SaveAttribute(toNode, "UnderlyingEndValue", UnderlyingEndValue)

		' An underlying with no stipulations produces no UnderlyingStip elements; each stipulation
		' becomes one leaf element.
		For Each loLeg As FIXUnderlyingStip In UnderlyingStips
			loLeg.AddMessageXML(toNode)
		Next

        For Each loLeg As FIXSecurityAltID In UnderlyingSecurityAltID
            loLeg.AddMessageXML(toNode)
        Next

	End Sub
End Class

''' <summary>
''' A type and value pair for an underlying, written as a leaf UnderlyingStip element with two
''' attributes and no children.
''' </summary>
Public Class FIXUnderlyingStip
	Public UnderlyingStipType As String = ""
	Public UnderlyingStipValue As String = ""
	Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
		Dim toNode As Xml.XmlNode
		' The element name differs from both attribute names, so readers locate entries by element
		' name and read type and value from attributes.
		toNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "UnderlyingStip", "")
		poRoot.AppendChild(toNode)

		XMLUtil.SaveAttribute(toNode, "UnderlyingStipType", UnderlyingStipType)
		XMLUtil.SaveAttribute(toNode, "UnderlyingStipValue", UnderlyingStipValue)
	End Sub
End Class

''' <summary>
''' A price band with its tick size, written as a leaf TickRule element; FIXSymbol has no list of
''' these, so a caller must attach it to a node itself.
''' </summary>
Public Class FIXTickRule
	Public TickRuleProductComplex As String = ""
	''' <summary>
	''' Range bounds are stored as text and written verbatim; nothing here compares start with end
	''' or checks the increment.
	''' </summary>
	Public StartTickPriceRange As String = ""
	Public EndTickPriceRange As String = ""
	Public TickIncrement As String = ""

    ''' <summary>
    ''' Adds a TickRule element under poRoot with the product complex, the start and end of the
    ''' price range, and the increment as four attributes, in that order.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
        Dim toNode As Xml.XmlNode
        toNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "TickRule", "")
        ' Appended before the attributes are set, so the element is already under poRoot while its
        ' four values are written.
        poRoot.AppendChild(toNode)

        XMLUtil.SaveAttribute(toNode, "TickRuleProductComplex", TickRuleProductComplex)
        XMLUtil.SaveAttribute(toNode, "StartTickPriceRange", StartTickPriceRange)
        XMLUtil.SaveAttribute(toNode, "EndTickPriceRange", EndTickPriceRange)
        XMLUtil.SaveAttribute(toNode, "TickIncrement", TickIncrement)
    End Sub

End Class
