Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml

''' <summary>
''' This auto-generated class represents the ETI TradeNotification message 
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETITradeNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Trade notification message with two wire layouts, selected by MessageVersion. It is
    ''' marked not CLS-compliant because it exposes UInt32 and UInt64 fields. Use this
    ''' constructor to build an outgoing message. Every field is a nullable type, an array or a
    ''' String, so each starts as Nothing until assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETITradeNotification, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Takes the version and raw payload of a received message. Only MessageVersion 1 and 2
    ''' have layouts below, so a payload under any other version decodes no fields.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETITradeNotification, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initializes all the message fields of the message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base fields are reset first, then every field of this class is set back to
        ' Nothing. A reused instance therefore carries no value from an earlier message. For
        ' the nullable numeric types, Nothing means no value, not zero. A field added to this
        ' class must also be reset here.
        MyBase.InitMessageData()
        SecurityID = Nothing
        RelatedSecurityID = Nothing
        Price = Nothing
        LastPx = Nothing
        SideLastPx = Nothing
        TransactTime = Nothing
        OrderID = Nothing
        ClOrdID = Nothing
        TradeID = Nothing
        OrigTradeID = Nothing
        RootPartyIDExecutingUnit = Nothing
        RootPartyIDSessionID = Nothing
        RootPartyIDExecutingTrader = Nothing
        RootPartyIDClearingUnit = Nothing
        CumQty = Nothing
        LeavesQty = Nothing
        MarketSegmentID = Nothing
        RelatedSymbol = Nothing
        LastQty = Nothing
        SideLastQty = Nothing
        SideTradeID = Nothing
        MatchDate = Nothing
        TrdMatchID = Nothing
        StrategyLinkID = Nothing
        TotNumTradeReports = Nothing
        MultiLegReportingType = Nothing
        TradeReportType = Nothing
        TransferReason = Nothing
        RootPartyIDBeneficiary = Nothing
        RootPartyIDTakeUpTradingFirm = Nothing
        RootPartyIDOrderOriginationFirm = Nothing
        ' AggressorSide is on the wire only in version 1.
        AggressorSide = Nothing
        MatchType = Nothing
        MatchSubType = Nothing
        Side = Nothing
        AggressorIndicator = Nothing
        TradingCapacity = Nothing
        Account = Nothing
        PositionEffect = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        OrderCategory = Nothing
        OrdType = Nothing
        RelatedProductComplex = Nothing
        OrderSide = Nothing
        RootPartyClearingOrganization = Nothing
        RootPartyExecutingFirm = Nothing
        RootPartyExecutingTrader = Nothing
        RootPartyClearingFirm = Nothing
        ' ClearingTradePrice, ClearingTradeQty and CustOrderHandlingInst are on the wire only
        ' in version 2.
        ClearingTradePrice = Nothing
        ClearingTradeQty = Nothing
        CustOrderHandlingInst = Nothing
    End Sub

    ''' <summary>
    ''' Builds the message payload
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        ' UTF-8 governs the characters and strings this writer emits through its own Write
        ' overloads. The fixed widths passed to ETIWriteString are what keep the layout
        ' constant.
        Dim bw As New BinaryWriter(oMS, Encoding.UTF8)

        ' A MessageVersion other than 1 or 2 matches no case. Nothing is written and an empty
        ' array is returned, with no error raised.
        Select Case MessageVersion

            ' Version 1 layout. ClearingTradePrice, ClearingTradeQty and CustOrderHandlingInst
            ' are not written here even when set, and AggressorSide is written only in this
            ' version. In the string block after TransferReason, the fixed widths add up to 9
            ' + 5 + 3 = 17 characters here, against 9 + 5 + 7 + 1 = 22 in version 2.
            Case 1
                ' The header goes first in both versions. ParseMessageBytes must read it with
                ' ReadRBCHeader before any field, or every field offset is wrong.
                WriteRBCHeader(bw)
                ' write SecurityID
                ETIWriteInt64(bw, SecurityID)
                ' write RelatedSecurityID
                ETIWriteInt64(bw, RelatedSecurityID)
                ' write Price
                ETIWritePriceType(bw, Price)
                ' write LastPx
                ETIWritePriceType(bw, LastPx)
                ' write SideLastPx
                ETIWritePriceType(bw, SideLastPx)
                ' write TransactTime
                ETIWriteUTCTimestamp(bw, TransactTime)
                ' write OrderID
                ETIWriteUInt64(bw, OrderID)
                ' write ClOrdID
                ETIWriteUInt64(bw, ClOrdID)
                ' write TradeID
                ETIWriteUInt32(bw, TradeID)
                ' write OrigTradeID
                ETIWriteUInt32(bw, OrigTradeID)
                ' write RootPartyIDExecutingUnit
                ETIWriteUInt32(bw, RootPartyIDExecutingUnit)
                ' write RootPartyIDSessionID
                ETIWriteUInt32(bw, RootPartyIDSessionID)
                ' write RootPartyIDExecutingTrader
                ETIWriteUInt32(bw, RootPartyIDExecutingTrader)
                ' write RootPartyIDClearingUnit
                ETIWriteUInt32(bw, RootPartyIDClearingUnit)
                ' write CumQty
                ETIWriteQty(bw, CumQty)
                ' write LeavesQty
                ETIWriteQty(bw, LeavesQty)
                ' write MarketSegmentID
                ETIWriteInt32(bw, MarketSegmentID)
                ' write RelatedSymbol
                ETIWriteInt32(bw, RelatedSymbol)
                ' write LastQty
                ETIWriteQty(bw, LastQty)
                ' write SideLastQty
                ETIWriteQty(bw, SideLastQty)
                ' write SideTradeID
                ETIWriteUInt32(bw, SideTradeID)
                ' write MatchDate
                ETIWriteLocalMktDate(bw, MatchDate)
                ' write TrdMatchID
                ETIWriteUInt32(bw, TrdMatchID)
                ' write StrategyLinkID
                ETIWriteUInt32(bw, StrategyLinkID)
                ' write TotNumTradeReports
                ETIWriteInt32(bw, TotNumTradeReports)
                ' write MultiLegReportingType
                ETIWriteUInt8(bw, MultiLegReportingType)
                ' write TradeReportType
                ETIWriteUInt8(bw, TradeReportType)
                ' write TransferReason
                ETIWriteUInt8(bw, TransferReason)
                ' write RootPartyIDBeneficiary
                ETIWriteString(bw, RootPartyIDBeneficiary, 9)
                ' write RootPartyIDTakeUpTradingFirm
                ETIWriteString(bw, RootPartyIDTakeUpTradingFirm, 5)
                ' write RootPartyIDOrderOriginationFirm
                ETIWriteString(bw, RootPartyIDOrderOriginationFirm, 3)
                ' write AggressorSide
                ETIWriteUInt8(bw, AggressorSide)
                ' write MatchType
                ETIWriteUInt8(bw, MatchType)
                ' write MatchSubType
                ETIWriteUInt8(bw, MatchSubType)
                ' write Side
                ETIWriteUInt8(bw, Side)
                ' write AggressorIndicator
                ETIWriteUInt8(bw, AggressorIndicator)
                ' write TradingCapacity
                ETIWriteUInt8(bw, TradingCapacity)
                ' write Account
                ETIWriteString(bw, Account, 2)
                ' write PositionEffect
                ETIWriteChar(bw, PositionEffect)
                ' write FreeText1
                ETIWriteString(bw, FreeText1, 12)
                ' write FreeText2
                ETIWriteString(bw, FreeText2, 12)
                ' write FreeText3
                ETIWriteString(bw, FreeText3, 12)
                ' write OrderCategory
                ETIWriteChar(bw, OrderCategory)
                ' write OrdType
                ETIWriteUInt8(bw, OrdType)
                ' write RelatedProductComplex
                ETIWriteUInt8(bw, RelatedProductComplex)
                ' write OrderSide
                ETIWriteUInt8(bw, OrderSide)
                ' write RootPartyClearingOrganization
                ETIWriteString(bw, RootPartyClearingOrganization, 4)
                ' write RootPartyExecutingFirm
                ETIWriteString(bw, RootPartyExecutingFirm, 5)
                ' write RootPartyExecutingTrader
                ETIWriteString(bw, RootPartyExecutingTrader, 6)
                ' write RootPartyClearingFirm
                ETIWriteString(bw, RootPartyClearingFirm, 5)
                ' Three pad bytes close the version 1 layout. ParseMessageBytes skips exactly
                ' three, so changing the count here needs the same change at the matching
                ' ETIReadPad.
                ETIWritePad(bw, 3)
            ' Version 2 does not simply append fields to version 1. ClearingTradePrice is
            ' inserted after SideLastPx and ClearingTradeQty after SideLastQty.
            ' RootPartyIDOrderOriginationFirm widens from 3 to 7 characters. AggressorSide is
            ' dropped, and CustOrderHandlingInst (1 character) is inserted after
            ' PositionEffect. Every field after the first insertion sits at a different offset
            ' than in version 1.
            Case 2

                WriteRBCHeader(bw)
                ' write SecurityID
                ETIWriteInt64(bw, SecurityID)
                ' write RelatedSecurityID
                ETIWriteInt64(bw, RelatedSecurityID)
                ' write Price
                ETIWritePriceType(bw, Price)
                ' write LastPx
                ETIWritePriceType(bw, LastPx)
                ' write SideLastPx
                ETIWritePriceType(bw, SideLastPx)
                ' write ClearingTradePrice
                ETIWritePriceType(bw, ClearingTradePrice)
                ' write TransactTime
                ETIWriteUTCTimestamp(bw, TransactTime)
                ' write OrderID
                ETIWriteUInt64(bw, OrderID)
                ' write ClOrdID
                ETIWriteUInt64(bw, ClOrdID)
                ' write TradeID
                ETIWriteUInt32(bw, TradeID)
                ' write OrigTradeID
                ETIWriteUInt32(bw, OrigTradeID)
                ' write RootPartyIDExecutingUnit
                ETIWriteUInt32(bw, RootPartyIDExecutingUnit)
                ' write RootPartyIDSessionID
                ETIWriteUInt32(bw, RootPartyIDSessionID)
                ' write RootPartyIDExecutingTrader
                ETIWriteUInt32(bw, RootPartyIDExecutingTrader)
                ' write RootPartyIDClearingUnit
                ETIWriteUInt32(bw, RootPartyIDClearingUnit)
                ' write CumQty
                ETIWriteQty(bw, CumQty)
                ' write LeavesQty
                ETIWriteQty(bw, LeavesQty)
                ' write MarketSegmentID
                ETIWriteInt32(bw, MarketSegmentID)
                ' write RelatedSymbol
                ETIWriteInt32(bw, RelatedSymbol)
                ' write LastQty
                ETIWriteQty(bw, LastQty)
                ' write SideLastQty
                ETIWriteQty(bw, SideLastQty)
                ' write ClearingTradeQty
                ETIWriteQty(bw, ClearingTradeQty)
                ' write SideTradeID
                ETIWriteUInt32(bw, SideTradeID)
                ' write MatchDate
                ETIWriteLocalMktDate(bw, MatchDate)
                ' write TrdMatchID
                ETIWriteUInt32(bw, TrdMatchID)
                ' write StrategyLinkID
                ETIWriteUInt32(bw, StrategyLinkID)
                ' write TotNumTradeReports
                ETIWriteInt32(bw, TotNumTradeReports)
                ' write MultiLegReportingType
                ETIWriteUInt8(bw, MultiLegReportingType)
                ' write TradeReportType
                ETIWriteUInt8(bw, TradeReportType)
                ' write TransferReason
                ETIWriteUInt8(bw, TransferReason)
                ' write RootPartyIDBeneficiary
                ETIWriteString(bw, RootPartyIDBeneficiary, 9)
                ' write RootPartyIDTakeUpTradingFirm
                ETIWriteString(bw, RootPartyIDTakeUpTradingFirm, 5)
                ' write RootPartyIDOrderOriginationFirm
                ETIWriteString(bw, RootPartyIDOrderOriginationFirm, 7)
                ' write MatchType
                ETIWriteUInt8(bw, MatchType)
                ' write MatchSubType
                ETIWriteUInt8(bw, MatchSubType)
                ' write Side
                ETIWriteUInt8(bw, Side)
                ' write AggressorIndicator
                ETIWriteUInt8(bw, AggressorIndicator)
                ' write TradingCapacity
                ETIWriteUInt8(bw, TradingCapacity)
                ' write Account
                ETIWriteString(bw, Account, 2)
                ' write PositionEffect
                ETIWriteChar(bw, PositionEffect)
                ' write CustOrderHandlingInst
                ETIWriteString(bw, CustOrderHandlingInst, 1)
                ' write FreeText1
                ETIWriteString(bw, FreeText1, 12)
                ' write FreeText2
                ETIWriteString(bw, FreeText2, 12)
                ' write FreeText3
                ETIWriteString(bw, FreeText3, 12)
                ' write OrderCategory
                ETIWriteChar(bw, OrderCategory)
                ' write OrdType
                ETIWriteUInt8(bw, OrdType)
                ' write RelatedProductComplex
                ETIWriteUInt8(bw, RelatedProductComplex)
                ' write OrderSide
                ETIWriteUInt8(bw, OrderSide)
                ' write RootPartyClearingOrganization
                ETIWriteString(bw, RootPartyClearingOrganization, 4)
                ' write RootPartyExecutingFirm
                ETIWriteString(bw, RootPartyExecutingFirm, 5)
                ' write RootPartyExecutingTrader
                ETIWriteString(bw, RootPartyExecutingTrader, 6)
                ' write RootPartyClearingFirm
                ETIWriteString(bw, RootPartyClearingFirm, 5)
                ' Version 2 also ends with three pad bytes, even though the fields before them
                ' differ from version 1. Keep this count equal to the ETIReadPad in the
                ' version 2 parse case.
                ETIWritePad(bw, 3)

        End Select


        ' ToArray returns every byte written to the stream whatever its current position, so
        ' the result is the header followed by the fields of the selected version.
        Return oMS.ToArray()
    End Function

    ' start ParseMessageBytes
    ''' <summary>
    ''' Parses the message payload
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        ' Nothing checks the length of pbData before reading. The fields are taken strictly in
        ' sequence from offset 0 of this stream, so the header read must consume exactly the
        ' header bytes.
        Dim oMS As New MemoryStream(pbData)
        Dim br As New BinaryReader(oMS, Encoding.UTF8)

        ' A MessageVersion other than 1 or 2 matches no case. No field is assigned and the
        ' payload is ignored without an error.
        Select Case MessageVersion

            ' Same mirroring rule for version 1. This case still reads AggressorSide and reads
            ' RootPartyIDOrderOriginationFirm as 3 characters. It never assigns
            ' ClearingTradePrice, ClearingTradeQty or CustOrderHandlingInst, so those keep
            ' whatever values they held before parsing.
            Case 1
                ReadRBCHeader(br)
                ' read SecurityID
                SecurityID = ETIReadInt64(br)
                ' read RelatedSecurityID
                RelatedSecurityID = ETIReadInt64(br)
                ' read Price
                Price = ETIReadPriceType(br)
                ' read LastPx
                LastPx = ETIReadPriceType(br)
                ' read SideLastPx
                SideLastPx = ETIReadPriceType(br)
                ' read TransactTime
                TransactTime = ETIReadUTCTimestamp(br)
                ' read OrderID
                OrderID = ETIReadUInt64(br)
                ' read ClOrdID
                ClOrdID = ETIReadUInt64(br)
                ' read TradeID
                TradeID = ETIReadUInt32(br)
                ' read OrigTradeID
                OrigTradeID = ETIReadUInt32(br)
                ' read RootPartyIDExecutingUnit
                RootPartyIDExecutingUnit = ETIReadUInt32(br)
                ' read RootPartyIDSessionID
                RootPartyIDSessionID = ETIReadUInt32(br)
                ' read RootPartyIDExecutingTrader
                RootPartyIDExecutingTrader = ETIReadUInt32(br)
                ' read RootPartyIDClearingUnit
                RootPartyIDClearingUnit = ETIReadUInt32(br)
                ' read CumQty
                CumQty = ETIReadQty(br)
                ' read LeavesQty
                LeavesQty = ETIReadQty(br)
                ' read MarketSegmentID
                MarketSegmentID = ETIReadInt32(br)
                ' read RelatedSymbol
                RelatedSymbol = ETIReadInt32(br)
                ' read LastQty
                LastQty = ETIReadQty(br)
                ' read SideLastQty
                SideLastQty = ETIReadQty(br)
                ' read SideTradeID
                SideTradeID = ETIReadUInt32(br)
                ' read MatchDate
                MatchDate = ETIReadLocalMktDate(br)
                ' read TrdMatchID
                TrdMatchID = ETIReadUInt32(br)
                ' read StrategyLinkID
                StrategyLinkID = ETIReadUInt32(br)
                ' read TotNumTradeReports
                TotNumTradeReports = ETIReadInt32(br)
                ' read MultiLegReportingType
                MultiLegReportingType = ETIReadUInt8(br)
                ' read TradeReportType
                TradeReportType = ETIReadUInt8(br)
                ' read TransferReason
                TransferReason = ETIReadUInt8(br)
                ' read RootPartyIDBeneficiary
                RootPartyIDBeneficiary = ETIReadString(br, 9)
                ' read RootPartyIDTakeUpTradingFirm
                RootPartyIDTakeUpTradingFirm = ETIReadString(br, 5)
                ' read RootPartyIDOrderOriginationFirm
                RootPartyIDOrderOriginationFirm = ETIReadString(br, 3)
                ' read AggressorSide
                AggressorSide = ETIReadUInt8(br)
                ' read MatchType
                MatchType = ETIReadUInt8(br)
                ' read MatchSubType
                MatchSubType = ETIReadUInt8(br)
                ' read Side
                Side = ETIReadUInt8(br)
                ' read AggressorIndicator
                AggressorIndicator = ETIReadUInt8(br)
                ' read TradingCapacity
                TradingCapacity = ETIReadUInt8(br)
                ' read Account
                Account = ETIReadString(br, 2)
                ' read PositionEffect
                PositionEffect = ETIReadChar(br)
                ' read FreeText1
                FreeText1 = ETIReadString(br, 12)
                ' read FreeText2
                FreeText2 = ETIReadString(br, 12)
                ' read FreeText3
                FreeText3 = ETIReadString(br, 12)
                ' read OrderCategory
                OrderCategory = ETIReadChar(br)
                ' read OrdType
                OrdType = ETIReadUInt8(br)
                ' read RelatedProductComplex
                RelatedProductComplex = ETIReadUInt8(br)
                ' read OrderSide
                OrderSide = ETIReadUInt8(br)
                ' read RootPartyClearingOrganization
                RootPartyClearingOrganization = ETIReadString(br, 4)
                ' read RootPartyExecutingFirm
                RootPartyExecutingFirm = ETIReadString(br, 5)
                ' read RootPartyExecutingTrader
                RootPartyExecutingTrader = ETIReadString(br, 6)
                ' read RootPartyClearingFirm
                RootPartyClearingFirm = ETIReadString(br, 5)
                ' The pad bytes are skipped, not checked. Any bytes left in pbData after this
                ' point are never read.
                ETIReadPad(br, 3)
            ' This sequence must mirror the version 2 write sequence in BuildMessageBytes,
            ' field for field and width for width. The payload has no tags or lengths, so one
            ' missing, extra or reordered read shifts every later field, and the rest decode
            ' as wrong values without any error.
            Case 2

                ReadRBCHeader(br)
                ' read SecurityID
                SecurityID = ETIReadInt64(br)
                ' read RelatedSecurityID
                RelatedSecurityID = ETIReadInt64(br)
                ' read Price
                Price = ETIReadPriceType(br)
                ' read LastPx
                LastPx = ETIReadPriceType(br)
                ' read SideLastPx
                SideLastPx = ETIReadPriceType(br)
                ' read ClearingTradePrice
                ClearingTradePrice = ETIReadPriceType(br)
                ' read TransactTime
                TransactTime = ETIReadUTCTimestamp(br)
                ' read OrderID
                OrderID = ETIReadUInt64(br)
                ' read ClOrdID
                ClOrdID = ETIReadUInt64(br)
                ' read TradeID
                TradeID = ETIReadUInt32(br)
                ' read OrigTradeID
                OrigTradeID = ETIReadUInt32(br)
                ' read RootPartyIDExecutingUnit
                RootPartyIDExecutingUnit = ETIReadUInt32(br)
                ' read RootPartyIDSessionID
                RootPartyIDSessionID = ETIReadUInt32(br)
                ' read RootPartyIDExecutingTrader
                RootPartyIDExecutingTrader = ETIReadUInt32(br)
                ' read RootPartyIDClearingUnit
                RootPartyIDClearingUnit = ETIReadUInt32(br)
                ' read CumQty
                CumQty = ETIReadQty(br)
                ' read LeavesQty
                LeavesQty = ETIReadQty(br)
                ' read MarketSegmentID
                MarketSegmentID = ETIReadInt32(br)
                ' read RelatedSymbol
                RelatedSymbol = ETIReadInt32(br)
                ' read LastQty
                LastQty = ETIReadQty(br)
                ' read SideLastQty
                SideLastQty = ETIReadQty(br)
                ' read ClearingTradeQty
                ClearingTradeQty = ETIReadQty(br)
                ' read SideTradeID
                SideTradeID = ETIReadUInt32(br)
                ' read MatchDate
                MatchDate = ETIReadLocalMktDate(br)
                ' read TrdMatchID
                TrdMatchID = ETIReadUInt32(br)
                ' read StrategyLinkID
                StrategyLinkID = ETIReadUInt32(br)
                ' read TotNumTradeReports
                TotNumTradeReports = ETIReadInt32(br)
                ' read MultiLegReportingType
                MultiLegReportingType = ETIReadUInt8(br)
                ' read TradeReportType
                TradeReportType = ETIReadUInt8(br)
                ' read TransferReason
                TransferReason = ETIReadUInt8(br)
                ' read RootPartyIDBeneficiary
                RootPartyIDBeneficiary = ETIReadString(br, 9)
                ' read RootPartyIDTakeUpTradingFirm
                RootPartyIDTakeUpTradingFirm = ETIReadString(br, 5)
                ' read RootPartyIDOrderOriginationFirm
                RootPartyIDOrderOriginationFirm = ETIReadString(br, 7)
                ' read MatchType
                MatchType = ETIReadUInt8(br)
                ' read MatchSubType
                MatchSubType = ETIReadUInt8(br)
                ' read Side
                Side = ETIReadUInt8(br)
                ' read AggressorIndicator
                AggressorIndicator = ETIReadUInt8(br)
                ' read TradingCapacity
                TradingCapacity = ETIReadUInt8(br)
                ' read Account
                Account = ETIReadString(br, 2)
                ' read PositionEffect
                PositionEffect = ETIReadChar(br)
                ' read CustOrderHandlingInst
                CustOrderHandlingInst = ETIReadString(br, 1)
                ' read FreeText1
                FreeText1 = ETIReadString(br, 12)
                ' read FreeText2
                FreeText2 = ETIReadString(br, 12)
                ' read FreeText3
                FreeText3 = ETIReadString(br, 12)
                ' read OrderCategory
                OrderCategory = ETIReadChar(br)
                ' read OrdType
                OrdType = ETIReadUInt8(br)
                ' read RelatedProductComplex
                RelatedProductComplex = ETIReadUInt8(br)
                ' read OrderSide
                OrderSide = ETIReadUInt8(br)
                ' read RootPartyClearingOrganization
                RootPartyClearingOrganization = ETIReadString(br, 4)
                ' read RootPartyExecutingFirm
                RootPartyExecutingFirm = ETIReadString(br, 5)
                ' read RootPartyExecutingTrader
                RootPartyExecutingTrader = ETIReadString(br, 6)
                ' read RootPartyClearingFirm
                RootPartyClearingFirm = ETIReadString(br, 5)
                ' Same as version 1: the pad is skipped unchecked, and trailing bytes beyond
                ' the layout are ignored.
                ETIReadPad(br, 3)

        End Select
    End Sub


    ' start BuildMessageXML
    ''' <summary>
    ''' Builds the message string (XML) of the message.  This is used for tracing out data for debugging purposes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDox As New XmlDocument()
        ' The element is named after the MessageType enum member, which is a valid XML name
        ' because enum members are identifiers.
        Dim xmlNodeMessage As XmlNode = xmlDox.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDox.AppendChild(xmlNodeMessage)
        ' The header attributes are added before the field attributes, so they come first in
        ' the traced element.
        TraceRBCHeader(xmlNodeMessage)
        ' Every field is traced whatever MessageVersion is. A version 1 message still shows
        ' ClearingTradePrice, ClearingTradeQty and CustOrderHandlingInst, and a version 2
        ' message still shows AggressorSide, each with its current value. The trace therefore
        ' does not show which fields actually went on the wire.
        XMLUtil.SaveAttribute(xmlNodeMessage, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RelatedSecurityID", RelatedSecurityID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "Price", Price)
        XMLUtil.SaveAttribute(xmlNodeMessage, "LastPx", LastPx)
        XMLUtil.SaveAttribute(xmlNodeMessage, "SideLastPx", SideLastPx)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ClearingTradePrice", ClearingTradePrice)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(xmlNodeMessage, "OrderID", OrderID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeID", TradeID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "OrigTradeID", OrigTradeID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyIDExecutingUnit", RootPartyIDExecutingUnit)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyIDSessionID", RootPartyIDSessionID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyIDExecutingTrader", RootPartyIDExecutingTrader)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyIDClearingUnit", RootPartyIDClearingUnit)
        XMLUtil.SaveAttribute(xmlNodeMessage, "CumQty", CumQty)
        XMLUtil.SaveAttribute(xmlNodeMessage, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RelatedSymbol", RelatedSymbol)
        XMLUtil.SaveAttribute(xmlNodeMessage, "LastQty", LastQty)
        XMLUtil.SaveAttribute(xmlNodeMessage, "SideLastQty", SideLastQty)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ClearingTradeQty", ClearingTradeQty)
        XMLUtil.SaveAttribute(xmlNodeMessage, "SideTradeID", SideTradeID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MatchDate", MatchDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TrdMatchID", TrdMatchID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "StrategyLinkID", StrategyLinkID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TotNumTradeReports", TotNumTradeReports)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MultiLegReportingType", MultiLegReportingType)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeReportType", TradeReportType)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TransferReason", TransferReason)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyIDBeneficiary", RootPartyIDBeneficiary)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyIDTakeUpTradingFirm", RootPartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyIDOrderOriginationFirm", RootPartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(xmlNodeMessage, "AggressorSide", AggressorSide)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MatchType", MatchType)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MatchSubType", MatchSubType)
        XMLUtil.SaveAttribute(xmlNodeMessage, "Side", Side)
        XMLUtil.SaveAttribute(xmlNodeMessage, "AggressorIndicator", AggressorIndicator)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(xmlNodeMessage, "Account", Account)
        XMLUtil.SaveAttribute(xmlNodeMessage, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute(xmlNodeMessage, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(xmlNodeMessage, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(xmlNodeMessage, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(xmlNodeMessage, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(xmlNodeMessage, "OrderCategory", OrderCategory)
        XMLUtil.SaveAttribute(xmlNodeMessage, "OrdType", OrdType)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RelatedProductComplex", RelatedProductComplex)
        XMLUtil.SaveAttribute(xmlNodeMessage, "OrderSide", OrderSide)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyClearingOrganization", RootPartyClearingOrganization)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyExecutingFirm", RootPartyExecutingFirm)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyExecutingTrader", RootPartyExecutingTrader)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RootPartyClearingFirm", RootPartyClearingFirm)
        ' Only the message element's markup is returned. The XmlDocument serves only to create
        ' the node.
        Return xmlNodeMessage.OuterXml
    End Function

    ''' <summary>
    ''' Security identification, exchange-assigned (e.g. trade data feed).
    ''' </summary>
    Public SecurityID As Long?

    ''' <summary>
    ''' Underlying security identification, exchange-assigned (e.g. trade data feed).
    ''' </summary>
    Public RelatedSecurityID As Long?

    ''' <summary>
    ''' Theoretical/calculated/reference price.
    ''' </summary>
    Public Price As Double?

    ''' <summary>
    ''' Price of this trade.
    ''' </summary>
    Public LastPx As Double?

    ''' <summary>
    ''' Side price of this trade.
    ''' </summary>
    Public SideLastPx As Double?

    ''' <summary>
    ''' Time of execution.
    ''' </summary>
    Public TransactTime As DateTime?

    ''' <summary>
    ''' Relates to order_id in new order response.
    ''' </summary>
    Public OrderID As UInt64?

    ''' <summary>
    ''' Unique Identifier of execution as assigned by institution (firm identifier is required as prefix).
    ''' </summary>
    Public ClOrdID As UInt64?

    ''' <summary>
    ''' Trade Identification.
    ''' </summary>
    Public TradeID As UInt32?

    ''' <summary>
    ''' ID of original trade associated with trade cancel or trade correct.
    ''' </summary>
    Public OrigTradeID As UInt32?

    ''' <summary>
    ''' Value of Account for the party with role=Executing Unit.
    ''' </summary>
    Public RootPartyIDExecutingUnit As UInt32?

    ''' <summary>
    ''' Value of UserName for the party with role=Access User.
    ''' </summary>
    Public RootPartyIDSessionID As UInt32?

    ''' <summary>
    ''' Value of UserName for the party with role=Executing Trader.
    ''' </summary>
    Public RootPartyIDExecutingTrader As UInt32?

    ''' <summary>
    ''' Value of Account for the party with role=Clearing Unit.
    ''' </summary>
    Public RootPartyIDClearingUnit As UInt32?

    ''' <summary>
    ''' Volume that has been filled at given price point.
    ''' </summary>
    Public CumQty As Int32?

    ''' <summary>
    ''' Quantity still open for the order.
    ''' </summary>
    Public LeavesQty As Int32?

    ''' <summary>
    ''' Identifies a market segment.
    ''' </summary>
    Public MarketSegmentID As Int32?

    ''' <summary>
    ''' Identifier of symbol.
    ''' </summary>
    Public RelatedSymbol As Int32?

    ''' <summary>
    ''' Volume of this trade.
    ''' </summary>
    Public LastQty As Int32?

    ''' <summary>
    ''' Volume for side of this trade (relevant for complex products).
    ''' </summary>
    Public SideLastQty As Int32?

    ''' <summary>
    ''' Trade Identification of the side trade (relevant for complex products).
    ''' </summary>
    Public SideTradeID As UInt32?

    ''' <summary>
    ''' Trade Match Identification (in Local Market Date).
    ''' </summary>
    Public MatchDate As UInt32?

    ''' <summary>
    ''' System generated identifier of trade related transactions indicating which TrdCaptRptAck belongs to which set of TrdCaptRpt.
    ''' </summary>
    Public TrdMatchID As UInt32?

    ''' <summary>
    ''' Identifier linking trades of related orders on complex strategy level.
    ''' </summary>
    Public StrategyLinkID As UInt32?

    ''' <summary>
    ''' Total number of trade reports in message.
    ''' </summary>
    Public TotNumTradeReports As Int32?

    ''' <summary>
    ''' Reporting type for multi-leg trades.
    ''' </summary>
    Public MultiLegReportingType As Byte?

    ''' <summary>
    ''' This type is used to distinguish between the main function of a trade message.
    ''' </summary>
    Public TradeReportType As Byte?

    ''' <summary>
    ''' Transfer reason for a change of last position.
    ''' </summary>
    Public TransferReason As Byte?

    ''' <summary>
    ''' Value of Account for the party with role=Beneficiary.
    ''' </summary>
    Public RootPartyIDBeneficiary As String

    ''' <summary>
    ''' Value of Account for the party with role=Take-Up Trading Firm.
    ''' </summary>
    Public RootPartyIDTakeUpTradingFirm As String

    ''' <summary>
    ''' Value of Account for the party with role=Order Origination Firm.
    ''' </summary>
    Public RootPartyIDOrderOriginationFirm As String

    ''' <summary>
    ''' Aggressor side code.
    ''' </summary>
    Public AggressorSide As Byte?

    ''' <summary>
    ''' Type of the trade matching when trade is created (trade notification) or traded (order update).
    ''' </summary>
    Public MatchType As Byte?

    ''' <summary>
    ''' Sub-type information for the matching type.
    ''' </summary>
    Public MatchSubType As Byte?

    ''' <summary>
    ''' Side of trade.
    ''' </summary>
    Public Side As Byte?

    ''' <summary>
    ''' Aggressor indicator.
    ''' </summary>
    Public AggressorIndicator As Byte?

    ''' <summary>
    ''' Trade capacity type.
    ''' </summary>
    Public TradingCapacity As Byte?

    ''' <summary>
    ''' Trading capacity details, either round-lot or Market Making.
    ''' </summary>
    Public Account As String

    ''' <summary>
    ''' Indicates whether the associated trade is to open or close a position.
    ''' </summary>
    Public PositionEffect As Char?

    ''' <summary>
    ''' 1st line of free text.
    ''' </summary>
    Public FreeText1 As String

    ''' <summary>
    ''' 2nd line of free text.
    ''' </summary>
    Public FreeText2 As String

    ''' <summary>
    ''' 3rd line of free text.
    ''' </summary>
    Public FreeText3 As String

    ''' <summary>
    ''' This field can be used to distinguish between certain orders for first-in-first-out (FIFO) algorithms.
    ''' </summary>
    Public OrderCategory As Char?

    ''' <summary>
    ''' Order Types supported by the system.
    ''' </summary>
    Public OrdType As Byte?

    ''' <summary>
    ''' This is an indicator for a complex trade, i.e. trades in a combination in one or more legs of two or more different products
    ''' </summary>
    Public RelatedProductComplex As Byte?

    ''' <summary>
    ''' Side of order.
    ''' </summary>
    Public OrderSide As Byte?

    ''' <summary>
    ''' The clearing organization of the party with role=Clearing House.
    ''' </summary>
    Public RootPartyClearingOrganization As String

    ''' <summary>
    ''' The executing firm of the party with role=Firm.
    ''' </summary>
    Public RootPartyExecutingFirm As String

    ''' <summary>
    ''' The user id of the party with role=Executing Trader.
    ''' </summary>
    Public RootPartyExecutingTrader As String

    ''' <summary>
    ''' The clearing firm of the party with role=Clearing Firm.
    ''' </summary>
    Public RootPartyClearingFirm As String

    ''' <summary>
    ''' Clearing price for this trade.
    ''' </summary>
    Public ClearingTradePrice As Double?

    ''' <summary>
    ''' Clearing quantity for this trade.
    ''' </summary>
    Public ClearingTradeQty As Int32?

    ''' <summary>
    ''' Customer Order Handling Indicator.
    ''' </summary>
    Public CustOrderHandlingInst As String


End Class

''' <summary>
''' This auto-generated class represents the ETI TradeNotificationStatus message 
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETITradeNotificationStatus
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Trade notification status carrying only TradSesEvent. Versions 1 and 2 share one layout:
    ''' the header, TradSesEvent, then 7 pad bytes.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETITradeNotificationStatus, MessageCategory.Order)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETITradeNotificationStatus, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initializes all the message fields of the message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' Nothing here means no event value, not event code 0.
        TradSesEvent = Nothing
    End Sub

    ''' <summary>
    ''' Builds the message payload
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim bw As New BinaryWriter(oMS, Encoding.UTF8)

        Select Case MessageVersion

            Case 1
                WriteRBCHeader(bw)
                ' write TradSesEvent
                ETIWriteUInt8(bw, TradSesEvent)
                ' Seven pad bytes follow TradSesEvent, and ParseMessageBytes skips the same
                ' seven. Change both together.
                ETIWritePad(bw, 7)
            ' Identical to version 1. An edit to either case must also be made to the matching
            ' case in ParseMessageBytes, or the versions stop round-tripping.
            Case 2
                WriteRBCHeader(bw)
                ' write TradSesEvent
                ETIWriteUInt8(bw, TradSesEvent)
                ETIWritePad(bw, 7)

        End Select


        Return oMS.ToArray()
    End Function

    ' start ParseMessageBytes
    ''' <summary>
    ''' Parses the message payload
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim br As New BinaryReader(oMS, Encoding.UTF8)

        ' Other versions match no case and leave TradSesEvent unassigned.
        Select Case MessageVersion

            Case 1
                ReadRBCHeader(br)
                ' read TradSesEvent
                TradSesEvent = ETIReadUInt8(br)
                ' The pad is skipped, not checked, and any bytes after it are ignored.
                ETIReadPad(br, 7)
            Case 2
                ReadRBCHeader(br)
                ' read TradSesEvent
                TradSesEvent = ETIReadUInt8(br)
                ETIReadPad(br, 7)

        End Select
    End Sub


    ' start BuildMessageXML
    ''' <summary>
    ''' Builds the message string (XML) of the message.  This is used for tracing out data for debugging purposes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDox As New XmlDocument()
        Dim xmlNodeMessage As XmlNode = xmlDox.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDox.AppendChild(xmlNodeMessage)
        TraceRBCHeader(xmlNodeMessage)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradSesEvent", TradSesEvent)
        Return xmlNodeMessage.OuterXml
    End Function

    ''' <summary>
    ''' Event in trading session life cycle.
    ''' </summary>
    Public TradSesEvent As Byte?

End Class

''' <summary>
''' This auto-generated class represents the ETI TradingSessionEvent message 
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETITradingSessionEvent
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Trading session event. Unlike the two trade messages above, it uses the ME variant of
    ''' the header. Build, parse and trace must all use that same variant, or the header bytes
    ''' are read at the wrong length and every field after them shifts.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETITradingSessionEvent, MessageCategory.Order)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETITradingSessionEvent, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initializes all the message fields of the message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' RefApplLastMsgID is a byte array, so Nothing here means no array at all, not 16 zero
        ' bytes.
        MarketSegmentID = Nothing
        TradeDate = Nothing
        TradSesEvent = Nothing
        RefApplLastMsgID = Nothing
    End Sub

    ''' <summary>
    ''' Builds the message payload
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim bw As New BinaryWriter(oMS, Encoding.UTF8)

        Select Case MessageVersion

            Case 1
                ' The ME header is used here. The matching read is ReadRBCHeaderME in
                ' ParseMessageBytes.
                WriteRBCHeaderME(bw)
                ' write MarketSegmentID
                ETIWriteInt32(bw, MarketSegmentID)
                ' write TradeDate
                ETIWriteLocalMktDate(bw, TradeDate)
                ' write TradSesEvent
                ETIWriteUInt8(bw, TradSesEvent)
                ' write RefApplLastMsgID
                ETIWriteData(bw, RefApplLastMsgID, 16)
                ' Seven pad bytes follow the 16-byte RefApplLastMsgID. The reader skips the
                ' same seven.
                ETIWritePad(bw, 7)
            ' Identical to version 1. Any change must be made in both cases here and in both
            ' cases of ParseMessageBytes.
            Case 2
                WriteRBCHeaderME(bw)
                ' write MarketSegmentID
                ETIWriteInt32(bw, MarketSegmentID)
                ' write TradeDate
                ETIWriteLocalMktDate(bw, TradeDate)
                ' write TradSesEvent
                ETIWriteUInt8(bw, TradSesEvent)
                ' write RefApplLastMsgID
                ETIWriteData(bw, RefApplLastMsgID, 16)
                ETIWritePad(bw, 7)

        End Select


        Return oMS.ToArray()
    End Function

    ' start ParseMessageBytes
    ''' <summary>
    ''' Parses the message payload
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim br As New BinaryReader(oMS, Encoding.UTF8)

        ' Other versions match no case, and all four fields keep their prior values.
        Select Case MessageVersion

            Case 1
                ReadRBCHeaderME(br)
                ' read MarketSegmentID
                MarketSegmentID = ETIReadInt32(br)
                ' read TradeDate
                TradeDate = ETIReadLocalMktDate(br)
                ' read TradSesEvent
                TradSesEvent = ETIReadUInt8(br)
                ' read RefApplLastMsgID
                RefApplLastMsgID = ETIReadData(br, 16)
                ' RefApplLastMsgID is taken as 16 raw bytes, not as text, so no encoding
                ' applies to it.
                ETIReadPad(br, 7)
            Case 2
                ReadRBCHeaderME(br)
                ' read MarketSegmentID
                MarketSegmentID = ETIReadInt32(br)
                ' read TradeDate
                TradeDate = ETIReadLocalMktDate(br)
                ' read TradSesEvent
                TradSesEvent = ETIReadUInt8(br)
                ' read RefApplLastMsgID
                RefApplLastMsgID = ETIReadData(br, 16)
                ETIReadPad(br, 7)

        End Select
    End Sub


    ' start BuildMessageXML
    ''' <summary>
    ''' Builds the message string (XML) of the message.  This is used for tracing out data for debugging purposes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDox As New XmlDocument()
        Dim xmlNodeMessage As XmlNode = xmlDox.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDox.AppendChild(xmlNodeMessage)
        ' The trace uses the ME header variant to match the wire layout of this message.
        TraceRBCHeaderME(xmlNodeMessage)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradSesEvent", TradSesEvent)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RefApplLastMsgID", RefApplLastMsgID)
        Return xmlNodeMessage.OuterXml
    End Function

    ''' <summary>
    ''' Identifies a market segment.
    ''' </summary>
    Public MarketSegmentID As Int32?

    ''' <summary>
    ''' Trade Date.
    ''' </summary>
    Public TradeDate As UInt32?

    ''' <summary>
    ''' Event in trading session life cycle.
    ''' </summary>
    Public TradSesEvent As Byte?

    ''' <summary>
    ''' Previous MsgID of same session.
    ''' </summary>
    Public RefApplLastMsgID() As Byte

End Class

''' <summary>
''' This auto-generated class represents the ETI Unsubscribe message 
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIUnsubscribe
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Unsubscribe request carrying the subscription ID to cancel. It uses the request header
    ''' rather than the RBC header, and it is in MessageCategory.Misc, unlike the three
    ''' Order-category messages in this file.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIUnsubscribe, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETIUnsubscribe, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initializes all the message fields of the message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' Nothing here means no subscription ID, not ID 0.
        RefApplSubID = Nothing
    End Sub

    ''' <summary>
    ''' Builds the message payload
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim bw As New BinaryWriter(oMS, Encoding.UTF8)

        Select Case MessageVersion

            Case 1
                ' The request header is written first. ReadRequestHeader and
                ' TraceRequestHeader must stay paired with it.
                WriteRequestHeader(bw)
                ' write RefApplSubID
                ETIWriteUInt32(bw, RefApplSubID)
                ' Four pad bytes follow RefApplSubID, and the reader skips the same four.
                ETIWritePad(bw, 4)
            ' Identical to version 1. Keep this case and both parse cases in step.
            Case 2
                WriteRequestHeader(bw)
                ' write RefApplSubID
                ETIWriteUInt32(bw, RefApplSubID)
                ETIWritePad(bw, 4)

        End Select


        Return oMS.ToArray()
    End Function

    ' start ParseMessageBytes
    ''' <summary>
    ''' Parses the message payload
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim br As New BinaryReader(oMS, Encoding.UTF8)

        ' Other versions match no case and leave RefApplSubID unassigned.
        Select Case MessageVersion

            Case 1
                ReadRequestHeader(br)
                ' read RefApplSubID
                RefApplSubID = ETIReadUInt32(br)
                ' The pad is skipped unchecked, and bytes after it are ignored.
                ETIReadPad(br, 4)
            Case 2
                ReadRequestHeader(br)
                ' read RefApplSubID
                RefApplSubID = ETIReadUInt32(br)
                ETIReadPad(br, 4)

        End Select
    End Sub


    ' start BuildMessageXML
    ''' <summary>
    ''' Builds the message string (XML) of the message.  This is used for tracing out data for debugging purposes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDox As New XmlDocument()
        Dim xmlNodeMessage As XmlNode = xmlDox.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDox.AppendChild(xmlNodeMessage)
        ' The request header is traced, matching the header this message writes, rather than
        ' an RBC header.
        TraceRequestHeader(xmlNodeMessage)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RefApplSubID", RefApplSubID)
        Return xmlNodeMessage.OuterXml
    End Function

    ''' <summary>
    ''' Subscription ID of the TradeCaptureReport.
    ''' </summary>
    Public RefApplSubID As UInt32?

    ''' <summary>
    ''' UsesMsgSeqNum is flag to identify whether MsgSeqNum should be used for this message.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' This is the only message in this file that overrides UsesMsgSeqNum, and it
            ' always returns True regardless of version or field values. The other three take
            ' whatever the base class returns.
            Return True
        End Get
    End Property

End Class
