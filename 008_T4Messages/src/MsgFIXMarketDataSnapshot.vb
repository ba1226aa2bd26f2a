' Models a market data snapshot that is written as a tag=value byte stream, read back one tag at a
' time, and rendered as XML. BuildMessageBytes picks a fixed tag layout from MessageVersion.
' ParseTag accepts the union of every layout's tags with no version check, so a single parser
' serves all layouts. Repeating groups are rebuilt from their first tag while parsing: 269 opens a
' new MD entry, 10004 a new instrument leg, and 3212 a new chart data record under the current
' entry. Later tags fill the newest item. InitMessageData supplies empty lists and blank strings
' for most fields.
Option Explicit On

Imports System.Xml
Imports System.Text

''' <summary>
''' Every field used by any supported layout is held as a public string, so one instance can carry
''' data for whichever MessageVersion is selected. A layout leaves unused fields out of the byte
''' stream, but BuildMessageXML still writes all of them as attributes.
''' </summary>
Public Class MsgFIXMarketDataSnapshot
    Inherits MsgFIXBase

    ''' <summary>
    ''' MDReqID and Symbol go out as tags 262 and 55 in layouts 2, 4, 5, 6 and 8. Layouts 3, 9 and
    ''' 10 do not write them.
    ''' </summary>
    Public MDReqID As String
    Public Symbol As String
    Public CFICode As String
    ''' <summary>
    ''' Only layout 4 writes these legs, behind count tag 10010. ParseTag appends a leg on each
    ''' 10004, so the list keeps wire order.
    ''' </summary>
    Public InstrumentLegs As List(Of FIXInstrumentLeg)

    ''' <summary>
    ''' Written as tag 387 by layouts 2, 6 and 8, and read from 387 whatever the layout.
    ''' </summary>
    Public TotalVolumeTraded As String

    ''' <summary>
    ''' RptSeq, TotNumReports, MDBookType and MDSecurityTradingStatus are written only by layout 3.
    ''' SecurityID and SecurityIDSource are also written by layouts 6, 8, 9 and 10 under tags 48 and
    ''' 22.
    ''' </summary>
    Public RptSeq As String
    Public TotNumReports As String
    Public MDBookType As String
    Public SecurityID As String
    Public SecurityIDSource As String
    Public MDSecurityTradingStatus As String          'Please note that this tag is really the Application ID instead of the Trading Session ID
    ''' <summary>
    ''' Every layout writes the entry count as tag 268 just before the group. When parsing, that
    ''' count is ignored and the list grows by one for each 269 tag, so a stream with 268=2 followed
    ''' by three 269 tags yields three entries.
    ''' </summary>
    Public MDEntries As List(Of FIXMDEntry)
    ''' <summary>
    ''' Points at the entry most recently opened by tag 269. Every per-entry tag and every chart
    ''' data tag in ParseTag writes through it, so a 269 must come before any of those tags.
    ''' Otherwise the field is Nothing and the assignment throws a NullReferenceException.
    ''' </summary>
    Private moLastMDEntry As FIXMDEntry

    ''' <summary>
    ''' Layout 6 writes all of these security fields. Layout 8 writes SecurityType and
    ''' SecurityExchange, and layout 4 writes StrikePrice after its leg group.
    ''' </summary>
    Public SecurityType As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public PutOrCall As String
    Public StrikePrice As String
    Public SecurityExchange As String

    ''' <summary>
    ''' Only layout 6 writes these, after its entry group. OpenInterest is written under two tags,
    ''' 746 and 9314.
    ''' </summary>
    Public LegalMarket As String
    Public OpenInterest As String

    ''' <summary>
    ''' Written by layout 6 as tags 6699 and 6701, after OpenInterest.
    ''' </summary>
    Public ApplicationQueueDepth As String
    Public ApplicationQueueActionTaken As String

    'CME MDP 3.0
    Public MDReportCode As String
    ''' <summary>
    ''' Together with MDReportCode above, these report fields are written only by layout 4, as tags
    ''' 10030 to 10034 after the entry group. MDEntryTradeType follows the XML data tags as 10038.
    ''' </summary>
    Public MDReportName As String
    Public MDReportVersion As String
    Public MDReportFragmentNo As String
    Public MDReportLastFragment As String
    Public MDEntryTradeType As String

    'Nasdaq ITCH 4.2
    Public RefreshIndicator As String
    ''' <summary>
    ''' Together with RefreshIndicator above, these are the message-level fields of layouts 9 and
    ''' 10, written as tags 1187, 1300, 1227, 965 and 779. SecurityStatus (965) is also written by
    ''' layout 8.
    ''' </summary>
    Public MarketSegmentID As String
    Public ProductComplex As String
    Public SecurityStatus As String
    Public LastUpdateTime As String

    'CQG
    Public TradeDateStart As String
    ''' <summary>
    ''' With TradeDateStart above, these are written only by layout 8 as tags 3200 to 3205. They
    ''' describe the requested chart window and format before the entry group.
    ''' </summary>
    Public TradeDateEnd As String
    Public SessionStartTime As String
    Public SessionEndTime As String
    Public ChartType As String
    Public DataFormat As String

    ''' <summary>
    ''' Passes only the fixed message type and the Depth category to the base constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXMarketDataSnapshot, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Uses the same type and category as the parameterless constructor and also passes a layout
    ''' version and raw message bytes unchanged to the base.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDataSnapshot, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Gives MDEntries and InstrumentLegs fresh empty lists so no entry or leg carries over from
    ''' earlier content. The listed string fields become empty strings rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base fields are reset first, then this class's fields.
        BaseInitMessageData()

        MDEntries = New List(Of FIXMDEntry)

        MDReqID = ""
        Symbol = ""
        CFICode = ""
        InstrumentLegs = New List(Of FIXInstrumentLeg)
        TotalVolumeTraded = ""
        RptSeq = ""
        TotNumReports = ""
        MDBookType = ""
        SecurityID = ""
        SecurityIDSource = ""
        MDSecurityTradingStatus = ""
        MDReportCode = ""
        MDReportName = ""
        MDReportVersion = ""
        MDReportFragmentNo = ""
        MDReportLastFragment = ""
        MDEntryTradeType = ""
        RefreshIndicator = ""
        MarketSegmentID = ""
        ProductComplex = ""
        SecurityStatus = ""
        LastUpdateTime = ""
        TradeDateStart = ""
        TradeDateEnd = ""
        SessionStartTime = ""
        SessionEndTime = ""
        ChartType = ""
        DataFormat = ""

    End Sub

    ''' <summary>
    ''' Builds the wire form by appending the base header and then this class's tags in the fixed
    ''' order for MessageVersion, and encodes the text as ASCII. For example, layout 5 with one
    ''' entry produces 262, 55, 268=1, 269, 278, 270, 271, 332, 333 in that order. A version with no
    ''' case here, such as 1 or 7, produces only the base header.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oSB As New StringBuilder()
        ' The header must come first so that the body tags follow it in the stream.
        oSB.Append(BaseBuildMessage)

        'Fixed order
        Select Case MessageVersion
            Case 2
                '=======================================================================================
                'Original as defined yesterday
                '=======================================================================================
                AddTag(oSB, "262", MDReqID)
                AddTag(oSB, "55", Symbol)
                AddTag(oSB, "387", TotalVolumeTraded)
                ' The count comes from the list itself, so it always equals the number of entries
                ' written by the loop below.
                AddTag(oSB, "268", MDEntries.Count)
                ' Each entry starts with 269 because ParseTag opens a new entry on that tag.
                ' Putting another entry tag first would attach it to the previous entry when the
                ' stream is read back.
                For Each oMDEntry As FIXMDEntry In MDEntries
                    AddTag(oSB, "269", oMDEntry.MDEntryType)
                    AddTag(oSB, "270", oMDEntry.MDEntryPx)
                    AddTag(oSB, "271", oMDEntry.MDEntrySize)
                    AddTag(oSB, "272", oMDEntry.MDEntryDate)
                    AddTag(oSB, "273", oMDEntry.MDEntryTime)
                    AddTag(oSB, "59", oMDEntry.TimeInForce)
                    AddTag(oSB, "37", oMDEntry.OrderID)
                    AddTag(oSB, "40", oMDEntry.OrdType)
                    AddTag(oSB, "418", oMDEntry.TradeType)
                    AddTag(oSB, "9175", oMDEntry.OrderState)
                    AddTag(oSB, "9141", oMDEntry.SequenceId)
                    AddTag(oSB, "9003", oMDEntry.ImpliedIndicator, True)
                    AddTag(oSB, "58", oMDEntry.Text, True)
                Next

            ' This layout identifies the instrument only through tags 48 and 22. MDReqID, Symbol
            ' and TotalVolumeTraded are not written.
            Case 3
                '=======================================================================================
                'Original as the exchange defined today
                '=======================================================================================
                AddTag(oSB, "83", RptSeq)
                AddTag(oSB, "911", TotNumReports)
                AddTag(oSB, "1021", MDBookType)
                AddTag(oSB, "48", SecurityID)              'Exchange name
                AddTag(oSB, "22", SecurityIDSource)        'Exchange symbol
                AddTag(oSB, "1682", MDSecurityTradingStatus)  'Application ID really so we will keep it here

                AddTag(oSB, "268", MDEntries.Count)
                For Each oMDEntry As FIXMDEntry In MDEntries
                    AddTag(oSB, "269", oMDEntry.MDEntryType)
                    AddTag(oSB, "270", oMDEntry.MDEntryPx)
                    AddTag(oSB, "271", oMDEntry.MDEntrySize)
                    ' Unlike layout 2, entries here carry quote and trade conditions, price level,
                    ' order count and session, but no entry date or time.
                    AddTag(oSB, "276", oMDEntry.QuoteCondition)
                    AddTag(oSB, "277", oMDEntry.TradeCondition)
                    AddTag(oSB, "1023", oMDEntry.MDPriceLevel)
                    AddTag(oSB, "346", oMDEntry.NumberOfOrders)
                    AddTag(oSB, "336", oMDEntry.TradingSessionID)
                    AddTag(oSB, "1020", oMDEntry.TradeVolume)
                    AddTag(oSB, "274", oMDEntry.TickDirection)
                    AddTag(oSB, "451", oMDEntry.NetChgPrevDay)
                Next

            ' This layout adds the CFI code and an instrument leg group before the book, and
            ' report and XML data tags after it.
            Case 4
                '=======================================================================================
                'Package Support
                '=======================================================================================
                AddTag(oSB, "262", MDReqID)
                AddTag(oSB, "55", Symbol)
                AddTag(oSB, "461", CFICode)
                ' ParseTag ignores this leg count. Each leg is created when its 10004 tag arrives,
                ' so 10004 must stay the first tag written for every leg.
                AddTag(oSB, "10010", InstrumentLegs.Count)
                For Each oInstrumentLeg As FIXInstrumentLeg In InstrumentLegs
                    AddTag(oSB, "10004", oInstrumentLeg.PromptType)
                    ' These three leg tags are applied to the last leg created, so they must
                    ' follow that leg's 10004.
                    AddTag(oSB, "10000", oInstrumentLeg.MaturityRollingPrompt, True)
                    AddTag(oSB, "541", oInstrumentLeg.MaturityDate, True)
                    AddTag(oSB, "10001", oInstrumentLeg.MaturityAveragePrompt, True)
                Next

                ' StrikePrice is written between the leg group and the book. ParseTag maps 202 to
                ' the message field wherever it appears, so this position does not attach it to a
                ' leg.
                AddTag(oSB, "202", StrikePrice)

                AddTag(oSB, "268", MDEntries.Count)
                For Each oMDEntry As FIXMDEntry In MDEntries
                    AddTag(oSB, "269", oMDEntry.MDEntryType)
                    AddTag(oSB, "270", oMDEntry.MDEntryPx)
                    ' Price type, currency, differential, premium and market maker ID are written
                    ' only by this layout, each parsed into the current entry.
                    AddTag(oSB, "10013", oMDEntry.MDEntryPxType)
                    AddTag(oSB, "15", oMDEntry.Currency)  'Deviation from design but I can't change the dict
                    AddTag(oSB, "10029", oMDEntry.MDEntryPriceDifferential)
                    AddTag(oSB, "10036", oMDEntry.MDEntryPremium)
                    AddTag(oSB, "10039", oMDEntry.MDEntryMarketMakerID)
                    AddTag(oSB, "271", oMDEntry.MDEntrySize)
                    AddTag(oSB, "272", oMDEntry.MDEntryDate)
                    AddTag(oSB, "273", oMDEntry.MDEntryTime)
                    AddTag(oSB, "277", oMDEntry.TradeCondition)
                    ' Trade sequence series, number, date and time, session and source are
                    ' likewise written only by this layout.
                    AddTag(oSB, "7555", oMDEntry.TradeSeqNoSeries)
                    AddTag(oSB, "7554", oMDEntry.TradeSeqNo)
                    AddTag(oSB, "75", oMDEntry.TradeDate)
                    AddTag(oSB, "10040", oMDEntry.TradeTime)
                    AddTag(oSB, "10037", oMDEntry.MDEntrySession)
                    AddTag(oSB, "10035", oMDEntry.MDSource)
                    AddTag(oSB, "290", oMDEntry.MDEntryPositionNo)
                Next

                'CME MDP 3.0
                AddTag(oSB, "10030", MDReportCode)
                ' With MDReportCode above, these five report tags form one block after the entry
                ' group. When parsing, they are stored at message level regardless of position.
                AddTag(oSB, "10031", MDReportName)
                AddTag(oSB, "10032", MDReportVersion)
                AddTag(oSB, "10033", MDReportFragmentNo)
                AddTag(oSB, "10034", MDReportLastFragment)

                ' XMLDataLen and XMLData are not fields of this class, and ParseTag has no case
                ' for 212 or 213, so this class returns False for them when reading.
                AddTag(oSB, "212", XMLDataLen)
                AddTag(oSB, "213", XMLData)

                ' MDEntryTradeType is written last in this layout, after the XML data.
                AddTag(oSB, "10038", MDEntryTradeType)

            ' Entries in this layout carry an entry ID and high and low prices in addition to
            ' type, price and size.
            Case 5
                '=======================================================================================
                'Aggregated Package
                '=======================================================================================
                AddTag(oSB, "262", MDReqID)
                AddTag(oSB, "55", Symbol)

                AddTag(oSB, "268", MDEntries.Count)
                For Each oMDEntry As FIXMDEntry In MDEntries
                    AddTag(oSB, "269", oMDEntry.MDEntryType)
                    AddTag(oSB, "278", oMDEntry.MDEntryID)
                    AddTag(oSB, "270", oMDEntry.MDEntryPx)
                    AddTag(oSB, "271", oMDEntry.MDEntrySize)
                    AddTag(oSB, "332", oMDEntry.HighPx)
                    AddTag(oSB, "333", oMDEntry.LowPx)
                Next

            ' The full security definition (ID, source, type, maturity, put or call, strike,
            ' exchange) comes before the book.
            Case 6
                '=======================================================================================
                'Future Security List Info Inclusion
                '=======================================================================================
                AddTag(oSB, "262", MDReqID)
                AddTag(oSB, "55", Symbol)
                AddTag(oSB, "48", SecurityID)
                AddTag(oSB, "22", SecurityIDSource)
                AddTag(oSB, "167", SecurityType)
                AddTag(oSB, "200", MaturityMonthYear)
                AddTag(oSB, "205", MaturityDay)
                AddTag(oSB, "201", PutOrCall)
                AddTag(oSB, "202", StrikePrice)
                AddTag(oSB, "207", SecurityExchange)

                ' Total volume sits between the security definition and the entry group. ParseTag
                ' stores it at message level, so its position does not affect reading.
                AddTag(oSB, "387", TotalVolumeTraded)

                AddTag(oSB, "268", MDEntries.Count)
                For Each oMDEntry As FIXMDEntry In MDEntries
                    AddTag(oSB, "269", oMDEntry.MDEntryType)
                    AddTag(oSB, "270", oMDEntry.MDEntryPx)
                    AddTag(oSB, "271", oMDEntry.MDEntrySize)
                    AddTag(oSB, "272", oMDEntry.MDEntryDate)
                    AddTag(oSB, "273", oMDEntry.MDEntryTime)
                    AddTag(oSB, "274", oMDEntry.TickDirection)
                    AddTag(oSB, "275", oMDEntry.MDMkt)
                    AddTag(oSB, "336", oMDEntry.TradingSessionID)
                    AddTag(oSB, "276", oMDEntry.QuoteCondition)
                    AddTag(oSB, "277", oMDEntry.TradeCondition)
                    AddTag(oSB, "283", oMDEntry.LocationID)
                    AddTag(oSB, "284", oMDEntry.DeskID)
                    AddTag(oSB, "286", oMDEntry.OpenCloseSettleFlag)
                    AddTag(oSB, "59", oMDEntry.TimeInForce)
                    AddTag(oSB, "18", oMDEntry.ExecInst)
                    AddTag(oSB, "287", oMDEntry.SellerDays)
                    AddTag(oSB, "346", oMDEntry.NumberOfOrders)
                    AddTag(oSB, "290", oMDEntry.MDEntryPositionNo)
                    ' Text and the customer and professional sizes close each entry, after the
                    ' position number.
                    AddTag(oSB, "58", oMDEntry.Text, True)
                    AddTag(oSB, "9004", oMDEntry.CustomerSize, True)
                    AddTag(oSB, "9005", oMDEntry.ProfessionalSize, True)
                Next

                AddTag(oSB, "9316", LegalMarket)
                ' The same OpenInterest value goes out under 746 and again under 9314. ParseTag
                ' writes both into OpenInterest, so the later tag on the wire sets the final
                ' value, which matches because both carry the same string.
                AddTag(oSB, "746", OpenInterest)
                AddTag(oSB, "9314", OpenInterest)
                AddTag(oSB, "6699", ApplicationQueueDepth)
                AddTag(oSB, "6701", ApplicationQueueActionTaken)

            ' Most tags in this layout, message-level and per entry, pass True as the third
            ' argument to AddTag. The entry count passes an explicit False.
            Case 8
                '=======================================================================================
                'CQG Charts
                '=======================================================================================
                AddTag(oSB, "262", MDReqID, True)
                AddTag(oSB, "55", Symbol, True)
                AddTag(oSB, "48", SecurityID, True)
                AddTag(oSB, "167", SecurityType, True)
                AddTag(oSB, "207", SecurityExchange, True)
                AddTag(oSB, "387", TotalVolumeTraded, True)
                AddTag(oSB, "965", SecurityStatus, True)
                AddTag(oSB, "3200", TradeDateStart, True)
                AddTag(oSB, "3201", TradeDateEnd, True)
                AddTag(oSB, "3202", SessionStartTime, True)
                AddTag(oSB, "3203", SessionEndTime, True)
                AddTag(oSB, "3204", ChartType, True)
                AddTag(oSB, "3205", DataFormat, True)
                AddTag(oSB, "268", MDEntries.Count, False)
                For Each oMDEntry As FIXMDEntry In MDEntries
                    ' 269 opens each entry and is passed without the third argument, unlike the
                    ' other entry tags in this layout.
                    AddTag(oSB, "269", oMDEntry.MDEntryType)
                    AddTag(oSB, "278", oMDEntry.MDEntryID, True)
                    AddTag(oSB, "270", oMDEntry.MDEntryPx, True)
                    AddTag(oSB, "271", oMDEntry.MDEntrySize, True)
                    AddTag(oSB, "273", oMDEntry.MDEntryTime, True)
                    AddTag(oSB, "274", oMDEntry.TickDirection, True)
                    AddTag(oSB, "277", oMDEntry.TradeCondition, True)
                    AddTag(oSB, "18", oMDEntry.ExecInst, True)
                    AddTag(oSB, "1023", oMDEntry.MDPriceLevel, True)
                    AddTag(oSB, "1020", oMDEntry.TradeVolume, True)
                    AddTag(oSB, "75", oMDEntry.TradeDate, True)

                    'Chart data may be optional
                    If oMDEntry.ChartData.Count > 0 Then
                        AddTag(oSB, "3210", oMDEntry.ChartData.Count)
                        For Each oChartData As FIXChartData In oMDEntry.ChartData
                            ' 3212 must be the first tag of every chart record because ParseTag
                            ' creates a new FIXChartData on it and fills the newest record with
                            ' the chart tags that follow.
                            AddTag(oSB, "3212", oChartData.Change)
                            AddTag(oSB, "3206", oChartData.Numerator, True)
                            AddTag(oSB, "3207", oChartData.Denominator, True)
                            AddTag(oSB, "3208", oChartData.PriceCode, True)
                            AddTag(oSB, "3209", oChartData.TickValue, True)
                            AddTag(oSB, "3211", oChartData.TradeDate, True)
                            AddTag(oSB, "3213", oChartData.MarketModeTime, True)
                            AddTag(oSB, "3214", oChartData.MarketMode, True)
                            'Skiping Tag 3215 as for out OHLC purpose it is not important
                            AddTag(oSB, "3216", oChartData.SettlementTime, True)
                            AddTag(oSB, "3217", oChartData.Settlement, True)
                            'Skiping Tag 3218 as for out OHLC we are only using one type of settlement
                            AddTag(oSB, "3219", oChartData.HeldSettlementTime, True)
                            AddTag(oSB, "3220", oChartData.HeldSettlement, True)
                            'Skiping Tag 3221 as for out OHLC we are only using one type of open interest 
                            AddTag(oSB, "3222", oChartData.OpenInterestTime, True)
                            AddTag(oSB, "3223", oChartData.OpenInterest, True)
                            'Skiping Tag 3224 as for us PriorOpenInterest is different through the day and we do not need it
                            AddTag(oSB, "3225", oChartData.ClearedVolumeTime, True)
                            AddTag(oSB, "3226", oChartData.ClearedVolume, True)
                            'Skiping Tag 3227 as for our purposes PriorClearedVolume is not important
                            AddTag(oSB, "3228", oChartData.VWAPTime, True)
                            AddTag(oSB, "3229", oChartData.VWAP, True)
                            'Skiping Tag 3230 as for our purposes PriorVWAP is not important
                            AddTag(oSB, "3231", oChartData.QuoteTime, True)
                            AddTag(oSB, "3232", oChartData.BidTicks, True)
                            AddTag(oSB, "3233", oChartData.BidRealVolume, True)
                            AddTag(oSB, "3234", oChartData.BidImpliedVolume, True)
                            AddTag(oSB, "3235", oChartData.OfferTicks, True)
                            AddTag(oSB, "3236", oChartData.OfferRealVolume, True)
                            AddTag(oSB, "3237", oChartData.OfferImpliedVolume, True)
                            'Skiping Tag 3238 as PriorQuoteImpliedDepth is not important
                            AddTag(oSB, "3239", oChartData.TPOStartTime, True)
                            AddTag(oSB, "3240", oChartData.TPOTicks, True)
                            AddTag(oSB, "3241", oChartData.TPOVolume, True)
                            AddTag(oSB, "3242", oChartData.TPOVolumeAtBid, True)
                            AddTag(oSB, "3243", oChartData.TPOVolumeAtOffer, True)
                            AddTag(oSB, "3244", oChartData.TPOIsOpening, True)
                            AddTag(oSB, "3245", oChartData.TPOIsClosing, True)
                            'Skiping Tag 3246 as we do not have TPOWasClosing to explain
                            AddTag(oSB, "3247", oChartData.TradeTime, True)
                            AddTag(oSB, "3248", oChartData.TradeVolume, True)
                            AddTag(oSB, "3249", oChartData.TradeTickValue, True)
                            AddTag(oSB, "3250", oChartData.TotalTradedVolume, True)
                            AddTag(oSB, "3251", oChartData.DueToSpread, True)
                            AddTag(oSB, "3252", oChartData.AtBidOrOffer, True)
                            'Skiping Tag 3253 as we do not have TickChangeEndTime to explain 
                            '3254, 3255, 3256, 3257, 3258, 3259 are self explanatory
                            AddTag(oSB, "3254", oChartData.BarStartTime, True)
                            AddTag(oSB, "3255", oChartData.BarCloseTime, True)
                            AddTag(oSB, "3256", oChartData.BarOpenTicks, True)
                            AddTag(oSB, "3257", oChartData.BarHighTicks, True)
                            AddTag(oSB, "3258", oChartData.BarLowTicks, True)
                            AddTag(oSB, "3259", oChartData.BarCloseTicks, True)
                            AddTag(oSB, "3260", oChartData.BarVolume, True)
                            AddTag(oSB, "3261", oChartData.BarBidVolume, True)
                            AddTag(oSB, "3262", oChartData.BarOfferVolume, True)
                            AddTag(oSB, "3263", oChartData.BarTradeCount, True)
                            AddTag(oSB, "3264", oChartData.BarTradesAtBid, True)
                            AddTag(oSB, "3265", oChartData.BarTradesAtOffer, True)
                            'Skipping Tag 3266 as we use the built-in volume/value
                            AddTag(oSB, "3267", oChartData.TickChangeStartTime, True)
                            AddTag(oSB, "3268", oChartData.TickChangeCloseTime, True)
                            AddTag(oSB, "3269", oChartData.TickChangeVolume, True)
                            AddTag(oSB, "3270", oChartData.TickChangeBidVolume, True)
                            AddTag(oSB, "3271", oChartData.TickChangeOfferVolume, True)
                            AddTag(oSB, "3272", oChartData.TickChangeTradeCount, True)
                            AddTag(oSB, "3273", oChartData.TickChangeTradesAtBid, True)
                            AddTag(oSB, "3274", oChartData.TickChangeTradesAtOffer, True)
                            'Skipping 3275 as we use 3265,3274 to describe the same thing
                            AddTag(oSB, "3276", oChartData.RFQTime, True)
                            AddTag(oSB, "3277", oChartData.BuySell, True)
                            AddTag(oSB, "3278", oChartData.Volume, True)
                        Next oChartData
                    End If
                    ' These encoded text tags follow the chart records but belong to the entry.
                    ' ParseTag routes 354, 355 and 3279 to moLastMDEntry itself, not to the last
                    ' chart record.
                    AddTag(oSB, "354", oMDEntry.EncodedTextLength, True)
                    AddTag(oSB, "355", oMDEntry.EncodedText, True)
                    AddTag(oSB, "3279", oMDEntry.EncodedTextCRC, True)
                Next oMDEntry


            ' Versions 9 and 10 share one layout. It has no request ID or symbol and identifies
            ' the instrument through segment, security ID and source.
            Case 9, 10
                AddTag(oSB, "1187", RefreshIndicator, True)
                AddTag(oSB, "1300", MarketSegmentID, True)
                AddTag(oSB, "48", SecurityID, True)
                AddTag(oSB, "22", SecurityIDSource, True)
                AddTag(oSB, "1227", ProductComplex, True)
                AddTag(oSB, "965", SecurityStatus, True)
                AddTag(oSB, "779", LastUpdateTime, True)
                ' The count is written without the third argument, like the entry type below it.
                AddTag(oSB, "268", MDEntries.Count)
                For Each oMDEntry As FIXMDEntry In MDEntries
                    AddTag(oSB, "269", oMDEntry.MDEntryType)
                    ' The trade type goes out under 828 here instead of 418 as in layout 2.
                    ' ParseTag stores both tags in the same TradeType field.
                    AddTag(oSB, "828", oMDEntry.TradeType)
                    ' Session, sub-session, fast market flag and trading status come before the
                    ' price fields in each entry.
                    AddTag(oSB, "336", oMDEntry.TradingSessionID, True)
                    AddTag(oSB, "625", oMDEntry.TradingSessionSubID, True)
                    AddTag(oSB, "28828", oMDEntry.FastMarketIndicator, True)
                    AddTag(oSB, "326", oMDEntry.SecurityTradingStatus, True)
                    AddTag(oSB, "277", oMDEntry.TradeCondition, True)
                    AddTag(oSB, "270", oMDEntry.MDEntryPx, True)
                    AddTag(oSB, "271", oMDEntry.MDEntrySize, True)
                    AddTag(oSB, "346", oMDEntry.NumberOfOrders, True)
                    AddTag(oSB, "1023", oMDEntry.MDPriceLevel, True)
                    AddTag(oSB, "273", oMDEntry.MDEntryTime, True)
                    AddTag(oSB, "1020", oMDEntry.TradeVolume, True)
                Next
        End Select
        ' ASCII encoding turns any character outside that range into a question mark, so field
        ' values are expected to be plain ASCII.
        Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString)
    End Function

    ''' <summary>
    ''' Called once per tag=value pair. It stores the value and returns True for every tag listed,
    ''' including ignored count tags and skipped chart tags, and returns False for any other tag.
    ''' The decision depends only on the tag number, never on MessageVersion, and group tags rely on
    ''' the order in which they arrive.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 262
                MDReqID = psValue
            Case 55
                Symbol = psValue
            Case 461
                CFICode = psValue
            ' The leg count is accepted but ignored, because legs are counted as their 10004 tags
            ' arrive.
            Case 10010
            Case 10004
                ' A new leg is appended first and then filled through index Count - 1, so each
                ' 10004 starts a fresh leg.
                InstrumentLegs.Add(New FIXInstrumentLeg)
                InstrumentLegs(InstrumentLegs.Count - 1).PromptType = psValue
            Case 10000
                ' This and the next two leg tags need a leg created by an earlier 10004. With an
                ' empty list the index is -1 and the lookup throws ArgumentOutOfRangeException.
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue
            Case 541
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityDate = psValue
            Case 10001
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue
            Case 387
                TotalVolumeTraded = psValue
            Case 83
                RptSeq = psValue
            Case 911
                TotNumReports = psValue
            Case 1021
                MDBookType = psValue
            Case 48
                SecurityID = psValue
            Case 22
                SecurityIDSource = psValue
            Case 1682
                MDSecurityTradingStatus = psValue
            ' The entry count is accepted but ignored, because entries are counted as their 269
            ' tags arrive.
            Case 268
                'Do nothing
            Case 269
                ' Each 269 creates a new entry, adds it to MDEntries at once so entries keep wire
                ' order, and makes it the target of the per-entry tags that follow.
                moLastMDEntry = New FIXMDEntry
                MDEntries.Add(moLastMDEntry)
                moLastMDEntry.MDEntryType = psValue
            Case 270
                ' From here on, each entry tag assigns to moLastMDEntry. A repeated tag within the
                ' same entry overwrites the earlier value.
                moLastMDEntry.MDEntryPx = psValue
            Case 10013
                moLastMDEntry.MDEntryPxType = psValue
            Case 271
                moLastMDEntry.MDEntrySize = psValue
            Case 272
                moLastMDEntry.MDEntryDate = psValue
            Case 273
                moLastMDEntry.MDEntryTime = psValue
            Case 290
                moLastMDEntry.MDEntryPositionNo = psValue

            Case 59
                moLastMDEntry.TimeInForce = psValue
            Case 37
                moLastMDEntry.OrderID = psValue
            Case 40
                moLastMDEntry.OrdType = psValue
            Case 418
                ' Tag 418 fills TradeType, the same field that tag 828 fills further down.
                moLastMDEntry.TradeType = psValue
            Case 9175
                moLastMDEntry.OrderState = psValue
            Case 9141
                moLastMDEntry.SequenceId = psValue
            Case 9003
                moLastMDEntry.ImpliedIndicator = psValue
            Case 58
                ' Tag 58 is always stored on the current entry, never at message level.
                moLastMDEntry.Text = psValue

            Case 276
                moLastMDEntry.QuoteCondition = psValue
            Case 277
                moLastMDEntry.TradeCondition = psValue
            Case 1023
                moLastMDEntry.MDPriceLevel = psValue
            Case 346
                moLastMDEntry.NumberOfOrders = psValue
            Case 336
                moLastMDEntry.TradingSessionID = psValue
            Case 1020
                moLastMDEntry.TradeVolume = psValue
            Case 274
                moLastMDEntry.TickDirection = psValue
            Case 451
                moLastMDEntry.NetChgPrevDay = psValue
            Case 278
                moLastMDEntry.MDEntryID = psValue
            Case 275
                moLastMDEntry.MDMkt = psValue
            Case 283
                moLastMDEntry.LocationID = psValue
            Case 284
                moLastMDEntry.DeskID = psValue
            Case 286
                moLastMDEntry.OpenCloseSettleFlag = psValue
            Case 18
                moLastMDEntry.ExecInst = psValue
            Case 287
                moLastMDEntry.SellerDays = psValue
            Case 9004
                moLastMDEntry.CustomerSize = psValue
            Case 9005
                moLastMDEntry.ProfessionalSize = psValue
            Case 332
                moLastMDEntry.HighPx = psValue
            Case 333
                moLastMDEntry.LowPx = psValue
            Case 15
                moLastMDEntry.Currency = psValue
            Case 10029
                moLastMDEntry.MDEntryPriceDifferential = psValue
            Case 10036
                moLastMDEntry.MDEntryPremium = psValue
            Case 10039
                moLastMDEntry.MDEntryMarketMakerID = psValue
            Case 7555
                moLastMDEntry.TradeSeqNoSeries = psValue
            Case 7554
                moLastMDEntry.TradeSeqNo = psValue
            Case 75
                moLastMDEntry.TradeDate = psValue
            Case 10040
                moLastMDEntry.TradeTime = psValue
            Case 10037
                moLastMDEntry.MDEntrySession = psValue
            Case 10035
                moLastMDEntry.MDSource = psValue

            ' The encoded text length and text are kept as given. Nothing here checks the length
            ' against the text.
            Case 354
                moLastMDEntry.EncodedTextLength = psValue
            Case 355
                moLastMDEntry.EncodedText = psValue

            ' The chart record count is accepted but ignored, because records are counted as their
            ' 3212 tags arrive.
            Case 3210
            Case 3212
                ' Each 3212 appends a new chart record to the current entry's ChartData and sets
                ' its Change value. The chart tags below fill that newest record.
                moLastMDEntry.ChartData.Add(New FIXChartData)
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).Change = psValue
            Case 3206
                ' This and every other chart tag index ChartData at Count - 1, so they need both a
                ' current entry and an earlier 3212 for it. With an empty list the index is -1 and
                ' the lookup throws ArgumentOutOfRangeException.
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).Numerator = psValue
            Case 3207
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).Denominator = psValue
            Case 3208
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).PriceCode = psValue
            Case 3209
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickValue = psValue
            Case 3211
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TradeDate = psValue
            Case 3213
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).MarketModeTime = psValue
            Case 3214
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).MarketMode = psValue
            ' Skipped chart tags like this one run no code but still reach Return True, so they
            ' count as handled.
            Case 3215
                'Skipping 3215 as it is not needed
            Case 3216
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).SettlementTime = psValue
            Case 3217
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).Settlement = psValue
            Case 3218
                'Skipping 3218 as it is not needed
            Case 3219
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).HeldSettlementTime = psValue
            Case 3220
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).HeldSettlement = psValue
            Case 3221
                'Skipping 3221 as it is not needed
            Case 3222
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).OpenInterestTime = psValue
            Case 3223
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).OpenInterest = psValue
            Case 3224
                'Skipping 3224 as it is not needed
            Case 3225
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).ClearedVolumeTime = psValue
            Case 3226
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).ClearedVolume = psValue
            Case 3227
                'Skipping 3227 as it is not needed
            Case 3228
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).VWAPTime = psValue
            Case 3229
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).VWAP = psValue
            Case 3230
                'Skipping 3230 as it is not needed
            Case 3231
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).QuoteTime = psValue
            Case 3232
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BidTicks = psValue
            Case 3233
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BidRealVolume = psValue
            Case 3234
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BidImpliedVolume = psValue
            Case 3235
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).OfferTicks = psValue
            Case 3236
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).OfferRealVolume = psValue
            Case 3237
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).OfferImpliedVolume = psValue
            Case 3238
                'Skipping 3238 as it is not needed
            Case 3239
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TPOStartTime = psValue
            Case 3240
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TPOTicks = psValue
            Case 3241
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TPOVolume = psValue
            Case 3242
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TPOVolumeAtBid = psValue
            Case 3243
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TPOVolumeAtOffer = psValue
            Case 3244
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TPOIsOpening = psValue
            Case 3245
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TPOIsClosing = psValue
            Case 3246
                'Skipping 3246 as it is not needed
            Case 3247
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TradeTime = psValue
            Case 3248
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TradeVolume = psValue
            Case 3249
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TradeTickValue = psValue
            Case 3250
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TotalTradedVolume = psValue
            Case 3251
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).DueToSpread = psValue
            Case 3252
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).AtBidOrOffer = psValue
            Case 3253
                'Skipping 3253 as it is not needed
            Case 3254
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarStartTime = psValue
            Case 3255
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarCloseTime = psValue
            Case 3256
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarOpenTicks = psValue
            Case 3257
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarHighTicks = psValue
            Case 3258
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarLowTicks = psValue
            Case 3259
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarCloseTicks = psValue
            Case 3260
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarVolume = psValue
            Case 3261
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarBidVolume = psValue
            Case 3262
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarOfferVolume = psValue
            Case 3263
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarTradeCount = psValue
            Case 3264
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarTradesAtBid = psValue
            Case 3265
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BarTradesAtOffer = psValue
            Case 3266
                'Skipping 3266 as it is not needed
            Case 3267
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeStartTime = psValue
            Case 3268
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeCloseTime = psValue
            Case 3269
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeVolume = psValue
            Case 3270
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeBidVolume = psValue
            Case 3271
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeOfferVolume = psValue
            Case 3272
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeTradeCount = psValue
            Case 3273
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeTradesAtBid = psValue
            Case 3274
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).TickChangeTradesAtOffer = psValue
            Case 3275
                'Skipping 3275 as it is not needed
            Case 3276
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).RFQTime = psValue
            Case 3277
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).BuySell = psValue
            Case 3278
                moLastMDEntry.ChartData(moLastMDEntry.ChartData.Count - 1).Volume = psValue
            Case 3279
                ' Unlike the chart tags, this value goes to the entry itself, which matches its
                ' position after the chart records in layout 8.
                moLastMDEntry.EncodedTextCRC = psValue

            ' These security definition tags are stored at message level whatever their position
            ' in the stream.
            Case 167
                SecurityType = psValue
            Case 200
                MaturityMonthYear = psValue
            Case 205
                MaturityDay = psValue
            Case 201
                PutOrCall = psValue
            Case 202
                StrikePrice = psValue
            Case 207
                SecurityExchange = psValue

            Case 9316
                LegalMarket = psValue

            ' Tags 9314 and 746 both store into OpenInterest, so whichever arrives last decides
            ' the value.
            Case 9314
                OpenInterest = psValue
            Case 746
                OpenInterest = psValue

            Case 6699
                ApplicationQueueDepth = psValue
            Case 6701
                ApplicationQueueActionTaken = psValue

            'CME MDP 3.0
            Case 10030
                MDReportCode = psValue
            Case 10031
                MDReportName = psValue
            Case 10032
                MDReportVersion = psValue
            Case 10033
                MDReportFragmentNo = psValue
            Case 10034
                MDReportLastFragment = psValue

            Case 10038
                MDEntryTradeType = psValue

            'Nasdaq ITCH 4.2
            Case 1187
                RefreshIndicator = psValue
            Case 1300
                MarketSegmentID = psValue
            Case 1227
                ProductComplex = psValue
            Case 965
                SecurityStatus = psValue
            Case 779
                LastUpdateTime = psValue

            Case 828
                ' Tag 828 fills the same TradeType field as tag 418.
                moLastMDEntry.TradeType = psValue
            Case 625
                ' Sub-session, fast market flag and security trading status apply to the current
                ' entry, so a 269 must come before them.
                moLastMDEntry.TradingSessionSubID = psValue
            Case 28828
                moLastMDEntry.FastMarketIndicator = psValue
            Case 326
                moLastMDEntry.SecurityTradingStatus = psValue

            'CQG
            Case 3200
                ' These chart window tags are message-level fields and can arrive in any order.
                TradeDateStart = psValue
            Case 3201
                TradeDateEnd = psValue
            Case 3202
                SessionStartTime = psValue
            Case 3203
                SessionEndTime = psValue
            Case 3204
                ChartType = psValue
            Case 3205
                DataFormat = psValue
            Case Else
                ' Unknown tags are not stored and are reported as unhandled.
                Return False
        End Select

        ' Reached for every listed tag, including the ignored and skipped ones.
        Return True
    End Function

    ''' <summary>
    ''' Builds a single XML element named after MessageType and adds the base attributes and then
    ''' every field of this class as an attribute, whichever layout the message uses. Each
    ''' instrument leg and MD entry adds its own XML to the same root through AddMessageXML, in list
    ''' order. The legs come after the security definition attributes and the entries after
    ''' MDSecurityTradingStatus.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As XmlDocument = New XmlDocument
        Dim oRoot As XmlNode

        ' The element is created with an empty namespace URI, so it is not in any namespace.
        oRoot = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oRoot)

        ' The base attributes are saved first, before this class's fields.
        SaveBaseAttributes(oRoot)

        XMLUtil.SaveAttribute(oRoot, "MDReqID", MDReqID)
        XMLUtil.SaveAttribute(oRoot, "Symbol", Symbol)
        XMLUtil.SaveAttribute(oRoot, "CFICode", CFICode)
        XMLUtil.SaveAttribute(oRoot, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(oRoot, "MaturityMonthYear", MaturityMonthYear)
        XMLUtil.SaveAttribute(oRoot, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(oRoot, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(oRoot, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(oRoot, "SecurityExchange", SecurityExchange)
        For Each oInstrumentLeg As FIXInstrumentLeg In InstrumentLegs
            oInstrumentLeg.AddMessageXML(oRoot)
        Next
        XMLUtil.SaveAttribute(oRoot, "TotalVolumeTraded", TotalVolumeTraded)
        XMLUtil.SaveAttribute(oRoot, "RptSeq", RptSeq)
        XMLUtil.SaveAttribute(oRoot, "TotNumReports", TotNumReports)
        XMLUtil.SaveAttribute(oRoot, "MDBookType", MDBookType)
        XMLUtil.SaveAttribute(oRoot, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oRoot, "SecurityIDSource", SecurityIDSource)
        XMLUtil.SaveAttribute(oRoot, "MDSecurityTradingStatus", MDSecurityTradingStatus)
        For Each oMDEntry As FIXMDEntry In MDEntries
            oMDEntry.AddMessageXML(oRoot)
        Next
        XMLUtil.SaveAttribute(oRoot, "LegalMarket", LegalMarket)
        XMLUtil.SaveAttribute(oRoot, "OpenInterest", OpenInterest)
        XMLUtil.SaveAttribute(oRoot, "ApplicationQueueDepth", ApplicationQueueDepth)
        XMLUtil.SaveAttribute(oRoot, "ApplicationQueueActionTaken", ApplicationQueueActionTaken)
        XMLUtil.SaveAttribute(oRoot, "MDReportCode", MDReportCode)
        XMLUtil.SaveAttribute(oRoot, "MDReportName", MDReportName)
        XMLUtil.SaveAttribute(oRoot, "MDReportVersion", MDReportVersion)
        XMLUtil.SaveAttribute(oRoot, "MDReportFragmentNo", MDReportFragmentNo)
        XMLUtil.SaveAttribute(oRoot, "MDReportLastFragment", MDReportLastFragment)
        XMLUtil.SaveAttribute(oRoot, "MDEntryTradeType", MDEntryTradeType)

        XMLUtil.SaveAttribute(oRoot, "RefreshIndicator", RefreshIndicator)
        XMLUtil.SaveAttribute(oRoot, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oRoot, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oRoot, "SecurityStatus", SecurityStatus)
        XMLUtil.SaveAttribute(oRoot, "LastUpdateTime", LastUpdateTime)

        XMLUtil.SaveAttribute(oRoot, "TradeDateStart", TradeDateStart)
        XMLUtil.SaveAttribute(oRoot, "TradeDateEnd", TradeDateEnd)
        XMLUtil.SaveAttribute(oRoot, "SessionStartTime", SessionStartTime)
        XMLUtil.SaveAttribute(oRoot, "SessionEndTime", SessionEndTime)
        XMLUtil.SaveAttribute(oRoot, "ChartType", ChartType)
        XMLUtil.SaveAttribute(oRoot, "DataFormat", DataFormat)

        ' Only the root element's OuterXml is returned, and the document has no declaration node
        ' appended, so the result is the element text alone.
        Return oRoot.OuterXml
    End Function

End Class
