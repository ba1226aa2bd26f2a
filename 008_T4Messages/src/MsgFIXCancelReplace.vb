''' <summary>
''' Holds one order cancel/replace request as plain string fields, each tied to a numbered tag, and
''' converts it between three forms: a byte stream of tags, single parsed tag values, and an XML
''' element. The two constructors hand the message type, the Order category and, for received data,
''' a version and raw bytes to MsgFIXBase; the protected overrides below are the steps the base
''' class works through. InitMessageData resets all state, ParseTag fills fields one tag at a time
''' and rebuilds repeating groups from the order of their tags, and BuildMessageBytes picks the tag
''' set and order by MessageVersion. BuildMessageXML, by contrast, writes every field whatever the
''' version. Repeating groups (instrument legs, allocations, trading sessions, parties) live in
''' lists, and InitMessageData must create those lists before parsing or building uses them.
''' </summary>
Public Class MsgFIXCancelReplace
    Inherits MsgFIXBase

    Public Account As String        ' tag 1
    Public ClOrdID As String        ' tag 11
    Public HandlInst As String      ' tag 21
    Public ExecInst As String       ' tag 18
    Public OrderID As String        ' tag 37
    Public OrderQty As String       ' tag 38
    Public OrdType As String        ' tag 40
    Public OrigClOrdID As String    ' tag 41
    Public Price As String          ' tag 44
    Public SecurityID As String     ' tag 48
    Public Side As String           ' tag 54
    Public Symbol As String         ' tag 55
    Public SecurityExchange As String   ' Tag 207
    Public CFICode As String            ' Tag 461
    ''' <summary>
    ''' Tag 10010 carries only the number of legs. On output it is written from
    ''' InstrumentLegs.Count; on input it is ignored, and each 10004 tag starts a new leg.
    ''' </summary>
    Public InstrumentLegs As List(Of FIXInstrumentLeg) ' Tag 10010
    Public Text As String           ' tag 58
    Public TimeInForce As String    ' tag 59
    Public TransactTime As String   ' tag 60
    Public OpenClose As String      ' tag 77
    Public StopPx As String         ' tag 99
    Public SecurityDesc As String   ' tag 107
    Public ClientID As String       ' tag 109
    Public MinQty As String         ' tag 110
    Public SecurityType As String   ' tag 167
    Public CustomerOrFirm As String   ' Tag 204
    Public MaxShow As String        ' tag 210
    Public ExpireDate As String     ' tag 432
    Public OmnibusAccount As String ' tag 9701
    ''' <summary>
    ''' Written as tag 9702 in the version 1 layout and as tag 9208 in the version 2 layout.
    ''' ParseTag maps both tags into this field, so either layout reads back into the same place.
    ''' </summary>
    Public CtiCode As String        ' tag 9702
    Public FeeBilling As String     ' tag 9706
    Public GiveUpFirm As String     ' tag 9707
    Public CmtaGiveupCD As String   ' tag 9708
    Public PostExecutionAllocation As String ' tag 9710
    Public CorrelationClOrdID As String      ' tag 9717 // msg ver >= 2
    Public OrderQtyFlag As String   ' tag 9768 // msg ver >= 2
    Public OriginatorUserId As String ' tag 9139 // msg ver >= 2
    Public ClearingAccount As String  ' tag 440 // msg ver >= 2
    Public ClearingFirm As String     ' tag 439 // msg ver >= 2
    Public AccountCode As String      ' tag 9195 // msg ver >= 2
    Public CustomerAccountRefId As String ' tag 9207 // msg ver >= 2
    ''' <summary>
    ''' On output, tag 78 carries Allocs.Count and one tag 79 follows per entry. On input, 78 is
    ''' ignored and every 79 appends a new FIXAlloc, so the list length comes from how many 79 tags
    ''' arrive.
    ''' </summary>
    Public Allocs As List(Of FIXAlloc) ' tag 78,79 // Number of Allocations (78), Allocation collection
    Public ExecBroker As String ' Tag 76 // msg ver >= 6
    Public ExDestination As String ' Tag 100 // msg ver >= 6
    Public SecurityIDSource As String ' Tag 22 // msg ver >= 6
    Public MaturityMonthYear As String ' Tag 200 // msg ver >= 6
    Public PutOrCall As String ' Tag 201 // msg ver >= 6
    Public StrikePrice As String ' Tag 202 // msg ver >= 6
    Public Rule80A As String ' Tag 47 // msg ver >= 6
    Public CoveredOrUncovered As String ' Tag 203 // msg ver >= 6
    Public DiscretionInst As String ' Tag 388 // msg ver >= 6
    Public DiscretionOffset As String ' Tag 389 // msg ver >= 6
    Public ClearingOptionalData As String ' Tag 9324 // msg ver >= 6
    Public MultiLegPositionEffects As String ' Tag 9370 // msg ver >= 6
    Public MultilegCoveredOrUncovered As String ' Tag 9371 // msg ver >= 6
    Public MultilegStockClearingFirm As String ' Tag 9372 // msg ver >= 6
    Public OrderOrigin As String ' Tag 9465 // msg ver >= 6
    Public ShortSaleInidicator As String ' Tag 20101 // msg ver >= 6
    Public PriceType As String ' Tag 423 // msg ver >= 7
    Public MaxFloor As String                 ' tag 111 // msg ver >= 4
    ''' <summary>
    ''' The version 4 layout and the XML comment use tag 841, and ParseTag accepts both 341 and 841
    ''' for this field.
    ''' </summary>
    Public DiscretionMoveType As String       ' tag 341 // msg ver >= 4
    Public ManualOrderIndicator As String     ' tag 1028 // msg ver >= 1
    Public ExpireTime As String               ' tag 126 // msg ver >= 4
    Public CustOrderCapacity As String        ' tag 582 // msg ver >= 4
    Public AccountType As String              ' tag 581 // msg ver >= 4
    Public MemoField As String                ' tag 9121 // msg ver >= 3
    ''' <summary>
    ''' Tag 386 carries the count and is ignored on input. Each tag 336 appends one session string,
    ''' in arrival order.
    ''' </summary>
    Public TradingSessions As List(Of String) ' tag 336 // msg ver >= 6
    ''' <summary>
    ''' Tag 453 carries the count. Each party is a 448 (PartyID) followed by a 452 (PartyRole), and
    ''' ParseTag relies on that order to pair them.
    ''' </summary>
    Public Parties As List(Of FIXParty) ' Tag 453 // msg ver >= 5
    Public MarketSegmentID As String   ' tag 1300 // msg ver >= 4
    Public SimpleSecurityID As String  ' tag 30048 // msg ver >= 3
    Public TargetPartyIDSessionID As String ' tag 20655 // msg ver >= 3
    Public PartyIDTakeUpTradingFirm As String     ' tag 20096 // msg ver >= 3
    Public PartyIDOrderOriginationFirm As String  ' tag 20013 // msg ver >= 3
    Public PartyIDBeneficiary As String    ' tag 20032 // msg ver >= 3
    Public ApplSeqIndicator As String      ' tag 28703 // msg ver >= 3
    Public PriceValidityCheckType As String  ' tag 28710 // msg ver >= 3
    Public TradingSessionSubID As String     ' tag 625 // msg ver >= 3
    Public TradingCapacity As String         ' tag 1815 // msg ver >= 3
    Public RegulatoryText As String          ' tag 25015 // msg ver >= 3
    Public FreeText1 As String          ' tag 25007 // msg ver >= 4
    Public FreeText2 As String          ' tag 25008 // msg ver >= 4
    Public FreeText3 As String          ' tag 25009 // msg ver >= 4
    Public TrailingDelta As String          ' tag 10100 // msg ver >= 7
    Public ActivationValue As String          ' tag 10103 // msg ver >= 7
    Public SelfMatchPreventionID As String          ' tag 7928 // msg ver >= 8

    ''' <summary>
    ''' Builds an empty outgoing message. Only the type and category go to the base, so no version
    ''' or payload is supplied here.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXCancelReplace, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Used for received data. The version and raw bytes go straight to the base constructor.
    ''' BuildMessageBytes later switches on the base's MessageVersion, which decides the tag layout.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXCancelReplace, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Base state is reset before this class's own fields, so a reused instance keeps nothing
        ' from an earlier message in either layer.
        BaseInitMessageData()

        ' Every scalar field is set to an empty string rather than left as Nothing, so the
        ' builders below can pass any field to AddTag or SaveAttribute without a null check.
        Account = ""
        ClOrdID = ""
        HandlInst = ""
        ExecInst = ""
        OrderID = ""
        OrderQty = ""
        OrdType = ""
        OrigClOrdID = ""
        Price = ""
        SecurityID = ""
        Side = ""
        Symbol = ""
        SecurityExchange = ""
        CFICode = ""
        ' The list must exist before ParseTag appends legs or BuildMessageBytes reads
        ' InstrumentLegs.Count. Left as Nothing, either step would throw NullReferenceException.
        ' The same holds for Allocs, TradingSessions and Parties.
        InstrumentLegs = New List(Of FIXInstrumentLeg)()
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
        OrderQtyFlag = ""
        OriginatorUserId = ""
        ClearingAccount = ""
        ClearingFirm = ""
        AccountCode = ""
        CustomerAccountRefId = ""
        Allocs = New List(Of FIXAlloc)()
        ExecBroker = ""
        ExDestination = ""
        SecurityIDSource = ""
        MaturityMonthYear = ""
        PutOrCall = ""
        StrikePrice = ""
        Rule80A = ""
        CoveredOrUncovered = ""
        DiscretionInst = ""
        DiscretionOffset = ""
        ClearingOptionalData = ""
        MultiLegPositionEffects = ""
        MultilegCoveredOrUncovered = ""
        MultilegStockClearingFirm = ""
        OrderOrigin = ""
        ShortSaleInidicator = ""
        PriceType = ""
        ManualOrderIndicator = ""
        ExpireTime = ""
        CustOrderCapacity = ""
        AccountType = ""
        MemoField = ""
        MaxFloor = ""
        DiscretionMoveType = ""
        ' A fresh list also drops any sessions from an earlier parse. Without it, a reused object
        ' would keep appending to the old entries.
        TradingSessions = New List(Of String)()
        Parties = New List(Of FIXParty)()
        MarketSegmentID = ""
        SimpleSecurityID = ""
        TargetPartyIDSessionID = ""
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
        ActivationValue = ""
        SelfMatchPreventionID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Collects the base output first and then this message's tags, as one string that is
        ' encoded to bytes at the end.
        Dim ls As New System.Text.StringBuilder

        ' The base portion always comes first, so every version-specific tag below follows it in
        ' the output.
        ls.Append(BaseBuildMessage())
        ' Each Case is a complete, separate layout with its own tag set and order, and Visual
        ' Basic cases never fall through. A version with no Case here, such as 3 or 0, matches
        ' nothing, so the result holds only the base output. The Cases are matched by value, so
        ' their source order (2 before 1) has no effect.
        Select Case MessageVersion
            ' The version 2 layout opens with OrigClOrdID and then ClOrdID, followed by client,
            ' originator and clearing identifiers, and ends with MemoField.
            Case 2
                AddTag(ls, "41", OrigClOrdID, False) ' 41
                AddTag(ls, "11", ClOrdID, False) ' 11
                AddTag(ls, "109", ClientID, False) ' tag 109
                AddTag(ls, "9139", OriginatorUserId, False) ' 9139
                AddTag(ls, "21", HandlInst, False) ' 21
                AddTag(ls, "55", Symbol, False) ' 55
                AddTag(ls, "167", SecurityType, True) ' 167
                AddTag(ls, "54", Side, False) ' 54
                AddTag(ls, "60", TransactTime, False) ' 60
                AddTag(ls, "38", OrderQty, False) ' 38
                AddTag(ls, "210", MaxShow, True) ' tag 210
                AddTag(ls, "40", OrdType, False) ' 40
                AddTag(ls, "44", Price, True) ' 44
                AddTag(ls, "99", StopPx, True) '99
                AddTag(ls, "59", TimeInForce, True) '59
                AddTag(ls, "440", ClearingAccount, True) '440
                AddTag(ls, "439", ClearingFirm, True) '439
                AddTag(ls, "9195", AccountCode, True) '9195
                ' This layout writes CtiCode under tag 9208, not the 9702 used by version 1.
                ' ParseTag's combined 9702/9208 case reads it back into CtiCode.
                AddTag(ls, "9208", CtiCode, True) '9208
                AddTag(ls, "9207", CustomerAccountRefId, True) '9207
                AddTag(ls, "9121", MemoField, True) ' 9121 // msg ver >= 3
            ' The version 1 layout lists tags mostly in ascending number order and is the only
            ' layout that writes the allocation group and SelfMatchPreventionID.
            Case 1
                AddTag(ls, "1", Account, False) ' 1
                AddTag(ls, "11", ClOrdID, False) ' 11
                AddTag(ls, "21", HandlInst, False) ' 21
                AddTag(ls, "37", OrderID, False) ' 37
                AddTag(ls, "38", OrderQty, False) ' 38
                AddTag(ls, "40", OrdType, False) ' 40
                AddTag(ls, "41", OrigClOrdID, False) ' 41
                AddTag(ls, "44", Price, True) ' 44
                AddTag(ls, "48", SecurityID, True) ' 48
                AddTag(ls, "54", Side, False) ' 54
                AddTag(ls, "55", Symbol, False) ' 55
                AddTag(ls, "58", Text, True) ' 58
                AddTag(ls, "59", TimeInForce, True) ' 59
                AddTag(ls, "60", TransactTime, False) ' 60
                AddTag(ls, "77", OpenClose, True) ' 77
                AddTag(ls, "99", StopPx, True) ' 99
                AddTag(ls, "107", SecurityDesc, False) '107
                AddTag(ls, "110", MinQty, True) ' 110
                AddTag(ls, "167", SecurityType, False) ' 167
                AddTag(ls, "204", CustomerOrFirm, False) '204 
                AddTag(ls, "210", MaxShow, True) ' 210
                AddTag(ls, "432", ExpireDate, True) ' 432
                ' Tag 9702 carries CtiCode in this layout; compare 9208 in the version 2 layout.
                AddTag(ls, "9702", CtiCode, False) ' 9702
                AddTag(ls, "9706", FeeBilling, True) ' 9706
                AddTag(ls, "9707", GiveUpFirm, True) ' 9707
                AddTag(ls, "9708", CmtaGiveupCD, True) ' 9708
                AddTag(ls, "9710", PostExecutionAllocation, True) ' 9710
                AddTag(ls, "9717", CorrelationClOrdID, False) ' 9717 // msg ver >= 2
                AddTag(ls, "9768", OrderQtyFlag, True) '9768 // msg ver >= 2
                AddTag(ls, "1028", ManualOrderIndicator, False) ' 1028 // msg ver >= 1
                ' The group is written only when at least one allocation exists. With an empty
                ' Allocs list, neither tag 78 nor any tag 79 appears.
                If (Allocs.Count > 0) Then
                    ' The count is written as text. For example, two allocations give tag 78 with
                    ' value "2", followed by two tag 79 entries.
                    AddTag(ls, "78", CStr(Allocs.Count), False) ' 78 
                    For Each lAlloc As FIXAlloc In Allocs
                        ' Each allocation contributes only its AllocAccount here, and ParseTag
                        ' rebuilds each entry from exactly this one tag.
                        AddTag(ls, "79", lAlloc.AllocAccount, False) ' 79
                    Next
                End If
                AddTag(ls, "7928", SelfMatchPreventionID, True) ' 7928 // msg ver >= 8
            ' The version 4 layout is the one that writes the instrument-leg group, ExecInst,
            ' MaxFloor and CFICode.
            Case 4
                AddTag(ls, "37", OrderID, True) ' 37
                AddTag(ls, "41", OrigClOrdID, False) ' 41
                AddTag(ls, "11", ClOrdID, False) ' 11
                AddTag(ls, "21", HandlInst, False) ' 21
                AddTag(ls, "18", ExecInst, True) ' 18
                AddTag(ls, "111", MaxFloor, True) ' 111 // msg ver >= 4
                AddTag(ls, "55", Symbol, False) ' 55
                AddTag(ls, "461", CFICode, False) ' 461
                ' Unlike the allocation and party groups, the leg count is written even when the
                ' list is empty, giving "0" with no leg tags after it.
                AddTag(ls, "10010", CStr(InstrumentLegs.Count), False) ' 10010
                For Each lLeg As FIXInstrumentLeg In InstrumentLegs
                    ' Tag 10004 must be the first tag of each leg, because ParseTag opens a new
                    ' leg only when it sees 10004. The three tags after it go to that newest leg.
                    AddTag(ls, "10004", lLeg.PromptType, False) ' 10004
                    AddTag(ls, "10000", lLeg.MaturityRollingPrompt, True) ' 10000
                    AddTag(ls, "541", lLeg.MaturityDate, True) ' 541
                    AddTag(ls, "10001", lLeg.MaturityAveragePrompt, True) ' 10001
                Next
                AddTag(ls, "202", StrikePrice, True) ' 202
                AddTag(ls, "54", Side, False) ' 54
                AddTag(ls, "60", TransactTime, True) ' 60
                AddTag(ls, "38", OrderQty, False) ' 38
                AddTag(ls, "40", OrdType, False) ' 40
                AddTag(ls, "44", Price, True) ' 44
                AddTag(ls, "59", TimeInForce, True) '59
                AddTag(ls, "58", Text, True) '58
                AddTag(ls, "389", DiscretionOffset, True) '389 
                ' DiscretionMoveType is written under tag 841 here, and ParseTag accepts 841 as
                ' well as 341 for it.
                AddTag(ls, "841", DiscretionMoveType, True) '841 // msg ver >= 4
            ' The version 5 layout is the only one that writes the parties group, ExpireTime,
            ' AccountType and CustOrderCapacity.
            Case 5
                AddTag(ls, "41", OrigClOrdID, False) ' 41
                AddTag(ls, "11", ClOrdID, False) ' 11
                ' The group is skipped entirely when there are no parties, so no 453 count of zero
                ' is ever written.
                If (Parties.Count > 0) Then
                    AddTag(ls, "453", CStr(Parties.Count), False) ' 453
                    For Each party As FIXParty In Parties
                        ' PartyID (448) is written before PartyRole (452) for each party. ParseTag
                        ' creates a party on 448 and sets the role of the last one on 452, so
                        ' reversing this order would shift every role onto the wrong party.
                        AddTag(ls, "448", party.PartyID, False) ' 448
                        AddTag(ls, "452", party.PartyRole, False) ' 452
                    Next
                End If
                AddTag(ls, "55", Symbol, False) ' 55
                AddTag(ls, "54", Side, False) ' 54
                AddTag(ls, "60", TransactTime, False) ' 60
                AddTag(ls, "38", OrderQty, False) ' 38
                AddTag(ls, "40", OrdType, False) ' 40
                AddTag(ls, "44", Price, False) ' 44
                AddTag(ls, "99", StopPx, True) ' 99
                AddTag(ls, "59", TimeInForce, False) ' 59
                AddTag(ls, "126", ExpireTime, True) ' 126
                AddTag(ls, "581", AccountType, True) ' 581
                AddTag(ls, "582", CustOrderCapacity, True) 'TAG_582   0-Customer Simple
            ' The version 6 layout carries option fields (maturity, put/call, strike, covered),
            ' discretion settings, trading sessions and the 93xx clearing tags.
            Case 6
                AddTag(ls, "11", ClOrdID, False) ' 11
                AddTag(ls, "41", OrigClOrdID, False) ' 41
                AddTag(ls, "109", ClientID, True) ' 109
                AddTag(ls, "76", ExecBroker, False) '76
                AddTag(ls, "21", HandlInst, False) '21 
                AddTag(ls, "100", ExDestination, True) '100
                AddTag(ls, "55", Symbol, False) ' 55
                AddTag(ls, "48", SecurityID, True) ' 48
                AddTag(ls, "22", SecurityIDSource, True) ' 22 
                AddTag(ls, "167", SecurityType, False) '167 
                AddTag(ls, "200", MaturityMonthYear, True) '200 
                AddTag(ls, "201", PutOrCall, True) '201 
                AddTag(ls, "202", StrikePrice, True) ' 202
                AddTag(ls, "54", Side, False) ' 54
                AddTag(ls, "38", OrderQty, False) ' 38
                AddTag(ls, "18", ExecInst, True) ' 18
                AddTag(ls, "110", MinQty, True) ' 110
                AddTag(ls, "1", Account, True) ' 1
                AddTag(ls, "40", OrdType, False) ' 40
                AddTag(ls, "44", Price, True) ' 44
                AddTag(ls, "99", StopPx, True) '99
                AddTag(ls, "59", TimeInForce, True) '59
                AddTag(ls, "60", TransactTime, False) ' 60
                AddTag(ls, "47", Rule80A, True) '47
                AddTag(ls, "77", OpenClose, True) ' 77
                AddTag(ls, "203", CoveredOrUncovered, True) '203 
                AddTag(ls, "204", CustomerOrFirm, True) '204
                ' The session count is written even when TradingSessions is empty (value "0"), and
                ' one tag 336 follows per session in list order.
                AddTag(ls, "386", CStr(TradingSessions.Count), False) '386 
                For Each lSession As String In TradingSessions
                    AddTag(ls, "336", lSession, False) '336
                Next
                AddTag(ls, "388", DiscretionInst, True) '388 
                AddTag(ls, "389", DiscretionOffset, True) '389 
                AddTag(ls, "439", ClearingFirm, True) ' 439 // msg ver >= 6
                AddTag(ls, "440", ClearingAccount, True) ' 440 // msg ver >= 6
                AddTag(ls, "9324", ClearingOptionalData, True) ' 9324 // msg ver >= 6
                AddTag(ls, "9370", MultiLegPositionEffects, True) ' 9370 // msg ver >= 6
                AddTag(ls, "9371", MultilegCoveredOrUncovered, True) ' 9371 // msg ver >= 6
                AddTag(ls, "9372", MultilegStockClearingFirm, True) ' 9372 // msg ver >= 6
                AddTag(ls, "9465", OrderOrigin, True) ' 9465 // msg ver >= 6
                AddTag(ls, "20101", ShortSaleInidicator, True) ' 20101 // msg ver >= 6
            ' The version 7 layout writes no Symbol and identifies the instrument by
            ' SecurityIDSource (22) and SecurityID (48) instead. It is also the only layout that
            ' writes PriceType.
            Case 7
                AddTag(ls, "11", ClOrdID, False) ' 11
                AddTag(ls, "41", OrigClOrdID, True) ' 41
                AddTag(ls, "37", OrderID, True) ' 37
                AddTag(ls, "60", TransactTime, False) ' 60
                AddTag(ls, "423", PriceType, True) ' 423
                AddTag(ls, "44", Price, True) '44
                AddTag(ls, "99", StopPx, True) ' 99
                AddTag(ls, "432", ExpireDate, True) ' 432
                AddTag(ls, "38", OrderQty, True) '38
                AddTag(ls, "22", SecurityIDSource, False) '22 
                AddTag(ls, "48", SecurityID, False) '48
                AddTag(ls, "54", Side, False) ' 54
                AddTag(ls, "40", OrdType, False) ' 40
            ' The version 8 layout is the only one that writes SecurityExchange (207),
            ' TrailingDelta (10100) and ActivationValue (10103).
            Case 8
                AddTag(ls, "1", Account, False) '1
                AddTag(ls, "11", ClOrdID, False) '11 
                AddTag(ls, "41", OrigClOrdID, False) ' 41
                AddTag(ls, "37", OrderID, True) ' 37
                AddTag(ls, "48", SecurityID, False) ' 48
                AddTag(ls, "55", Symbol, False) ' 55
                AddTag(ls, "207", SecurityExchange, False) ' Tag 207
                AddTag(ls, "107", SecurityDesc, True) ' 107
                AddTag(ls, "54", Side, False) ' 54
                AddTag(ls, "38", OrderQty, False) ' 38
                AddTag(ls, "110", MinQty, True) ' 110
                AddTag(ls, "210", MaxShow, True) ' 210
                AddTag(ls, "40", OrdType, False) ' 40
                AddTag(ls, "44", Price, True) ' 44
                AddTag(ls, "99", StopPx, True) '99
                AddTag(ls, "201", PutOrCall, True) ' 201
                AddTag(ls, "202", StrikePrice, True) ' 202
                AddTag(ls, "200", MaturityMonthYear, True) ' 200
                AddTag(ls, "59", TimeInForce, False) ' 59
                AddTag(ls, "432", ExpireDate, True) ' 432
                AddTag(ls, "167", SecurityType, False) ' 167
                AddTag(ls, "21", HandlInst, False) '21
                AddTag(ls, "58", Text, True) ' 58
                AddTag(ls, "60", TransactTime, False) ' 60
                AddTag(ls, "77", OpenClose, True) ' 77
                AddTag(ls, "204", CustomerOrFirm, True) '204
                AddTag(ls, "1028", ManualOrderIndicator, True) ' 1028 // msg ver >= 1
                AddTag(ls, "10100", TrailingDelta, True) ' 10100 
                AddTag(ls, "10103", ActivationValue, True) ' 10103 
        End Select

        ' ASCII encoding gives one byte per character. Any character outside ASCII in a field
        ' value is replaced by '?', so such text does not survive the round trip.
        Return System.Text.Encoding.ASCII.GetBytes(ls.ToString())
    End Function

    ''' <summary>
    ''' Called with one tag number and its text value at a time. A recognized tag sets its field or
    ''' extends a repeating group and returns True; an unknown tag returns False. Fields are
    ''' accepted whatever the message version. A scalar tag that appears twice keeps the later
    ''' value, while group tags depend on arrival order.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 1
                Account = psValue
            Case 11
                ClOrdID = psValue
            Case 21
                HandlInst = psValue
            Case 18
                ExecInst = psValue
            Case 37
                OrderID = psValue
            Case 38
                OrderQty = psValue
            Case 40
                OrdType = psValue
            Case 41
                OrigClOrdID = psValue
            Case 44
                Price = psValue
            Case 48
                SecurityID = psValue
            Case 54
                Side = psValue
            Case 55
                Symbol = psValue
            Case 207
                SecurityExchange = psValue ' Tag 207
            Case 461
                CFICode = psValue ' Tag 461
            ' Count tags (10010, 78, 386 and 453) are accepted but not stored. The list lengths
            ' come only from how many member tags arrive.
            Case 10010
                ' Ignore ' Tag 10010
            Case 10004
                ' Each 10004 starts a new leg. For example, the sequence 10004, 10000, 10004, 541
                ' yields two legs: the first with PromptType and MaturityRollingPrompt, the second
                ' with PromptType and MaturityDate.
                InstrumentLegs.Add(New FIXInstrumentLeg())
                InstrumentLegs(InstrumentLegs.Count - 1).PromptType = psValue '10004
            Case 10000
                ' Writes into the most recently opened leg. If no 10004 has arrived yet, the index
                ' Count - 1 is -1 and the list indexer throws ArgumentOutOfRangeException; the
                ' same holds for 541, 10001 and 452.
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue '10000
            Case 541
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityDate = psValue '541
            Case 10001
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue '10001
            Case 58
                Text = psValue
            Case 59
                TimeInForce = psValue
            Case 60
                TransactTime = psValue
            Case 77
                OpenClose = psValue
            Case 99
                StopPx = psValue
            Case 107
                SecurityDesc = psValue
            Case 109
                ClientID = psValue
            Case 110
                MinQty = psValue
            Case 167
                SecurityType = psValue
            Case 204
                CustomerOrFirm = psValue
            Case 210
                MaxShow = psValue
            Case 432
                ExpireDate = psValue
            Case 9701
                OmnibusAccount = psValue '9701
            ' Both tag numbers land in CtiCode, which lets the version 1 (9702) and version 2
            ' (9208) layouts parse into the same field.
            Case 9702, 9208
                CtiCode = psValue '9702
            Case 9706
                FeeBilling = psValue '9706
            Case 9707
                GiveUpFirm = psValue '9707
            Case 9708
                CmtaGiveupCD = psValue '9708
            Case 9710
                PostExecutionAllocation = psValue '9710
            Case 9717
                CorrelationClOrdID = psValue '9717
            Case 9768
                OrderQtyFlag = psValue '9768
            Case 9139
                OriginatorUserId = psValue ' 9139 
            Case 440
                ClearingAccount = psValue ' 440 
            Case 439
                ClearingFirm = psValue ' 439 
            Case 9195
                AccountCode = psValue ' 9195 
            Case 9207
                CustomerAccountRefId = psValue ' 9207 
            Case 78
                ' Ignore
            Case 79
                ' Every 79 appends one allocation, so two 79 tags give Allocs.Count = 2 whatever
                ' value tag 78 carried.
                Allocs.Add(New FIXAlloc())
                Allocs(Allocs.Count - 1).AllocAccount = psValue
            Case 76
                ExecBroker = psValue '76
            Case 100
                ExDestination = psValue '100
            Case 22
                SecurityIDSource = psValue '22 
            Case 200
                MaturityMonthYear = psValue '200 
            Case 201
                PutOrCall = psValue '201 
            Case 202
                StrikePrice = psValue ' 202
            Case 47
                Rule80A = psValue ' 47
            Case 203
                CoveredOrUncovered = psValue '203 
            Case 386
                ' Ignore ' 386
            Case 336
                ' Sessions are kept in arrival order, and duplicates are kept as separate entries.
                TradingSessions.Add(psValue)
            Case 388
                DiscretionInst = psValue ' 388 
            Case 389
                DiscretionOffset = psValue ' 389 
            Case 9324
                ClearingOptionalData = psValue ' 9324 // msg ver >= 6
            Case 9370
                MultiLegPositionEffects = psValue ' 9370 // msg ver >= 6
            Case 9371
                MultilegCoveredOrUncovered = psValue ' 9371 // msg ver >= 6
            Case 9372
                MultilegStockClearingFirm = psValue ' 9372 // msg ver >= 6
            Case 9465
                OrderOrigin = psValue ' 9465 // msg ver >= 6
            Case 20101
                ShortSaleInidicator = psValue ' 20101 // msg ver >= 6
            Case 1028
                ManualOrderIndicator = psValue ' 1028 // msg ver >= 1
            Case 453
                ' Ignore ' 453
            Case 448
                ' Tag 448 opens a new party entry. Tag 452 fills in the role of the most recently
                ' opened party.
                Parties.Add(New FIXParty())
                Parties(Parties.Count - 1).PartyID = psValue '448
            Case 452
                Parties(Parties.Count - 1).PartyRole = psValue '452
            Case 423
                PriceType = psValue '423
            Case 126
                ExpireTime = psValue ' 126
            Case 581
                AccountType = psValue ' 581
            Case 582
                CustOrderCapacity = psValue ' 582
            Case 9121
                MemoField = psValue ' 9121
            Case 111
                MaxFloor = psValue ' 111 // msg ver >= 4
            ' Both 341 and 841 map to DiscretionMoveType, matching the 841 that the version 4
            ' layout writes.
            Case 341, 841
                DiscretionMoveType = psValue ' 341 // msg ver >= 4
            Case 1300
                MarketSegmentID = psValue   ' tag 1300 // msg ver >= 3
            Case 30048
                SimpleSecurityID = psValue  ' tag 30048 // msg ver >= 3
            Case 20655
                TargetPartyIDSessionID = psValue ' tag 20655 // msg ver >= 3
            Case 20096
                PartyIDTakeUpTradingFirm = psValue     ' tag 20096 // msg ver >= 3
            Case 20013
                PartyIDOrderOriginationFirm = psValue  ' tag 20013 // msg ver >= 3
            Case 20032
                PartyIDBeneficiary = psValue    ' tag 20032 // msg ver >= 3
            Case 28703
                ApplSeqIndicator = psValue      ' tag 28703 // msg ver >= 3
            Case 28710
                PriceValidityCheckType = psValue  ' tag 28710 // msg ver >= 3
            Case 625
                TradingSessionSubID = psValue     ' tag 625 // msg ver >= 3
            Case 1815
                TradingCapacity = psValue         ' tag 1815 // msg ver >= 3
            Case 25015
                RegulatoryText = psValue          ' tag 25015 // msg ver >= 3
            Case 25007
                FreeText1 = psValue          ' tag 25007 // msg ver >= 4
            Case 25008
                FreeText2 = psValue          ' tag 25008 // msg ver >= 4
            Case 25009
                FreeText3 = psValue          ' tag 25009 // msg ver >= 4
            Case 10100
                TrailingDelta = psValue          ' tag 10100 // msg ver >= 7
            Case 10103
                ActivationValue = psValue          ' tag 10103 // msg ver >= 7
            Case 7928
                SelfMatchPreventionID = psValue          ' tag 7928 // msg ver >= 8
            ' Unknown tags are not stored. Returning False leaves it to the base class to decide
            ' how to treat them.
            Case Else
                Return False
        End Select
        ' Reached by every matched case, including the count tags that are deliberately ignored,
        ' so those still count as recognized.
        Return True
    End Function

    ''' <summary>
    ''' Builds an XML element named after the message type. It carries base attributes, one
    ''' attribute per scalar field and child content for each repeating group, and unlike
    ''' BuildMessageBytes it does not depend on MessageVersion.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument()
        Dim oElement As System.Xml.XmlNode

        ' The root element's name is the text of the MessageType enum value, created with no
        ' namespace.
        oElement = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oDoc.AppendChild(oElement)

        ' ------------ Set Message Attribute
        SaveBaseAttributes(oElement)
        ' Every scalar field is saved whatever the version, so a field that is empty or unused by
        ' the current layout still reaches SaveAttribute with its empty string.
        XMLUtil.SaveAttribute(oElement, "Account", Account, False)
        XMLUtil.SaveAttribute(oElement, "OrigClOrdID", OrigClOrdID, False)
        XMLUtil.SaveAttribute(oElement, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(oElement, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(oElement, "HandlInst", HandlInst, False)
        XMLUtil.SaveAttribute(oElement, "ExecInst", ExecInst, False)
        XMLUtil.SaveAttribute(oElement, "OrderQty", OrderQty, False)
        XMLUtil.SaveAttribute(oElement, "OrdType", OrdType, False)
        XMLUtil.SaveAttribute(oElement, "PriceType", PriceType, False)
        XMLUtil.SaveAttribute(oElement, "Price", Price, False)
        XMLUtil.SaveAttribute(oElement, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(oElement, "Side", Side, False)
        XMLUtil.SaveAttribute(oElement, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(oElement, "SecurityExchange", SecurityExchange, False) ' Tag 207
        XMLUtil.SaveAttribute(oElement, "CFICode", CFICode, False) ' Tag 461
        ' Each leg writes itself into the root element through its own AddMessageXML, between the
        ' CFICode and Text attributes.
        For Each lLeg As FIXInstrumentLeg In InstrumentLegs
            lLeg.AddMessageXML(oElement)
        Next
        XMLUtil.SaveAttribute(oElement, "Text", Text, False)
        XMLUtil.SaveAttribute(oElement, "TimeInForce", TimeInForce, False)
        XMLUtil.SaveAttribute(oElement, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(oElement, "OpenClose", OpenClose, False)
        XMLUtil.SaveAttribute(oElement, "StopPx", StopPx, False)
        XMLUtil.SaveAttribute(oElement, "SecurityDesc", SecurityDesc, False)
        XMLUtil.SaveAttribute(oElement, "ClientID", ClientID, False)
        XMLUtil.SaveAttribute(oElement, "MinQty", MinQty, False)
        XMLUtil.SaveAttribute(oElement, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(oElement, "CustomerOrFirm", CustomerOrFirm, False)
        XMLUtil.SaveAttribute(oElement, "MaxShow", MaxShow, False)
        XMLUtil.SaveAttribute(oElement, "MaxFloor", MaxFloor, False)
        XMLUtil.SaveAttribute(oElement, "ExpireDate", ExpireDate, False)
        XMLUtil.SaveAttribute(oElement, "OmnibusAccount", OmnibusAccount, False)
        XMLUtil.SaveAttribute(oElement, "CtiCode", CtiCode, False)
        XMLUtil.SaveAttribute(oElement, "FeeBilling", FeeBilling, False)
        XMLUtil.SaveAttribute(oElement, "GiveUpFirm", GiveUpFirm, False)
        XMLUtil.SaveAttribute(oElement, "CmtaGiveupCD", CmtaGiveupCD, False)
        XMLUtil.SaveAttribute(oElement, "PostExecutionAllocation", PostExecutionAllocation, False)
        XMLUtil.SaveAttribute(oElement, "CorrelationClOrdID", CorrelationClOrdID, False)
        XMLUtil.SaveAttribute(oElement, "OrderQtyFlag", OrderQtyFlag, False)
        XMLUtil.SaveAttribute(oElement, "OriginatorUserId", OriginatorUserId, False) ' 9139 
        XMLUtil.SaveAttribute(oElement, "ClearingAccount", ClearingAccount, False) ' 440 
        XMLUtil.SaveAttribute(oElement, "ClearingFirm", ClearingFirm, False) ' 439 
        XMLUtil.SaveAttribute(oElement, "AccountCode", AccountCode, False) ' 9195 
        XMLUtil.SaveAttribute(oElement, "CustomerAccountRefId", CustomerAccountRefId, False) ' 9207 
        XMLUtil.SaveAttribute(oElement, "ExecBroker", ExecBroker, False) ' tag 76 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "ExDestination", ExDestination, False) ' tag 100 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "SecurityIDSource", SecurityIDSource, False) ' tag 22 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "MaturityMonthYear", MaturityMonthYear, False) ' tag 200 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "PutOrCall", PutOrCall, False) ' tag 201 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "StrikePrice", StrikePrice, False) ' tag 202 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "Rule80A", Rule80A, False) ' tag 47 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "CoveredOrUncovered", CoveredOrUncovered, False) ' tag 203 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "DiscretionInst", DiscretionInst, False) ' tag 388 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "DiscretionOffset", DiscretionOffset, False) ' tag 389 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "DiscretionMoveType", DiscretionMoveType, False) ' 841 // msg ver >= 4
        XMLUtil.SaveAttribute(oElement, "ClearingOptionalData", ClearingOptionalData, False) ' tag 9324 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "MultiLegPositionEffects", MultiLegPositionEffects, False) ' tag 9370 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "MultilegCoveredOrUncovered", MultilegCoveredOrUncovered, False) ' tag 9371 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "MultilegStockClearingFirm", MultilegStockClearingFirm, False) ' tag 9372 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "OrderOrigin", OrderOrigin, False) ' tag 9465 // msg ver >= 6
        XMLUtil.SaveAttribute(oElement, "ShortSaleInidicator", ShortSaleInidicator, False) ' tag 20101 // msg ver >= 6

        XMLUtil.SaveAttribute(oElement, "ManualOrderIndicator", ManualOrderIndicator, False) ' 1028 // msg ver >= 1
        XMLUtil.SaveAttribute(oElement, "ExpireTime", ExpireTime, False) ' 126 // msg ver >= 4
        XMLUtil.SaveAttribute(oElement, "CustOrderCapacity", CustOrderCapacity, False) ' 582 // msg ver >= 4
        XMLUtil.SaveAttribute(oElement, "AccountType", AccountType, False) ' 581 // msg ver >= 4
        XMLUtil.SaveAttribute(oElement, "MemoField", MemoField, False)  ' 9121 // msg ver >= 3

        XMLUtil.SaveAttribute(oElement, "MarketSegmentID", MarketSegmentID, False)   ' tag 1300 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "SimpleSecurityID", SimpleSecurityID, False)  ' tag 30048 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "TargetPartyIDSessionID", TargetPartyIDSessionID, False) ' tag 20655 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm, False)     ' tag 20096 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm, False)  ' tag 20013 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "PartyIDBeneficiary", PartyIDBeneficiary, False)    ' tag 20032 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "ApplSeqIndicator", ApplSeqIndicator, False)      ' tag 28703 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "PriceValidityCheckType", PriceValidityCheckType, False)  ' tag 28710 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "TradingSessionSubID", TradingSessionSubID, False)     ' tag 625 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "TradingCapacity", TradingCapacity, False)         ' tag 1815 // msg ver >= 3

        XMLUtil.SaveAttribute(oElement, "RegulatoryText", RegulatoryText, False)          ' tag 25015 // msg ver >= 3
        XMLUtil.SaveAttribute(oElement, "FreeText1", FreeText1, False)          ' tag 25007 // msg ver >= 4
        XMLUtil.SaveAttribute(oElement, "FreeText2", FreeText2, False)          ' tag 25008 // msg ver >= 4
        XMLUtil.SaveAttribute(oElement, "FreeText3", FreeText3, False)          ' tag 25009 // msg ver >= 4
        XMLUtil.SaveAttribute(oElement, "TrailingDelta", TrailingDelta, False)          ' tag 10100 // msg ver >= 7
        XMLUtil.SaveAttribute(oElement, "ActivationValue", ActivationValue, False)          ' tag 10103 // msg ver >= 7
        XMLUtil.SaveAttribute(oElement, "SelfMatchPreventionID", SelfMatchPreventionID, False) ' tag 7928 // msg ver >= 8

        ' ------------ Add repeating group elements
        For Each lAlloc As FIXAlloc In Allocs
            ' Allocation entries follow all scalar attributes and are written in list order.
            lAlloc.AddMessageXML(oElement)
        Next
        For Each lSession As String In TradingSessions
            Dim oTradingSession As System.Xml.XmlNode
            ' Each session becomes its own TradingSession child element, holding the session text
            ' in an attribute of the same name.
            oTradingSession = oDoc.CreateNode(Xml.XmlNodeType.Element, "TradingSession", "")
            oElement.AppendChild(oTradingSession)
            XMLUtil.SaveAttribute(oTradingSession, "TradingSession", lSession)
        Next
        ' Parties come last, in list order, and each one writes itself through its own
        ' AddMessageXML.
        For Each party As FIXParty In Parties
            party.AddMessageXML(oElement)
        Next

        ' Returns only the root element's markup. The XmlDocument itself is discarded, and no XML
        ' declaration is included.
        Return oElement.OuterXml
    End Function

End Class
