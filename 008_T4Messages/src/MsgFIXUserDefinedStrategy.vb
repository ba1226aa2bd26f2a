' Holds a FIX user-defined strategy response: request and response identifiers, a transaction time
' and a FIXSymbol that gathers instrument fields and repeating groups such as legs, underlyings,
' events, feed types, lot types, market segments and alternate IDs. ParseTag decodes one tag at a
' time into the fields and into the Symbol collections, adding group entries in the order the
' opening tags arrive. BuildMessageBytes writes a tag string back for the ICE version only, and
' BuildMessageXML renders the message as an XML element. InitMessageData resets the fields and
' gives Symbol a fresh FIXSymbol, so each decode builds its groups on a new object.
Imports System
Imports System.Text

Imports T4.DataTypes
Imports System.Xml

Public Class MsgFIXUserDefinedStrategy
    Inherits MsgFIXBase
    'These are all the elements of my message
    Public SecurityResponseID As String
    Public SecurityResponseType As String
    Public SecurityReqID As String
    ''' <summary>
    ''' InitMessageData replaces this reference rather than clearing it, so code still holding the
    ''' old FIXSymbol keeps the previous data.
    ''' </summary>
    Public Symbol As FIXSymbol
    Public TransactTime As String

    ''' <summary>
    ''' Constructor for building an outgoing message; the category is fixed at Depth.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXUserDefinedStrategy, MessageCategory.Depth)
    End Sub ' New

    ''' <summary>
    ''' These protected overloads let a subclass reuse this parsing and building under its own
    ''' MessageType while keeping the Depth category.
    ''' </summary>
    Protected Sub New(ByVal penMsgType As MessageType)
        MyBase.New(penMsgType, MessageCategory.Depth)
    End Sub ' New

    ''' <summary>
    ''' Constructor for a received message: the version and the raw bytes are handed to MsgFIXBase
    ''' together.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXUserDefinedStrategy, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub ' New

    Protected Sub New(ByVal penMsgType As MessageType, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub ' New


#Region "Message Handlers"
    Protected Overrides Sub InitMessageData()
        ' The base fields are reset first, then every own field becomes an empty string and Symbol
        ' a new instance.
        BaseInitMessageData()
        SecurityResponseID = ""
        SecurityResponseType = ""
        SecurityReqID = ""
        Symbol = New FIXSymbol()
        TransactTime = ""
    End Sub ' InitMessageData

    ''' <summary>
    ''' Starts from the base text and appends body tags only for ICE; for any other version the
    ''' result is the base part alone.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New System.Text.StringBuilder()
        sb.Append(BaseBuildMessage())
        Dim leg As FIXLeg

        Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(sb, "322", SecurityResponseID, False)
                AddTag(sb, "323", SecurityResponseType, False)
                AddTag(sb, "320", SecurityReqID, False)

                AddTag(sb, "55", Symbol.Symbol)
                AddTag(sb, "60", TransactTime)

                AddTag(sb, "58", Symbol.Text)

                ' The count tag 555 comes before the legs, and each leg then starts with 600; with
                ' an empty Legs list the loop writes no leg tags.
                AddTag(sb, "555", Symbol.Legs.Count, False)
                For Each leg In Symbol.Legs
                    AddTag(sb, "600", leg.LegSymbol, False)
                    AddTag(sb, "609", leg.LegSecurityType)
                    AddTag(sb, "624", leg.LegSide, False)
                    AddTag(sb, "623", leg.LegRatioQty)
                    AddTag(sb, "566", leg.LegPrice)
                    AddTag(sb, "1017", leg.LegOptionDelta)
                Next ' leg


            Case Else
        End Select ' which message version?


        ' Encoding.ASCII turns any character outside 7-bit ASCII into '?', so such text in a field
        ' does not come back unchanged.
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
    End Function ' BuildMessageBytes


    ''' <summary>
    ''' Maps one tag number and its text onto a field or a Symbol member. It returns True for every
    ''' listed tag, including those it ignores, and False only from Case Else for unrecognised tags.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        Select Case piTag
            Case 320 ' SecurityReqID
                SecurityReqID = psValue
            Case 322 ' SecurityResponseID
                SecurityResponseID = psValue
            Case 323 ' SecurityResponseType
                SecurityResponseType = psValue

            Case 167 : Symbol.SecurityType = psValue
            ' Tags 58 and 50 both write Symbol.Text, so when both arrive the one parsed later is
            ' kept.
            Case 58 : Symbol.Text = psValue
            Case 15 : Symbol.Currency = psValue
            Case 393 : Symbol.TotalNumSecurities = psValue
            Case 911 : Symbol.TotNumReports = psValue


            Case 1150 : Symbol.TradingReferencePrice = psValue
            Case 731 : Symbol.SettlPriceType = psValue
            Case 1149 : Symbol.HighLimitPrice = psValue
            Case 1148 : Symbol.LowLimitPrice = psValue
            Case 1151 : Symbol.SecurityGroup = psValue
            Case 1180 : Symbol.ApplID = psValue
            Case 9779 : Symbol.UserDefinedInstrument = psValue

            Case 55 : Symbol.Symbol = psValue
            Case 460 : Symbol.Product = psValue
            Case 107 : Symbol.SecurityDesc = psValue
            Case 336 : Symbol.TradingSessionID = psValue
            Case 48 : Symbol.SecurityID = psValue
            Case 50 : Symbol.Text = psValue
            Case 22 : Symbol.SecurityIDSource = psValue
            Case 207 : Symbol.SecurityExchange = psValue
            Case 461 : Symbol.CFICode = psValue
            Case 462 : Symbol.UnderlyingProduct = psValue
            Case 827 : Symbol.ExpirationCycle = psValue
            Case 1147 : Symbol.UnitOfMeasureQty = psValue
            Case 201 : Symbol.PutOrCall = psValue
            Case 202 : Symbol.StrikePrice = psValue
            Case 28836 : Symbol.StrikePricePrecision = psValue
            Case 28835 : Symbol.PricePrecision = psValue
            Case 28838 : Symbol.LowExercisePriceOptionIndicator = psValue
            Case 28837 : Symbol.BlockTradeEligibilityIndicator = psValue

            Case 1197 : Symbol.ValuationMethod = psValue
            Case 1193 : Symbol.SettlMethod = psValue
            Case 28834 : Symbol.SettlSubMethod = psValue


            Case 947 : Symbol.StrikeCurrency = psValue
            Case 562 : Symbol.MinTradeVol = psValue
            Case 1140 : Symbol.MaxTradeVol = psValue
            Case 120 : Symbol.SettlCurrency = psValue
            Case 1142 : Symbol.MatchAlgorithm = psValue
            Case 762 : Symbol.SecuritySubType = psValue
            Case 1143 : Symbol.MaxPriceVariation = psValue
            Case 200 : Symbol.MaturityMonthYear = psValue
            Case 205 : Symbol.MaturityDay = psValue
            Case 969 : Symbol.MinPriceIncrement = psValue
            Case 1146 : Symbol.MinPriceIncrementAmount = psValue
            Case 9787 : Symbol.DisplayFactor = psValue
            Case 9850 : Symbol.MinCabPrice = psValue
            Case 5770 : Symbol.PriceRatio = psValue
            Case 1435 : Symbol.ContractMultiplierUnit = psValue
            Case 1439 : Symbol.FlowScheduleType = psValue
            Case 231 : Symbol.ContractMultiplier = psValue
            Case 996 : Symbol.UnitofMeasure = psValue
            Case 5818 : Symbol.DecayQuantity = psValue
            Case 5819 : Symbol.DecayStartDate = psValue

            Case 5849 : Symbol.OriginalContractSize = psValue
            Case 5796 : Symbol.TradingReferenceDate = psValue
            Case 5792 : Symbol.OpenInterestQty = psValue
            Case 5791 : Symbol.ClearedVolume = psValue

            Case 980 : Symbol.SecurityUpdateAction = psValue
            Case 1482 : Symbol.OptPayoutType = psValue
            Case 1199 : Symbol.CapPrice = psValue
            Case 1200 : Symbol.FloorPrice = psValue
            Case 541 : Symbol.MaturityDate = psValue
            Case 206 : Symbol.OptAttribute = psValue
            Case 1194 : Symbol.ExerciseStyle = psValue
            Case 28832 : Symbol.OrigStrikePrice = psValue
            ' Either 25100 or 25034 sets ContractGenerationNumber; when both arrive the later one
            ' wins.
            Case 25100, 25034 : Symbol.ContractGenerationNumber = psValue

            ' Events
            Case 864 : Exit Select ' no value, just there for repeating
            ' Tag 865 opens a new FIXEvent, and 866 and 1145 write into the latest one, so they
            ' must follow an 865; with no event yet, Count - 1 is -1 and the assignment has no
            ' entry to reach.
            Case 865 : Symbol.Events.Add(New FIXEvent) : Symbol.Events(Symbol.Events.Count - 1).EventType = psValue
            Case 866 : Symbol.Events(Symbol.Events.Count - 1).EventDate = psValue
            Case 1145 : Symbol.Events(Symbol.Events.Count - 1).EventTime = psValue
            ' Count tags such as 1141 and 711 are accepted but not stored; group sizes come from
            ' the opening tags instead.
            Case 1141 ' NoOfEvents

            ' FeedType
            Case 1022 : Symbol.FeedTypes.Add(New FIXFeedType()) : Symbol.FeedTypes(Symbol.FeedTypes.Count - 1).MDFeedType = psValue
            ' Tag 264 fills the feed type opened by the preceding 1022.
            Case 264 : Symbol.FeedTypes(Symbol.FeedTypes.Count - 1).MarketDepth = psValue
            Case 711 ' NoUnderlyings

            ' handle underlyings
            Case 311 : Symbol.Underlyings.Add(New FIXUnderlying) : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingSymbol = Trim(psValue)
            ' All underlying detail tags write into the last FIXUnderlying, which tag 311 creates.
            ' Each new 311 starts the next underlying, and its symbol, like the 9004 and 9005 leg
            ' symbols, is trimmed.
            Case 310 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingSecurityType = psValue
            Case 307 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingSecurityDes = psValue
            Case 313 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingMaturityMonthYear = psValue
            Case 314 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingMaturityDay = psValue
            Case 315 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingPutOrCall = psValue
            Case 316 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingStrikePrice = psValue
            Case 308 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingSecurityExchange = psValue
            Case 319 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).RatioQty = psValue
            Case 436 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingContractMultiplier = psValue
            Case 54 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).Side = psValue
            Case 20010 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).TradingGroupInfo = psValue
            Case 326 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).SecurityTradingStatus = psValue
            Case 9013 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).IncrementPrice = psValue
            Case 9014 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).IncrementQty = psValue
            Case 9017 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).LotSize = psValue

            Case 9083 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).NumOfDecimalPrice = psValue
            Case 9084 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).NumOfDecimalQty = psValue
            Case 9030 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).BaseNumLots = psValue
            Case 9031 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).NumBlocks = psValue
            Case 9032 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).TickValue = psValue
            Case 9061 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).ProductId = psValue
            Case 9091 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).ClearedAlias = psValue
            Case 9092 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).Denominator = psValue
            Case 9093 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).InitialMargin = psValue
            Case 9094 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).LotMultiplier = psValue
            Case 9095 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).ProductType = psValue
            Case 9002 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).ImpliedType = psValue
            Case 9004 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).PrimaryLegSymbol = Trim(psValue)
            Case 9005 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).SecondaryLegSymbol = Trim(psValue)

            Case 309 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingSecurityID = psValue
            Case 305 : Symbol.Underlyings(Symbol.Underlyings.Count - 1).UnderlyingSecurityIDSource = psValue

            Case 457 : Exit Select ' no value, just there for repeating for specific legs
            ' Alternate IDs nest inside the current underlying: 458 adds an entry to that
            ' underlying's list and 459 sets the source on the entry just added.
            Case 458 : With Symbol.Underlyings(Symbol.Underlyings.Count - 1)
                    .UnderlyingSecurityAltID.Add(New FIXSecurityAltID)
                    .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count - 1).SecurityAltID = psValue
                End With
            Case 459 : With Symbol.Underlyings(Symbol.Underlyings.Count - 1)
                    .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count - 1).SecurityAltIDSource = psValue
                End With

            Case 887 : Exit Select ' no value, just there for repeating for specific legs
            ' Stips follow the same nesting: 888 appends a stip to the current underlying and 889
            ' sets its value.
            Case 888 : With Symbol.Underlyings(Symbol.Underlyings.Count - 1)
                    .UnderlyingStips.Add(New FIXUnderlyingStip)
                    .UnderlyingStips(.UnderlyingStips.Count - 1).UnderlyingStipType = psValue
                End With
            Case 889 : With Symbol.Underlyings(Symbol.Underlyings.Count - 1)
                    .UnderlyingStips(.UnderlyingStips.Count - 1).UnderlyingStipValue = psValue
                End With


            Case 870 : Exit Select ' No value, just there for repeating
            ' Tag 871 opens an instrument attribute and 872 sets the value of the latest one.
            Case 871 : Symbol.InstAttribs.Add(New FIXInstAttrib) : Symbol.InstAttribs(Symbol.InstAttribs.Count - 1).InstAttribType = psValue
            Case 872 : Symbol.InstAttribs(Symbol.InstAttribs.Count - 1).InstAttribValue = psValue

            ' handle legs
            Case 555 : Exit Select ' no value, just there for repeating
            ' The tag that opens a leg depends on the version. For 10 and 12, tag 602 creates the
            ' leg and 600 writes into it, so 602 must come first; for other versions 600 creates
            ' it. Example, version 12 with 602=A, 600=B, 602=C, 600=D: this gives two legs, (ID A,
            ' symbol B) and (ID C, symbol D).
            Case 600 : Select Case MessageVersion ' LegSymbol
                    Case 10, 12
                        ' see 602 below

                    Case Else
                        Symbol.Legs.Add(New FIXLeg)
                End Select
                Symbol.Legs(Symbol.Legs.Count - 1).LegSymbol = psValue
            Case 623 : Symbol.Legs(Symbol.Legs.Count - 1).LegRatioQty = psValue
            Case 624 : Symbol.Legs(Symbol.Legs.Count - 1).LegSide = psValue
            Case 608 : Symbol.Legs(Symbol.Legs.Count - 1).LegCFICode = psValue
            Case 764 : Symbol.Legs(Symbol.Legs.Count - 1).LegSecuritySubType = psValue
            ' This is the mirror of the 600 rule: only versions 10 and 12 add a leg here, and
            ' elsewhere 602 updates the leg that 600 opened.
            Case 602 : Select Case MessageVersion
                    Case 10, 12
                        Symbol.Legs.Add(New FIXLeg)

                    Case Else
                End Select
                Symbol.Legs(Symbol.Legs.Count - 1).LegSecurityID = psValue
            Case 603 : Symbol.Legs(Symbol.Legs.Count - 1).LegSecurityIDSource = psValue
            Case 556 : Symbol.Legs(Symbol.Legs.Count - 1).LegCurrency = psValue
            Case 609 : Symbol.Legs(Symbol.Legs.Count - 1).LegSecurityType = psValue
            Case 610 : Symbol.Legs(Symbol.Legs.Count - 1).LegMaturityMonthYear = psValue
            Case 612 : Symbol.Legs(Symbol.Legs.Count - 1).LegStrikePrice = psValue
            Case 1358 : Symbol.Legs(Symbol.Legs.Count - 1).LegPutOrCall = psValue
            Case 942 : Symbol.Legs(Symbol.Legs.Count - 1).LegStrikeCurrency = psValue
            Case 566 : Symbol.Legs(Symbol.Legs.Count - 1).LegPrice = psValue
            Case 1017 : Symbol.Legs(Symbol.Legs.Count - 1).LegOptionDelta = psValue
            Case 616 : Symbol.Legs(Symbol.Legs.Count - 1).LegSecurityExchange = psValue
            Case 5795 : Symbol.Legs(Symbol.Legs.Count - 1).LegSecurityGroup = psValue
            Case 620 : Symbol.Legs(Symbol.Legs.Count - 1).LegSecurityDesc = psValue
            ' Tag 1234, like 1310 and 28805 below, is accepted and ignored.
            Case 1234
            ' Tag 1093 starts a lot type. Tag 1231 adds one only when the list is empty and
            ' otherwise sets MinLotSize on the latest entry, so a 1231 without a 1093 still yields
            ' a single entry.
            Case 1093 : Symbol.LotTypes.Add(New FIXLotType) : Symbol.LotTypes(Symbol.LotTypes.Count - 1).LotType = psValue
            Case 1231 : If Symbol.LotTypes.Count = 0 Then Symbol.LotTypes.Add(New FIXLotType)
                Symbol.LotTypes(Symbol.LotTypes.Count - 1).MinLotSize = psValue


            Case 454 : Exit Select ' no value, just there for repeating
            ' Tag 455 opens a security alt ID and 456 sets its source.
            Case 455 : Symbol.SecurityAltIDs.Add(New FIXSecurityAltID) : Symbol.SecurityAltIDs(Symbol.SecurityAltIDs.Count - 1).SecurityAltID = psValue
            Case 456 : Symbol.SecurityAltIDs(Symbol.SecurityAltIDs.Count - 1).SecurityAltIDSource = psValue

            Case 9365 : Symbol.PremPriceTickBreakPoint = psValue
            Case 9366 : Symbol.PremPriceTickAbove = psValue
            Case 9367 : Symbol.PremPriceTickBelow = psValue

            Case 1310
            ' Market segments open on 1300 for versions 10 and 12 and on 1144 for version 3; in
            ' other versions both tags write to the existing last segment. Example, version 3 with
            ' 1144=Y, 1377=M, 1300=S: one segment holds all three, because this 1300 adds nothing.
            Case 1300 : Select Case MessageVersion
                    Case 10, 12
                        Symbol.MarketSegments.Add(New FIXMarketSegment)

                    Case Else
                End Select
                Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).MarketSegmentID = psValue
            Case 1144 : If MessageVersion = 3 Then Symbol.MarketSegments.Add(New FIXMarketSegment)
                Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).ImpliedMarketIndicator = psValue
            Case 1377 : Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).MultilegModel = psValue

            Case 28805
            ' Tag 28806 adds a price range rule to the current market segment, so a segment must
            ' already exist.
            Case 28806 : With Symbol.MarketSegments(Symbol.MarketSegments.Count - 1)
                    .PriceRangeRules.Add(New FIXPriceRangeRule)
                    .PriceRangeRules(.PriceRangeRules.Count - 1).PriceRangeRuleID = psValue
                End With


            ' TransactTime is stored on the message itself, not on Symbol.
            Case 60 : TransactTime = psValue

            Case Else
                Return False

        End Select

        ' Every handled case reaches this line, including the Exit Select count tags and the empty
        ' cases.
        Return True

    End Function ' ParseTag
#End Region ' Message Handlers

#Region "XML Functions"
    ''' <summary>
    ''' Builds a detached element named after the MessageType and adds the base attributes and the
    ''' four own fields. Symbol then writes its part onto the same node, and only the element's XML
    ''' text is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim docXML As New XmlDocument()
        Dim node As XmlNode = docXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        docXML.AppendChild(node)

        SaveBaseAttributes(node)
        XMLUtil.SaveAttribute(node, "SecurityResponseID", SecurityResponseID)
        XMLUtil.SaveAttribute(node, "SecurityResponseType", SecurityResponseType)
        XMLUtil.SaveAttribute(node, "SecurityReqID", SecurityReqID)
        XMLUtil.SaveAttribute(node, "TransactTime", TransactTime, False)
        Symbol.AddMessageXML(node)

        Return node.OuterXml
    End Function
#End Region

End Class
