' Builds, parses and serialises one new-order message that can be laid out in seven tag layouts,
' picked by MessageVersion. One flat set of string fields and five lists hold every value that any
' layout uses. InitMessageData resets that state, and ParseTag fills it one tag and value at a
' time, starting a new group entry whenever it sees the tag that leads that group.
' BuildMessageBytes appends the base header, then writes only the tags and the order of the
' current version, and encodes the result as ASCII. BuildMessageXML writes every field and list as
' XML, whatever the version.
Imports System.Xml
Imports System.Text

''' <summary>
''' The base class receives the message type and category through the constructors below; all wire
''' and XML work for this type happens in the three overrides further down.
''' </summary>
Public Class MsgFIXNewOrder
    Inherits MsgFIXBase

    ''' <summary>
    ''' Creates an empty new-order message; only the type and category are passed on, so no version
    ''' or payload is set here.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXNewOrder, MessageCategory.Order)

    End Sub

    ''' <summary>
    ''' Creates a message from a version number and raw bytes; piMessageVersion later decides which
    ''' layout BuildMessageBytes writes and how tags 79 and 209 start allocation entries in
    ''' ParseTag.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXNewOrder, MessageCategory.Order, piMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Every scalar field holds the raw text of its tag, numbers included (OrderQty "100", Price
    ''' "12.5"). No field is validated or converted, so a value is written back exactly as it was
    ''' parsed or set.
    ''' </summary>
    Public Account As String
    Public ClOrdID As String
    Public HandlInst As String
    Public ExecInst As String
    Public OrderQty As String
    Public OrdType As String
    Public Price As String
    Public SecurityID As String
    Public Side As String
    Public Symbol As String
    Public CFICode As String
    ''' <summary>
    ''' Filled by ParseTag, which opens a new leg for each tag 10004 and fills the last leg from
    ''' tags 10000, 541 and 10001; version 4 is the only layout that writes it.
    ''' </summary>
    Public InstrumentLegs As List(Of FIXInstrumentLeg)
    Public Text As String
    Public TimeInForce As String
    Public TransactTime As String
    Public OpenClose As String
    Public StopPx As String
    Public SecurityDesc As String
    Public ClientID As String
    Public MinQty As String
    Public SecurityType As String
    Public CustomerOrFirm As String
    Public MaxShow As String
    Public ExpireDate As String
    Public OmnibusAccount As String
    Public CtiCode As String
    Public FeeBilling As String
    Public GiveUpFirm As String
    Public CmtaGiveupCD As String
    Public PostExecutionAllocation As String
    Public CorrelationClOrdID As String
    Public OriginatorUserId As String
    Public ClearingAccount As String
    Public ClearingFirm As String
    Public AccountCode As String
    Public CustomerAccountRefId As String
    Public ExecBroker As String
    Public MaxFloor As String
    Public ExDestination As String
    Public SecurityIDSource As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public PutOrCall As String
    Public StrikePrice As String
    Public Rule80A As String
    Public CoveredOrUncovered As String
    Public DiscretionInst As String
    Public DiscretionOffset As String
    Public DiscretionMoveType As String
    Public DirectedFirm As String
    Public BrokerRoutingID As String
    Public ClearingOptionalData As String
    Public MultiLegPositionEffects As String
    Public MultilegCoveredOrUncovered As String
    Public MultilegStockClearingFirm As String
    Public SecondaryClOrdID As String
    Public AuctionContingency As String
    Public AuctionID As String
    Public OrderOrigin As String
    Public ExtendedPriceType As String
    Public PriceType As String
    Public TradeInputSource As String
    Public TradeInputDevice As String
    Public CustOrderCapacity As String
    Public ClientInfo As String
    Public PostingAction As String
    Public PostOrderIndicator As String
    Public ManualOrderIndicator As String
    Public AccountType As String
    Public ExpireTime As String
    Public MemoField As String
    Public CustOrderHandlingInst As String
    Public SecurityExchange As String
    Public MarketSegmentID As String
    Public SimpleSecurityID As String
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public ApplSeqIndicator As String
    Public PriceValidityCheckType As String
    Public TradingSessionSubID As String
    Public TradingCapacity As String
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public TrailingDelta As String
    Public TriggerPrice As String
    Public ActivationType As String
    Public ActivationValue As String
    Public SelfMatchPreventionID As String
    Public OrdEntryType As String
    Public UserHandlingInstruction As String

    ''' <summary>
    ''' Filled by ParseTag, which opens a new party for each tag 448; versions 5 and 7 write it, and
    ''' version 7 also writes PartyIDSource.
    ''' </summary>
    Public Parties As List(Of FIXParty)
    ''' <summary>
    ''' Filled by ParseTag, which opens a new entry on tag 209 in version 2 and on tag 79 in every
    ''' other version; versions 1 and 2 write it with different tag sets.
    ''' </summary>
    Public Allocs As List(Of FIXAlloc)
    ''' <summary>
    ''' Each tag 336 appends one session; version 6 writes them all after a count tag, and version 7
    ''' writes only the first one.
    ''' </summary>
    Public TradingSessions As List(Of String)
    ''' <summary>
    ''' Each tag 577 appends one instruction; only version 7 writes them, preceded by tag 576 with
    ''' the count.
    ''' </summary>
    Public ClearingInstructions As List(Of String)

    ''' <summary>
    ''' Puts the message into its empty state: every scalar becomes "" and every list a new empty
    ''' list. ParseTag and BuildMessageBytes read Count on these lists and index their last element,
    ''' so all five lists have to exist before either method runs.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base part is reset first, so the base fields and this class's fields start from the
        ' same empty state.
        BaseInitMessageData()

        ' Replacing the lists, rather than keeping them, drops any entries left by an earlier
        ' parse, so groups from two messages never mix.
        Allocs = New List(Of FIXAlloc)
        Parties = New List(Of FIXParty)

        Account = ""
        ClOrdID = ""
        HandlInst = ""
        ExecInst = ""
        OrderQty = ""
        OrdType = ""
        Price = ""
        SecurityID = ""
        Side = ""
        Symbol = ""
        CFICode = ""
        ' InstrumentLegs is recreated here, between the scalars, and is empty again like the other
        ' lists.
        InstrumentLegs = New List(Of FIXInstrumentLeg)
        Text = ""
        TimeInForce = ""
        TransactTime = ""
        OpenClose = ""
        StopPx = ""
        SecurityDesc = ""
        ClientID = ""
        MinQty = ""
        SecurityType = ""
        CustomerOrFirm = ""
        MaxShow = ""
        ExpireDate = ""
        OmnibusAccount = ""
        CtiCode = ""
        FeeBilling = ""
        GiveUpFirm = ""
        CmtaGiveupCD = ""
        PostExecutionAllocation = ""
        CorrelationClOrdID = ""
        OriginatorUserId = ""
        ClearingAccount = ""
        ClearingFirm = ""
        AccountCode = ""
        CustomerAccountRefId = ""
        ExecBroker = ""
        MaxFloor = ""
        ExDestination = ""
        SecurityIDSource = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        PutOrCall = ""
        StrikePrice = ""
        Rule80A = ""
        CoveredOrUncovered = ""
        DiscretionInst = ""
        DiscretionOffset = ""
        DiscretionMoveType = ""
        DirectedFirm = ""
        BrokerRoutingID = ""
        ClearingOptionalData = ""
        MultiLegPositionEffects = ""
        MultilegCoveredOrUncovered = ""
        MultilegStockClearingFirm = ""
        SecondaryClOrdID = ""
        AuctionContingency = ""
        AuctionID = ""
        OrderOrigin = ""
        ExtendedPriceType = ""
        PriceType = ""
        TradeInputSource = ""
        TradeInputDevice = ""
        CustOrderCapacity = ""
        ClientInfo = ""
        PostingAction = ""
        PostOrderIndicator = ""
        ManualOrderIndicator = ""
        AccountType = ""
        ExpireTime = ""
        MemoField = ""
        CustOrderHandlingInst = ""
        SecurityExchange = ""
        MarketSegmentID = ""
        SimpleSecurityID = ""
        PartyIDTakeUpTradingFirm = ""
        PartyIDOrderOriginationFirm = ""
        PartyIDBeneficiary = ""
        ApplSeqIndicator = ""
        PriceValidityCheckType = ""
        TradingSessionSubID = ""
        TradingCapacity = ""
        RegulatoryText = ""
        FreeText1 = ""
        FreeText2 = ""
        FreeText3 = ""
        TrailingDelta = ""
        TriggerPrice = ""
        ActivationType = ""
        ActivationValue = ""
        SelfMatchPreventionID = ""
        OrdEntryType = ""
        UserHandlingInstruction = ""

        ' These two string lists are recreated last; tags 336 and 577 append to them with no
        ' further checks.
        TradingSessions = New List(Of String)
        ClearingInstructions = New List(Of String)
    End Sub

    ''' <summary>
    ''' Produces the wire bytes: the base header text first, then this message's tags in the order
    ''' of MessageVersion, all in one StringBuilder. The same field can sit at a different place, or
    ''' under a different tag number, in each version. For example, CtiCode goes out as 9208 in
    ''' version 2 and as 9702 in version 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sbMessage As New StringBuilder

        ' The base part must come before any body tag, because every Case below only appends to
        ' the builder.
        sbMessage.Append(BaseBuildMessage)

        ' Only versions 1, 2, 4, 5, 6, 7 and 8 have a layout. There is no Case Else, so any other
        ' version (3, for example) yields the base part alone with no order tags.
        Select Case MessageVersion
            ' Version 2 begins with ClOrdID, ClientID and OriginatorUserId, and its optional
            ' clearing and memo fields come right before the allocation group.
            Case 2
                AddTag(sbMessage, "11", ClOrdID)                        ' ClOrdID
                AddTag(sbMessage, "109", ClientID)                      ' ClientID
                AddTag(sbMessage, "9139", OriginatorUserId)             ' OriginatorUserId
                AddTag(sbMessage, "21", HandlInst)                      ' HandlInst
                AddTag(sbMessage, "55", Symbol)                         ' Symbol
                AddTag(sbMessage, "167", SecurityType, True)            ' SecurityType
                AddTag(sbMessage, "201", PutOrCall, True)               ' PutOrCall
                AddTag(sbMessage, "202", StrikePrice, True)             ' StrikePrice
                AddTag(sbMessage, "54", Side)                           ' Side
                AddTag(sbMessage, "60", TransactTime)                   ' TransactTime
                AddTag(sbMessage, "38", OrderQty)                       ' OrderQty
                AddTag(sbMessage, "210", MaxShow, True)                 ' MaxShow
                AddTag(sbMessage, "40", OrdType)                        ' OrdType
                AddTag(sbMessage, "44", Price, True)                    ' Price
                AddTag(sbMessage, "59", TimeInForce, True)              ' TimeInForce
                AddTag(sbMessage, "99", StopPx, True)                   ' StopPx
                AddTag(sbMessage, "440", ClearingAccount, True)         ' ClearingAccount
                AddTag(sbMessage, "439", ClearingFirm, True)            ' ClearingFirm
                AddTag(sbMessage, "9195", AccountCode, True)            ' AccountCode
                AddTag(sbMessage, "9208", CtiCode, True)                ' CtiCode
                AddTag(sbMessage, "9207", CustomerAccountRefId, True)   ' CustomerAccountRefId
                AddTag(sbMessage, "9121", MemoField, True)              ' MemoField

                ' The allocation group is written only when Allocs has at least one entry, so an
                ' empty list leaves out tag 78 altogether.
                If Allocs.Count > 0 Then
                    AddTag(sbMessage, "78", Allocs.Count)       ' NoAllocs
                    For Each alloc As FIXAlloc In Allocs
                        ' Each entry starts with 209. ParseTag starts a new entry on 209 when the
                        ' version is 2, so this order lets the message parse back into the same
                        ' number of entries. With two entries the text runs 78=2, 209, 9196, 79,
                        ' 80, 209, 9196, 79, 80.
                        AddTag(sbMessage, "209", alloc.AllocHandlInst)
                        AddTag(sbMessage, "9196", alloc.GiveUpClearingFirm)
                        AddTag(sbMessage, "79", alloc.AllocAccount)
                        AddTag(sbMessage, "80", alloc.AllocQty)
                    Next
                End If
            ' Version 1 writes Account first and carries its own proprietary tags in the 97xx
            ' range.
            Case 1
                AddTag(sbMessage, "1", Account)                                 ' Account
                AddTag(sbMessage, "11", ClOrdID)                                ' ClOrdID
                AddTag(sbMessage, "21", HandlInst)                              ' HandlInst
                AddTag(sbMessage, "38", OrderQty)                               ' OrderQty
                AddTag(sbMessage, "40", OrdType)                                ' OrdType
                AddTag(sbMessage, "44", Price, True)                            ' Price
                AddTag(sbMessage, "48", SecurityID, True)                       ' SecurityID
                AddTag(sbMessage, "54", Side)                                   ' Side
                AddTag(sbMessage, "55", Symbol)                                 ' Symbol
                AddTag(sbMessage, "58", Text, True)                             ' Text
                AddTag(sbMessage, "59", TimeInForce, True)                      ' TimeInForce
                AddTag(sbMessage, "60", TransactTime)                           ' TransactTime
                AddTag(sbMessage, "77", OpenClose, True)                        ' OpenClose
                AddTag(sbMessage, "99", StopPx, True)                           ' StopPx
                AddTag(sbMessage, "107", SecurityDesc)                          ' SecurityDesc
                AddTag(sbMessage, "110", MinQty, True)                          ' MinQty
                AddTag(sbMessage, "167", SecurityType)                          ' SecurityType
                AddTag(sbMessage, "204", CustomerOrFirm)                        ' CustomerOrFirm
                AddTag(sbMessage, "210", MaxShow, True)                         ' MaxShow
                AddTag(sbMessage, "432", ExpireDate, True)                      ' ExpireDate
                ' CtiCode goes out as 9702 here and as 9208 in version 2; ParseTag maps both
                ' numbers to this one field.
                AddTag(sbMessage, "9702", CtiCode)                              ' CtiCode
                AddTag(sbMessage, "9706", FeeBilling, True)                     ' FeeBilling
                AddTag(sbMessage, "9707", GiveUpFirm, True)                     ' GiveUpFirm
                AddTag(sbMessage, "9708", CmtaGiveupCD, True)                   ' CmtaGiveupCD
                AddTag(sbMessage, "9710", PostExecutionAllocation, True)       ' PostExecutionAllocation
                AddTag(sbMessage, "9717", CorrelationClOrdID)                   ' CorrelationClOrdID
                AddTag(sbMessage, "1028", ManualOrderIndicator)                 ' ManualOrderIndicator
                ' In version 1 each allocation carries only AllocAccount (79). ParseTag opens a
                ' new entry for each 79 in versions other than 2, so 78=2, 79=A, 79=B parses back
                ' into two entries.
                If Allocs.Count > 0 Then
                    AddTag(sbMessage, "78", Allocs.Count)       ' NoAllocs
                    For Each alloc As FIXAlloc In Allocs
                        AddTag(sbMessage, "79", alloc.AllocAccount)      ' AllocAccount
                    Next
                End If
                AddTag(sbMessage, "1031", CustOrderHandlingInst, True)          ' CustOrderHandlingInst
                AddTag(sbMessage, "7928", SelfMatchPreventionID, True)          ' SelfMatchPreventionID
            ' Version 4 is the only layout that writes the instrument-leg group, and it writes
            ' Price and CFICode with no flag.
            Case 4
                AddTag(sbMessage, "11", ClOrdID)                                ' ClOrdID
                AddTag(sbMessage, "21", HandlInst)                              ' HandlInst
                AddTag(sbMessage, "18", ExecInst, True)                         ' ExecInst
                AddTag(sbMessage, "111", MaxFloor, True)                        ' MaxFloor
                AddTag(sbMessage, "55", Symbol)                                 ' Symbol
                AddTag(sbMessage, "461", CFICode)                               ' CFICode
                ' NoLegs is written even when InstrumentLegs is empty, in which case the count is
                ' 0 and no leg tags follow.
                AddTag(sbMessage, "10010", InstrumentLegs.Count)                ' NoLegs
                For Each leg As FIXInstrumentLeg In InstrumentLegs
                    ' LegPromptType has to come first in each leg, because ParseTag opens the new
                    ' leg on 10004 and applies the next three tags to it.
                    AddTag(sbMessage, "10004", leg.PromptType)                      ' LegPromptType
                    AddTag(sbMessage, "10000", leg.MaturityRollingPrompt, True)     ' LegMaturityRollingPrompt
                    AddTag(sbMessage, "541", leg.MaturityDate, True)                ' LegMaturityDate
                    AddTag(sbMessage, "10001", leg.MaturityAveragePrompt, True)     ' LegMaturityAveragePrompt
                Next
                AddTag(sbMessage, "202", StrikePrice, True)                     ' StrikePrice
                AddTag(sbMessage, "54", Side)                                   ' Side
                AddTag(sbMessage, "60", TransactTime, True)                     ' TransactTime
                AddTag(sbMessage, "38", OrderQty)                               ' OrderQty
                AddTag(sbMessage, "40", OrdType)                                ' OrdType
                AddTag(sbMessage, "44", Price)                                  ' Price
                AddTag(sbMessage, "59", TimeInForce, True)                      ' TimeInForce
                AddTag(sbMessage, "58", Text, True)                             ' Text
                AddTag(sbMessage, "389", DiscretionOffset, True)                ' DiscretionOffset
                AddTag(sbMessage, "841", DiscretionMoveType, True)              ' DiscretionMoveType
            ' Version 5 puts the party group right after ClOrdID; each party sends only PartyID
            ' and PartyRole.
            Case 5
                AddTag(sbMessage, "11", ClOrdID)                                ' ClOrdID
                ' Nothing is written for an empty Parties list; 448 leads each party because
                ' ParseTag opens a new party on it.
                If Parties.Count > 0 Then
                    AddTag(sbMessage, "453", Parties.Count)         ' NoPartyID
                    For Each party As FIXParty In Parties
                        AddTag(sbMessage, "448", party.PartyID)     ' PartyID
                        AddTag(sbMessage, "452", party.PartyRole)   ' PartyRole
                    Next
                End If
                AddTag(sbMessage, "581", AccountType, True)                     ' AccountType
                AddTag(sbMessage, "55", Symbol)                                 ' Symbol
                AddTag(sbMessage, "54", Side)                                   ' Side
                AddTag(sbMessage, "60", TransactTime)                           ' TransactTime
                AddTag(sbMessage, "38", OrderQty)                               ' OrderQty
                AddTag(sbMessage, "40", OrdType)                                ' OrdType
                AddTag(sbMessage, "44", Price)                                  ' Price
                AddTag(sbMessage, "99", StopPx, True)                           ' StopPx
                AddTag(sbMessage, "59", TimeInForce)                            ' TimeInForce
                AddTag(sbMessage, "126", ExpireTime, True)                      ' ExpireTime
                AddTag(sbMessage, "582", CustOrderCapacity, True)               ' CustOrderCapacity
                AddTag(sbMessage, "5003", PostOrderIndicator, True)             ' PostOrderIndicator
            ' Version 6 has the longest layout: routing, the instrument fields, the
            ' trading-session group, then a run of proprietary tags up to 21081.
            Case 6
                AddTag(sbMessage, "11", ClOrdID)                        ' ClOrdID
                AddTag(sbMessage, "109", ClientID, True)                ' ClientID
                AddTag(sbMessage, "76", ExecBroker)                     ' ExecBroker
                AddTag(sbMessage, "1", Account, True)                   ' Account
                AddTag(sbMessage, "21", HandlInst)                      ' HandlInst
                AddTag(sbMessage, "18", ExecInst, True)                 ' ExecInst
                AddTag(sbMessage, "110", MinQty, True)                  ' MinQty
                AddTag(sbMessage, "111", MaxFloor, True)                ' MaxFloor
                AddTag(sbMessage, "100", ExDestination, True)           ' ExDestination
                AddTag(sbMessage, "55", Symbol)                         ' Symbol
                AddTag(sbMessage, "48", SecurityID, True)               ' SecurityID
                AddTag(sbMessage, "22", SecurityIDSource, True)         ' SecurityIDSource
                AddTag(sbMessage, "167", SecurityType)                  ' SecurityType
                AddTag(sbMessage, "200", MaturityMonthYear, True)       ' MaturityMonthYear
                AddTag(sbMessage, "205", MaturityDay, True)             ' MaturityDay
                AddTag(sbMessage, "201", PutOrCall, True)               ' PutOrCall
                AddTag(sbMessage, "202", StrikePrice, True)             ' StrikePrice
                AddTag(sbMessage, "54", Side)                           ' Side
                AddTag(sbMessage, "38", OrderQty)                       ' OrderQty
                AddTag(sbMessage, "40", OrdType)                        ' OrdType
                AddTag(sbMessage, "44", Price, True)                    ' Price
                AddTag(sbMessage, "99", StopPx, True)                   ' StopPx
                AddTag(sbMessage, "59", TimeInForce, True)              ' TimeInForce
                AddTag(sbMessage, "47", Rule80A, True)                  ' Rule80A
                AddTag(sbMessage, "60", TransactTime)                   ' TransactTime
                AddTag(sbMessage, "77", OpenClose, True)                ' OpenClose
                AddTag(sbMessage, "203", CoveredOrUncovered, True)      ' CoveredOrUncovered
                AddTag(sbMessage, "204", CustomerOrFirm, True)          ' CustomerOrFirm
                ' The session count is written even when the list is empty (386=0), followed by
                ' one 336 per session in list order.
                AddTag(sbMessage, "386", TradingSessions.Count)         ' NoTradingSessions
                For Each session As String In TradingSessions
                    AddTag(sbMessage, "336", session)                   ' TradingSessionID
                Next
                AddTag(sbMessage, "388", DiscretionInst, True)          ' DiscretionInst
                AddTag(sbMessage, "389", DiscretionOffset, True)        ' DiscretionOffset
                AddTag(sbMessage, "439", ClearingFirm, True)            ' ClearingFirm
                AddTag(sbMessage, "440", ClearingAccount, True)         ' ClearingAccount
                AddTag(sbMessage, "5941", DirectedFirm, True)           ' DirectedFirm
                AddTag(sbMessage, "6818", BrokerRoutingID, True)        ' BrokerRoutingID
                AddTag(sbMessage, "9324", ClearingOptionalData, True)        ' ClearingOptionalData
                AddTag(sbMessage, "9370", MultiLegPositionEffects, True)        ' MultiLegPositionEffects
                AddTag(sbMessage, "9371", MultilegCoveredOrUncovered, True)        ' MultilegCoveredOrUncovered
                AddTag(sbMessage, "9372", MultilegStockClearingFirm, True)      ' MultilegStockClearingFirm
                ' SecondaryClOrdID goes out as 9321 here but as 526 in version 7; ParseTag accepts
                ' both.
                AddTag(sbMessage, "9321", SecondaryClOrdID, True)               ' SecondaryClOrdID
                AddTag(sbMessage, "9384", AuctionContingency, True)         ' AuctionContingency
                AddTag(sbMessage, "9385", AuctionID, True)                  ' AuctionID
                AddTag(sbMessage, "9465", OrderOrigin, True)                  ' OrderOrigin
                AddTag(sbMessage, "9469", ExtendedPriceType, True)                  ' ExtendedPriceType
                AddTag(sbMessage, "21080", OrdEntryType, True)               ' OrdEntryType
                AddTag(sbMessage, "21081", UserHandlingInstruction, True)               ' UserHandlingInstruction
            ' Version 7 uses PriceType (423), its own numbers for OrderOrigin (5213) and
            ' AccountCode (6399), and puts the party group near the end.
            Case 7
                AddTag(sbMessage, "11", ClOrdID)                            ' ClOrdID
                AddTag(sbMessage, "60", TransactTime)                       ' TransactTime
                AddTag(sbMessage, "423", PriceType)                         ' PriceType
                AddTag(sbMessage, "44", Price, True)                        ' Price
                AddTag(sbMessage, "99", StopPx, True)                       ' StopPx
                AddTag(sbMessage, "432", ExpireDate, True)                  ' ExpireDate
                AddTag(sbMessage, "38", OrderQty)                           ' OrderQty
                AddTag(sbMessage, "110", MinQty, True)                      ' MinQty
                ' Only the first trading session is sent, with no count tag; any further sessions
                ' in the list are left off the wire.
                If TradingSessions.Count > 0 Then
                    AddTag(sbMessage, "336", TradingSessions(0))            ' TradingSessionID
                End If
                AddTag(sbMessage, "526", SecondaryClOrdID, True)            ' SecondaryClOrdID
                AddTag(sbMessage, "22", SecurityIDSource)                   ' SecurityIDSource
                AddTag(sbMessage, "48", SecurityID)                         ' SecurityID
                AddTag(sbMessage, "1", Account, True)                       ' Account
                AddTag(sbMessage, "578", TradeInputSource, True)            ' TradeInputSource
                AddTag(sbMessage, "579", TradeInputDevice, True)            ' TradeInputDevice
                AddTag(sbMessage, "40", OrdType)                            ' OrdType
                AddTag(sbMessage, "54", Side)                               ' Side
                AddTag(sbMessage, "59", TimeInForce)                        ' TimeInForce
                AddTag(sbMessage, "5213", OrderOrigin, True)                ' OrderOrigin
                ' The 576 count and its 577 entries are written only when at least one clearing
                ' instruction exists.
                If ClearingInstructions.Count > 0 Then
                    AddTag(sbMessage, "576", ClearingInstructions.Count)    ' NoClearingInstructions
                    For Each instruction As String In ClearingInstructions
                        AddTag(sbMessage, "577", instruction)               ' ClearingInstruction
                    Next
                End If
                AddTag(sbMessage, "6399", AccountCode, True)                ' AccountCode
                AddTag(sbMessage, "582", CustOrderCapacity, True)           ' CustOrderCapacity
                AddTag(sbMessage, "5789", ClientInfo, True)                 ' ClientInfo
                ' Unlike version 5, each party here also carries PartyIDSource (447) between
                ' PartyID and PartyRole.
                If Parties.Count > 0 Then
                    AddTag(sbMessage, "453", Parties.Count)                     ' NoPartyID
                    For Each party As FIXParty In Parties
                        AddTag(sbMessage, "448", party.PartyID)                 ' PartyID
                        AddTag(sbMessage, "447", party.PartyIDSource)           ' PartyIDSource
                        AddTag(sbMessage, "452", party.PartyRole)               ' PartyRole
                    Next
                End If
                AddTag(sbMessage, "7443", PostingAction, True)              ' PostingAction

            ' Version 8 has no repeating groups and ends with the four trailing and activation
            ' tags 10100 to 10103.
            Case 8
                AddTag(sbMessage, "1", Account)             ' Account
                AddTag(sbMessage, "11", ClOrdID)            ' ClOrdID
                AddTag(sbMessage, "48", SecurityID)         ' SecurityID
                AddTag(sbMessage, "55", Symbol)             ' Symbol
                AddTag(sbMessage, "207", SecurityExchange)  ' SecurityExchange
                AddTag(sbMessage, "107", SecurityDesc, True)        ' SecurityDesc
                AddTag(sbMessage, "54", Side)               ' Side
                AddTag(sbMessage, "38", OrderQty)           ' OrderQty
                AddTag(sbMessage, "110", MinQty, True)      ' MinQty
                AddTag(sbMessage, "210", MaxShow, True)     ' MaxShow
                AddTag(sbMessage, "40", OrdType)            ' OrdType
                AddTag(sbMessage, "44", Price, True)        ' Price
                AddTag(sbMessage, "99", StopPx, True)       ' StopPx
                AddTag(sbMessage, "201", PutOrCall, True)               ' PutOrCall
                AddTag(sbMessage, "202", StrikePrice, True)             ' StrikePrice
                AddTag(sbMessage, "200", MaturityMonthYear, True)       ' MaturityMonthYear
                AddTag(sbMessage, "59", TimeInForce)        ' TimeInForce
                AddTag(sbMessage, "432", ExpireDate, True)  ' ExpireDate
                AddTag(sbMessage, "167", SecurityType)      ' SecurityType
                AddTag(sbMessage, "21", HandlInst)          ' HandlInst
                AddTag(sbMessage, "58", Text, True)         ' Text
                AddTag(sbMessage, "60", TransactTime)       ' TransactTime
                AddTag(sbMessage, "77", OpenClose, True)           ' OpenClose
                AddTag(sbMessage, "204", CustomerOrFirm, True)      ' CustomerOrFirm
                AddTag(sbMessage, "1028", ManualOrderIndicator, True)      ' ManualOrderIndicator
                AddTag(sbMessage, "10100", TrailingDelta, True)      ' TrailingDelta
                AddTag(sbMessage, "10101", TriggerPrice, True)      ' TriggerPrice
                AddTag(sbMessage, "10102", ActivationType, True)      ' ActivationType
                AddTag(sbMessage, "10103", ActivationValue, True)      ' ActivationValue

        End Select


        ' Encoding.ASCII turns any character outside 7-bit ASCII into "?", so a value such as "é"
        ' in Text reaches the wire as "?".
        Return Encoding.ASCII.GetBytes(sbMessage.ToString)
    End Function

    ''' <summary>
    ''' Handles one parsed tag and its value. It returns True when the tag is known and stored, and
    ''' False otherwise, so the caller can tell the tags this message uses from the rest. Group tags
    ''' depend on order: a member tag always writes to the last entry of its list, so the tag that
    ''' opens an entry has to arrive before its members.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Each known tag overwrites its field, so when a tag repeats outside a group, the last
        ' value wins.
        Select Case piTag
            Case 1 ' Account
                Account = psValue
            Case 11 ' ClOrdID
                ClOrdID = psValue
            Case 21 ' Handlinst
                HandlInst = psValue
            Case 18 ' ExecInst
                ExecInst = psValue
            Case 38 ' OrderQty
                OrderQty = psValue
            Case 40 ' OrderType
                OrdType = psValue
            Case 44 ' Price
                Price = psValue
            Case 48 ' SecurityID
                SecurityID = psValue
            Case 54 ' Side
                Side = psValue
            Case 55 ' Symbol
                Symbol = psValue
            Case 461 ' CFICode
                CFICode = psValue
            ' Count tags such as NoLegs are accepted but not used; the lists grow from the member
            ' tags alone, so a declared count that disagrees with the actual entries is never
            ' checked.
            Case 10010 ' NoLegs
                ' do nothing
            Case 10004 ' LegPromptType
                ' A new leg is added first and then filled; the three leg tags below write to
                ' InstrumentLegs(Count - 1), the leg just added.
                InstrumentLegs.Add(New FIXInstrumentLeg)
                InstrumentLegs(InstrumentLegs.Count - 1).PromptType = psValue
            Case 10000 ' LegMaturityRollingPrompt
                ' This indexes the last leg; if no 10004 has arrived yet the index is -1 and the
                ' List indexer throws ArgumentOutOfRangeException.
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue
            Case 541 ' LegMaturityDate
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityDate = psValue
            Case 10001 ' LegMaturityAveragePrompt
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue
            Case 58 ' Text
                Text = psValue
            Case 59 ' TimeInForce
                TimeInForce = psValue
            Case 60 ' TransactTime
                TransactTime = psValue
            Case 77 ' OpenClose
                OpenClose = psValue
            Case 99 ' StopPx
                StopPx = psValue
            Case 107 ' SecurityDesc
                SecurityDesc = psValue
            Case 109 ' ClientID
                ClientID = psValue
            Case 110 ' MinQty
                MinQty = psValue
            Case 167 ' SecurityType
                SecurityType = psValue
            Case 204 ' CustomerOrFirm
                CustomerOrFirm = psValue
            Case 210 ' MaxShow
                MaxShow = psValue
            Case 432 ' ExpireDate
                ExpireDate = psValue
            Case 9701 ' OmnibusAccount
                OmnibusAccount = psValue
            ' Both numbers store into CtiCode: version 1 writes 9702 and version 2 writes 9208. If
            ' both arrive, the later one wins.
            Case 9702, 9208 ' CtiCode
                CtiCode = psValue
            Case 9706 ' FeeBilling
                FeeBilling = psValue
            Case 9707 ' GiveUpFirm
                GiveUpFirm = psValue
            Case 9708 ' CmtaGiveupCD
                CmtaGiveupCD = psValue
            Case 9710 ' PostExecutionAllocation
                PostExecutionAllocation = psValue
            Case 9717 ' CorrelationClOrdID
                CorrelationClOrdID = psValue
            Case 9139 ' OriginatorUserId
                OriginatorUserId = psValue
            Case 440 ' ClearingAccount
                ClearingAccount = psValue
            Case 439 'ClearingFirm
                ClearingFirm = psValue
            Case 9195 ' AccountCode
                AccountCode = psValue
            Case 9207 ' CustomerAccountRefId
                CustomerAccountRefId = psValue
            ' NoAllocs is accepted but ignored; the entries come from tag 79 or 209.
            Case 78 ' NoAllocs
                ' do nothing
            Case 79 'AllocAccount
                ' In versions other than 2 every 79 opens a new allocation. In version 2 the 209
                ' before it has already opened the entry, so 79 fills the current one.
                If MessageVersion <> 2 Then
                    Allocs.Add(New FIXAlloc)
                End If
                ' Allocation values are trimmed of leading and trailing spaces, unlike every other
                ' tag in this method. In version 2, a 79 that arrives before any 209 has no entry
                ' to fill, and the index of -1 throws.
                Allocs(Allocs.Count - 1).AllocAccount = Trim(psValue)
            Case 209 'AllocHandlInst
                ' Version 2 writes 209 first in each allocation, so a 209 opens the entry. For
                ' example, 209=1, 9196=F, 79=X, 80=100 becomes one allocation with all four
                ' values.
                If MessageVersion = 2 Then
                    Allocs.Add(New FIXAlloc)
                End If
                Allocs(Allocs.Count - 1).AllocHandlInst = Trim(psValue)
            Case 9196 'GiveUpClearingFirm
                ' Tags 9196 and 80 always fill the last allocation, so in version 2 they must
                ' follow the 209 that opens it.
                Allocs(Allocs.Count - 1).GiveUpClearingFirm = Trim(psValue)
            Case 80 'AllocQty
                Allocs(Allocs.Count - 1).AllocQty = Trim(psValue)
            Case 453 ' NoPartyID
                ' do nothing
            Case 448 ' PartyID
                ' Each PartyID opens a new party; 447 and 452 then fill that party, so they must
                ' follow it.
                Parties.Add(New FIXParty)
                Parties(Parties.Count - 1).PartyID = psValue
            Case 447 ' PartyIDSource
                ' A 447 or 452 that arrives before any 448 finds no party to fill, and the index
                ' of -1 throws.
                Parties(Parties.Count - 1).PartyIDSource = psValue
            Case 452 ' PartyRole
                Parties(Parties.Count - 1).PartyRole = psValue
            Case 76 ' ExecBroker
                ExecBroker = psValue
            Case 111 ' MaxFloor
                MaxFloor = psValue
            Case 100 ' ExDestination
                ExDestination = psValue
            Case 22 ' SecurityIDSource
                SecurityIDSource = psValue
            Case 200 ' MaturityMonthYear
                MaturityMonthYear = psValue
            Case 205 ' MaturityDay
                MaturityDay = psValue
            Case 201 ' PutOrCall
                PutOrCall = psValue
            Case 202 ' StrikePrice
                StrikePrice = psValue
            Case 47 ' Rule80A
                Rule80A = psValue
            Case 203 ' CoveredOrUncovered
                CoveredOrUncovered = psValue
            Case 388 ' DiscretionInst
                DiscretionInst = psValue
            Case 389 ' DiscretionOffset
                DiscretionOffset = psValue
            Case 841 ' DiscretionMoveType
                DiscretionMoveType = psValue
            Case 5941 ' DirectedFirm
                DirectedFirm = psValue
            Case 6818 ' BrokerRoutingID
                BrokerRoutingID = psValue
            Case 386 ' NoTradingSessions
                ' do nothing
            Case 336 ' TradingSessionID
                ' Every 336 appends one session, so repeated tags build the list in the order they
                ' arrive.
                TradingSessions.Add(psValue)
            Case 9324 ' ClearingOptionalData
                ClearingOptionalData = psValue
            Case 9370 ' MultiLegPositionEffects
                MultiLegPositionEffects = psValue
            Case 9371 ' MultilegCoveredOrUncovered
                MultilegCoveredOrUncovered = psValue
            Case 9372 ' MultilegStockClearingFirm
                MultilegStockClearingFirm = psValue
            Case 9321 ' SecondaryClOrdID
                SecondaryClOrdID = psValue
            Case 9384 ' AuctionContingency
                AuctionContingency = psValue
            Case 9385 ' AuctionID
                AuctionID = psValue
            Case 9465 ' OrderOrigin
                OrderOrigin = psValue
            Case 9469 ' ExtendedPriceType
                ExtendedPriceType = psValue
            ' Version 7's number for SecondaryClOrdID; it shares the field with 9321 from version
            ' 6.
            Case 526 ' SecondaryClOrdID
                SecondaryClOrdID = psValue
            Case 1 ' Account
                Account = psValue
            ' Version 7's number for OrderOrigin; it shares the field with 9465 from version 6.
            Case 5213 ' OrderOrigin
                OrderOrigin = psValue
            Case 576 ' NoClearingInstructions
                ' Do nothing
            Case 577 ' ClearingInstruction
                ' Every 577 appends one instruction in order; the 576 count is not compared with
                ' the final list length.
                ClearingInstructions.Add(psValue)
            ' Version 7's number for AccountCode; it shares the field with 9195 from version 2.
            Case 6399 ' AccountCode
                AccountCode = psValue
            Case 5003 ' PostOrderIndicator
                PostOrderIndicator = psValue
            Case 1028 ' ManualOrderIndicator
                ManualOrderIndicator = psValue
            Case 581
                AccountType = psValue
            Case 582
                CustOrderCapacity = psValue
            Case 126
                ExpireTime = psValue
            Case 9121
                MemoField = psValue
            Case 1031
                CustOrderHandlingInst = psValue
            Case 207
                SecurityExchange = psValue
            ' From here through 25009, together with 9701 above, these fields are stored on parse
            ' and written to XML, but no version in BuildMessageBytes writes them to the wire.
            Case 1300
                MarketSegmentID = psValue
            Case 30048
                SimpleSecurityID = psValue
            Case 20096
                PartyIDTakeUpTradingFirm = psValue
            Case 20013
                PartyIDOrderOriginationFirm = psValue
            Case 20032
                PartyIDBeneficiary = psValue
            Case 28703
                ApplSeqIndicator = psValue
            Case 28710
                PriceValidityCheckType = psValue
            Case 625
                TradingSessionSubID = psValue
            Case 1815
                TradingCapacity = psValue
            Case 25015
                RegulatoryText = psValue
            Case 25007
                FreeText1 = psValue
            Case 25008
                FreeText2 = psValue
            Case 25009
                FreeText3 = psValue
            Case 10100
                TrailingDelta = psValue
            Case 10101
                TriggerPrice = psValue
            Case 10102
                ActivationType = psValue
            Case 10103
                ActivationValue = psValue
            Case 7928
                SelfMatchPreventionID = psValue
            Case 21080
                OrdEntryType = psValue
            Case 21081
                UserHandlingInstruction = psValue
            Case 423 ' PriceType
                PriceType = psValue
            Case 578 ' TradeInputSource
                TradeInputSource = psValue
            Case 579 ' TradeInputDevice
                TradeInputDevice = psValue
            Case 5789 ' ClientInfo
                ClientInfo = psValue
            Case 7443 ' PostingAction
                PostingAction = psValue
            ' An unrecognised tag leaves every field unchanged, and False is returned so the
            ' caller can deal with it.
            Case Else : Return False
        End Select

        ' Reached only by a handled case, including the count tags whose values are dropped.
        Return True
    End Function

    ''' <summary>
    ''' Describes the whole message as an XML element. Unlike BuildMessageBytes it ignores
    ''' MessageVersion and writes every field, so a message parsed from one layout still shows
    ''' fields that belong to other layouts. Those fields show their reset value of "" when the
    ''' parse did not set them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objDoc As New XmlDocument
        Dim objRoot As XmlNode

        ' The root element is named from MessageType and built with an empty namespace, so its
        ' name changes along with the message type.
        objRoot = objDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        objDoc.AppendChild(objRoot)

        ' The base class writes its own attributes onto the root before this class adds its
        ' fields.
        SaveBaseAttributes(objRoot)

        ' One attribute per field, in a fixed order, whether or not the field was set; unset
        ' fields carry the "" that InitMessageData put there.
        XMLUtil.SaveAttribute(objRoot, "Account", Account)                              ' Account
        XMLUtil.SaveAttribute(objRoot, "ClOrdID", ClOrdID)                              ' ClOrdID
        XMLUtil.SaveAttribute(objRoot, "HandlInst", HandlInst)                          ' HandlInst
        XMLUtil.SaveAttribute(objRoot, "ExecInst", ExecInst)                            ' ExecInst
        XMLUtil.SaveAttribute(objRoot, "OrderQty", OrderQty)                            ' OrderQty
        XMLUtil.SaveAttribute(objRoot, "OrdType", OrdType)                              ' OrdType
        XMLUtil.SaveAttribute(objRoot, "Price", Price)                                  ' Price
        XMLUtil.SaveAttribute(objRoot, "SecurityID", SecurityID)                        ' SecurityID
        XMLUtil.SaveAttribute(objRoot, "Side", Side)                                    ' Side
        XMLUtil.SaveAttribute(objRoot, "Symbol", Symbol)                                ' Symbol
        XMLUtil.SaveAttribute(objRoot, "SecurityExchange", SecurityExchange)            ' SecurityExchange
        XMLUtil.SaveAttribute(objRoot, "CFICode", CFICode)                              ' CFICode
        ' Each leg adds its own XML to the root, in list order.
        For Each leg As FIXInstrumentLeg In InstrumentLegs
            leg.AddMessageXML(objRoot)
        Next
        XMLUtil.SaveAttribute(objRoot, "Text", Text)                                    ' Text
        XMLUtil.SaveAttribute(objRoot, "TimeInForce", TimeInForce)                      ' TimeInForce
        XMLUtil.SaveAttribute(objRoot, "TransactTime", TransactTime)                    ' TransactTime
        XMLUtil.SaveAttribute(objRoot, "OpenClose", OpenClose)                          ' OpenClose
        XMLUtil.SaveAttribute(objRoot, "StopPx", StopPx)                                ' StopPx
        XMLUtil.SaveAttribute(objRoot, "SecurityDesc", SecurityDesc)                    ' SecurityDesc
        XMLUtil.SaveAttribute(objRoot, "ClientID", ClientID)                            ' ClientID
        XMLUtil.SaveAttribute(objRoot, "MinQty", MinQty)                                ' MinQty
        XMLUtil.SaveAttribute(objRoot, "SecurityType", SecurityType)                    ' SecurityType
        XMLUtil.SaveAttribute(objRoot, "CustomerOrFirm", CustomerOrFirm)                ' CustomerOrFirm
        XMLUtil.SaveAttribute(objRoot, "MaxShow", MaxShow)                              ' MaxShow
        XMLUtil.SaveAttribute(objRoot, "ExpireDate", ExpireDate)                        ' ExpireDate
        XMLUtil.SaveAttribute(objRoot, "OmnibusAccount", OmnibusAccount)                ' OmnibusAccount
        XMLUtil.SaveAttribute(objRoot, "CtiCode", CtiCode)                              ' CtiCode
        XMLUtil.SaveAttribute(objRoot, "FeeBilling", FeeBilling)                        ' FeeBilling
        XMLUtil.SaveAttribute(objRoot, "GiveUpFirm", GiveUpFirm)                        ' GiveUpFirm
        XMLUtil.SaveAttribute(objRoot, "CmtaGiveupCD", CmtaGiveupCD)                    ' CmtaGiveupCD
        XMLUtil.SaveAttribute(objRoot, "PostExecutionAllocation", PostExecutionAllocation)  ' PostExecutionAllocation
        XMLUtil.SaveAttribute(objRoot, "CorrelationClOrdID", CorrelationClOrdID)        ' CorrelationClOrdID
        XMLUtil.SaveAttribute(objRoot, "OriginatorUserId", OriginatorUserId)            ' OriginatorUserId
        XMLUtil.SaveAttribute(objRoot, "ClearingAccount", ClearingAccount)              ' ClearingAccount
        XMLUtil.SaveAttribute(objRoot, "ClearingFirm", ClearingFirm)                    ' ClearingFirm
        XMLUtil.SaveAttribute(objRoot, "AccountCode", AccountCode)                      ' AccountCode
        XMLUtil.SaveAttribute(objRoot, "CustomerAccountRefId", CustomerAccountRefId)    ' CustomerAccountRefId
        XMLUtil.SaveAttribute(objRoot, "ExecBroker", ExecBroker)                        ' ExecBroker
        XMLUtil.SaveAttribute(objRoot, "MaxFloor", MaxFloor)                            ' MaxFloor
        XMLUtil.SaveAttribute(objRoot, "ExDestination", ExDestination)                  ' ExDestination
        XMLUtil.SaveAttribute(objRoot, "SecurityIDSource", SecurityIDSource)            ' SecurityIDSource
        XMLUtil.SaveAttribute(objRoot, "MaturityMonthYear", MaturityMonthYear)          ' MaturityMonthYear
        XMLUtil.SaveAttribute(objRoot, "MaturityDay", MaturityDay)                      ' MaturityDay
        XMLUtil.SaveAttribute(objRoot, "PutOrCall", PutOrCall)                          ' PutOrCall
        XMLUtil.SaveAttribute(objRoot, "StrikePrice", StrikePrice)                      ' StrikePrice
        XMLUtil.SaveAttribute(objRoot, "Rule80A", Rule80A)                              ' Rule80A
        XMLUtil.SaveAttribute(objRoot, "CoveredOrUncovered", CoveredOrUncovered)        ' CoveredOrUncovered
        XMLUtil.SaveAttribute(objRoot, "DiscretionInst", DiscretionInst)                ' DiscretionInst
        XMLUtil.SaveAttribute(objRoot, "DiscretionOffset", DiscretionOffset)            ' DiscretionOffset
        XMLUtil.SaveAttribute(objRoot, "DiscretionMoveType", DiscretionMoveType)        ' DiscretionMoveType
        XMLUtil.SaveAttribute(objRoot, "DirectedFirm", DirectedFirm)                    ' DirectedFirm
        XMLUtil.SaveAttribute(objRoot, "BrokerRoutingID", BrokerRoutingID)              ' BrokerRoutingID
        XMLUtil.SaveAttribute(objRoot, "ClearingOptionalData", ClearingOptionalData)              ' ClearingOptionalData
        XMLUtil.SaveAttribute(objRoot, "MultiLegPositionEffects", MultiLegPositionEffects)              ' MultiLegPositionEffects
        XMLUtil.SaveAttribute(objRoot, "MultilegCoveredOrUncovered", MultilegCoveredOrUncovered)              ' MultilegCoveredOrUncovered
        XMLUtil.SaveAttribute(objRoot, "MultilegStockClearingFirm", MultilegStockClearingFirm)              ' MultilegStockClearingFirm
        XMLUtil.SaveAttribute(objRoot, "SecondaryClOrdID", SecondaryClOrdID)              ' SecondaryClOrdID
        XMLUtil.SaveAttribute(objRoot, "AuctionContingency", AuctionContingency)              ' AuctionContingency
        XMLUtil.SaveAttribute(objRoot, "AuctionID", AuctionID)              ' AuctionID
        XMLUtil.SaveAttribute(objRoot, "OrderOrigin", OrderOrigin)              ' OrderOrigin
        XMLUtil.SaveAttribute(objRoot, "ExtendedPriceType", ExtendedPriceType)              ' ExtendedPriceType
        XMLUtil.SaveAttribute(objRoot, "PriceType", PriceType)                  ' PriceType
        XMLUtil.SaveAttribute(objRoot, "TradeInputSource", TradeInputSource)    ' TradeInputSource
        XMLUtil.SaveAttribute(objRoot, "TradeInputDevice", TradeInputDevice)    ' TradeInputDevice
        XMLUtil.SaveAttribute(objRoot, "CustOrderCapacity", CustOrderCapacity)  ' CustOrderCapacity
        XMLUtil.SaveAttribute(objRoot, "ClientInfo", ClientInfo)                ' ClientInfo
        XMLUtil.SaveAttribute(objRoot, "PostingAction", PostingAction)          ' PostingAction
        XMLUtil.SaveAttribute(objRoot, "PostOrderIndicator", PostOrderIndicator)          ' PostOrderIndicator
        XMLUtil.SaveAttribute(objRoot, "ManualOrderIndicator", ManualOrderIndicator)          ' ManualOrderIndicator
        XMLUtil.SaveAttribute(objRoot, "AccountType", AccountType)          ' AccountType
        XMLUtil.SaveAttribute(objRoot, "ExpireTime", ExpireTime)          ' ExpireTime
        XMLUtil.SaveAttribute(objRoot, "MemoField", MemoField)          ' MemoField
        ' These fields, which no version puts on the wire, are still written here, so the XML is
        ' the only output that shows them after a parse.
        XMLUtil.SaveAttribute(objRoot, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(objRoot, "SimpleSecurityID", SimpleSecurityID)
        XMLUtil.SaveAttribute(objRoot, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(objRoot, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(objRoot, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute(objRoot, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute(objRoot, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute(objRoot, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(objRoot, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(objRoot, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(objRoot, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(objRoot, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(objRoot, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(objRoot, "TrailingDelta", TrailingDelta)
        XMLUtil.SaveAttribute(objRoot, "TriggerPrice", TriggerPrice)
        XMLUtil.SaveAttribute(objRoot, "ActivationType", ActivationType)
        XMLUtil.SaveAttribute(objRoot, "ActivationValue", ActivationValue)
        XMLUtil.SaveAttribute(objRoot, "SelfMatchPreventionID", SelfMatchPreventionID)
        XMLUtil.SaveAttribute(objRoot, "OrdEntryType", OrdEntryType)
        XMLUtil.SaveAttribute(objRoot, "UserHandlingInstruction", UserHandlingInstruction)

        ' Allocations and then parties add their own XML to the root, in list order.
        For Each alloc As FIXAlloc In Allocs
            alloc.AddMessageXML(objRoot)
        Next

        For Each party As FIXParty In Parties
            party.AddMessageXML(objRoot)
        Next

        ' Each session becomes its own TradingSessions element holding one TradingSession
        ' attribute, so three sessions produce three sibling elements rather than one container.
        For Each tradingSession As String In TradingSessions
            Dim objSession As XmlNode = objDoc.CreateNode(XmlNodeType.Element, "TradingSessions", "")
            objRoot.AppendChild(objSession)
            XMLUtil.SaveAttribute(objSession, "TradingSession", tradingSession)
        Next
        ' Each clearing instruction likewise gets its own ClearingInstructions element with a
        ' single ClearingInstruction attribute.
        For Each clrInstructions As String In ClearingInstructions
            Dim objInstruction As XmlNode = objDoc.CreateNode(XmlNodeType.Element, "ClearingInstructions", "")
            objRoot.AppendChild(objInstruction)
            XMLUtil.SaveAttribute(objInstruction, "ClearingInstruction", clrInstructions)
        Next
        ' CustOrderHandlingInst is written to the root after all the child elements.
        XMLUtil.SaveAttribute(objRoot, "CustOrderHandlingInst", CustOrderHandlingInst)

        ' Only the root's OuterXml is returned, with no XML declaration, so the caller receives a
        ' single element string.
        Return objRoot.OuterXml
    End Function


End Class
