' Holds one FIX execution report as plain string fields and repeating-group lists, and converts it
' three ways: from parsed tags, to tag=value bytes, and to an XML element. InitMessageData resets
' every string to "" and every group to a new list. ParseTag then receives one tag and value at a
' time, storing scalars directly and opening a new group entry whenever that group's leading tag
' arrives. BuildMessageBytes appends the base text and then a tag layout chosen by MessageVersion,
' so one object yields different tag sets and orders for versions 1, 2 and 4 through 8.
' BuildMessageXML ignores the version and writes fields as attributes, plus one child element per
' group entry. The lists and miPartyIDStartTag are state shared across ParseTag calls, so group
' tags must arrive in the order the builders write them.
Imports System.Text
Imports System.Xml

''' <summary>
''' Both constructors pass MessageType.FIXExecutionReport and MessageCategory.Order upward. The code
''' relies on MessageVersion, MessageType, AddTag, BaseBuildMessage, BaseInitMessageData and
''' SaveBaseAttributes, none of which this class declares, and overrides InitMessageData,
''' BuildMessageBytes, ParseTag and BuildMessageXML.
''' </summary>
Public Class MsgFIXExecutionReport
    Inherits MsgFIXBase

#Region " Class Data "

    ''' <summary>
    ''' Every scalar field holds the raw FIX value text exactly as parsed or as it will be sent. No
    ''' field is converted to a number or date here, so a price such as 101.25 stays the string
    ''' "101.25" through ParseTag, BuildMessageBytes and BuildMessageXML.
    ''' </summary>
    Public Account As String
    Public AvgPx As String
    ''' <summary>
    ''' Tag 11 is written by every version layout, but the AddTag flag differs: True in versions 2,
    ''' 4 and 7, and False in versions 1, 5, 6 and 8.
    ''' </summary>
    Public ClOrdID As String
    Public CumQty As String
    ''' <summary>
    ''' Tag 17 is written by every version layout, and each of those calls passes False.
    ''' </summary>
    Public ExecID As String
    Public ExecRefID As String
    Public ExecTransType As String
    ''' <summary>
    ''' Tag 31 appears in all seven layouts; only version 1 passes False for it.
    ''' </summary>
    Public LastPx As String
    Public LastQty As String
    ''' <summary>
    ''' Tag 37 is written by every version layout; version 8 is the only one that passes True for
    ''' it.
    ''' </summary>
    Public OrderID As String
    Public OrderQty As String
    Public OrdStatus As String
    Public OrdType As String
    Public OrigClOrdID As String
    Public Price As String
    ''' <summary>
    ''' Tag 48 is written by versions 1, 6, 7 and 8; versions 6 and 7 pair it with SecurityIDSource
    ''' 22.
    ''' </summary>
    Public SecurityID As String
    Public Side As String
    Public Symbol As String
    Public CFICode As String

    ''' <summary>
    ''' Holds one entry per instrument leg. ParseTag opens a new entry on tag 10004 and writes
    ''' 10000, 541 and 10001 into the newest entry. Version 4 is the only byte layout that writes
    ''' this group, and BuildMessageXML emits each entry as an InstLeg element.
    ''' </summary>
    Public InstrumentLegs As List(Of FIXInstrumentLeg)
    ''' <summary>
    ''' Tag 58 is written by all seven version layouts; version 1 passes False and the others pass
    ''' True.
    ''' </summary>
    Public Text As String

    Public TimeInForce As String
    Public ExecInst As String

    ''' <summary>
    ''' Tag 60; version 1 passes False and every other layout that writes it passes True. Version 4
    ''' does not write it.
    ''' </summary>
    Public TransactTime As String
    ''' <summary>
    ''' Tag 75 is written only by versions 1 and 8.
    ''' </summary>
    Public TradeDate As String

    Public StopPx As String
    Public OrdRejReason As String

    Public SecurityDesc As String
    Public MinQty As String


    ''' <summary>
    ''' Tag 150 is written by all seven version layouts, each time with a False flag.
    ''' </summary>
    Public ExecType As String
    Public LeavesQty As String


    Public SecurityType As String
    Public MaxShow As String

    ''' <summary>
    ''' Tags 337 and 375 are written by versions 1, 6 and 8, and ContraBroker alone also by version
    ''' 4. Tags 437 and 438 appear only in version 6.
    ''' </summary>
    Public ContraTrader As String
    Public ContraBroker As String
    Public ContraTradeQty As String
    Public ContraTradeTime As String


    'FIX42
    Public ExpireDate As String
    ''' <summary>
    ''' Tag 9717 is written only by the version 1 layout.
    ''' </summary>
    Public CorrelationClOrdID As String


    ''' <summary>
    ''' Tag 109 is written by versions 2 and 6.
    ''' </summary>
    Public ClientId As String
    Public OriginatorUserId As String
    ''' <summary>
    ''' Tag 9175 and OriginatorUserId 9139 appear only in the version 2 layout.
    ''' </summary>
    Public OrderState As String
    Public MultiLegReportingType As String
    Public ClearingFirm As String
    Public ClearingAccount As String
    Public SecondaryExecID As String
    Public AggressorIndicator As String
    ''' <summary>
    ''' The field keeps this spelling throughout, including the XML attribute name. Tag 393 is
    ''' written by versions 1 and 8.
    ''' </summary>
    Public TotalNumSecurites As String

    ' FIX(42XL) 4.0
    Public Allocs As List(Of FIXAlloc)
    ''' <summary>
    ''' Tag 76 is written by versions 1, 6 and 8. Allocs, declared just above, receives one FIXAlloc
    ''' per tag 79. Only version 1 writes that group, as 78 carrying the count followed by one 79
    ''' per entry.
    ''' </summary>
    Public ExecBroker As String
    ''' <summary>
    ''' Entries open on tag 600, as in the version 4 layout, or on tag 603, as in the version 7
    ''' layout. All other leg tags fill the newest entry. Both layouts write the 555 count even when
    ''' the list is empty.
    ''' </summary>
    Public TradeLegs As List(Of FIXTradeLeg)
    ''' <summary>
    ''' Tag 10012 is written only in the version 4 layout, after the trade legs.
    ''' </summary>
    Public TraderId As String
    Public LiquidityIndicator As String


    ' FIX(ML) 5
    Public Parties As List(Of FIXParty)
    ''' <summary>
    ''' Parties, declared just above, is written by versions 4, 5 and 7, and only when it has
    ''' entries. Version 7 alone includes PartyIDSource 447 in each entry. SecondaryOrderID 198 is
    ''' written by versions 6 and 7.
    ''' </summary>
    Public SecondaryOrderID As String
    Public SecurityIDSource As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public PutOrCall As String
    Public StrikePrice As String
    Public SecurityExchange As String
    Public DiscretionInst As String
    Public DiscretionOffset As String
    Public Rule80A As String
    Public CustomerOrFirm As String
    Public LastMkt As String
    Public TradingSessionID As String
    Public DayOrderQty As String
    Public DayCumQty As String
    Public DayAvgPx As String
    Public HandlInst As String
    Public OpenClose As String
    ''' <summary>
    ''' Tags 6699 and 9324 are written only in the version 6 layout.
    ''' </summary>
    Public ApplicationQueueDepth As String
    Public ClearingOptionalData As String
    Public MultiLegPositionEffects As String
    Public MultilegCoveredOrUncovered As String
    Public MultilegStockClearingFirm As String
    ''' <summary>
    ''' Filled by tag 9465 or by tag 5213. Version 6 sends it as 9465 and version 7 as 5213, so the
    ''' same value travels under different tags depending on the layout.
    ''' </summary>
    Public OrderOrigin As String
    Public LastBustShares As String
    Public CxlQty As String
    Public PriceProtectionScope As String
    Public TradeLiquidityIndicator As String
    ''' <summary>
    ''' Tag 9433 is written by version 6 with False and by version 8 with True.
    ''' </summary>
    Public ExecutionInformation As String
    Public ExecRestatementReason As String

    ' FIX(ML) 6
    Public CrossID As String
    Public TradeID As String
    Public ClOrdLinkID As String
    Public PriceType As String
    ''' <summary>
    ''' Tag 5555 is written only in the version 7 layout, and with a False flag.
    ''' </summary>
    Public ReturnCode As String
    Public QtyDelta As String
    Public CrossType As String
    ''' <summary>
    ''' Tag 912 is written by versions 7 and 8.
    ''' </summary>
    Public LastRptRequested As String
    Public SecondaryClOrdID As String
    Public PackageID As String
    Public RiskID As String
    Public MatchingCode As String
    Public TradeInputDevice As String
    Public OtherParty As String
    Public OrderCapacity As String
    Public TradeInputSource As String
    ''' <summary>
    ''' Holds one string per tag 577, in arrival order. Version 7 writes 576 with the count and one
    ''' 577 per entry, and does so only when the list is non-empty. BuildMessageXML writes one
    ''' ClearingInstructions child element per entry.
    ''' </summary>
    Public ClearingInstructions As List(Of String)
    Public AccountCode As String
    Public CustOrderCapacity As String
    Public ClientInfo As String
    Public PostingAction As String
    Public OtherLegSecurityIDSource As String
    Public OtherLegSecurityID As String
    Public OtherLegReferenceNo As String
    Public OtherLegLastPx As String
    ''' <summary>
    ''' Tag 584 is written by versions 7 and 8.
    ''' </summary>
    Public MassStatusReqID As String
    Public PostOrderIndicator As String
    ''' <summary>
    ''' Tag 1028 is written by version 1 with False and by version 8 with True.
    ''' </summary>
    Public ManualOrderIndicator As String
    Public AccountType As String
    Public ExpireTime As String
    Public MemoField As String
    ''' <summary>
    ''' SelectTradeID 10022, MaxFloor 111 and the discretion type tags 841 and 842 are written only
    ''' in the version 4 layout.
    ''' </summary>
    Public SelectTradeID As String
    Public MaxFloor As String
    Public DiscretionMoveType As String
    Public DiscretionOffsetType As String
    Public CopyMessageIndicator As String
    Public CustOrderHandlingInst As String
    ''' <summary>
    ''' Remembers which of the party tags 448, 447 or 452 opened the first party entry; a later
    ''' occurrence of that same tag starts the next entry. Nothing means no party tag has been seen.
    ''' ParseTag is the only code that sets it, and InitMessageData leaves it unchanged. Example:
    ''' 448=A, 452=1, 448=B, 452=3 sets it to 448 on the first tag and yields two FIXParty entries,
    ''' A/1 and B/3, while each 452 only fills the current entry.
    ''' </summary>
    Private miPartyIDStartTag As Integer? = Nothing

    ' FIX50SP1
    Public TrdRegTSEntryTime As String
    Public TrdRegTSTimePriority As String
    Public ProductComplex As String
    Public MarketSegmentID As String
    Public Triggered As String
    ''' <summary>
    ''' These single-valued party fields come from their own tags, noted at the end of each line.
    ''' They are independent of the Parties list and of miPartyIDStartTag. ParseTag reads them, no
    ''' byte layout writes them, and BuildMessageXML emits them as attributes.
    ''' </summary>
    Public PartyIDEnteringTrader As String        'Tag 20036
    Public PartyIDEnteringFirm As String          'Tag 20007
    Public PartyIDExecutingUnit As String         'Tag 20059
    Public PartyIDSessionID As String             'Tag 20055
    Public PartyIDExecutingTrader As String       'Tag 20012
    ''' <summary>
    ''' No ParseTag case assigns this field and no byte layout writes it. It reaches XML only when
    ''' other code sets it; InitMessageData resets it to "".
    ''' </summary>
    Public TradingCapacity As String
    Public TradingSessionSubID As String
    Public ApplSeqIndicator As String
    Public PartyIDTakeUpTradingFirm As String     'Tag 20096
    Public PartyIDOrderOriginationFirm As String  'Tag 20013
    Public PartyIDBeneficiary As String           'Tag 20032
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    ''' <summary>
    ''' Tags 10100 to 10103 carry these four values. ParseTag reads them and only the version 8
    ''' layout writes them.
    ''' </summary>
    Public TrailingDelta As String
    Public TriggerPrice As String
    Public ActivationType As String
    Public ActivationValue As String

    ''' <summary>
    ''' Tag 1385 is written only by version 8.
    ''' </summary>
    Public ContingencyType As String
    ''' <summary>
    ''' Tag 7928 is written only by version 1, as the last tag in that layout.
    ''' </summary>
    Public SelfMatchPreventionID As String

    ''' <summary>
    ''' Tag 66 is written only by version 8; BuildMessageXML places it next to ClOrdID.
    ''' </summary>
    Public ListID As String

#End Region

#Region " Groups "

    ''' <summary>
    ''' Holds one FIXFill per tag 1364; tags 1365, 28708, 1363 and 1443 fill the newest entry. No
    ''' byte layout writes fills, so they leave this object only through the Fill elements of
    ''' BuildMessageXML.
    ''' </summary>
    Public Fills As List(Of FIXFill)
    ''' <summary>
    ''' Holds one FIXLeg per tag 28715, with 564 filling the newest entry. Like Fills, these entries
    ''' are output only as XML Leg elements.
    ''' </summary>
    Public Legs As List(Of FIXLeg)

#End Region


#Region " Constructors "

    ''' <summary>
    ''' Assigns no fields itself. The list fields stay Nothing until InitMessageData runs.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXExecutionReport, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the version and raw bytes to the base constructor unchanged, together with the same
    ''' type and category. This constructor neither reads the bytes nor touches any field.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.FIXExecutionReport, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Puts the object into its empty state: each string becomes "" and each group becomes a new
    ''' empty list. ParseTag, BuildMessageBytes and BuildMessageXML use the lists through Count,
    ''' Add, indexing and For Each without any Nothing check, so they depend on this method having
    ''' run. Unset strings therefore reach AddTag and SaveAttribute as empty text rather than
    ''' Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        ' The base reset runs before this class's fields are cleared. Anything added here that
        ' needs base state already reset belongs after this call.
        BaseInitMessageData()

        Account = ""
        AvgPx = ""
        ClOrdID = ""
        CumQty = ""
        ExecID = ""
        ExecRefID = ""
        ExecTransType = ""
        LastPx = ""
        LastQty = ""
        OrderID = ""
        OrderQty = ""
        OrdStatus = ""
        OrdType = ""
        OrigClOrdID = ""
        Price = ""
        SecurityID = ""
        Side = ""
        Symbol = ""
        CFICode = ""

        ' Lists are replaced with new instances rather than cleared. Any list reference taken
        ' earlier still holds its old entries and is no longer the one this object fills.
        InstrumentLegs = New List(Of FIXInstrumentLeg)
        Text = ""

        TimeInForce = ""
        ExecInst = ""

        TransactTime = ""
        TradeDate = ""

        StopPx = ""
        OrdRejReason = ""

        SecurityDesc = ""
        MinQty = ""


        ExecType = ""
        LeavesQty = ""

        SecurityType = ""
        MaxShow = ""

        ContraTrader = ""
        ContraBroker = ""
        ContraTradeQty = ""
        ContraTradeTime = ""


        'FIX42
        ExpireDate = ""
        CorrelationClOrdID = ""


        ClientId = ""
        OriginatorUserId = ""
        OrderState = ""
        MultiLegReportingType = ""
        ClearingFirm = ""
        ClearingAccount = ""
        SecondaryExecID = ""
        AggressorIndicator = ""
        TotalNumSecurites = ""

        ' FIX(42XL) 4.0
        Allocs = New List(Of FIXAlloc)
        ExecBroker = ""
        TradeLegs = New List(Of FIXTradeLeg)
        TraderId = ""
        LiquidityIndicator = ""

        ' FIX(ML) 5
        Parties = New List(Of FIXParty)
        ' Parties was renewed on the line above, but miPartyIDStartTag is not touched here. The
        ' start tag chosen during an earlier parse therefore still governs how the next parse
        ' splits party entries.
        SecondaryOrderID = ""
        SecurityIDSource = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        PutOrCall = ""
        StrikePrice = ""
        SecurityExchange = ""
        DiscretionInst = ""
        DiscretionOffset = ""
        Rule80A = ""
        CustomerOrFirm = ""
        LastMkt = ""
        TradingSessionID = ""
        DayOrderQty = ""
        DayCumQty = ""
        DayAvgPx = ""
        HandlInst = ""
        OpenClose = ""
        ApplicationQueueDepth = ""
        ClearingOptionalData = ""
        MultiLegPositionEffects = ""
        MultilegCoveredOrUncovered = ""
        MultilegStockClearingFirm = ""
        OrderOrigin = ""
        LastBustShares = ""
        CxlQty = ""
        PriceProtectionScope = ""
        TradeLiquidityIndicator = ""
        ExecutionInformation = ""
        ExecRestatementReason = ""

        ' FIX(ML) 6
        CrossID = ""
        TradeID = ""
        ClOrdLinkID = ""
        PriceType = ""
        ReturnCode = ""
        QtyDelta = ""
        CrossType = ""
        LastRptRequested = ""
        SecondaryClOrdID = ""
        PackageID = ""
        RiskID = ""
        MatchingCode = ""
        TradeInputDevice = ""
        OtherParty = ""
        OrderCapacity = ""
        TradeInputSource = ""
        ' ClearingInstructions is a list of plain strings, so the new list starts with Count 0.
        ' Version 7 then omits both 576 and 577.
        ClearingInstructions = New List(Of String)
        AccountCode = ""
        CustOrderCapacity = ""
        ClientInfo = ""
        PostingAction = ""
        OtherLegSecurityIDSource = ""
        OtherLegSecurityID = ""
        OtherLegReferenceNo = ""
        OtherLegLastPx = ""
        MassStatusReqID = ""
        PostOrderIndicator = ""
        ManualOrderIndicator = ""
        ExpireTime = ""
        AccountType = ""
        MemoField = ""
        SelectTradeID = ""
        MaxFloor = ""
        DiscretionMoveType = ""
        DiscretionOffsetType = ""
        CopyMessageIndicator = ""
        CustOrderHandlingInst = ""

        ' FIX50SP1
        TrdRegTSEntryTime = ""
        TrdRegTSTimePriority = ""
        ProductComplex = ""
        MarketSegmentID = ""
        Triggered = ""
        PartyIDEnteringTrader = ""
        PartyIDEnteringFirm = ""
        PartyIDExecutingUnit = ""
        PartyIDSessionID = ""
        PartyIDExecutingTrader = ""
        TradingCapacity = ""
        TradingSessionSubID = ""
        ApplSeqIndicator = ""
        PartyIDTakeUpTradingFirm = ""
        PartyIDOrderOriginationFirm = ""
        PartyIDBeneficiary = ""
        RegulatoryText = ""
        FreeText1 = ""
        FreeText2 = ""
        FreeText3 = ""
        TrailingDelta = ""
        TriggerPrice = ""
        ActivationType = ""
        ActivationValue = ""
        ContingencyType = ""
        ListID = ""
        SelfMatchPreventionID = ""

        ' Groups
        Fills = New List(Of FIXFill)
        ' Fills and Legs grow only through ParseTag. After this reset they stay empty unless tag
        ' 1364 or 28715 arrives.
        Legs = New List(Of FIXLeg)

    End Sub

    ''' <summary>
    ''' Builds the wire text as the base text followed by one version's tag layout, and returns it
    ''' as ASCII bytes. AddTag receives the same StringBuilder on every call, so tags land in call
    ''' order and each group count precedes its entries. The last AddTag argument differs for the
    ''' same field between versions (ClOrdID is False in version 1 but True in version 2); its
    ''' effect is decided inside AddTag.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sbMsg As StringBuilder
        Dim oMsg As FIXAlloc
        Dim oParty As FIXParty
        Dim oInstrumentLeg As FIXInstrumentLeg
        Dim oTradeLeg As FIXTradeLeg

        ' BaseBuildMessage's text is appended before the Select, so every layout below follows
        ' whatever the base produces.
        sbMsg = New StringBuilder

        ' BaseMessage
        sbMsg.Append(BaseBuildMessage())

        ' Only versions 1, 2 and 4 through 8 have a layout. Any other MessageVersion, such as 3,
        ' finds no matching Case and no Case Else, and the returned bytes hold only the base text.
        Select Case MessageVersion

            ' Version 2 leads with OrderID 37. It is the only layout carrying OriginatorUserId
            ' 9139, OrderState 9175, LiquidityIndicator 9120 and MemoField 9121; ClientId 109
            ' appears here and in version 6.
            Case 2
                AddTag(sbMsg, "37", OrderID, False)
                AddTag(sbMsg, "11", ClOrdID, True)
                AddTag(sbMsg, "41", OrigClOrdID, True)
                AddTag(sbMsg, "109", ClientId, False)
                AddTag(sbMsg, "9139", OriginatorUserId, False)
                AddTag(sbMsg, "17", ExecID, False)
                AddTag(sbMsg, "20", ExecTransType, False)
                AddTag(sbMsg, "19", ExecRefID, False)
                AddTag(sbMsg, "150", ExecType, False)
                AddTag(sbMsg, "39", OrdStatus, False)
                AddTag(sbMsg, "103", OrdRejReason, True)
                AddTag(sbMsg, "55", Symbol, False)
                AddTag(sbMsg, "167", SecurityType, True)
                AddTag(sbMsg, "54", Side, False)
                AddTag(sbMsg, "38", OrderQty, True)
                AddTag(sbMsg, "210", MaxShow, True)
                AddTag(sbMsg, "40", OrdType, True)
                AddTag(sbMsg, "44", Price, True)
                AddTag(sbMsg, "9175", OrderState, True)
                AddTag(sbMsg, "59", TimeInForce, True)
                AddTag(sbMsg, "151", LeavesQty, False)
                AddTag(sbMsg, "14", CumQty, False)
                AddTag(sbMsg, "6", AvgPx, False)
                AddTag(sbMsg, "31", LastPx, True)
                AddTag(sbMsg, "32", LastQty, True)
                AddTag(sbMsg, "60", TransactTime, True)
                AddTag(sbMsg, "442", MultiLegReportingType, True)
                AddTag(sbMsg, "527", SecondaryExecID, True)
                AddTag(sbMsg, "439", ClearingFirm, True)
                AddTag(sbMsg, "440", ClearingAccount, True)
                AddTag(sbMsg, "58", Text, True)
                AddTag(sbMsg, "9120", LiquidityIndicator, True)
                AddTag(sbMsg, "9121", MemoField, True)

            ' Version 1 writes tags in ascending number from Account 1 to ExpireDate 432, then
            ' 9717, 1057, 527 and 393. After those come ManualOrderIndicator, the allocation group
            ' and ExecBroker, all with False flags.
            Case 1
                AddTag(sbMsg, "1", Account, False)                          ' Account - character
                AddTag(sbMsg, "6", AvgPx, False)                            ' AvgPx - Price
                AddTag(sbMsg, "11", ClOrdID, False)                         ' ClOrdID - String
                AddTag(sbMsg, "14", CumQty, False)                          ' CumQty - Qty
                AddTag(sbMsg, "17", ExecID, False)                          ' ExecID - String
                AddTag(sbMsg, "19", ExecRefID, False)                       ' ExecRefID - String
                AddTag(sbMsg, "20", ExecTransType, False)                   ' ExecTransType - char
                AddTag(sbMsg, "31", LastPx, False)                          ' LastPx - Price
                AddTag(sbMsg, "32", LastQty, False)                         ' LastQty - Qty
                AddTag(sbMsg, "37", OrderID, False)                         ' OrderID - String
                AddTag(sbMsg, "38", OrderQty, False)                        ' OrderQty - Qty
                AddTag(sbMsg, "39", OrdStatus, False)                       ' OrdStatus - char
                AddTag(sbMsg, "40", OrdType, False)                         ' OrdType - char
                AddTag(sbMsg, "41", OrigClOrdID, False)                     ' OrigClOrdID - String
                AddTag(sbMsg, "44", Price, False)                           ' Price - Price
                AddTag(sbMsg, "48", SecurityID, False)                      ' SecurityID - String
                AddTag(sbMsg, "54", Side, False)                            ' Side - char
                AddTag(sbMsg, "55", Symbol, False)                          ' Symbol - String
                AddTag(sbMsg, "58", Text, False)                            ' Text - String
                AddTag(sbMsg, "59", TimeInForce, False)                     ' TimeInForce - char
                AddTag(sbMsg, "60", TransactTime, False)                    ' TransactTime - String (timestamp)
                AddTag(sbMsg, "75", TradeDate, False)                       ' TradeDate - String (date only YYYYMMDD)
                AddTag(sbMsg, "99", StopPx, False)                          ' StopPx - Price
                AddTag(sbMsg, "103", OrdRejReason, False)                   ' OrdRejReason - char
                AddTag(sbMsg, "107", SecurityDesc, False)                   ' SecurityDesc - String
                AddTag(sbMsg, "110", MinQty, False)                         ' MinQty - Qty
                AddTag(sbMsg, "150", ExecType, False)                       ' ExecType - char
                AddTag(sbMsg, "151", LeavesQty, False)                      ' LeavesQty - Qty
                AddTag(sbMsg, "167", SecurityType, False)                   ' SecurityType - character
                AddTag(sbMsg, "210", MaxShow, False)                        ' MaxShow - Qty
                AddTag(sbMsg, "337", ContraTrader, False)                   ' ContraTrader - character
                AddTag(sbMsg, "375", ContraBroker, False)                   ' ContraBroker - character
                AddTag(sbMsg, "432", ExpireDate, False)                     ' ExpireDate - String
                AddTag(sbMsg, "9717", CorrelationClOrdID, False)            ' CorrelationClOrdID - String
                AddTag(sbMsg, "1057", AggressorIndicator, False)            ' AggressorIndicator - char
                AddTag(sbMsg, "527", SecondaryExecID, False)                ' SecondaryExecID - String
                AddTag(sbMsg, "393", TotalNumSecurites, False)              ' TotalNumSecurites - int

                AddTag(sbMsg, "1028", ManualOrderIndicator, False)          ' ManualOrderIndicator - boolean

                ' The allocation group is written only when it has entries. Two allocations give
                ' 78=2 followed by two 79 tags in list order. ParseTag ignores 78 and rebuilds the
                ' list from the 79 tags.
                If Allocs.Count > 0 Then
                    AddTag(sbMsg, "78", Allocs.Count, False)                ' NumberOfAllocs - int
                    For Each oMsg In Allocs
                        AddTag(sbMsg, "79", oMsg.AllocAccount, False)       ' AllocAccount - String
                    Next
                End If

                AddTag(sbMsg, "76", ExecBroker, False)                       ' ExecBroker - String

                ' These three are the only calls in the version 1 layout that pass True.
                ' CustOrderHandlingInst and ExecRestatementReason also close version 8, in the
                ' same order.
                AddTag(sbMsg, "1031", CustOrderHandlingInst, True)          ' CustOrderHandlingInst (not latest 03Mar14)
                AddTag(sbMsg, "378", ExecRestatementReason, True)           ' ExecRestatementReason - int
                AddTag(sbMsg, "7928", SelfMatchPreventionID, True)          ' SelfMatchPreventionID - String

            ' Version 4 opens with SelectTradeID 10022 and carries three groups: parties (only
            ' when non-empty), instrument legs and trade legs. The instrument-leg count 10010 and
            ' trade-leg count 555 have no Count guard, so an empty list still produces 10010=0 or
            ' 555=0 with no entries after it.
            Case 4
                AddTag(sbMsg, "10022", SelectTradeID, True)       'SelectTradeID
                AddTag(sbMsg, "37", OrderID, False)               'OrderID
                AddTag(sbMsg, "11", ClOrdID, True)                'ClOrdID

                'Begin Parties
                If Parties.Count > 0 Then
                    ' Each entry writes PartyID 448 before PartyRole 452. When ParseTag reads this
                    ' layout, 448 becomes the party start tag and each 448 opens a new FIXParty.
                    AddTag(sbMsg, "453", Parties.Count, False)             'NoPartyIDs
                    For Each oParty In Parties
                        AddTag(sbMsg, "448", oParty.PartyID, False)
                        AddTag(sbMsg, "452", oParty.PartyRole, False)
                    Next
                End If
                'End Parties
                AddTag(sbMsg, "41", OrigClOrdID, True)            'OrigClOrdID
                AddTag(sbMsg, "375", ContraBroker, False)         'ContraBroker
                AddTag(sbMsg, "17", ExecID, False)                'ExecID
                AddTag(sbMsg, "19", ExecRefID, True)              'ExecRefID
                AddTag(sbMsg, "150", ExecType, False)             'ExecType
                AddTag(sbMsg, "111", MaxFloor, True)              'MaxFloor
                AddTag(sbMsg, "39", OrdStatus, False)             'OrdStatus
                AddTag(sbMsg, "103", OrdRejReason, True)          'OrdRejReason
                AddTag(sbMsg, "378", ExecRestatementReason, False) 'ExecRestatementReason
                AddTag(sbMsg, "55", Symbol, False)                'Symbol
                AddTag(sbMsg, "461", CFICode, False)              'CFICode
                ' The count goes out before the loop. ParseTag skips 10010 and counts legs by
                ' their 10004 tags instead, so the order of tags inside each leg matters more than
                ' this number.
                AddTag(sbMsg, "10010", InstrumentLegs.Count, False)           'NoInstrumentLegs
                'Begin InstrumentLegs
                For Each oInstrumentLeg In InstrumentLegs
                    ' PromptType must stay the first tag of each leg: ParseTag creates a new
                    ' FIXInstrumentLeg only on 10004 and writes 10000, 541 and 10001 into the
                    ' newest one. If 10000 came first, its value would land on the previous leg,
                    ' or throw ArgumentOutOfRangeException when no leg exists yet.
                    AddTag(sbMsg, "10004", oInstrumentLeg.PromptType, False)   'PromptType
                    AddTag(sbMsg, "10000", oInstrumentLeg.MaturityRollingPrompt, True)   'MaturityRollingPrompt
                    AddTag(sbMsg, "541", oInstrumentLeg.MaturityDate, True)    'MaturityDate
                    AddTag(sbMsg, "10001", oInstrumentLeg.MaturityAveragePrompt, True)   'MaturityAveragePrompt
                Next
                'End InstrumentLegs
                AddTag(sbMsg, "202", StrikePrice, True)           'StrikePrice
                AddTag(sbMsg, "54", Side, False)                  'Side
                AddTag(sbMsg, "38", OrderQty, True)               'OrderQty
                AddTag(sbMsg, "44", Price, True)                  'Price

                AddTag(sbMsg, "59", TimeInForce, True)            'TimeInForce
                AddTag(sbMsg, "18", ExecInst, True)               'ExecInst
                AddTag(sbMsg, "32", LastQty, True)                'LastQty
                AddTag(sbMsg, "31", LastPx, True)                 'LastPx
                AddTag(sbMsg, "151", LeavesQty, False)            'LeavesQty
                AddTag(sbMsg, "14", CumQty, False)                'CumQty
                AddTag(sbMsg, "6", AvgPx, False)                  'AvgPx
                AddTag(sbMsg, "58", Text, True)                   'Text
                AddTag(sbMsg, "389", DiscretionOffset, True)      'DiscretionOffset
                AddTag(sbMsg, "841", DiscretionMoveType, True)    'DiscretionMoveType
                AddTag(sbMsg, "842", DiscretionOffsetType, True)  'DiscretionOffsetType
                AddTag(sbMsg, "797", CopyMessageIndicator, True)  'CopyMessageIndicator
                ' ParseTag accepts both 555 and 30555 as trade-leg counts and discards them.
                AddTag(sbMsg, "555", TradeLegs.Count, False)      'NoTradeLegs
                'Begin TradeLegs
                For Each oTradeLeg In TradeLegs
                    ' LegSymbol 600 opens each leg here, matching the ParseTag case that adds a
                    ' FIXTradeLeg on 600; tags 608 through 624 then fill that leg. Example: two
                    ' legs write 555=2, then 600 and its seven tags twice, which parses back into
                    ' two FIXTradeLeg entries.
                    AddTag(sbMsg, "600", oTradeLeg.LegSymbol, False)   'LegSymbol
                    AddTag(sbMsg, "608", oTradeLeg.LegCFICode, True)  'LegCFICode
                    AddTag(sbMsg, "10005", oTradeLeg.LegPromptType, True)  'LegPromptType
                    AddTag(sbMsg, "611", oTradeLeg.LegMaturityDate, True)  'LegMaturityDate
                    AddTag(sbMsg, "10002", oTradeLeg.LegMaturityRollingPrompt, True)  'LegMaturityRollingPrompt
                    AddTag(sbMsg, "637", oTradeLeg.LegLastPx, True)   'LegLastPx
                    ' Version 4 sends LegLastQty as 10003, while version 7 sends it as 1418;
                    ' ParseTag stores both in the same property.
                    AddTag(sbMsg, "10003", oTradeLeg.LegLastQty, True)   'LegLastQty
                    AddTag(sbMsg, "624", oTradeLeg.LegSide, True)     'LegSide
                Next
                'End TradeLegs
                AddTag(sbMsg, "10012", TraderId, True)            'TraderId

            ' Version 5 writes OrderID, ClOrdID and OrigClOrdID, then the party group, then order
            ' and fill state. AccountType 581, ExpireTime 126 and PostOrderIndicator 5003 appear
            ' in no other layout. CustOrderCapacity 582 is shared only with version 7.
            Case 5
                AddTag(sbMsg, "37", OrderID, False)                         ' OrderID - String
                AddTag(sbMsg, "11", ClOrdID, False)                         ' ClOrdID - String
                AddTag(sbMsg, "41", OrigClOrdID, True)                      ' OrigClOrdID - String

                ' Begin Parties
                If Parties.Count > 0 Then
                    ' Only PartyID and PartyRole are written for each entry, so any PartyIDSource
                    ' held on a FIXParty is left out of version 5 bytes.
                    AddTag(sbMsg, "453", Parties.Count, False)              ' NoPartyIDs - int
                    For Each oParty In Parties
                        AddTag(sbMsg, "448", oParty.PartyID, False)         ' PartyID - String
                        AddTag(sbMsg, "452", oParty.PartyRole, False)       ' PartyRole - int
                    Next
                End If
                ' End Parties

                AddTag(sbMsg, "17", ExecID, False)                          ' ExecID - String
                AddTag(sbMsg, "150", ExecType, False)                       ' ExecType - char
                AddTag(sbMsg, "39", OrdStatus, False)                       ' OrdStatus - char
                AddTag(sbMsg, "103", OrdRejReason, True)                    ' OrdRejReason - int
                AddTag(sbMsg, "581", AccountType, False)                    ' AccountType (char)

                AddTag(sbMsg, "55", Symbol, False)                          ' Symbol - String

                AddTag(sbMsg, "54", Side, False)                            ' Side - char
                AddTag(sbMsg, "38", OrderQty, False)                        ' OrderQty - Qty
                AddTag(sbMsg, "40", OrdType, False)                         ' OrdType - char
                AddTag(sbMsg, "44", Price, False)                           ' Price - Price
                AddTag(sbMsg, "99", StopPx, True)                           ' StopPx - Price
                AddTag(sbMsg, "59", TimeInForce, False)                     ' TimeInForce - char
                AddTag(sbMsg, "32", LastQty, True)                          ' LastQty - Qty
                AddTag(sbMsg, "31", LastPx, True)                           ' LastPx - Price
                AddTag(sbMsg, "151", LeavesQty, False)                      ' LeavesQty - Qty
                AddTag(sbMsg, "14", CumQty, False)                          ' CumQty - Qty
                AddTag(sbMsg, "6", AvgPx, False)                            ' AvgPx - Price

                AddTag(sbMsg, "60", TransactTime, True)                     ' TransactTime - UTCTimestamp
                AddTag(sbMsg, "58", Text, True)                             ' Text - String

                AddTag(sbMsg, "126", ExpireTime, True)                      ' ExpireTime - UTCTimestamp

                ' *** FIX 4.2
                AddTag(sbMsg, "582", CustOrderCapacity, True)               ' CustOrderCapacity - int (FIX 4.2)

                ' Tag 5003 is written only here, after CustOrderCapacity, and ParseTag stores it
                ' back into PostOrderIndicator.
                AddTag(sbMsg, "5003", PostOrderIndicator, True)

            ' Version 6 is the largest flat layout: only scalar tags and no repeating groups.
            ' Anything held in InstrumentLegs, TradeLegs, Parties or ClearingInstructions is
            ' therefore absent from its bytes. It covers the security block 48 to 107, day totals
            ' 424 to 426 and the contra-trade fields, and ends with 9433 and 378.
            Case 6
                AddTag(sbMsg, "37", OrderID, False)                         ' OrderID - String
                AddTag(sbMsg, "198", SecondaryOrderID, False)               ' SecondaryOrderID - String
                AddTag(sbMsg, "11", ClOrdID, False)                         ' ClOrdID - String
                AddTag(sbMsg, "109", ClientId, False)                       ' ClientId
                AddTag(sbMsg, "76", ExecBroker, False)                      ' ExecBroker - String
                AddTag(sbMsg, "17", ExecID, False)                          ' ExecID - String
                AddTag(sbMsg, "20", ExecTransType, False)                   ' ExecTransType - char
                AddTag(sbMsg, "150", ExecType, False)                       ' ExecType - char
                AddTag(sbMsg, "39", OrdStatus, False)                       ' OrdStatus - char

                AddTag(sbMsg, "1", Account, False)                          ' Account - character

                AddTag(sbMsg, "55", Symbol, False)                          ' Symbol - String
                AddTag(sbMsg, "48", SecurityID, False)                      ' SecurityID - String
                AddTag(sbMsg, "22", SecurityIDSource, False)                ' SecurityIDSource - String
                AddTag(sbMsg, "167", SecurityType, False)                   ' SecurityType - character
                AddTag(sbMsg, "200", MaturityMonthYear, False)              ' MaturityMonthYear - String
                AddTag(sbMsg, "205", MaturityDay, False)                    ' MaturityDay - int
                AddTag(sbMsg, "201", PutOrCall, False)                      ' PutOrCall - int
                AddTag(sbMsg, "202", StrikePrice, False)                    ' StrikePrice - Price
                AddTag(sbMsg, "207", SecurityExchange, False)               ' SecurityExchange - String
                AddTag(sbMsg, "107", SecurityDesc, False)                   ' SecurityDesc - String

                AddTag(sbMsg, "54", Side, False)                            ' Side - char
                AddTag(sbMsg, "38", OrderQty, False)                        ' OrderQty - Qty
                AddTag(sbMsg, "40", OrdType, False)                         ' OrdType - char
                AddTag(sbMsg, "44", Price, False)                           ' Price - Price

                AddTag(sbMsg, "99", StopPx, True)                           ' StopPx - Price
                AddTag(sbMsg, "388", DiscretionInst, True)                  ' DiscretionInst - int
                AddTag(sbMsg, "389", DiscretionOffset, True)                ' DiscretionOffset - String

                AddTag(sbMsg, "59", TimeInForce, False)                     ' TimeInForce - char
                AddTag(sbMsg, "18", ExecInst, True)                         ' ExecInst - String
                AddTag(sbMsg, "47", Rule80A, True)                          ' Rule80A - char
                AddTag(sbMsg, "204", CustomerOrFirm, True)                  ' CustomerOrFirm - int
                AddTag(sbMsg, "32", LastQty, True)                          ' LastQty - Qty
                AddTag(sbMsg, "31", LastPx, True)                           ' LastPx - Price
                AddTag(sbMsg, "30", LastMkt, True)                          ' LastMkt - String
                AddTag(sbMsg, "336", TradingSessionID, True)                ' TradingSessionID - String
                AddTag(sbMsg, "151", LeavesQty, False)                      ' LeavesQty - Qty
                AddTag(sbMsg, "14", CumQty, False)                          ' CumQty - Qty
                AddTag(sbMsg, "6", AvgPx, False)                            ' AvgPx - Price
                ' Tags 424, 425 and 426 appear only in this layout, each with a False flag.
                AddTag(sbMsg, "424", DayOrderQty, False)                    ' DayOrderQty - Qty
                AddTag(sbMsg, "425", DayCumQty, False)                      ' DayCumQty - Qty
                AddTag(sbMsg, "426", DayAvgPx, False)                       ' DayAvgPx - Price

                AddTag(sbMsg, "60", TransactTime, True)                     ' TransactTime - UTCTimestamp
                AddTag(sbMsg, "21", HandlInst, True)                        ' HandlInst - char
                AddTag(sbMsg, "110", MinQty, False)                         ' MinQty - Qty
                AddTag(sbMsg, "77", OpenClose, False)                       ' OpenClose - char
                AddTag(sbMsg, "58", Text, True)                             ' Text - String
                AddTag(sbMsg, "439", ClearingFirm, True)                    ' ClearingFirm - String
                AddTag(sbMsg, "440", ClearingAccount, True)                 ' ClearingAccount - String
                AddTag(sbMsg, "442", MultiLegReportingType, True)           ' MultiLegReportingType - char

                AddTag(sbMsg, "6699", ApplicationQueueDepth, True)          ' ApplicationQueueDepth - int
                AddTag(sbMsg, "9324", ClearingOptionalData, True)           ' ClearingOptionalData - String

                AddTag(sbMsg, "9370", MultiLegPositionEffects, True)        ' MultiLegPositionEffects - String
                AddTag(sbMsg, "9371", MultilegCoveredOrUncovered, True)     ' MultilegCoveredOrUncovered - String
                AddTag(sbMsg, "9372", MultilegStockClearingFirm, True)      ' MultilegStockClearingFirm - String
                ' OrderOrigin goes out under 9465 here, while version 7 writes the same field as
                ' 5213.
                AddTag(sbMsg, "9465", OrderOrigin, True)                    ' OrderOrigin - char
                AddTag(sbMsg, "9368", LastBustShares, True)                 ' LastBustShares - Qty
                AddTag(sbMsg, "84", CxlQty, True)                           ' CxlQty - Qty
                AddTag(sbMsg, "9369", PriceProtectionScope, True)           ' PriceProtectionScope - char
                AddTag(sbMsg, "9730", TradeLiquidityIndicator, True)        ' TradeLiquidityIndicator - String

                ' All four contra fields pass False here, whereas version 8 writes ContraTrader
                ' and ContraBroker with True and omits 437 and 438.
                AddTag(sbMsg, "337", ContraTrader, False)                   ' ContraTrader - String
                AddTag(sbMsg, "375", ContraBroker, False)                   ' ContraBroker - String
                AddTag(sbMsg, "437", ContraTradeQty, False)                 ' ContraTradeQty - Qty
                AddTag(sbMsg, "438", ContraTradeTime, False)                ' ContraTradeTime - UTCTimestamp

                AddTag(sbMsg, "9433", ExecutionInformation, False)                 ' ExecutionInformation - String
                AddTag(sbMsg, "378", ExecRestatementReason, False)                 ' ExecRestatementReason - int

            ' Version 7 leads with ClOrdID and OrigClOrdID and adds cross, trade and clearing
            ' data. It carries three groups (clearing instructions and parties only when
            ' non-empty, trade legs always) and the OtherLeg fields 7489 to 7775, which no other
            ' layout writes.
            Case 7

                AddTag(sbMsg, "11", ClOrdID, True)                      ' ClOrdID - String
                AddTag(sbMsg, "41", OrigClOrdID, True)                  ' OrigClOrdID - String
                AddTag(sbMsg, "37", OrderID, False)                     ' OrderID - String
                AddTag(sbMsg, "548", CrossID, True)                     ' CrossID - String
                AddTag(sbMsg, "17", ExecID, False)                      ' ExecID - String
                AddTag(sbMsg, "19", ExecRefID, True)                    ' ExecRefID - String
                AddTag(sbMsg, "1003", TradeID, True)                    ' TradeID - String
                AddTag(sbMsg, "60", TransactTime, True)                 ' TransactTime - UTCTimestamp
                AddTag(sbMsg, "583", ClOrdLinkID, True)                 ' ClOrdLinkID - String

                AddTag(sbMsg, "423", PriceType, True)                   ' PriceType - char

                AddTag(sbMsg, "31", LastPx, True)                       ' LastPx - Price
                AddTag(sbMsg, "44", Price, True)                        ' Price - Price
                AddTag(sbMsg, "99", StopPx, True)                       ' StopPx - Price

                AddTag(sbMsg, "5555", ReturnCode, False)                ' ReturnCode - int
                AddTag(sbMsg, "432", ExpireDate, True)                  ' ExpireDate - LocalMktDate

                AddTag(sbMsg, "14", CumQty, False)                      ' CumQty - Qty
                AddTag(sbMsg, "32", LastQty, True)                      ' LastQty - Qty
                AddTag(sbMsg, "38", OrderQty, True)                     ' OrderQty - Qty
                AddTag(sbMsg, "110", MinQty, True)                      ' MinQty - Qty

                AddTag(sbMsg, "151", LeavesQty, False)                  ' LeavesQty - Qty
                AddTag(sbMsg, "8011", QtyDelta, True)                   ' QtyDelta - Qty
                AddTag(sbMsg, "103", OrdRejReason, True)                ' OrdRejReason - int
                AddTag(sbMsg, "336", TradingSessionID, True)            ' TradingSessionID - String
                AddTag(sbMsg, "549", CrossType, True)                   ' CrossType - int
                AddTag(sbMsg, "58", Text, True)                         ' Text - String
                AddTag(sbMsg, "584", MassStatusReqID, True)             ' MassStatusReqID - String
                AddTag(sbMsg, "912", LastRptRequested, True)            ' LastRptRequested - boolean
                AddTag(sbMsg, "526", SecondaryClOrdID, True)            ' SecondaryClOrdID - String
                AddTag(sbMsg, "22", SecurityIDSource, False)            ' SecurityIDSource - String
                AddTag(sbMsg, "48", SecurityID, False)                  ' SecurityID - String

                AddTag(sbMsg, "1", Account, True)                       ' Account - String
                AddTag(sbMsg, "5883", PackageID, True)                  ' PackageID - String

                AddTag(sbMsg, "198", SecondaryOrderID, True)            ' SecondaryOrderID - String

                AddTag(sbMsg, "5837", RiskID, True)                     ' RiskID - String
                AddTag(sbMsg, "8002", MatchingCode, True)               ' MatchingCode - String
                AddTag(sbMsg, "579", TradeInputDevice, True)            ' TradeInputDevice - String
                AddTag(sbMsg, "6397", OtherParty, True)                 ' OtherParty - String

                AddTag(sbMsg, "39", OrdStatus, False)                   ' OrdStatus - char
                AddTag(sbMsg, "40", OrdType, True)                      ' OrdType - char
                AddTag(sbMsg, "54", Side, False)                        ' Side - char
                AddTag(sbMsg, "59", TimeInForce, True)                  ' TimeInForce - char

                AddTag(sbMsg, "150", ExecType, False)                   ' ExecType - char
                AddTag(sbMsg, "5213", OrderOrigin, True)                ' OrderOrigin - String
                AddTag(sbMsg, "528", OrderCapacity, True)               ' OrderCapacity - char
                AddTag(sbMsg, "578", TradeInputSource, True)            ' TradeInputSource - String

                ' 576 carries the count and each instruction follows as 577. Example: instructions
                ' "1" and "8" produce 576=2, 577=1, 577=8.
                If ClearingInstructions.Count > 0 Then
                    AddTag(sbMsg, "576", ClearingInstructions.Count, False)  ' NoClearingInstructions - int
                    For Each sClearingInstruction As String In ClearingInstructions
                        AddTag(sbMsg, "577", sClearingInstruction, False)   ' ClearingInstruction - char
                    Next
                End If

                AddTag(sbMsg, "6399", AccountCode, True)                ' AccountCode - String
                AddTag(sbMsg, "582", CustOrderCapacity, True)           ' CustOrderCapacity - int
                AddTag(sbMsg, "5789", ClientInfo, True)                 ' ClientInfo - String

                ' This is the only layout that writes PartyIDSource 447, placed between 448 and
                ' 452. On parsing, 448 is the first party tag seen, so it becomes the start tag
                ' and 447 and 452 fill the current entry. Example: 453=2, 448=A, 447=D, 452=1,
                ' 448=B, 447=D, 452=3 yields two FIXParty entries.
                If Parties.Count > 0 Then
                    AddTag(sbMsg, "453", Parties.Count, False)          ' NoPartyIDs
                    For Each oParty In Parties
                        AddTag(sbMsg, "448", oParty.PartyID, False)     ' PartyID - String
                        AddTag(sbMsg, "447", oParty.PartyIDSource, False)   ' PartyIDSource - char
                        AddTag(sbMsg, "452", oParty.PartyRole, False)   ' PartyRole - int
                    Next
                End If

                AddTag(sbMsg, "7443", PostingAction, True)              ' PostingAction - String
                AddTag(sbMsg, "7489", OtherLegSecurityIDSource, True)   ' OtherLegSecurityIDSource - String
                AddTag(sbMsg, "7773", OtherLegSecurityID, True)         ' OtherLegSecurityID - String
                AddTag(sbMsg, "7774", OtherLegReferenceNo, True)        ' OtherLegReferenceNo - String
                AddTag(sbMsg, "7775", OtherLegLastPx, True)             ' OtherLegLastPx - String

                ' 555 is written even with no legs. Each leg starts with LegSecurityIDSource 603,
                ' the tag ParseTag uses to open a new FIXTradeLeg for this layout, and 602, 637
                ' and 1418 then fill that leg.
                AddTag(sbMsg, "555", TradeLegs.Count, False)
                'Begin TradeLegs
                For Each oTradeLeg In TradeLegs
                    AddTag(sbMsg, "603", oTradeLeg.LegSecurityIDSource, False)  'LegSecurityIDSource
                    AddTag(sbMsg, "602", oTradeLeg.LegSecurityID, True)        'LegSecurityID
                    AddTag(sbMsg, "637", oTradeLeg.LegLastPx, True)            'LegLastPx
                    AddTag(sbMsg, "1418", oTradeLeg.LegLastQty, True)          'LegLastQty
                Next
                'End TradeLegs

            Case 8
                ' Version 8 starts with Account 1 and AvgPx 6, adds ListID 66 and ends with
                ' ContingencyType, the four tags 10100 to 10103, ExecutionInformation and
                ' MassStatusReqID. It writes no repeating groups, and most of its calls pass True.
                AddTag(sbMsg, "1", Account, False)                          ' Account
                AddTag(sbMsg, "6", AvgPx, True)                             ' AvgPx
                AddTag(sbMsg, "11", ClOrdID, False)                         ' ClOrdID
                AddTag(sbMsg, "41", OrigClOrdID, True)                      ' OrigClOrdID
                AddTag(sbMsg, "66", ListID, True)                           ' ListID
                AddTag(sbMsg, "17", ExecID, False)                          ' ExecID
                AddTag(sbMsg, "150", ExecType, False)                       ' ExecType
                AddTag(sbMsg, "19", ExecRefID, True)                        ' ExecRefID
                AddTag(sbMsg, "20", ExecTransType, True)                    ' ExecTransType
                AddTag(sbMsg, "37", OrderID, True)                          ' OrderID
                AddTag(sbMsg, "39", OrdStatus, False)                       ' OrdStatus
                AddTag(sbMsg, "48", SecurityID, False)                      ' SecurityID
                AddTag(sbMsg, "55", Symbol, False)                          ' Symbol
                AddTag(sbMsg, "207", SecurityExchange, False)               ' SecurityExchange
                AddTag(sbMsg, "201", PutOrCall, True)                       ' PutOrCall
                AddTag(sbMsg, "202", StrikePrice, True)                     ' StrikePrice
                AddTag(sbMsg, "200", MaturityMonthYear, True)               ' MaturityMonthYear
                AddTag(sbMsg, "59", TimeInForce, False)                     ' TimeInForce
                AddTag(sbMsg, "432", ExpireDate, True)                      ' ExpireDate
                AddTag(sbMsg, "107", SecurityDesc, True)                    ' SecurityDesc
                AddTag(sbMsg, "54", Side, False)                            ' Side
                AddTag(sbMsg, "167", SecurityType, False)                   ' SecurityType
                AddTag(sbMsg, "38", OrderQty, False)                        ' OrderQty
                AddTag(sbMsg, "110", MinQty, True)                          ' MinQty
                AddTag(sbMsg, "210", MaxShow, True)                         ' MaxShow
                AddTag(sbMsg, "40", OrdType, True)                          ' OrdType
                AddTag(sbMsg, "44", Price, True)                            ' Price
                AddTag(sbMsg, "99", StopPx, True)                           ' StopPx
                AddTag(sbMsg, "31", LastPx, True)                           ' LastPx
                AddTag(sbMsg, "32", LastQty, True)                          ' LastQty
                AddTag(sbMsg, "14", CumQty, True)                           ' CumQty
                AddTag(sbMsg, "151", LeavesQty, True)                       ' LeavesQty
                AddTag(sbMsg, "58", Text, True)                             ' Text
                AddTag(sbMsg, "912", LastRptRequested, True)                ' LastRptRequested
                AddTag(sbMsg, "60", TransactTime, True)                     ' TransactTime
                AddTag(sbMsg, "21", HandlInst, True)                        ' HandlInst
                AddTag(sbMsg, "204", CustomerOrFirm, True)                  ' CustomerOrFirm
                AddTag(sbMsg, "442", MultiLegReportingType, True)           ' MultiLegReportingType
                AddTag(sbMsg, "75", TradeDate, True)                        ' TradeDate
                AddTag(sbMsg, "103", OrdRejReason, True)                    ' OrdRejReason
                AddTag(sbMsg, "337", ContraTrader, True)                    ' ContraTrader
                AddTag(sbMsg, "375", ContraBroker, True)                    ' ContraBroker
                AddTag(sbMsg, "527", SecondaryExecID, True)                 ' SecondaryExecID
                AddTag(sbMsg, "393", TotalNumSecurites, True)               ' TotalNumSecurites

                AddTag(sbMsg, "1028", ManualOrderIndicator, True)           ' ManualOrderIndicator

                AddTag(sbMsg, "76", ExecBroker, True)                       ' ExecBroker

                AddTag(sbMsg, "1031", CustOrderHandlingInst, True)          ' CustOrderHandlingInst (not latest 03Mar14)
                AddTag(sbMsg, "378", ExecRestatementReason, True)           ' ExecRestatementReason - int

                ' These five tags are written only by the version 8 layout.
                AddTag(sbMsg, "1385", ContingencyType, True)                ' ContingencyType - int
                AddTag(sbMsg, "10100", TrailingDelta, True)                 ' TrailingDelta - UDF
                AddTag(sbMsg, "10101", TriggerPrice, True)                  ' TriggerPrice - UDF
                AddTag(sbMsg, "10102", ActivationType, True)                ' ActivationType - UDF
                AddTag(sbMsg, "10103", ActivationValue, True)               ' ActivationValue - UDF

                AddTag(sbMsg, "9433", ExecutionInformation, True)           ' ExecutionInformation - String
                AddTag(sbMsg, "584", MassStatusReqID, True)                 ' MassStatusReqID - String

        End Select

        ' Encoding.ASCII replaces any character outside the 0 to 127 range with a question mark,
        ' so non-ASCII text in fields such as Text or SecurityDesc changes in the bytes.
        ' BuildMessageXML returns the strings as held.
        Return System.Text.Encoding.ASCII.GetBytes(sbMsg.ToString)

    End Function

    ''' <summary>
    ''' Stores one tag/value pair into this object. Returns True when the tag matches a case here
    ''' and False otherwise. Scalar tags overwrite their field, so when a scalar tag repeats the
    ''' last value wins. Group tags append to or fill the newest list entry, so the result depends
    ''' on tag order. Count tags such as 78, 453, 555, 576, 1362 and 10010 are accepted with no
    ''' effect, because counts are rebuilt from the entries themselves.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, _
                                          psValue As String) As Boolean

        Select Case piTag
            Case 1                          ' Account - char
                Account = psValue
            Case 6                          ' AvgPx - Price
                AvgPx = psValue
            Case 11                         ' ClOrdID - String
                ClOrdID = psValue
            Case 14                         ' CumQty - Qty
                CumQty = psValue
            Case 17                         ' ExecID - String
                ExecID = psValue
            Case 19                         ' ExecRefID - String
                ExecRefID = psValue
            Case 20                         ' ExecTransType - char
                ExecTransType = psValue
            Case 31                         ' LastPx - Price
                LastPx = psValue
            Case 32                         ' LastQty - Qty
                LastQty = psValue
            Case 37                         ' OrderID - String
                OrderID = psValue
            Case 38                         ' OrderQty - Qty
                OrderQty = psValue
            Case 39                         ' OrdStatus - char
                OrdStatus = psValue
            Case 40                         ' OrdType - char
                OrdType = psValue
            Case 41                         ' OrigClOrdID - String
                OrigClOrdID = psValue
            Case 44                         ' Price - Price
                Price = psValue
            Case 48                         ' SecurityID - String
                SecurityID = psValue
            Case 54                         ' Side - char
                Side = psValue
            Case 55                         ' Symbol - String
                Symbol = psValue
            Case 461
                CFICode = psValue
            ' Matching the count with an empty body keeps it out of Case Else, so ParseTag still
            ' returns True for it.
            Case 10010
                ' do nothing
            Case 10004                   'PromptType
                ' Each 10004 opens a new FIXInstrumentLeg, and the Count - 1 index then points at
                ' it; the three cases below write into that same newest leg. Example: 10004=P1,
                ' 541=M1, 10004=P2 yields two legs, the first with MaturityDate M1 and the second
                ' with none yet.
                InstrumentLegs.Add(New FIXInstrumentLeg)
                InstrumentLegs(InstrumentLegs.Count - 1).PromptType = psValue
            Case 10000                  'MaturityRollingPrompt
                ' A 10000, 541 or 10001 arriving before any 10004 indexes -1, and the List indexer
                ' throws ArgumentOutOfRangeException. Every case below that writes to the newest
                ' entry of a list behaves the same way. Tag 541 always targets InstrumentLegs,
                ' never a top-level field.
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue
            Case 541                    'MaturityDate
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityDate = psValue
            Case 10001                  'MaturityAveragePrompt
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue
            Case 58                         ' Text - String
                Text = psValue
            Case 59                         ' TimeInForce - char
                TimeInForce = psValue
            Case 18                         ' ExecInst - String
                ExecInst = psValue
            Case 60                         ' TransactTime - String (timestamp)
                TransactTime = psValue
            Case 75                         ' TradeDate - String (date only YYYYMMDD)
                TradeDate = psValue
            Case 99                         ' StopPx - Price
                StopPx = psValue
            Case 103                        ' OrdRejReason - char
                OrdRejReason = psValue
            Case 107                        ' SecurityDesc - String
                SecurityDesc = psValue
            Case 110                        ' MinQty - Qty
                MinQty = psValue
            Case 150                        ' ExecType - char
                ExecType = psValue
            Case 151                        ' LeavesQty - Qty
                LeavesQty = psValue
            Case 167                        ' SecurityType - character
                SecurityType = psValue
            Case 210                        ' MaxShow - Qty
                MaxShow = psValue
            Case 432                        ' ExpireDate - String
                ExpireDate = psValue
            Case 9717                       ' CorrelationClOrdID - String
                CorrelationClOrdID = psValue
            Case 109                        ' ClientID - String
                ClientId = psValue
            Case 9139                       ' OriginatorUserId - String
                OriginatorUserId = psValue
            Case 9175                       ' OrderState - String
                OrderState = psValue
            Case 442                        ' MultiLegReportingType - char
                MultiLegReportingType = psValue
            Case 439                        ' ClearingFirm - String
                ClearingFirm = psValue
            Case 440                        ' ClearingAccount - String
                ClearingAccount = psValue
            Case 527                        ' SecondaryExecID - String
                SecondaryExecID = psValue
            Case 1057                       ' AggressorIndicator - char
                AggressorIndicator = psValue
            Case 393                        ' TotalNumSecurites - int
                TotalNumSecurites = psValue
            ' 78 is the allocation count and is discarded. Each 79 below adds its own FIXAlloc, so
            ' 78=2, 79=A, 79=B yields two entries without the count being read.
            Case 78
                ' do nothing
            Case 79                         ' AllocAccount - String
                Allocs.Add(New FIXAlloc)
                Allocs(Allocs.Count - 1).AllocAccount = psValue
            Case 76                         ' ExecBroker - String
                ExecBroker = psValue
            ' Both 555 and 30555 are taken as trade-leg counts and ignored. The legs are counted
            ' by their opening tags, 603 or 600.
            Case 30555, 555
                'do nothing
            Case 603       'LegSecurityIDSource
                ' 603 opens a new trade leg, matching the version 7 layout that writes 603 first
                ' in each leg; 602 then fills that leg.
                TradeLegs.Add(New FIXTradeLeg)
                TradeLegs(TradeLegs.Count - 1).LegSecurityIDSource = psValue
            Case 602       'LegSecurityID
                TradeLegs(TradeLegs.Count - 1).LegSecurityID = psValue
            Case 600       'LegSymbol
                ' 600 also opens a new trade leg, matching version 4 where LegSymbol comes first.
                ' A single leg that carries both 600 and 603 therefore becomes two FIXTradeLeg
                ' entries.
                TradeLegs.Add(New FIXTradeLeg)
                TradeLegs(TradeLegs.Count - 1).LegSymbol = psValue
            Case 608       'LegCFICode
                TradeLegs(TradeLegs.Count - 1).LegCFICode = psValue
            Case 10005     'LegPromptType
                TradeLegs(TradeLegs.Count - 1).LegPromptType = psValue
            Case 611       'LegMaturityDate
                TradeLegs(TradeLegs.Count - 1).LegMaturityDate = psValue
            Case 10002     'LegMaturityRollingPrompt
                TradeLegs(TradeLegs.Count - 1).LegMaturityRollingPrompt = psValue
            Case 637       'LegLastPx
                TradeLegs(TradeLegs.Count - 1).LegLastPx = psValue
            ' 1418 and 10003 both write LegLastQty. Version 7 sends 1418 and version 4 sends
            ' 10003, so either layout parses into the same property.
            Case 1418      'LegLastQty
                TradeLegs(TradeLegs.Count - 1).LegLastQty = psValue
            Case 10003     'LegLastQty
                TradeLegs(TradeLegs.Count - 1).LegLastQty = psValue
            Case 624       'LegSide
                TradeLegs(TradeLegs.Count - 1).LegSide = psValue
            ' LegExecID 1893 and NoFillsIndex 25010 are read into the newest leg, but no byte
            ' layout writes them. They leave only as attributes of the TradeLeg XML element.
            Case 1893      'LegExecID
                TradeLegs(TradeLegs.Count - 1).LegExecID = psValue
            Case 25010     'NoFillsIndex
                TradeLegs(TradeLegs.Count - 1).NoFillsIndex = psValue
            Case 10012     'TraderId
                TraderId = psValue
            Case 9120                       ' LiquidityIndicator - char
                LiquidityIndicator = psValue


                ' Fix(ML) 5

            Case 453
                'Do Nothing

            Case 448                        ' PartyID - String
                ' The first party tag seen, whether 448, 447 or 452, becomes the start tag, and
                ' every later occurrence of that same tag opens a new FIXParty; the other two
                ' party tags fill the newest entry. Example: 448=A, 452=1, 448=B adds a party on
                ' the first 448, puts role 1 on it, then adds a second party for B.
                If Not miPartyIDStartTag.HasValue OrElse miPartyIDStartTag = 448 Then
                    ' starting new instance
                    Parties.Add(New FIXParty)
                    miPartyIDStartTag = 448
                End If
                Parties(Parties.Count - 1).PartyID = psValue
            Case 447                        ' PartyIDSource - char
                ' Same rule with 447 as the candidate: in a feed whose first party tag is 447,
                ' each later 447 starts a new entry and 448 and 452 fill it.
                If Not miPartyIDStartTag.HasValue OrElse miPartyIDStartTag = 447 Then
                    ' starting new instance
                    Parties.Add(New FIXParty)
                    miPartyIDStartTag = 447
                End If
                Parties(Parties.Count - 1).PartyIDSource = psValue
            Case 452                        ' PartyRole - int
                ' Same rule with 452: when a role tag leads each entry, each 452 starts a new
                ' party and the following 448 and 447 attach to it.
                If Not miPartyIDStartTag.HasValue OrElse miPartyIDStartTag = 452 Then
                    ' starting new instance
                    Parties.Add(New FIXParty)
                    miPartyIDStartTag = 452
                End If
                Parties(Parties.Count - 1).PartyRole = psValue
            Case 198                        ' SecondaryOrderID - String
                SecondaryOrderID = psValue
            Case 22                         ' SecurityIDSource - String
                SecurityIDSource = psValue
            Case 200                        ' MaturityMonthYear - String
                MaturityMonthYear = psValue
            Case 205                        ' MaturityDay - int
                MaturityDay = psValue
            Case 201                        ' PutOrCall - int
                PutOrCall = psValue
            Case 202                        ' StrikePrice - Price
                StrikePrice = psValue
            Case 207                        ' SecurityExchange - String
                SecurityExchange = psValue

            Case 388                        ' DiscretionInst - int
                DiscretionInst = psValue
            Case 389                        ' DiscretionOffset - String
                DiscretionOffset = psValue

            Case 47                         ' Rule80A - char
                Rule80A = psValue
            Case 204                        ' CustomerOrFirm - int
                CustomerOrFirm = psValue

            Case 30                         ' LastMkt - String
                LastMkt = psValue
            Case 336                        ' TradingSessionID - String
                TradingSessionID = psValue
            Case 424                        ' DayOrderQty - Qty
                DayOrderQty = psValue
            Case 425                        ' DayCumQty - Qty
                DayCumQty = psValue
            Case 426                        ' DayAvgPx - Price
                DayAvgPx = psValue

            Case 21                         ' HandlInst - char
                HandlInst = psValue
            Case 77                         ' OpenClose - char
                OpenClose = psValue

            Case 6699                        ' ApplicationQueueDepth - int
                ApplicationQueueDepth = psValue
            Case 9324                       ' ClearingOptionalData - String
                ClearingOptionalData = psValue
            Case 9370                       ' MultiLegPositionEffects - String
                MultiLegPositionEffects = psValue
            Case 9371                       ' MultilegCoveredOrUncovered - String
                MultilegCoveredOrUncovered = psValue
            Case 9372                       ' MultilegStockClearingFirm - String
                MultilegStockClearingFirm = psValue
            Case 9465                       ' OrderOrigin - char
                OrderOrigin = psValue
            Case 9368                       ' LastBustShares - Qty
                LastBustShares = psValue
            Case 84                         ' CxlQty - Qty
                CxlQty = psValue
            Case 9369                       ' PriceProtectionScope - char
                PriceProtectionScope = psValue
            Case 9730                       ' TradeLiquidityIndicator - String
                TradeLiquidityIndicator = psValue
            Case 9433                       ' ExecutionInformation - String
                ExecutionInformation = psValue
            Case 378                       ' ExecRestatementReason - int
                ExecRestatementReason = psValue

            ' NoContraBrokers matches so ParseTag returns True, but nothing is stored. The contra
            ' tags below are single fields, so when several contra brokers arrive, each repeat of
            ' 375, 337, 437 or 438 overwrites the previous value and only the last set remains.
            Case 382                        ' NoContraBrokers - int


                ' Fix(ML) 6

            Case 375                        ' ContraBroker - String
                ContraBroker = psValue
            Case 337                        ' ContraTrader - String
                ContraTrader = psValue
            Case 437                        ' ContraTradeQty - Qty
                ContraTradeQty = psValue
            Case 438                        ' ContraTradeTime - UTCTimestamp
                ContraTradeTime = psValue

            ' 5213 and 9465 both set OrderOrigin; in a message that carries both, the later one
            ' wins.
            Case 5213                       ' OrderOrigin - String
                OrderOrigin = psValue
            Case 548                        ' CrossID - String
                CrossID = psValue
            Case 1003                       ' TradeID - String
                TradeID = psValue
            Case 583                        ' ClOrdLinkID - String
                ClOrdLinkID = psValue
            Case 423                        ' PriceType - char
                PriceType = psValue
            Case 5555                       ' ReturnCode - int
                ReturnCode = psValue
            Case 8011                       ' QtyDelta - Qty
                QtyDelta = psValue
            Case 549                        ' CrossType - int
                CrossType = psValue
            Case 912                        ' LastRptRequested - boolean
                LastRptRequested = psValue
            Case 526                        ' SecondaryClOrdID - String
                SecondaryClOrdID = psValue
            Case 5883                       ' PackageID - String
                PackageID = psValue
            Case 5837                       ' RiskID - String
                RiskID = psValue
            Case 8002                       ' MatchingCode - String
                MatchingCode = psValue
            Case 579                        ' TradeInputDevice - String
                TradeInputDevice = psValue
            Case 6397                       ' OtherParty - String
                OtherParty = psValue
            Case 528                        ' OrderCapacity - char
                OrderCapacity = psValue
            Case 578                        ' TradeInputSource - String
                TradeInputSource = psValue
            ' 576 matches with an empty body: the count is accepted and discarded, and the 577
            ' tags build the list.
            Case 576                        ' NoClearingInstructions - int

            Case 577                        ' ClearingInstruction - char
                ' Clearing instructions are plain strings, so each 577 simply appends. 577=1
                ' followed by 577=8 gives a two-item list in arrival order.
                ClearingInstructions.Add(psValue)
            Case 6399                       ' AccountCode - String
                AccountCode = psValue
            Case 582                        ' CustOrderCapacity - int
                CustOrderCapacity = psValue
            Case 5789                       ' ClientInfo - String
                ClientInfo = psValue


            Case 7443                       ' PostingAction - String
                PostingAction = psValue
            Case 7489                       ' OtherLegSecurityIDSource - String
                OtherLegSecurityIDSource = psValue
            Case 7773                       ' OtherLegSecurityID - String
                OtherLegSecurityID = psValue
            Case 7774                       ' OtherLegReferenceNo - String
                OtherLegReferenceNo = psValue
            Case 7775                       ' OtherLegLastPx - String
                OtherLegLastPx = psValue

            Case 584                        ' MassStatusReqID - String
                MassStatusReqID = psValue
            Case 5003
                PostOrderIndicator = psValue
            Case 1028
                ManualOrderIndicator = psValue

            Case 581
                AccountType = psValue
            Case 126
                ExpireTime = psValue
            Case 9121
                MemoField = psValue
            Case 10022
                SelectTradeID = psValue
            Case 111
                MaxFloor = psValue
            Case 841
                DiscretionMoveType = psValue
            Case 842
                DiscretionOffsetType = psValue
            Case 797
                CopyMessageIndicator = psValue
            Case 1031
                CustOrderHandlingInst = psValue

                ' FIX 50SP1

            Case 21009                      ' TrdRegTSEntryTime
                ' Fields from here to FreeText3 are read into single values that no byte layout
                ' writes; only BuildMessageXML carries them out.
                TrdRegTSEntryTime = psValue
            Case 21008                      ' TrdRegTSTimePriority
                TrdRegTSTimePriority = psValue

            Case 1227                       ' ProductComplex
                ProductComplex = psValue
            Case 1300                       ' MarketSegmentID - int
                MarketSegmentID = psValue

            Case 1823                       ' Triggered - char
                Triggered = psValue

            Case 20036                      ' PartyIDEnteringTrader - String
                PartyIDEnteringTrader = psValue
            Case 20007                      ' PartyIDEnteringFirm - String
                PartyIDEnteringFirm = psValue
            Case 20059                      ' PartyIDExecutingUnit - String
                PartyIDExecutingUnit = psValue
            Case 20055                      ' PartyIDSessionID - String
                PartyIDSessionID = psValue
            Case 20012                      ' PartyIDExecutingTrader - String
                PartyIDExecutingTrader = psValue
            ' 625 sets TradingSessionSubID, a field separate from TradingSessionID 336.
            Case 625                        ' TradingSessionSubID - int
                TradingSessionSubID = psValue
            Case 28703                      ' ApplSeqIndicator - int
                ApplSeqIndicator = psValue
            Case 20096                      ' PartyIDTakeUpTradingFirm - String
                PartyIDTakeUpTradingFirm = psValue
            Case 20013                      ' PartyIDOrderOriginationFirm - String
                PartyIDOrderOriginationFirm = psValue
            Case 20032                      ' PartyIDBeneficiary - String
                PartyIDBeneficiary = psValue

            Case 25015                      ' RegulatoryText - String
                RegulatoryText = psValue
            Case 25007                      ' FreeText1 - String
                FreeText1 = psValue
            Case 25008                      ' FreeText2 - String
                FreeText2 = psValue
            Case 25009                      ' FreeText3 - String
                FreeText3 = psValue

            Case 1362                       ' NoFills - int
                'Do Nothing

            Case 1364                       ' FillPx - Price
                ' FillPx 1364 opens each fill, so it must come first in every fill entry; 1365,
                ' 28708, 1363 and 1443 then fill the newest one. Example: 1364=10.5, 1365=100,
                ' 1364=10.6, 1365=50 gives two fills with quantities 100 and 50.
                Fills.Add(New FIXFill)
                Fills(Fills.Count - 1).FillPx = psValue
            Case 1365                       ' FillQty - Qty
                Fills(Fills.Count - 1).FillQty = psValue
            Case 28708                      ' FillMatchID - String
                Fills(Fills.Count - 1).FillMatchID = psValue
            Case 1363                       ' FillExecID - String
                Fills(Fills.Count - 1).FillExecID = psValue
            Case 1443                       ' FillLiquidityInd - int
                Fills(Fills.Count - 1).FillLiquidityInd = psValue

            Case 28715                      ' LegAccount - String
                ' 28715 opens each leg entry and 564 fills the newest. A 564 before any 28715
                ' throws ArgumentOutOfRangeException, like the other group cases.
                Legs.Add(New FIXLeg)
                Legs(Legs.Count - 1).LegAccount = psValue
            Case 564                        ' LegPositionEffect - char
                Legs(Legs.Count - 1).LegPositionEffect = psValue

            Case 1385                       ' ContingencyType - int
                ContingencyType = psValue
            Case 10100                      ' TrailingDelta (UDF)
                TrailingDelta = psValue
            Case 10101                      ' TriggerPrice (UDF)
                TriggerPrice = psValue
            Case 10102                      ' ActivationType (UDF)
                ActivationType = psValue
            Case 10103                      ' ActivationValue (UDF)
                ActivationValue = psValue

            Case 66                      ' ListID
                ListID = psValue

            Case 7928                       ' SelfMatchPreventionID
                SelfMatchPreventionID = psValue

            ' An unknown tag returns False and leaves every field as it was.
            Case Else
                Return False

        End Select

        ' Reached by every matched case, including the empty-bodied ones such as 78, 382 and 576.
        Return True

    End Function

    ''' <summary>
    ''' Builds one XML element named after MessageType, with base attributes, each field as an
    ''' attribute and a child element per group entry, and returns its markup. It ignores
    ''' MessageVersion, so it includes data that the selected byte layout leaves out, such as Fills,
    ''' Legs and the FIX50SP1 party fields.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXMLDoc As XmlDocument
        Dim oXMLMsg As XmlNode

        Dim oInstrumentLeg As FIXInstrumentLeg
        Dim oInstrumentLegNode As XmlNode
        Dim oTradeLeg As FIXTradeLeg
        Dim oTradeLegNode As XmlNode
        Dim oMsg As FIXAlloc
        Dim oParty As FIXParty
        Dim nodeClearingInstruction As XmlNode
        Dim sClearingInstruction As String
        Dim sFill As FIXFill
        Dim nodeFill As XmlNode
        Dim sLeg As FIXLeg
        Dim nodeLeg As XmlNode

        ' A fresh XmlDocument is created on each call only to own the nodes. The returned string
        ' is taken from the root element, and the document itself is not kept.
        oXMLDoc = New XmlDocument
        oXMLMsg = oXMLDoc.CreateNode(XmlNodeType.Element, _
                                     Me.MessageType.ToString, _
                                     "")
        oXMLDoc.AppendChild(oXMLMsg)
        ' Base attributes are saved first, so they come before this class's attributes in the
        ' start tag.
        SaveBaseAttributes(oXMLMsg)

        XMLUtil.SaveAttribute(oXMLMsg, "Account", Account, False)
        XMLUtil.SaveAttribute(oXMLMsg, "AvgPx", AvgPx, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ListID", ListID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CumQty", CumQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExecID", ExecID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExecRefID", ExecRefID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExecTransType", ExecTransType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "LastPx", LastPx, False)
        XMLUtil.SaveAttribute(oXMLMsg, "LastQty", LastQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrderQty", OrderQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrdStatus", OrdStatus, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrdType", OrdType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrigClOrdID", OrigClOrdID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "Price", Price, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "Side", Side, False)
        XMLUtil.SaveAttribute(oXMLMsg, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CFICode", CFICode, False)
        ' Each instrument leg becomes an InstLeg child. Attributes and children are added to the
        ' root in mixed order, but XML serialisation prints every attribute in the start tag
        ' before any child, so the interleaving does not change the structure.
        For Each oInstrumentLeg In InstrumentLegs
            oInstrumentLegNode = oXMLDoc.CreateNode(XmlNodeType.Element, _
                                                    "InstLeg", _
                                                    "")
            oXMLMsg.AppendChild(oInstrumentLegNode)
            ' PromptType is saved without the fourth argument that the other attribute calls pass
            ' as False.
            XMLUtil.SaveAttribute(oInstrumentLegNode, "PromptType", oInstrumentLeg.PromptType)
            XMLUtil.SaveAttribute(oInstrumentLegNode, "MaturityRollingPrompt", oInstrumentLeg.MaturityRollingPrompt, False)
            XMLUtil.SaveAttribute(oInstrumentLegNode, "MaturityDate", oInstrumentLeg.MaturityDate, False)
            XMLUtil.SaveAttribute(oInstrumentLegNode, "MaturityAveragePrompt", oInstrumentLeg.MaturityAveragePrompt, False)
        Next
        XMLUtil.SaveAttribute(oXMLMsg, "Text", Text, False)

        ' Each trade leg becomes a TradeLeg child carrying every leg property, including LegExecID
        ' and NoFillsIndex, which no byte layout writes.
        For Each oTradeLeg In TradeLegs
            oTradeLegNode = oXMLDoc.CreateNode(XmlNodeType.Element,
                                               "TradeLeg",
                                               "")
            oXMLMsg.AppendChild(oTradeLegNode)

            XMLUtil.SaveAttribute(oTradeLegNode, "LegSecurityIDSource", oTradeLeg.LegSecurityIDSource, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegSecurityID", oTradeLeg.LegSecurityID, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegSymbol", oTradeLeg.LegSymbol, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegCFICode", oTradeLeg.LegCFICode, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegPromptType", oTradeLeg.LegPromptType, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegMaturityDate", oTradeLeg.LegMaturityDate, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegMaturityRollingPrompt", oTradeLeg.LegMaturityRollingPrompt, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegLastPx", oTradeLeg.LegLastPx, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegLastQty", oTradeLeg.LegLastQty, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegSide", oTradeLeg.LegSide, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "LegExecID", oTradeLeg.LegExecID, False)
            XMLUtil.SaveAttribute(oTradeLegNode, "NoFillsIndex", oTradeLeg.NoFillsIndex, False)
        Next

        XMLUtil.SaveAttribute(oXMLMsg, "TimeInForce", TimeInForce, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExecInst", ExecInst, False)

        XMLUtil.SaveAttribute(oXMLMsg, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradeDate", TradeDate, False)

        XMLUtil.SaveAttribute(oXMLMsg, "StopPx", StopPx, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrdRejReason", OrdRejReason, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecurityDesc", SecurityDesc, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MinQty", MinQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExecType", ExecType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "LeavesQty", LeavesQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MaxShow", MaxShow, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ContraTrader", ContraTrader, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ContraBroker", ContraBroker, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ContraTradeQty", ContraTradeQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ContraTradeTime", ContraTradeTime, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExpireDate", ExpireDate, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CorrelationClOrdID", CorrelationClOrdID, False)

        XMLUtil.SaveAttribute(oXMLMsg, "ClientId", ClientId, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OriginatorUserId", OriginatorUserId, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrderState", OrderState, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MultiLegReportingType", MultiLegReportingType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecondaryExecID", SecondaryExecID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ClearingFirm", ClearingFirm, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ClearingAccount", ClearingAccount, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TraderId", TraderId, False)
        XMLUtil.SaveAttribute(oXMLMsg, "LiquidityIndicator", LiquidityIndicator, False)
        XMLUtil.SaveAttribute(oXMLMsg, "AggressorIndicator", AggressorIndicator, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TotalNumSecurites", TotalNumSecurites, False)
        ' Allocations and parties render themselves through their own AddMessageXML methods,
        ' appended under this element in list order.
        For Each oMsg In Allocs
            oMsg.AddMessageXML(oXMLMsg)
        Next
        For Each oParty In Parties
            oParty.AddMessageXML(oXMLMsg)
        Next
        XMLUtil.SaveAttribute(oXMLMsg, "ExecBroker", ExecBroker, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecondaryOrderID", SecondaryOrderID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MaturityMonthYear", MaturityMonthYear, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MaturityDay", MaturityDay, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PutOrCall", PutOrCall, False)
        XMLUtil.SaveAttribute(oXMLMsg, "StrikePrice", StrikePrice, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecurityExchange", SecurityExchange, False)
        XMLUtil.SaveAttribute(oXMLMsg, "DiscretionInst", DiscretionInst, False)
        XMLUtil.SaveAttribute(oXMLMsg, "DiscretionOffset", DiscretionOffset, False)
        XMLUtil.SaveAttribute(oXMLMsg, "Rule80A", Rule80A, False)
        XMLUtil.SaveAttribute(oXMLMsg, "LastMkt", LastMkt, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradingSessionID", TradingSessionID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "DayOrderQty", DayOrderQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "DayCumQty", DayCumQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "DayAvgPx", DayAvgPx, False)
        XMLUtil.SaveAttribute(oXMLMsg, "HandlInst", HandlInst, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OpenClose", OpenClose, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ApplicationQueueDepth", ApplicationQueueDepth, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ClearingOptionalData", ClearingOptionalData, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MultiLegPositionEffects", MultiLegPositionEffects, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MultilegCoveredOrUncovered", MultilegCoveredOrUncovered, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MultilegStockClearingFirm", MultilegStockClearingFirm, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrderOrigin", OrderOrigin, False)
        XMLUtil.SaveAttribute(oXMLMsg, "LastBustShares", LastBustShares, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CxlQty", CxlQty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PriceProtectionScope", PriceProtectionScope, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradeLiquidityIndicator", TradeLiquidityIndicator, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExecutionInformation", ExecutionInformation, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExecRestatementReason", ExecRestatementReason, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CrossID", CrossID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradeID", TradeID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ClOrdLinkID", ClOrdLinkID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PriceType", PriceType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ReturnCode", ReturnCode, False)
        XMLUtil.SaveAttribute(oXMLMsg, "QtyDelta", QtyDelta, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CrossType", CrossType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "LastRptRequested", LastRptRequested, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SecondaryClOrdID", SecondaryClOrdID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PackageID", PackageID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "RiskID", RiskID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MatchingCode", MatchingCode, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradeInputDevice", TradeInputDevice, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OtherParty", OtherParty, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OrderCapacity", OrderCapacity, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradeInputSource", TradeInputSource, False)
        XMLUtil.SaveAttribute(oXMLMsg, "AccountCode", AccountCode, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CustOrderCapacity", CustOrderCapacity, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ClientInfo", ClientInfo, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PostingAction", PostingAction, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OtherLegSecurityIDSource", OtherLegSecurityIDSource, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OtherLegSecurityID", OtherLegSecurityID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OtherLegReferenceNo", OtherLegReferenceNo, False)
        XMLUtil.SaveAttribute(oXMLMsg, "OtherLegLastPx", OtherLegLastPx, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MassStatusReqID", MassStatusReqID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PostOrderIndicator", PostOrderIndicator, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(oXMLMsg, "AccountType", AccountType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ExpireTime", ExpireTime, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MemoField", MemoField, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SelectTradeID", SelectTradeID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MaxFloor", MaxFloor, False)
        XMLUtil.SaveAttribute(oXMLMsg, "DiscretionMoveType", DiscretionMoveType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "DiscretionOffsetType", DiscretionOffsetType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "CopyMessageIndicator", CopyMessageIndicator, False)
        ' Each clearing instruction becomes its own ClearingInstructions child with a single
        ' ClearingInstruction attribute, so three instructions give three sibling elements.
        For Each sClearingInstruction In ClearingInstructions
            nodeClearingInstruction = oXMLDoc.CreateNode(XmlNodeType.Element,
                                               "ClearingInstructions",
                                               "")
            oXMLMsg.AppendChild(nodeClearingInstruction)
            XMLUtil.SaveAttribute(nodeClearingInstruction, "ClearingInstruction", sClearingInstruction)
        Next
        XMLUtil.SaveAttribute(oXMLMsg, "CustOrderHandlingInst", CustOrderHandlingInst, False)

        XMLUtil.SaveAttribute(oXMLMsg, "TrdRegTSEntryTime", TrdRegTSEntryTime, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TrdRegTSTimePriority", TrdRegTSTimePriority, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ProductComplex", ProductComplex, False)
        XMLUtil.SaveAttribute(oXMLMsg, "MarketSegmentID", MarketSegmentID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "Triggered", Triggered, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDEnteringTrader", PartyIDEnteringTrader, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDEnteringFirm", PartyIDEnteringFirm, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDExecutingUnit", PartyIDExecutingUnit, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDSessionID", PartyIDSessionID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDExecutingTrader", PartyIDExecutingTrader, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradingCapacity", TradingCapacity, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TradingSessionSubID", TradingSessionSubID, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ApplSeqIndicator", ApplSeqIndicator, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm, False)
        XMLUtil.SaveAttribute(oXMLMsg, "PartyIDBeneficiary", PartyIDBeneficiary, False)
        XMLUtil.SaveAttribute(oXMLMsg, "RegulatoryText", RegulatoryText, False)
        XMLUtil.SaveAttribute(oXMLMsg, "FreeText1", FreeText1, False)
        XMLUtil.SaveAttribute(oXMLMsg, "FreeText2", FreeText2, False)
        XMLUtil.SaveAttribute(oXMLMsg, "FreeText3", FreeText3, False)

        XMLUtil.SaveAttribute(oXMLMsg, "ContingencyType", ContingencyType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TrailingDelta", TrailingDelta, False)
        XMLUtil.SaveAttribute(oXMLMsg, "TriggerPrice", TriggerPrice, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ActivationType", ActivationType, False)
        XMLUtil.SaveAttribute(oXMLMsg, "ActivationValue", ActivationValue, False)
        XMLUtil.SaveAttribute(oXMLMsg, "SelfMatchPreventionID", SelfMatchPreventionID, False)
        ' Each FIXFill becomes a Fill child with its five values. This and the Leg loop below are
        ' the only output paths for Fills and Legs.
        For Each sFill In Fills
            nodeFill = oXMLDoc.CreateNode(XmlNodeType.Element,
                                               "Fill",
                                               "")
            oXMLMsg.AppendChild(nodeFill)
            XMLUtil.SaveAttribute(nodeFill, "FillPx", sFill.FillPx, False)
            XMLUtil.SaveAttribute(nodeFill, "FillQty", sFill.FillQty, False)
            XMLUtil.SaveAttribute(nodeFill, "FillMatchID", sFill.FillMatchID, False)
            XMLUtil.SaveAttribute(nodeFill, "FillExecID", sFill.FillExecID, False)
            XMLUtil.SaveAttribute(nodeFill, "FillLiquidityInd", sFill.FillLiquidityInd, False)
        Next
        ' Each FIXLeg becomes a Leg child holding LegAccount and LegPositionEffect.
        For Each sLeg In Legs
            nodeLeg = oXMLDoc.CreateNode(XmlNodeType.Element,
                                         "Leg",
                                         "")
            oXMLMsg.AppendChild(nodeLeg)
            XMLUtil.SaveAttribute(nodeLeg, "LegAccount", sLeg.LegAccount, False)
            XMLUtil.SaveAttribute(nodeLeg, "LegPositionEffect", sLeg.LegPositionEffect, False)
        Next

        ' OuterXml returns only the root element's markup. No XML declaration was added, so none
        ' appears in the result.
        Return oXMLMsg.OuterXml

    End Function

#End Region

End Class
