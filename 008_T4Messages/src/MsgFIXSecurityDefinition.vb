' Holds one security-definition message and moves it between FIX-style tag=value text, its own
' string fields and XML. InitMessageData blanks every field and gives the message a fresh
' FIXSymbol. ParseTag then fills those fields and the symbol's repeating groups one tag at a time.
' BuildMessageBytes writes them back out in a tag layout chosen by MessageVersion, and
' BuildMessageXML turns the same data into attributes. Instrument data and all repeating groups
' live on Symbol, while request, response and status values sit in this class's own fields. Groups
' are rebuilt during parsing by opening a new entry on a group's leading tag and writing later
' tags into the newest entry, so the order of tags matters in both directions.
Option Explicit On

Imports System.Text
Imports System.Xml

''' <summary>
''' Inherits the message plumbing from MsgFIXBase and overrides four members: field reset,
''' per-version byte building, tag-to-field mapping and XML output.
''' </summary>
Public Class MsgFIXSecurityDefinition : Inherits MsgFIXBase

#Region "Class Variables"

    ''' <summary>
    ''' Every value is kept as the raw string text seen in the message. Nothing here converts or
    ''' checks numbers, times or codes, so a caller that needs arithmetic must parse the value
    ''' itself.
    ''' </summary>
    Public SecurityReqID As String
    Public SecurityResponseID As String
    Public SecurityRequestType As String
    Public SecurityResponseType As String
    ''' <summary>
    ''' NoRpts, ListSeqNo and NoRelatdSym are copied in and out as plain values. They are never
    ''' compared with the size of any collection, unlike the group counts that BuildMessageBytes
    ''' takes from Symbol's lists.
    ''' </summary>
    Public NoRpts As String
    Public ListSeqNo As String
    Public NoRelatdSym As String
    ''' <summary>
    ''' Symbol carries the instrument fields and every repeating group: underlyings, legs, events,
    ''' feed types, instrument attributes, lot types, alternate IDs and market segments. The
    ''' declaration has no New, so Symbol is Nothing until InitMessageData runs, and
    ''' BuildMessageBytes, ParseTag and BuildMessageXML all dereference it.
    ''' </summary>
    Public Symbol As FIXSymbol
    Public LastUpdateTime As String
    ''' <summary>
    ''' ReturnCode and RejectReasonCode are written out only by the version 7 layout, as tags 5555
    ''' and 9466.
    ''' </summary>
    Public ReturnCode As String
    Public RejectReasonCode As String

    ''' <summary>
    ''' These eight values are written only by the version 12 layout; TransactTime is also written
    ''' by version 10, as tag 60.
    ''' </summary>
    Public NumberOfSecurities As String
    Public SecurityStatus As String
    Public PrevAdjustedOpenInterest As String
    Public PrevUnadjustedOpenInterest As String
    Public PriorSettlPrice As String
    Public PrevSettlPx As String
    Public PrevClosePx As String
    Public TransactTime As String

    ''' <summary>
    ''' ManualOrderIndicator and AutoQuoteRequest are written only by version 1, and
    ''' SupportedOrderTypes only by version 8 under tag 40.
    ''' </summary>
    Public ManualOrderIndicator As String
    Public AutoQuoteRequest As String
    Public SupportedOrderTypes As String
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates an empty message of type FIXSecurityDefinition. All four constructors use
    ''' MessageCategory.Depth.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXSecurityDefinition, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Lets a subclass reuse this class's layouts and parser under another message type. The
    ''' category stays Depth, and the XML root element takes the subclass's type name.
    ''' </summary>
    Protected Sub New(ByVal penMsgType As MessageType)
        MyBase.New(penMsgType, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Passes the version number and the received bytes to the base constructor, with the type
    ''' fixed to FIXSecurityDefinition.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXSecurityDefinition, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Subclass form of the byte constructor: the caller picks the message type, and the version
    ''' and raw bytes go to the base.
    ''' </summary>
    Protected Sub New(ByVal penMsgType As MessageType, ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(penMsgType, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Initialization"

    ''' <summary>
    ''' Puts every field into a known empty state so that a build or parse starts clean.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        ' The base message's own fields are reset first, then this class's fields.
        BaseInitMessageData()

        ' Scalar fields start as empty strings rather than Nothing, so building or XML output
        ' never meets an unset string here.
        SecurityReqID = ""
        SecurityResponseID = ""
        SecurityRequestType = ""
        SecurityResponseType = ""
        NoRpts = ""
        ListSeqNo = ""
        NoRelatdSym = ""
        LastUpdateTime = ""
        ' A new FIXSymbol throws away any earlier legs, events, underlyings and other groups.
        ' Without it, group tags from a later parse would be appended after the old entries,
        ' because ParseTag only ever adds to these lists.
        Symbol = New FIXSymbol
        ReturnCode = ""
        RejectReasonCode = ""

        NumberOfSecurities = ""
        SecurityStatus = ""
        PrevAdjustedOpenInterest = ""
        PrevUnadjustedOpenInterest = ""
        PriorSettlPrice = ""
        PrevSettlPx = ""
        PrevClosePx = ""
        TransactTime = ""

        ManualOrderIndicator = ""
        AutoQuoteRequest = ""
        SupportedOrderTypes = ""

    End Sub

#End Region

#Region "Build Message"

    ''' <summary>
    ''' Produces the outgoing message bytes. It starts from the base text, appends the tags for the
    ''' current MessageVersion and encodes the result as ASCII. Where a layout writes a group count,
    ''' the count is read from the same Symbol list that the following loop walks. So with two legs,
    ''' 555 carries 2 and is followed by exactly two leg runs. The True/False flag on AddTag differs
    ''' between layouts for the same tag: 48 is False in version 3 and True in version 7. Copy it
    ''' per layout, not per tag.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mysMessage As New StringBuilder

        ' The base text goes first, so every message-specific tag follows whatever the base
        ' writes.
        mysMessage.Append(BaseBuildMessage())

        ' The layouts handled are 1, 2, 3, 5, 6, 7, 8, 10 and 12. There is no Case Else, so any
        ' other version, for example 4, 9 or 11, produces only the base text.
        Select Case MessageVersion

            Case 2      '   FIX version 4_2_change
                ' Version 2 writes the request identifiers and security type first, then text,
                ' currency and the counter fields, then one block per underlying.
                AddTag(mysMessage, "320", SecurityReqID, False)
                AddTag(mysMessage, "321", SecurityRequestType, False)
                AddTag(mysMessage, "167", Symbol.SecurityType, False)

                AddTag(mysMessage, "58", Symbol.Text, True)

                AddTag(mysMessage, "15", Symbol.Currency, True)
                AddTag(mysMessage, "393", Symbol.TotalNumSecurities, True)
                AddTag(mysMessage, "82", NoRpts, True)
                AddTag(mysMessage, "67", ListSeqNo, True)
                AddTag(mysMessage, "146", NoRelatdSym, True)

                ' Tag 711 carries the number of underlyings. Each block must begin with 311,
                ' because 311 is the tag on which ParseTag appends a new FIXUnderlying. Every
                ' other underlying tag is written into the newest entry.
                AddTag(mysMessage, "711", Symbol.Underlyings.Count(), False)
                For Each underlying As FIXUnderlying In Symbol.Underlyings
                    AddTag(mysMessage, "311", underlying.UnderlyingSymbol, False)
                    AddTag(mysMessage, "310", underlying.UnderlyingSecurityType, False)
                    AddTag(mysMessage, "307", underlying.UnderlyingSecurityDes, False)
                    AddTag(mysMessage, "313", underlying.UnderlyingMaturityMonthYear, False)
                    AddTag(mysMessage, "314", underlying.UnderlyingMaturityDay, False)
                    AddTag(mysMessage, "326", underlying.SecurityTradingStatus, False)
                    AddTag(mysMessage, "9013", underlying.IncrementPrice, False)
                    AddTag(mysMessage, "9014", underlying.IncrementQty, False)
                    AddTag(mysMessage, "9017", underlying.LotSize, False)
                    AddTag(mysMessage, "9083", underlying.NumOfDecimalPrice, False)
                    AddTag(mysMessage, "9084", underlying.NumOfDecimalQty, False)
                    ' The block ends with the tags 9030 to 9005, and ParseTag maps each one back
                    ' to the property of the same name on the newest underlying.
                    AddTag(mysMessage, "9030", underlying.BaseNumLots, True)
                    AddTag(mysMessage, "9031", underlying.NumBlocks, True)
                    AddTag(mysMessage, "9032", underlying.TickValue, True)
                    AddTag(mysMessage, "9061", underlying.ProductId, True)
                    AddTag(mysMessage, "9091", underlying.ClearedAlias, True)
                    AddTag(mysMessage, "9092", underlying.Denominator, True)
                    AddTag(mysMessage, "9093", underlying.InitialMargin, True)
                    AddTag(mysMessage, "9094", underlying.LotMultiplier, True)
                    AddTag(mysMessage, "9095", underlying.ProductType, True)
                    AddTag(mysMessage, "9002", underlying.ImpliedType, True)
                    AddTag(mysMessage, "9004", underlying.PrimaryLegSymbol, True)
                    AddTag(mysMessage, "9005", underlying.SecondaryLegSymbol, True)
                Next


            Case 3       ' FIX version 5_0

                ' Version 3 writes the widest instrument description. The scalar Symbol fields
                ' come first, then events, feed types, underlyings, instrument attributes, legs,
                ' lot types and alternate IDs. Each group is led by its count even when the count
                ' is 0.
                AddTag(mysMessage, "911", Symbol.TotNumReports, False)

                AddTag(mysMessage, "1150", Symbol.TradingReferencePrice, False)

                AddTag(mysMessage, "731", Symbol.SettlPriceType, False)

                AddTag(mysMessage, "1149", Symbol.HighLimitPrice, False)
                AddTag(mysMessage, "1148", Symbol.LowLimitPrice, False)

                AddTag(mysMessage, "1151", Symbol.SecurityGroup, False)
                AddTag(mysMessage, "1180", Symbol.ApplID, False)
                AddTag(mysMessage, "9779", Symbol.UserDefinedInstrument, False)
                AddTag(mysMessage, "55", Symbol.Symbol, False)
                AddTag(mysMessage, "107", Symbol.SecurityDesc, False)
                AddTag(mysMessage, "48", Symbol.SecurityID, False)
                AddTag(mysMessage, "22", Symbol.SecurityIDSource, False)
                AddTag(mysMessage, "207", Symbol.SecurityExchange, False)
                AddTag(mysMessage, "461", Symbol.CFICode, False)
                AddTag(mysMessage, "462", Symbol.UnderlyingProduct, False)
                AddTag(mysMessage, "827", Symbol.ExpirationCycle, False)
                AddTag(mysMessage, "1147", Symbol.UnitOfMeasureQty, False)
                AddTag(mysMessage, "202", Symbol.StrikePrice, False)
                AddTag(mysMessage, "947", Symbol.StrikeCurrency, False)

                AddTag(mysMessage, "562", Symbol.MinTradeVol, False)
                AddTag(mysMessage, "1140", Symbol.MaxTradeVol, False)

                AddTag(mysMessage, "15", Symbol.Currency, False)
                AddTag(mysMessage, "120", Symbol.SettlCurrency, False)

                AddTag(mysMessage, "1142", Symbol.MatchAlgorithm, False)

                AddTag(mysMessage, "762", Symbol.SecuritySubType, False)

                AddTag(mysMessage, "1143", Symbol.MaxPriceVariation, False)

                ' Only the first market segment is written in this layout. Tag 1144 comes before
                ' 1300 because, for version 3, ParseTag opens a new segment on 1144 and then
                ' writes 1300 into it.
                If Symbol.MarketSegments.Count > 0 Then
                    Dim marketsegment As FIXMarketSegment = Symbol.MarketSegments(0)
                    AddTag(mysMessage, "1144", marketsegment.ImpliedMarketIndicator, False)
                    AddTag(mysMessage, "1300", marketsegment.MarketSegmentID, False)
                End If

                AddTag(mysMessage, "200", Symbol.MaturityMonthYear, False)

                AddTag(mysMessage, "969", Symbol.MinPriceIncrement, False)
                AddTag(mysMessage, "1146", Symbol.MinPriceIncrementAmount, False)
                AddTag(mysMessage, "9787", Symbol.DisplayFactor, False)
                AddTag(mysMessage, "9850", Symbol.MinCabPrice, False)

                AddTag(mysMessage, "5770", Symbol.PriceRatio, False)
                AddTag(mysMessage, "1435", Symbol.ContractMultiplierUnit, False)
                AddTag(mysMessage, "1439", Symbol.FlowScheduleType, False)
                AddTag(mysMessage, "231", Symbol.ContractMultiplier, False)
                AddTag(mysMessage, "996", Symbol.UnitofMeasure, False)
                AddTag(mysMessage, "5818", Symbol.DecayQuantity, False)
                AddTag(mysMessage, "5819", Symbol.DecayStartDate, False)
                AddTag(mysMessage, "5849", Symbol.OriginalContractSize, False)

                AddTag(mysMessage, "5796", Symbol.TradingReferenceDate, False)
                AddTag(mysMessage, "5792", Symbol.OpenInterestQty, False)
                AddTag(mysMessage, "5791", Symbol.ClearedVolume, False)
                AddTag(mysMessage, "980", Symbol.SecurityUpdateAction, False)
                ' LastUpdateTime is a field of this message, not of Symbol, and it is written in
                ' the middle of the Symbol fields.
                AddTag(mysMessage, "779", LastUpdateTime, False)

                AddTag(mysMessage, "323", SecurityResponseType, True)
                ' Each event run starts with 865, which is the tag ParseTag uses to append a
                ' FIXEvent. Tags 866 and 1145 then fill that newest event.
                AddTag(mysMessage, "864", Symbol.Events.Count(), False)

                For Each eventNo As FIXEvent In Symbol.Events
                    AddTag(mysMessage, "865", eventNo.EventType, False)
                    AddTag(mysMessage, "866", eventNo.EventDate, False)
                    AddTag(mysMessage, "1145", eventNo.EventTime, False)
                Next

                ' Each feed-type run starts with 1022, which makes ParseTag append a FIXFeedType.
                ' Tag 264 then fills it.
                AddTag(mysMessage, "1141", Symbol.FeedTypes.Count(), False)

                For Each feedtype As FIXFeedType In Symbol.FeedTypes
                    AddTag(mysMessage, "1022", feedtype.MDFeedType, False)
                    AddTag(mysMessage, "264", feedtype.MarketDepth, False)
                Next

                ' In this layout an underlying carries only its symbol, security ID and ID source.
                ' 311 still leads each run so that ParseTag opens one entry per underlying.
                AddTag(mysMessage, "711", Symbol.Underlyings.Count(), False)
                For Each underlying As FIXUnderlying In Symbol.Underlyings
                    AddTag(mysMessage, "311", underlying.UnderlyingSymbol, False)
                    AddTag(mysMessage, "309", underlying.UnderlyingSecurityID, False)
                    AddTag(mysMessage, "305", underlying.UnderlyingSecurityIDSource, False)
                Next

                ' Tag 871 opens each instrument attribute when parsed, and 872 fills it.
                AddTag(mysMessage, "870", Symbol.InstAttribs.Count(), False)

                For Each instAttrib As FIXInstAttrib In Symbol.InstAttribs
                    AddTag(mysMessage, "871", instAttrib.InstAttribType, False)
                    AddTag(mysMessage, "872", instAttrib.InstAttribValue, False)
                Next

                ' Legs begin with 600. Outside versions 10 and 12, ParseTag appends a FIXLeg on
                ' 600, so every other leg tag must follow its own leg's 600.
                AddTag(mysMessage, "555", Symbol.Legs.Count(), False)

                For Each leg As FIXLeg In Symbol.Legs
                    AddTag(mysMessage, "600", leg.LegSymbol, False)                 ' start with Leg instrument
                    AddTag(mysMessage, "623", leg.LegRatioQty, False)
                    AddTag(mysMessage, "624", leg.LegSide, False)
                    AddTag(mysMessage, "608", leg.LegCFICode, False)
                    AddTag(mysMessage, "764", leg.LegSecuritySubType, False)
                    AddTag(mysMessage, "602", leg.LegSecurityID, False)
                    AddTag(mysMessage, "603", leg.LegSecurityIDSource, False)

                    AddTag(mysMessage, "556", leg.LegCurrency, False)
                    AddTag(mysMessage, "610", leg.LegMaturityMonthYear, False)
                    AddTag(mysMessage, "612", leg.LegStrikePrice, False)
                    AddTag(mysMessage, "942", leg.LegStrikeCurrency, False)
                    AddTag(mysMessage, "566", leg.LegPrice, False)
                    AddTag(mysMessage, "1017", leg.LegOptionDelta, False)

                    AddTag(mysMessage, "616", leg.LegSecurityExchange, False)
                    AddTag(mysMessage, "5795", leg.LegSecurityGroup, False)
                    AddTag(mysMessage, "620", leg.LegSecurityDesc, False)

                Next


                ' Tag 1093 opens each lot type when parsed, and 1231 sets its minimum lot size.
                AddTag(mysMessage, "1234", Symbol.LotTypes.Count(), False)

                For Each lottype As FIXLotType In Symbol.LotTypes
                    AddTag(mysMessage, "1093", lottype.LotType, False)
                    AddTag(mysMessage, "1231", lottype.MinLotSize, False)
                Next


                ' Tag 455 opens each alternate ID when parsed, and 456 sets its source.
                AddTag(mysMessage, "454", Symbol.SecurityAltIDs.Count(), False)
                For Each securityAltID As FIXSecurityAltID In Symbol.SecurityAltIDs
                    AddTag(mysMessage, "455", securityAltID.SecurityAltID, False)
                    AddTag(mysMessage, "456", securityAltID.SecurityAltIDSource, False)
                Next

            Case 1      ' FIX version 4_3_change

                ' Version 1 mixes Symbol fields with the request and response IDs and the two
                ' indicator fields, then writes the legs.
                AddTag(mysMessage, "15", Symbol.Currency, True)
                AddTag(mysMessage, "22", Symbol.SecurityIDSource, True)
                AddTag(mysMessage, "48", Symbol.SecurityID, True)
                AddTag(mysMessage, "58", Symbol.Text, True)
                AddTag(mysMessage, "107", Symbol.SecurityDesc, True)
                AddTag(mysMessage, "200", Symbol.MaturityMonthYear, True)
                AddTag(mysMessage, "320", SecurityReqID, False)
                AddTag(mysMessage, "322", SecurityResponseID, False)
                AddTag(mysMessage, "323", SecurityResponseType, False)
                AddTag(mysMessage, "461", Symbol.CFICode, True)
                AddTag(mysMessage, "762", Symbol.SecuritySubType, True)
                AddTag(mysMessage, "55", Symbol.Symbol, True)
                AddTag(mysMessage, "827", Symbol.ExpirationCycle, True)
                AddTag(mysMessage, "1028", ManualOrderIndicator, False)
                AddTag(mysMessage, "9776", AutoQuoteRequest, False)
                AddTag(mysMessage, "555", Symbol.Legs.Count(), False)

                ' Each leg starts with 600, matching ParseTag's rule for versions other than 10
                ' and 12. The remaining leg tags may come in any order after it.
                For Each leg As FIXLeg In Symbol.Legs
                    AddTag(mysMessage, "600", leg.LegSymbol, False)
                    AddTag(mysMessage, "602", leg.LegSecurityID, True)
                    AddTag(mysMessage, "603", leg.LegSecurityIDSource, True)
                    AddTag(mysMessage, "608", leg.LegCFICode, True)
                    AddTag(mysMessage, "610", leg.LegMaturityMonthYear, True)
                    AddTag(mysMessage, "612", leg.LegStrikePrice, True)
                    AddTag(mysMessage, "620", leg.LegSecurityDesc, False)
                    AddTag(mysMessage, "623", leg.LegRatioQty, True)
                    AddTag(mysMessage, "624", leg.LegSide, False)
                    AddTag(mysMessage, "566", leg.LegPrice, True)
                    AddTag(mysMessage, "942", leg.LegStrikeCurrency, True)
                    AddTag(mysMessage, "1017", leg.LegOptionDelta, True)
                Next

            Case 5  ' FIX version 4_2_change
                ' Version 5 writes the scalar fields, then the instrument attributes, then the
                ' underlyings with nested stipulations and alternate IDs, and finally the
                ' currency.
                AddTag(mysMessage, "320", SecurityReqID, False)
                AddTag(mysMessage, "323", SecurityResponseType, True)
                AddTag(mysMessage, "55", Symbol.Symbol, False)
                AddTag(mysMessage, "48", Symbol.SecurityID, False)
                AddTag(mysMessage, "460", Symbol.Product, False)
                AddTag(mysMessage, "167", Symbol.SecurityType, False)
                AddTag(mysMessage, "762", Symbol.SecuritySubType, True)
                AddTag(mysMessage, "541", Symbol.MaturityDate, False)
                AddTag(mysMessage, "202", Symbol.StrikePrice, False)
                AddTag(mysMessage, "969", Symbol.MinPriceIncrement, False)
                AddTag(mysMessage, "996", Symbol.UnitofMeasure, False)
                AddTag(mysMessage, "1482", Symbol.OptPayoutType, False)
                AddTag(mysMessage, "1199", Symbol.CapPrice, False)
                AddTag(mysMessage, "1200", Symbol.FloorPrice, False)
                AddTag(mysMessage, "107", Symbol.SecurityDesc, False)
                AddTag(mysMessage, "870", Symbol.InstAttribs.Count(), False)            ' the variables below bring information about the instrument's attribute's
                For Each instattrib As FIXInstAttrib In Symbol.InstAttribs
                    AddTag(mysMessage, "871", instattrib.InstAttribType, False)
                    AddTag(mysMessage, "872", instattrib.InstAttribValue, False)
                Next

                '  The "AddTag" variables below list the information regarding the underlying signal
                AddTag(mysMessage, "711", Symbol.Underlyings.Count(), False)

                For Each underlying As FIXUnderlying In Symbol.Underlyings
                    AddTag(mysMessage, "311", underlying.UnderlyingSymbol, False)
                    AddTag(mysMessage, "313", underlying.UnderlyingMaturityMonthYear, False)
                    ' The stipulation count and entries appear only for underlyings that have
                    ' stipulations. On parse, each 888 appends a stipulation to the newest
                    ' underlying and 889 fills it.
                    If underlying.UnderlyingStips.Count > 0 Then
                        AddTag(mysMessage, "887", underlying.UnderlyingStips.Count(), False)
                        For Each stipulation As FIXUnderlyingStip In underlying.UnderlyingStips
                            AddTag(mysMessage, "888", stipulation.UnderlyingStipType, False)
                            AddTag(mysMessage, "889", stipulation.UnderlyingStipValue, False)
                        Next
                    End If
                    '   The variables below represent the underlying security's alternate Id's/ISIN's/ RIC'S
                    AddTag(mysMessage, "457", underlying.UnderlyingSecurityAltID.Count(), False)
                    ' Tag 457 is written even when the list is empty. Tag 458 appends an alternate
                    ' ID to the newest underlying on parse, and 459 fills that entry, so 458 must
                    ' precede 459.
                    For Each securityaltid As FIXSecurityAltID In underlying.UnderlyingSecurityAltID
                        AddTag(mysMessage, "458", securityaltid.SecurityAltID, False)
                        AddTag(mysMessage, "459", securityaltid.SecurityAltIDSource, False)

                    Next
                Next
                ' The currency follows all underlying blocks, but ParseTag stores 15 in
                ' Symbol.Currency wherever it appears.
                AddTag(mysMessage, "15", Symbol.Currency, False)

            Case 6
                ' Version 6 writes the request and response identifiers and the instrument fields,
                ' then the underlyings without a 711 count. ParseTag does not need that count,
                ' because 311 alone opens each underlying.
                AddTag(mysMessage, "320", SecurityReqID, False)     'A string used to uniquely Id each security req message
                AddTag(mysMessage, "322", SecurityResponseID, False)
                AddTag(mysMessage, "323", SecurityResponseType, True)
                AddTag(mysMessage, "55", Symbol.Symbol, False)
                AddTag(mysMessage, "48", Symbol.SecurityID, False) 'to uniquely identify the instrument
                AddTag(mysMessage, "22", Symbol.SecurityIDSource, False) 'to uniquely identify the instrument's exchange
                AddTag(mysMessage, "167", Symbol.SecurityType, False)
                AddTag(mysMessage, "200", Symbol.MaturityMonthYear, False)
                AddTag(mysMessage, "205", Symbol.MaturityDay, False)
                AddTag(mysMessage, "201", Symbol.PutOrCall, False)
                AddTag(mysMessage, "202", Symbol.StrikePrice, False)
                AddTag(mysMessage, "207", Symbol.SecurityExchange, False)
                AddTag(mysMessage, "107", Symbol.SecurityDesc, False)
                AddTag(mysMessage, "336", Symbol.TradingSessionID, False)
                AddTag(mysMessage, "58", Symbol.Text, True)
                AddTag(mysMessage, "393", Symbol.TotalNumSecurities, True) 'total number of securities being sent
                AddTag(mysMessage, "146", NoRelatdSym, True)

                ' 311 leads each underlying block, so a parsed stream rebuilds one FIXUnderlying
                ' per block.
                For Each underlying As FIXUnderlying In Symbol.Underlyings
                    AddTag(mysMessage, "311", underlying.UnderlyingSymbol, False)
                    AddTag(mysMessage, "309", underlying.UnderlyingSecurityID, False) 'unique identifier
                    AddTag(mysMessage, "305", underlying.UnderlyingSecurityIDSource, False) 'the source of the Id
                    AddTag(mysMessage, "310", underlying.UnderlyingSecurityType, False)
                    AddTag(mysMessage, "313", underlying.UnderlyingMaturityMonthYear, False)
                    AddTag(mysMessage, "314", underlying.UnderlyingMaturityDay, False)
                    AddTag(mysMessage, "315", underlying.UnderlyingPutOrCall, False)
                    AddTag(mysMessage, "316", underlying.UnderlyingStrikePrice, False)
                    AddTag(mysMessage, "308", underlying.UnderlyingSecurityExchange, False)
                    AddTag(mysMessage, "307", underlying.UnderlyingSecurityDes, False)
                    AddTag(mysMessage, "319", underlying.RatioQty, False)
                    AddTag(mysMessage, "436", underlying.UnderlyingContractMultiplier, False)
                    AddTag(mysMessage, "54", underlying.Side, False)
                    AddTag(mysMessage, "20010", underlying.TradingGroupInfo, False)
                Next
                ' The three 936x values are written after the underlying blocks and parsed back
                ' into Symbol fields.
                AddTag(mysMessage, "9365", Symbol.PremPriceTickBreakPoint, False)
                AddTag(mysMessage, "9366", Symbol.PremPriceTickAbove, False)
                AddTag(mysMessage, "9367", Symbol.PremPriceTickBelow, False)

            Case 7
                ' Version 7 is a short layout: the request ID, the return and reject codes, text,
                ' and the security ID with its source.
                AddTag(mysMessage, "320", SecurityReqID, False)
                AddTag(mysMessage, "5555", ReturnCode, True)
                AddTag(mysMessage, "9466", RejectReasonCode, True)
                AddTag(mysMessage, "58", Symbol.Text, True)            'text field
                AddTag(mysMessage, "22", Symbol.SecurityIDSource, True)
                AddTag(mysMessage, "48", Symbol.SecurityID, True)    'the unique security Id number

            Case 8
                ' Version 8 writes the identifiers and instrument fields, then the events and
                ' legs. Each of these two groups, count included, is written only when it is
                ' non-empty.
                AddTag(mysMessage, "320", SecurityReqID, False)
                AddTag(mysMessage, "322", SecurityResponseID, False)
                AddTag(mysMessage, "323", SecurityResponseType, False)
                AddTag(mysMessage, "911", Symbol.TotNumReports, True)
                AddTag(mysMessage, "55", Symbol.Symbol, False)
                AddTag(mysMessage, "107", Symbol.SecurityDesc, False)
                AddTag(mysMessage, "48", Symbol.SecurityID, True)       'Unique security Id number
                AddTag(mysMessage, "40", SupportedOrderTypes, True)
                AddTag(mysMessage, "207", Symbol.SecurityExchange, True)
                AddTag(mysMessage, "200", Symbol.MaturityMonthYear, True)
                AddTag(mysMessage, "205", Symbol.MaturityDay, True)
                AddTag(mysMessage, "167", Symbol.SecurityType, True)
                AddTag(mysMessage, "762", Symbol.SecuritySubType, True)
                AddTag(mysMessage, "201", Symbol.PutOrCall, True)
                AddTag(mysMessage, "202", Symbol.StrikePrice, True)
                AddTag(mysMessage, "562", Symbol.MinTradeVol, True)
                AddTag(mysMessage, "15", Symbol.Currency, True)
                AddTag(mysMessage, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(mysMessage, "5770", Symbol.PriceRatio, True)
                ' When there are no events, tag 864 is skipped entirely rather than written as 0.
                If Symbol.Events.Count > 0 Then
                    AddTag(mysMessage, "864", Symbol.Events.Count(), True)
                    For Each eventNo As FIXEvent In Symbol.Events
                        AddTag(mysMessage, "865", eventNo.EventType, False)
                        AddTag(mysMessage, "866", eventNo.EventDate, True)
                        AddTag(mysMessage, "1145", eventNo.EventTime, True)
                    Next
                End If

                ' Each leg starts with 600, matching ParseTag's leg-opening rule for this version.
                If Symbol.Legs.Count > 0 Then
                    AddTag(mysMessage, "555", Symbol.Legs.Count(), True)
                    For Each leg As FIXLeg In Symbol.Legs
                        AddTag(mysMessage, "600", leg.LegSymbol, False)                          'start with leg Instrument
                        AddTag(mysMessage, "623", leg.LegRatioQty, True)
                        AddTag(mysMessage, "624", leg.LegSide, True)
                        AddTag(mysMessage, "609", leg.LegSecurityType, True)
                        AddTag(mysMessage, "602", leg.LegSecurityID, True)
                        AddTag(mysMessage, "556", leg.LegCurrency, True)
                        AddTag(mysMessage, "610", leg.LegMaturityMonthYear, True)
                        AddTag(mysMessage, "612", leg.LegStrikePrice, True)
                        AddTag(mysMessage, "1358", leg.LegPutOrCall, True)

                        AddTag(mysMessage, "616", leg.LegSecurityExchange, True)
                        AddTag(mysMessage, "620", leg.LegSecurityDesc, True)
                    Next
                End If

            Case 12 ' Designated for FIX version 5_7 
                ' Version 12 writes update action, price limits, identifiers and the instrument
                ' description. Its groups (alternate IDs, events, legs and market segments) are
                ' written only when non-empty.
                AddTag(mysMessage, "980", Symbol.SecurityUpdateAction, True)
                AddTag(mysMessage, "1148", Symbol.LowLimitPrice, True)
                AddTag(mysMessage, "1149", Symbol.HighLimitPrice, True)

                AddTag(mysMessage, "48", Symbol.SecurityID, False)
                AddTag(mysMessage, "779", LastUpdateTime, True)

                AddTag(mysMessage, "322", SecurityResponseID, True)
                AddTag(mysMessage, "28614", NumberOfSecurities, True)

                AddTag(mysMessage, "762", Symbol.SecuritySubType, True)
                AddTag(mysMessage, "1227", Symbol.ProductComplex, True)
                AddTag(mysMessage, "22", Symbol.SecurityIDSource, True)

                ' Each alternate ID starts with 455, which makes ParseTag append a
                ' FIXSecurityAltID.
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(mysMessage, "454", Symbol.SecurityAltIDs.Count(), False)
                    For Each securityAltID As FIXSecurityAltID In Symbol.SecurityAltIDs
                        AddTag(mysMessage, "455", securityAltID.SecurityAltID, False)
                        AddTag(mysMessage, "456", securityAltID.SecurityAltIDSource, True)
                    Next
                End If

                AddTag(mysMessage, "167", Symbol.SecurityType, True)
                AddTag(mysMessage, "207", Symbol.SecurityExchange, True)
                AddTag(mysMessage, "541", Symbol.MaturityDate, True)
                AddTag(mysMessage, "200", Symbol.MaturityMonthYear, True)
                AddTag(mysMessage, "202", Symbol.StrikePrice, True)
                AddTag(mysMessage, "28836", Symbol.StrikePricePrecision, True)
                AddTag(mysMessage, "28835", Symbol.PricePrecision, True)
                AddTag(mysMessage, "231", Symbol.ContractMultiplier, True)
                AddTag(mysMessage, "201", Symbol.PutOrCall, True)
                AddTag(mysMessage, "206", Symbol.OptAttribute, True)
                AddTag(mysMessage, "1194", Symbol.ExerciseStyle, True)
                AddTag(mysMessage, "28832", Symbol.OrigStrikePrice, True)
                AddTag(mysMessage, "25100", Symbol.ContractGenerationNumber, True)
                AddTag(mysMessage, "28838", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(mysMessage, "28837", Symbol.BlockTradeEligibilityIndicator, True)
                AddTag(mysMessage, "1197", Symbol.ValuationMethod, True)
                AddTag(mysMessage, "1193", Symbol.SettlMethod, True)
                AddTag(mysMessage, "28834", Symbol.SettlSubMethod, True)

                ' Events in this layout carry only a type and a date. 865 still leads each one so
                ' that ParseTag opens one FIXEvent per run.
                If Symbol.Events.Count > 0 Then
                    AddTag(mysMessage, "864", Symbol.Events.Count(), False)
                    For Each [event] As FIXEvent In Symbol.Events
                        AddTag(mysMessage, "865", [event].EventType, False)
                        AddTag(mysMessage, "866", [event].EventDate, True)
                    Next
                End If

                AddTag(mysMessage, "60", TransactTime, True)
                AddTag(mysMessage, "107", Symbol.SecurityDesc, True)

                ' 602 leads each leg here because, for versions 10 and 12, ParseTag appends a
                ' FIXLeg on 602. The later 600 then writes the symbol into that same leg instead
                ' of opening another.
                If Symbol.Legs.Count > 0 Then
                    AddTag(mysMessage, "555", Symbol.Legs.Count(), True)
                    For Each leg As FIXLeg In Symbol.Legs
                        AddTag(mysMessage, "602", leg.LegSecurityID, False)
                        AddTag(mysMessage, "603", leg.LegSecurityIDSource, True)
                        AddTag(mysMessage, "566", leg.LegPrice, True)

                        AddTag(mysMessage, "600", leg.LegSymbol, True)
                        AddTag(mysMessage, "623", leg.LegRatioQty, True)
                        AddTag(mysMessage, "624", leg.LegSide, False)
                        AddTag(mysMessage, "609", leg.LegSecurityType, True)
                    Next
                End If

                AddTag(mysMessage, "969", Symbol.MinPriceIncrement, True)
                AddTag(mysMessage, "1146", Symbol.MinPriceIncrementAmount, True)

                ' These status and previous-session values come from this message's own fields,
                ' not from Symbol.
                AddTag(mysMessage, "965", SecurityStatus, True)
                AddTag(mysMessage, "28816", PrevAdjustedOpenInterest, True)
                AddTag(mysMessage, "28817", PrevUnadjustedOpenInterest, True)
                AddTag(mysMessage, "734", PriorSettlPrice, True)
                AddTag(mysMessage, "28818", PrevSettlPx, True)
                AddTag(mysMessage, "140", PrevClosePx, True)

                ' 1300 leads each segment because, for versions 10 and 12, ParseTag opens a
                ' segment on 1300. Tags 1144 and 1377 then fill it.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(mysMessage, "1310", Symbol.MarketSegments.Count(), True)
                    For Each marketSegment As FIXMarketSegment In Symbol.MarketSegments
                        AddTag(mysMessage, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(mysMessage, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(mysMessage, "1377", marketSegment.MultilegModel, True)

                        ' Each 28806 appends one FIXPriceRangeRule to the newest segment on parse.
                        ' The 28805 count is written only when the segment has rules.
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(mysMessage, "28805", marketSegment.PriceRangeRules.Count(), False)
                            For Each priceRangeRule As FIXPriceRangeRule In marketSegment.PriceRangeRules
                                AddTag(mysMessage, "28806", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                    Next
                End If

            Case 10 ' Designated for FIX version 5_7 
                ' Version 10 is a smaller form of version 12: update action, security ID,
                ' description and type, product complex, legs, market segments and transact time.
                AddTag(mysMessage, "980", Symbol.SecurityUpdateAction, True)
                AddTag(mysMessage, "48", Symbol.SecurityID, False)

                AddTag(mysMessage, "107", Symbol.SecurityDesc, True)
                AddTag(mysMessage, "167", Symbol.SecurityType, True)
                AddTag(mysMessage, "762", Symbol.SecuritySubType, True)
                AddTag(mysMessage, "1227", Symbol.ProductComplex, True)

                ' As in version 12, 602 leads each leg, so ParseTag opens legs on it for this
                ' version.
                If Symbol.Legs.Count > 0 Then
                    AddTag(mysMessage, "555", Symbol.Legs.Count(), True)
                    For Each leg As FIXLeg In Symbol.Legs
                        AddTag(mysMessage, "602", leg.LegSecurityID, False)
                        AddTag(mysMessage, "603", leg.LegSecurityIDSource, True)
                        AddTag(mysMessage, "623", leg.LegRatioQty, True)
                        AddTag(mysMessage, "624", leg.LegSide, False)
                        AddTag(mysMessage, "566", leg.LegPrice, True)
                    Next
                End If

                ' Segments lead with 1300, which ParseTag uses to open a segment for version 10.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(mysMessage, "1310", Symbol.MarketSegments.Count(), True)
                    For Each marketSegment As FIXMarketSegment In Symbol.MarketSegments
                        AddTag(mysMessage, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(mysMessage, "1144", marketSegment.ImpliedMarketIndicator, True)
                    Next
                End If

                ' TransactTime is the last tag of this layout.
                AddTag(mysMessage, "60", TransactTime, True)

        End Select

        ' Encoding.ASCII replaces any character outside 7-bit ASCII with '?', so such text in a
        ' field does not survive the round trip.
        Return System.Text.Encoding.ASCII.GetBytes(mysMessage.ToString)

    End Function

#End Region

#Region "Parse Message"

    ''' <summary>
    ''' Maps one parsed tag number and its text value onto a field, returning True when the tag is
    ''' known. It returns False from Case Else for any other tag. Scalar tags overwrite, so if a
    ''' scalar tag repeats, the last value wins. Group count tags are accepted and ignored, and the
    ''' lists grow from their leading member tags instead. For example, 864=2, 865=A, 866=D1, 865=B,
    ''' 866=D2 yields two events, A/D1 and B/D2, and the 2 is never checked.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        Select Case piTag

            Case 320 : SecurityReqID = psValue
            Case 321 : SecurityRequestType = psValue
            Case 322 : SecurityResponseID = psValue
            Case 323 : SecurityResponseType = psValue
            Case 167 : Symbol.SecurityType = psValue
            ' Both 58 and the 50 further down store into Symbol.Text, so whichever arrives later
            ' wins. Only 58 is ever written back out.
            Case 58 : Symbol.Text = psValue
            Case 15 : Symbol.Currency = psValue
            Case 393 : Symbol.TotalNumSecurities = psValue
            Case 82 : NoRpts = psValue
            Case 67 : ListSeqNo = psValue
            Case 146 : NoRelatdSym = psValue
            ' Tag 779 goes to this message's LastUpdateTime field, not to Symbol.
            Case 779 : LastUpdateTime = psValue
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
            ' Both tag numbers feed ContractGenerationNumber, but BuildMessageBytes writes it only
            ' as 25100.
            Case 25100, 25034 : Symbol.ContractGenerationNumber = psValue

            ' The event count is ignored. Each 865 appends a FIXEvent, and 866 and 1145 write into
            ' the newest one. Those two therefore depend on an earlier 865 in the same message
            ' having created an entry.
            Case 864   'Repeating Group
            Case 865
                Symbol.Events.Add(New FIXEvent)
                Symbol.Events(Symbol.Events.Count() - 1).EventType = psValue
            Case 866 : Symbol.Events(Symbol.Events.Count() - 1).EventDate = psValue
            Case 1145 : Symbol.Events(Symbol.Events.Count() - 1).EventTime = psValue

            ' The feed-type count is ignored. Each 1022 appends a FIXFeedType, and 264 writes into
            ' the newest one.
            Case 1141   'Repeating Group
            Case 1022
                Symbol.FeedTypes.Add(New FIXFeedType)
                Symbol.FeedTypes(Symbol.FeedTypes.Count() - 1).MDFeedType = psValue
            Case 264 : Symbol.FeedTypes(Symbol.FeedTypes.Count() - 1).MarketDepth = psValue

            ' The underlying count is ignored, and 311 opens each underlying. Every other
            ' underlying tag below writes into the newest entry, so it must come after a 311.
            Case 711   'Repeating Group
            Case 311                                                                                             'Start of Repeating Group
                Symbol.Underlyings.Add(New FIXUnderlying)
                ' The Visual Basic Trim removes leading and trailing spaces. Padded symbols are
                ' stored without them, as are the two leg symbols at 9004 and 9005.
                Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingSymbol = Trim(psValue)             '125
            Case 310 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingSecurityType = psValue         '100
            Case 307 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingSecurityDes = psValue         '100
            Case 313 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingMaturityMonthYear = psValue     '6
            Case 314 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingMaturityDay = psValue           '2
            Case 315 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingPutOrCall = psValue             '1
            Case 316 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingStrikePrice = psValue
            Case 308 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingSecurityExchange = psValue
            Case 319 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).RatioQty = psValue
            Case 436 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingContractMultiplier = psValue
            Case 54 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).Side = psValue
            Case 20010 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).TradingGroupInfo = psValue
            Case 326 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).SecurityTradingStatus = psValue
            Case 9013 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).IncrementPrice = psValue
            Case 9014 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).IncrementQty = psValue
            Case 9017 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).LotSize = psValue
            Case 9083 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).NumOfDecimalPrice = psValue
            Case 9084 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).NumOfDecimalQty = psValue
            Case 9030 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).BaseNumLots = psValue
            Case 9031 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).NumBlocks = psValue
            Case 9032 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).TickValue = psValue
            Case 9061 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).ProductId = psValue
            Case 9091 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).ClearedAlias = psValue
            Case 9092 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).Denominator = psValue
            Case 9093 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).InitialMargin = psValue
            Case 9094 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).LotMultiplier = psValue
            Case 9095 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).ProductType = psValue
            Case 9002 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).ImpliedType = psValue
            Case 9004 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).PrimaryLegSymbol = Trim(psValue)
            Case 9005 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).SecondaryLegSymbol = Trim(psValue)
            Case 309 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingSecurityID = psValue
            Case 305 : Symbol.Underlyings(Symbol.Underlyings.Count() - 1).UnderlyingSecurityIDSource = psValue                          ' underlyingsecurityidsource
            ' Tag 457 is ignored. 458 appends an alternate ID to the newest underlying, and 459
            ' writes the source into that underlying's newest alternate ID.
            Case 457
            Case 458
                With Symbol.Underlyings(Symbol.Underlyings.Count() - 1)
                    .UnderlyingSecurityAltID.Add(New FIXSecurityAltID)
                    .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count() - 1).SecurityAltID = psValue
                End With
            Case 459
                With Symbol.Underlyings(Symbol.Underlyings.Count() - 1)
                    .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count() - 1).SecurityAltIDSource = psValue
                End With

            ' Tag 887 is ignored. 888 appends a stipulation to the newest underlying, and 889
            ' writes the value into that stipulation.
            Case 887
            Case 888
                With Symbol.Underlyings(Symbol.Underlyings.Count() - 1)
                    .UnderlyingStips.Add(New FIXUnderlyingStip)
                    .UnderlyingStips(.UnderlyingStips.Count() - 1).UnderlyingStipType = psValue
                End With
            Case 889
                With Symbol.Underlyings(Symbol.Underlyings.Count() - 1)
                    .UnderlyingStips(.UnderlyingStips.Count() - 1).UnderlyingStipValue = psValue
                End With

            ' Tag 871 opens an instrument attribute, and 872 sets the value of the newest one.
            Case 870       'Repeating Group
            Case 871
                Symbol.InstAttribs.Add(New FIXInstAttrib)
                Symbol.InstAttribs(Symbol.InstAttribs.Count() - 1).InstAttribType = psValue
            Case 872 : Symbol.InstAttribs(Symbol.InstAttribs.Count() - 1).InstAttribValue = psValue

            ' The leg count is ignored. Which tag opens a leg depends on MessageVersion, matching
            ' the order BuildMessageBytes writes.
            Case 555
            ' For versions 10 and 12, 600 does not add a leg; it writes the symbol into the leg
            ' that 602 already opened. For every other version, 600 opens the leg. So version 12's
            ' 602=X, 600=S and version 1's 600=S, 602=X both give one leg with ID X and symbol S.
            Case 600
                Select Case MessageVersion
                    Case 10, 12  ' Leg Instrument
                    Case Else
                        Symbol.Legs.Add(New FIXLeg)
                End Select

                Symbol.Legs(Symbol.Legs.Count() - 1).LegSymbol = psValue
            Case 623 : Symbol.Legs(Symbol.Legs.Count() - 1).LegRatioQty = psValue
            Case 624 : Symbol.Legs(Symbol.Legs.Count() - 1).LegSide = psValue
            Case 608 : Symbol.Legs(Symbol.Legs.Count() - 1).LegCFICode = psValue
            Case 764 : Symbol.Legs(Symbol.Legs.Count() - 1).LegSecuritySubType = psValue

            ' The mirror of the 600 rule: only versions 10 and 12 append a FIXLeg here. Other
            ' versions write the ID into the leg their 600 opened.
            Case 602
                Select Case MessageVersion
                    Case 10, 12  ' Leg Instrument
                        Symbol.Legs.Add(New FIXLeg)
                End Select

                Symbol.Legs(Symbol.Legs.Count() - 1).LegSecurityID = psValue

            Case 603 : Symbol.Legs(Symbol.Legs.Count() - 1).LegSecurityIDSource = psValue
            Case 556 : Symbol.Legs(Symbol.Legs.Count() - 1).LegCurrency = psValue
            Case 609 : Symbol.Legs(Symbol.Legs.Count() - 1).LegSecurityType = psValue
            Case 610 : Symbol.Legs(Symbol.Legs.Count() - 1).LegMaturityMonthYear = psValue
            Case 612 : Symbol.Legs(Symbol.Legs.Count() - 1).LegStrikePrice = psValue
            Case 1358 : Symbol.Legs(Symbol.Legs.Count() - 1).LegPutOrCall = psValue
            Case 942 : Symbol.Legs(Symbol.Legs.Count() - 1).LegStrikeCurrency = psValue
            Case 566 : Symbol.Legs(Symbol.Legs.Count() - 1).LegPrice = psValue
            Case 1017 : Symbol.Legs(Symbol.Legs.Count() - 1).LegOptionDelta = psValue
            Case 616 : Symbol.Legs(Symbol.Legs.Count() - 1).LegSecurityExchange = psValue
            Case 5795 : Symbol.Legs(Symbol.Legs.Count() - 1).LegSecurityGroup = psValue
            Case 620 : Symbol.Legs(Symbol.Legs.Count() - 1).LegSecurityDesc = psValue

            ' Tag 1234 is ignored, and each 1093 appends a lot type.
            Case 1234
            Case 1093
                Symbol.LotTypes.Add(New FIXLotType)
                Symbol.LotTypes(Symbol.LotTypes.Count() - 1).LotType = psValue
            ' If 1231 arrives before any 1093, an empty lot type is created to hold it. Otherwise
            ' the minimum size goes to the newest lot type.
            Case 1231
                If Symbol.LotTypes.Count() = 0 Then
                    Symbol.LotTypes.Add(New FIXLotType)
                End If
                Symbol.LotTypes(Symbol.LotTypes.Count() - 1).MinLotSize = psValue

            ' Tag 454 is ignored. 455 opens an alternate ID, and 456 sets the source of the newest
            ' one.
            Case 454
            Case 455
                Symbol.SecurityAltIDs.Add(New FIXSecurityAltID)
                Symbol.SecurityAltIDs(Symbol.SecurityAltIDs.Count() - 1).SecurityAltID = psValue
            Case 456 : Symbol.SecurityAltIDs(Symbol.SecurityAltIDs.Count() - 1).SecurityAltIDSource = psValue


            Case 9365 : Symbol.PremPriceTickBreakPoint = psValue
            Case 9366 : Symbol.PremPriceTickAbove = psValue
            Case 9367 : Symbol.PremPriceTickBelow = psValue

            ' The return and reject codes land in this message's own fields.
            Case 5555 : ReturnCode = psValue
            Case 9466 : RejectReasonCode = psValue

            ' The segment count is ignored, and the tag that opens a segment depends on the
            ' version. Versions 10 and 12 open on 1300, and version 3 opens on 1144. For any other
            ' version, neither tag adds an entry; both write into the last existing segment.
            Case 1310
            Case 1300
                Select Case MessageVersion
                    Case 10, 12
                        Symbol.MarketSegments.Add(New FIXMarketSegment)
                End Select
                Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).MarketSegmentID = psValue
            ' For version 3, 1144 comes first in the built message, so it opens the segment and
            ' the following 1300 fills it.
            Case 1144
                If MessageVersion = 3 Then
                    Symbol.MarketSegments.Add(New FIXMarketSegment)
                End If
                Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).ImpliedMarketIndicator = psValue
            ' MultilegModel always goes to the newest segment; it never opens one.
            Case 1377
                Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).MultilegModel = psValue

            ' Tag 28805 is ignored. Each 28806 appends one price range rule to the newest market
            ' segment and stores its ID there.
            Case 28805
            Case 28806
                Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).PriceRangeRules.Add(New FIXPriceRangeRule)
                Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).PriceRangeRules(Symbol.MarketSegments(Symbol.MarketSegments.Count - 1).PriceRangeRules.Count - 1).PriceRangeRuleID = psValue

            ' These tags fill this message's own fields rather than Symbol, except 1227, which
            ' sets Symbol.ProductComplex.
            Case 28614 : NumberOfSecurities = psValue
            Case 1227 : Symbol.ProductComplex = psValue
            Case 965 : SecurityStatus = psValue
            Case 28816 : PrevAdjustedOpenInterest = psValue
            Case 28817 : PrevUnadjustedOpenInterest = psValue
            Case 734 : PriorSettlPrice = psValue
            Case 28818 : PrevSettlPx = psValue
            Case 140 : PrevClosePx = psValue
            Case 60 : TransactTime = psValue

            Case 1028 : ManualOrderIndicator = psValue
            Case 9776 : AutoQuoteRequest = psValue

            Case 40 : SupportedOrderTypes = psValue

            ' Any tag not listed returns False. Every listed tag, including the ignored count
            ' tags, falls through to True.
            Case Else : Return False

        End Select

        Return True

    End Function

#End Region

#Region "XML"

    ''' <summary>
    ''' Renders the message as a single XML element. The base attributes come first, then this
    ''' class's fields as attributes, then whatever Symbol adds for the instrument and its groups.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim objDoc As New XmlDocument
        ' The root element is named after the MessageType value, so a subclass built through a
        ' protected constructor gets its own element name.
        Dim objRoot As XmlNode = objDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objDoc.AppendChild(objRoot)

        ' The base attributes are written before this class's attributes.
        SaveBaseAttributes(objRoot)
        XMLUtil.SaveAttribute(objRoot, "SecurityReqID", SecurityReqID)
        XMLUtil.SaveAttribute(objRoot, "SecurityResponseID", SecurityResponseID)
        XMLUtil.SaveAttribute(objRoot, "SecurityRequestType", SecurityRequestType)
        XMLUtil.SaveAttribute(objRoot, "SecurityResponseType", SecurityResponseType)
        XMLUtil.SaveAttribute(objRoot, "NoRpts", NoRpts)
        XMLUtil.SaveAttribute(objRoot, "ListSeqNo", ListSeqNo)
        XMLUtil.SaveAttribute(objRoot, "NoRelatdSym", NoRelatdSym)
        XMLUtil.SaveAttribute(objRoot, "LastUpdateTime", LastUpdateTime)
        XMLUtil.SaveAttribute(objRoot, "ReturnCode", ReturnCode)
        XMLUtil.SaveAttribute(objRoot, "RejectReasonCode", RejectReasonCode)

        ' From here on, each SaveAttribute call passes a fourth argument of False, while the ten
        ' calls above use the three-argument form.
        XMLUtil.SaveAttribute(objRoot, "NumberOfSecurities", NumberOfSecurities, False)
        XMLUtil.SaveAttribute(objRoot, "SecurityStatus", SecurityStatus, False)
        XMLUtil.SaveAttribute(objRoot, "PrevAdjustedOpenInterest", PrevAdjustedOpenInterest, False)
        XMLUtil.SaveAttribute(objRoot, "PrevUnadjustedOpenInterest", PrevUnadjustedOpenInterest, False)
        XMLUtil.SaveAttribute(objRoot, "PriorSettlPrice", PriorSettlPrice, False)
        XMLUtil.SaveAttribute(objRoot, "PrevSettlPx", PrevSettlPx, False)
        XMLUtil.SaveAttribute(objRoot, "PrevClosePx", PrevClosePx, False)
        XMLUtil.SaveAttribute(objRoot, "TransactTime", TransactTime, False)

        XMLUtil.SaveAttribute(objRoot, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(objRoot, "AutoQuoteRequest", AutoQuoteRequest, False)

        XMLUtil.SaveAttribute(objRoot, "SupportedOrderTypes", SupportedOrderTypes, False)

        ' Symbol writes its own fields and repeating groups under the same root node.
        Symbol.AddMessageXML(objRoot)

        ' Returns the root element's OuterXml rather than the document's, so the text is just the
        ' element and its content.
        Return objRoot.OuterXml

    End Function


#End Region

End Class
