' Serialises an order-information message with three repeating groups to and from a versioned
' binary layout, and renders it as XML for tracing. Scalar values live in public nullable fields
' and the groups in three lists. InitMessageData resets them, BuildMessageBytes writes them,
' ParseMessageBytes fills them back and BuildMessageXML dumps them. The writer and the reader
' share one field order per version, so a change to either must be mirrored in the other for the
' same MessageVersion. Group counts are not kept as fields: they come from list sizes when writing
' and live only in locals while reading.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Collections.Generic

''' <summary>
''' Marked non-CLS-compliant because the public fields use unsigned types such as UInt64, UInt32 and
''' UInt16, which fall outside the Common Language Specification.
''' </summary>
<System.CLSCompliant(False)> _
Public Class MsgEurexETIExtendedOrderInformation
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nullable lets each scalar be Nothing, which is distinct from zero. InitMessageData sets
    ''' every scalar here to Nothing, and the ETIWrite and ETIRead helpers take and return these
    ''' nullable types.
    ''' </summary>
    Public OrderID As Nullable(Of UInt64)
    Public ClOrdID As Nullable(Of UInt64)
    Public OrigClOrdID As Nullable(Of UInt64)
    Public SecurityID As Nullable(Of Int64)
    ''' <summary>
    ''' ExecID is a nullable DateTime and goes through the same UTC timestamp writer and reader as
    ''' the two TrdRegTS times that follow.
    ''' </summary>
    Public ExecID As Nullable(Of DateTime)
    Public TrdRegTSEntryTime As Nullable(Of DateTime)
    Public TrdRegTSTimePriority As Nullable(Of DateTime)
    Public Price As Nullable(Of Double)
    Public StopPx As Nullable(Of Double)
    Public MarketSegmentID As Nullable(Of Int32)
    Public LeavesQty As Nullable(Of Int32)
    Public CumQty As Nullable(Of Int32)
    Public CxlQty As Nullable(Of Int32)
    Public OrderQty As Nullable(Of Int32)
    Public ExpireDate As Nullable(Of UInt32)
    Public PartyIDExecutingUnit As Nullable(Of UInt32)
    Public PartyIDSessionID As Nullable(Of UInt32)
    Public PartyIDExecutingTrader As Nullable(Of UInt32)
    Public PartyIDEnteringTrader As Nullable(Of UInt32)
    Public ExecRestatementReason As Nullable(Of UInt16)
    Public PartyIDEnteringFirm As Nullable(Of Byte)
    Public ProductComplex As Nullable(Of Byte)
    ''' <summary>
    ''' OrdStatus, ExecType and PositionEffect are single Char values handled by ETIWriteChar and
    ''' ETIReadChar. The byte-coded fields around them go through the UInt8 helpers instead.
    ''' </summary>
    Public OrdStatus As Nullable(Of Char)
    Public ExecType As Nullable(Of Char)
    Public Side As Nullable(Of Byte)
    Public OrdType As Nullable(Of Byte)
    Public TradingCapacity As Nullable(Of Byte)
    Public TimeInForce As Nullable(Of Byte)
    Public ExecInst As Nullable(Of Byte)
    Public TradingSessionSubID As Nullable(Of Byte)
    Public ApplSeqIndicator As Nullable(Of Byte)
    ''' <summary>
    ''' String fields are written at fixed widths passed to ETIWriteString. Only
    ''' PartyIDOrderOriginationFirm changes width between versions: 3 in version 1 and 7 in version
    ''' 2.
    ''' </summary>
    Public Account As String
    Public PositionEffect As Nullable(Of Char)
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public Triggered As Nullable(Of Byte)
    ''' <summary>
    ''' The three lists hold the repeating groups, and their Count values become the counters in the
    ''' binary fixed block. LegExecs can hold at most 65535 entries and Fills and LegOrds at most
    ''' 255; above that, Convert raises OverflowException during BuildMessageBytes.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)
    Public Fills As List(Of ETIFill)
    Public LegExecs As List(Of ETIInstrumentLegExec)
    ''' <summary>
    ''' Only the version 2 binary layout carries these two fields. Version 1 building ignores them
    ''' and version 1 parsing leaves them unchanged, while the XML output always includes them.
    ''' </summary>
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String

    '*********************************** 
    Public Sub New()
        ' Passes only the message type and the Order category, with no version or payload. The
        ' version that BuildMessageBytes switches on therefore comes from the base class state.
        MyBase.New(MessageType.EurexETIExtendedOrderInformation, MessageCategory.Order)
    End Sub

    '*********************************** 
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        ' Hands the version and raw payload to the base constructor together with the same type
        ' and category. The Select Case blocks in this class handle only versions 1 and 2; any
        ' other value gives them nothing to do.
        MyBase.New(MessageType.EurexETIExtendedOrderInformation, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    '*********************************** 
    Protected Overrides Sub InitMessageData()
        ' The base reset runs first, then every field declared in this class is cleared.
        MyBase.InitMessageData()
        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        TrdRegTSEntryTime = Nothing
        TrdRegTSTimePriority = Nothing
        Price = Nothing
        StopPx = Nothing
        MarketSegmentID = Nothing
        LeavesQty = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        OrderQty = Nothing
        ExpireDate = Nothing
        PartyIDExecutingUnit = Nothing
        PartyIDSessionID = Nothing
        PartyIDExecutingTrader = Nothing
        PartyIDEnteringTrader = Nothing
        ExecRestatementReason = Nothing
        PartyIDEnteringFirm = Nothing
        ProductComplex = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        Side = Nothing
        OrdType = Nothing
        TradingCapacity = Nothing
        TimeInForce = Nothing
        ExecInst = Nothing
        TradingSessionSubID = Nothing
        ApplSeqIndicator = Nothing
        Account = Nothing
        PositionEffect = Nothing
        PartyIDTakeUpTradingFirm = Nothing
        PartyIDOrderOriginationFirm = Nothing
        PartyIDBeneficiary = Nothing
        RegulatoryText = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        Triggered = Nothing
        ' The lists become new empty lists rather than Nothing because BuildMessageBytes reads
        ' Count on them and both builders loop over them without a null check. An empty list
        ' yields a zero counter and no group entries.
        LegOrds = New List(Of ETILegOrd)
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
        PartyIDLocationID = Nothing
        CustOrderHandlingInst = Nothing
    End Sub

    '*********************************** 
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The memory stream grows as fields are written, and its whole contents are returned at
        ' the end.
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream, System.Text.Encoding.UTF8)

        ' Versions other than 1 and 2 match no Case, so nothing is written and an empty byte array
        ' is returned.
        Select Case MessageVersion
            Case 1
                ' The header helper writes first, and the fixed block follows in strict field
                ' order. ParseMessageBytes must read these fields back in exactly this sequence.
                WriteRBCHeaderME(writer)
                ETIWriteUInt64(writer, OrderID)
                ETIWriteUInt64(writer, ClOrdID)
                ETIWriteUInt64(writer, OrigClOrdID)
                ETIWriteInt64(writer, SecurityID)
                ETIWriteUTCTimestamp(writer, ExecID)
                ETIWriteUTCTimestamp(writer, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(writer, TrdRegTSTimePriority)
                ETIWritePriceType(writer, Price)
                ETIWritePriceType(writer, StopPx)
                ETIWriteInt32(writer, MarketSegmentID)
                ETIWriteQty(writer, LeavesQty)
                ETIWriteQty(writer, CumQty)
                ETIWriteQty(writer, CxlQty)
                ETIWriteQty(writer, OrderQty)
                ETIWriteLocalMktDate(writer, ExpireDate)
                ETIWriteUInt32(writer, PartyIDExecutingUnit)
                ETIWriteUInt32(writer, PartyIDSessionID)
                ETIWriteUInt32(writer, PartyIDExecutingTrader)
                ETIWriteUInt32(writer, PartyIDEnteringTrader)
                ' The LegExecs counter sits in the fixed block ahead of ExecRestatementReason, far
                ' from the group data it sizes. Convert.ToUInt16 raises OverflowException above
                ' 65535 entries.
                ETIWriteCounter16(writer, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(writer, ExecRestatementReason)
                ETIWriteUInt8(writer, PartyIDEnteringFirm)
                ETIWriteUInt8(writer, ProductComplex)
                ETIWriteChar(writer, OrdStatus)
                ETIWriteChar(writer, ExecType)
                ETIWriteUInt8(writer, Side)
                ETIWriteUInt8(writer, OrdType)
                ETIWriteUInt8(writer, TradingCapacity)
                ETIWriteUInt8(writer, TimeInForce)
                ETIWriteUInt8(writer, ExecInst)
                ETIWriteUInt8(writer, TradingSessionSubID)
                ETIWriteUInt8(writer, ApplSeqIndicator)
                ' Fixed string widths for version 1 are Account 2, PartyIDTakeUpTradingFirm 5,
                ' PartyIDOrderOriginationFirm 3, PartyIDBeneficiary 9, RegulatoryText 20 and 12
                ' for each FreeText. Together they total 75 width units.
                ETIWriteString(writer, Account, 2)
                ETIWriteChar(writer, PositionEffect)
                ETIWriteString(writer, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(writer, PartyIDOrderOriginationFirm, 3)
                ETIWriteString(writer, PartyIDBeneficiary, 9)
                ETIWriteString(writer, RegulatoryText, 20)
                ETIWriteString(writer, FreeText1, 12)
                ETIWriteString(writer, FreeText2, 12)
                ETIWriteString(writer, FreeText3, 12)
                ' The Fills count is written before the LegOrds count, one byte each, and
                ' Convert.ToByte raises OverflowException above 255 entries. This counter order is
                ' the reverse of the order in which those two groups are written below.
                ETIWriteCounter8(writer, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(writer, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(writer, Triggered)
                ' Two pad units close the fixed block in version 1; version 2 uses three.
                ETIWritePad(writer, 2)

                ' Groups follow the fixed block in the order LegOrds, Fills, LegExecs, and
                ' ParseMessageBytes reads them in that same order. Each LegOrd entry is a 2-wide
                ' account, one char and 5 pad units.
                For Each LegOrd In LegOrds
                    ETIWriteString(writer, LegOrd.LegAccount, 2)
                    ETIWriteChar(writer, LegOrd.LegPositionEffect)
                    ETIWritePad(writer, 5)
                Next

                ' Each Fill entry is price, quantity, UInt32 match ID, Int32 exec ID and a
                ' liquidity byte, followed by 3 pad units.
                For Each Fill In Fills
                    ETIWritePriceType(writer, Fill.FillPx)
                    ETIWriteQty(writer, Fill.FillQty)
                    ETIWriteUInt32(writer, Fill.FillMatchID)
                    ETIWriteInt32(writer, Fill.FillExecID)
                    ETIWriteUInt8(writer, Fill.FillLiquidityInd)
                    ETIWritePad(writer, 3)
                Next

                ' Each LegExec entry carries its own NoFillsIndex byte next to LegSide, followed
                ' by 6 pad units. The leg count for this group was written as the 16-bit counter
                ' near the top of the fixed block.
                For Each LegExec In LegExecs
                    ETIWriteInt64(writer, LegExec.LegSecurityID)
                    ETIWritePriceType(writer, LegExec.LegLastPx)
                    ETIWriteQty(writer, LegExec.LegLastQty)
                    ETIWriteInt32(writer, LegExec.LegExecID)
                    ETIWriteUInt8(writer, LegExec.LegSide)
                    ETIWriteUInt8(writer, LegExec.NoFillsIndex)
                    ETIWritePad(writer, 6)
                Next

            ' Version 2 repeats the version 1 layout except around the party strings.
            ' PartyIDOrderOriginationFirm widens from 3 to 7, PartyIDLocationID (2) and
            ' CustOrderHandlingInst (1) are inserted before RegulatoryText, and the trailing pad
            ' grows from 2 to 3. The string widths add 4 + 2 + 1 = 7 and the pad adds 1, so this
            ' block is 8 units longer than in version 1.
            Case 2
                WriteRBCHeaderME(writer)
                ETIWriteUInt64(writer, OrderID)
                ETIWriteUInt64(writer, ClOrdID)
                ETIWriteUInt64(writer, OrigClOrdID)
                ETIWriteInt64(writer, SecurityID)
                ETIWriteUTCTimestamp(writer, ExecID)
                ETIWriteUTCTimestamp(writer, TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(writer, TrdRegTSTimePriority)
                ETIWritePriceType(writer, Price)
                ETIWritePriceType(writer, StopPx)
                ETIWriteInt32(writer, MarketSegmentID)
                ETIWriteQty(writer, LeavesQty)
                ETIWriteQty(writer, CumQty)
                ETIWriteQty(writer, CxlQty)
                ETIWriteQty(writer, OrderQty)
                ETIWriteLocalMktDate(writer, ExpireDate)
                ETIWriteUInt32(writer, PartyIDExecutingUnit)
                ETIWriteUInt32(writer, PartyIDSessionID)
                ETIWriteUInt32(writer, PartyIDExecutingTrader)
                ETIWriteUInt32(writer, PartyIDEnteringTrader)
                ETIWriteCounter16(writer, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(writer, ExecRestatementReason)
                ETIWriteUInt8(writer, PartyIDEnteringFirm)
                ETIWriteUInt8(writer, ProductComplex)
                ETIWriteChar(writer, OrdStatus)
                ETIWriteChar(writer, ExecType)
                ETIWriteUInt8(writer, Side)
                ETIWriteUInt8(writer, OrdType)
                ETIWriteUInt8(writer, TradingCapacity)
                ETIWriteUInt8(writer, TimeInForce)
                ETIWriteUInt8(writer, ExecInst)
                ETIWriteUInt8(writer, TradingSessionSubID)
                ETIWriteUInt8(writer, ApplSeqIndicator)
                ETIWriteString(writer, Account, 2)
                ETIWriteChar(writer, PositionEffect)
                ETIWriteString(writer, PartyIDTakeUpTradingFirm, 5)
                ' Width is 7 here against 3 in version 1. Bytes built as one version and parsed as
                ' the other therefore misalign every field after this one.
                ETIWriteString(writer, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(writer, PartyIDBeneficiary, 9)
                ' These two strings exist only in the version 2 layout and sit between
                ' PartyIDBeneficiary and RegulatoryText.
                ETIWriteString(writer, PartyIDLocationID, 2)
                ETIWriteString(writer, CustOrderHandlingInst, 1)
                ETIWriteString(writer, RegulatoryText, 20)
                ETIWriteString(writer, FreeText1, 12)
                ETIWriteString(writer, FreeText2, 12)
                ETIWriteString(writer, FreeText3, 12)
                ETIWriteCounter8(writer, Convert.ToByte(Fills.Count))
                ETIWriteCounter8(writer, Convert.ToByte(LegOrds.Count))
                ETIWriteUInt8(writer, Triggered)
                ' Three pad units end the version 2 fixed block, one more than in version 1.
                ETIWritePad(writer, 3)

                ' The group layouts and their order are identical to version 1.
                For Each LegOrd In LegOrds
                    ETIWriteString(writer, LegOrd.LegAccount, 2)
                    ETIWriteChar(writer, LegOrd.LegPositionEffect)
                    ETIWritePad(writer, 5)
                Next

                For Each Fill In Fills
                    ETIWritePriceType(writer, Fill.FillPx)
                    ETIWriteQty(writer, Fill.FillQty)
                    ETIWriteUInt32(writer, Fill.FillMatchID)
                    ETIWriteInt32(writer, Fill.FillExecID)
                    ETIWriteUInt8(writer, Fill.FillLiquidityInd)
                    ETIWritePad(writer, 3)
                Next

                For Each LegExec In LegExecs
                    ETIWriteInt64(writer, LegExec.LegSecurityID)
                    ETIWritePriceType(writer, LegExec.LegLastPx)
                    ETIWriteQty(writer, LegExec.LegLastQty)
                    ETIWriteInt32(writer, LegExec.LegExecID)
                    ETIWriteUInt8(writer, LegExec.LegSide)
                    ETIWriteUInt8(writer, LegExec.NoFillsIndex)
                    ETIWritePad(writer, 6)
                Next

        End Select

        ' MemoryStream.ToArray copies everything written to the stream, whatever the current
        ' position is.
        Return stream.ToArray()
    End Function

    '*********************************** 
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' The reader consumes pbData from its start, and each read advances the position. A
        ' skipped or reordered read shifts every later field.
        Dim stream As New MemoryStream(pbData)
        Dim reader As New BinaryReader(stream, System.Text.Encoding.UTF8)

        ' Versions other than 1 and 2 match no Case, so nothing is read and every field keeps its
        ' current value.
        Select Case MessageVersion
            Case 1
                ReadRBCHeaderME(reader)
                OrderID = ETIReadUInt64(reader)
                ClOrdID = ETIReadUInt64(reader)
                OrigClOrdID = ETIReadUInt64(reader)
                SecurityID = ETIReadInt64(reader)
                ExecID = ETIReadUTCTimestamp(reader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(reader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(reader)
                Price = ETIReadPriceType(reader)
                StopPx = ETIReadPriceType(reader)
                MarketSegmentID = ETIReadInt32(reader)
                LeavesQty = ETIReadQty(reader)
                CumQty = ETIReadQty(reader)
                CxlQty = ETIReadQty(reader)
                OrderQty = ETIReadQty(reader)
                ExpireDate = ETIReadLocalMktDate(reader)
                PartyIDExecutingUnit = ETIReadUInt32(reader)
                PartyIDSessionID = ETIReadUInt32(reader)
                PartyIDExecutingTrader = ETIReadUInt32(reader)
                PartyIDEnteringTrader = ETIReadUInt32(reader)
                ' The LegExecs counter is read at its fixed-block position and held in a local
                ' until the LegExecs group is read last.
                Dim NoLegExecs As Nullable(Of UInt16) = ETIReadCounter16(reader)
                ExecRestatementReason = ETIReadUInt16(reader)
                PartyIDEnteringFirm = ETIReadUInt8(reader)
                ProductComplex = ETIReadUInt8(reader)
                OrdStatus = ETIReadChar(reader)
                ExecType = ETIReadChar(reader)
                Side = ETIReadUInt8(reader)
                OrdType = ETIReadUInt8(reader)
                TradingCapacity = ETIReadUInt8(reader)
                TimeInForce = ETIReadUInt8(reader)
                ExecInst = ETIReadUInt8(reader)
                TradingSessionSubID = ETIReadUInt8(reader)
                ApplSeqIndicator = ETIReadUInt8(reader)
                Account = ETIReadString(reader, 2)
                PositionEffect = ETIReadChar(reader)
                PartyIDTakeUpTradingFirm = ETIReadString(reader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(reader, 3)
                PartyIDBeneficiary = ETIReadString(reader, 9)
                RegulatoryText = ETIReadString(reader, 20)
                FreeText1 = ETIReadString(reader, 12)
                FreeText2 = ETIReadString(reader, 12)
                FreeText3 = ETIReadString(reader, 12)
                ' The counters are held in locals, not fields, and serve only to size the group
                ' loops below. Fills comes before LegOrds, matching the write order.
                Dim NoFills As Nullable(Of Byte) = ETIReadCounter8(reader)
                Dim NoLegOrds As Nullable(Of Byte) = ETIReadCounter8(reader)
                Triggered = ETIReadUInt8(reader)
                ' The pad must be consumed so that the first group entry starts at the right
                ' offset.
                ETIReadPad(reader, 2)

                ' Each list is replaced with a new one, so any entries from the caller or from an
                ' earlier parse are dropped. A counter of 0 gives the range 0 To -1, which runs no
                ' iterations. With NoLegOrds = 2, the loop reads two 2-wide accounts, two chars
                ' and two 5-unit pads.
                LegOrds = New List(Of ETILegOrd)
                For idx As Integer = 0 To Convert.ToInt32(NoLegOrds) - 1
                    Dim LegOrd As New ETILegOrd
                    LegOrds.Add(LegOrd)
                    LegOrd.LegAccount = ETIReadString(reader, 2)
                    LegOrd.LegPositionEffect = ETIReadChar(reader)
                    ETIReadPad(reader, 5)
                Next

                Fills = New List(Of ETIFill)
                ' Fills are read after all LegOrds because that is the write order, even though
                ' the Fills counter appeared first.
                For idx As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    Dim Fill As New ETIFill
                    Fills.Add(Fill)
                    Fill.FillPx = ETIReadPriceType(reader)
                    Fill.FillQty = ETIReadQty(reader)
                    Fill.FillMatchID = ETIReadUInt32(reader)
                    Fill.FillExecID = ETIReadInt32(reader)
                    Fill.FillLiquidityInd = ETIReadUInt8(reader)
                    ETIReadPad(reader, 3)
                Next

                LegExecs = New List(Of ETIInstrumentLegExec)
                ' LegExecs are read last and use the 16-bit counter taken from the middle of the
                ' fixed block.
                For idx As Integer = 0 To Convert.ToInt32(NoLegExecs) - 1
                    Dim LegExec As New ETIInstrumentLegExec
                    LegExecs.Add(LegExec)
                    LegExec.LegSecurityID = ETIReadInt64(reader)
                    LegExec.LegLastPx = ETIReadPriceType(reader)
                    LegExec.LegLastQty = ETIReadQty(reader)
                    LegExec.LegExecID = ETIReadInt32(reader)
                    LegExec.LegSide = ETIReadUInt8(reader)
                    LegExec.NoFillsIndex = ETIReadUInt8(reader)
                    ETIReadPad(reader, 6)
                Next

            ' Version 2 parsing mirrors version 2 building field for field, including the wider
            ' origination-firm string and the two extra strings.
            Case 2
                ReadRBCHeaderME(reader)
                OrderID = ETIReadUInt64(reader)
                ClOrdID = ETIReadUInt64(reader)
                OrigClOrdID = ETIReadUInt64(reader)
                SecurityID = ETIReadInt64(reader)
                ExecID = ETIReadUTCTimestamp(reader)
                TrdRegTSEntryTime = ETIReadUTCTimestamp(reader)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(reader)
                Price = ETIReadPriceType(reader)
                StopPx = ETIReadPriceType(reader)
                MarketSegmentID = ETIReadInt32(reader)
                LeavesQty = ETIReadQty(reader)
                CumQty = ETIReadQty(reader)
                CxlQty = ETIReadQty(reader)
                OrderQty = ETIReadQty(reader)
                ExpireDate = ETIReadLocalMktDate(reader)
                PartyIDExecutingUnit = ETIReadUInt32(reader)
                PartyIDSessionID = ETIReadUInt32(reader)
                PartyIDExecutingTrader = ETIReadUInt32(reader)
                PartyIDEnteringTrader = ETIReadUInt32(reader)
                Dim NoLegExecs As Nullable(Of UInt16) = ETIReadCounter16(reader)
                ExecRestatementReason = ETIReadUInt16(reader)
                PartyIDEnteringFirm = ETIReadUInt8(reader)
                ProductComplex = ETIReadUInt8(reader)
                OrdStatus = ETIReadChar(reader)
                ExecType = ETIReadChar(reader)
                Side = ETIReadUInt8(reader)
                OrdType = ETIReadUInt8(reader)
                TradingCapacity = ETIReadUInt8(reader)
                TimeInForce = ETIReadUInt8(reader)
                ExecInst = ETIReadUInt8(reader)
                TradingSessionSubID = ETIReadUInt8(reader)
                ApplSeqIndicator = ETIReadUInt8(reader)
                Account = ETIReadString(reader, 2)
                PositionEffect = ETIReadChar(reader)
                PartyIDTakeUpTradingFirm = ETIReadString(reader, 5)
                ' Width 7 here matches the version 2 writer; version 1 reads only 3.
                PartyIDOrderOriginationFirm = ETIReadString(reader, 7)
                PartyIDBeneficiary = ETIReadString(reader, 9)
                ' These two fields are populated only by version 2 parsing.
                PartyIDLocationID = ETIReadString(reader, 2)
                CustOrderHandlingInst = ETIReadString(reader, 1)
                RegulatoryText = ETIReadString(reader, 20)
                FreeText1 = ETIReadString(reader, 12)
                FreeText2 = ETIReadString(reader, 12)
                FreeText3 = ETIReadString(reader, 12)
                Dim NoFills As Nullable(Of Byte) = ETIReadCounter8(reader)
                Dim NoLegOrds As Nullable(Of Byte) = ETIReadCounter8(reader)
                Triggered = ETIReadUInt8(reader)
                ' Three pad units must be skipped before the groups in version 2.
                ETIReadPad(reader, 3)

                ' Group reading is identical to version 1, in the same LegOrds, Fills, LegExecs
                ' order.
                LegOrds = New List(Of ETILegOrd)
                For idx As Integer = 0 To Convert.ToInt32(NoLegOrds) - 1
                    Dim LegOrd As New ETILegOrd
                    LegOrds.Add(LegOrd)
                    LegOrd.LegAccount = ETIReadString(reader, 2)
                    LegOrd.LegPositionEffect = ETIReadChar(reader)
                    ETIReadPad(reader, 5)
                Next

                Fills = New List(Of ETIFill)
                For idx As Integer = 0 To Convert.ToInt32(NoFills) - 1
                    Dim Fill As New ETIFill
                    Fills.Add(Fill)
                    Fill.FillPx = ETIReadPriceType(reader)
                    Fill.FillQty = ETIReadQty(reader)
                    Fill.FillMatchID = ETIReadUInt32(reader)
                    Fill.FillExecID = ETIReadInt32(reader)
                    Fill.FillLiquidityInd = ETIReadUInt8(reader)
                    ETIReadPad(reader, 3)
                Next

                LegExecs = New List(Of ETIInstrumentLegExec)
                For idx As Integer = 0 To Convert.ToInt32(NoLegExecs) - 1
                    Dim LegExec As New ETIInstrumentLegExec
                    LegExecs.Add(LegExec)
                    LegExec.LegSecurityID = ETIReadInt64(reader)
                    LegExec.LegLastPx = ETIReadPriceType(reader)
                    LegExec.LegLastQty = ETIReadQty(reader)
                    LegExec.LegExecID = ETIReadInt32(reader)
                    LegExec.LegSide = ETIReadUInt8(reader)
                    LegExec.NoFillsIndex = ETIReadUInt8(reader)
                    ETIReadPad(reader, 6)
                Next

        End Select
    End Sub

    '*********************************** 
    Protected Overrides Function BuildMessageXML() As String

        ' The XML is built the same way for every version and does not look at MessageVersion.
        Dim doc As New Xml.XmlDocument()
        ' The root element is named after MessageType.ToString(), with an empty namespace.
        Dim node As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
        doc.AppendChild(node)

        ' The header attributes are added to the root node before this message's own fields.
        TraceRBCHeaderME(node)
        XMLUtil.SaveAttribute(node, "OrderID", OrderID)
        XMLUtil.SaveAttribute(node, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(node, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(node, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(node, "ExecID", ExecID)
        XMLUtil.SaveAttribute(node, "TrdRegTSEntryTime", TrdRegTSEntryTime)
        XMLUtil.SaveAttribute(node, "TrdRegTSTimePriority", TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(node, "Price", Price)
        XMLUtil.SaveAttribute(node, "StopPx", StopPx)
        XMLUtil.SaveAttribute(node, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(node, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(node, "CumQty", CumQty)
        XMLUtil.SaveAttribute(node, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(node, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(node, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute(node, "PartyIDExecutingUnit", PartyIDExecutingUnit)
        XMLUtil.SaveAttribute(node, "PartyIDSessionID", PartyIDSessionID)
        XMLUtil.SaveAttribute(node, "PartyIDExecutingTrader", PartyIDExecutingTrader)
        XMLUtil.SaveAttribute(node, "PartyIDEnteringTrader", PartyIDEnteringTrader)
        XMLUtil.SaveAttribute(node, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(node, "PartyIDEnteringFirm", PartyIDEnteringFirm)
        XMLUtil.SaveAttribute(node, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(node, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(node, "ExecType", ExecType)
        XMLUtil.SaveAttribute(node, "Side", Side)
        XMLUtil.SaveAttribute(node, "OrdType", OrdType)
        XMLUtil.SaveAttribute(node, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(node, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(node, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(node, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(node, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute(node, "Account", Account)
        XMLUtil.SaveAttribute(node, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute(node, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(node, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(node, "PartyIDBeneficiary", PartyIDBeneficiary)
        ' These two attributes are emitted for every version. Under version 1 they are never
        ' parsed, so they show whatever values the fields already held.
        XMLUtil.SaveAttribute(node, "PartyIDLocationID", PartyIDLocationID)
        XMLUtil.SaveAttribute(node, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(node, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(node, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(node, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(node, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(node, "Triggered", Triggered)

        ' Counters are not saved as attributes; the number of LegOrd, Fill and InstrumentLegExec
        ' child elements carries the counts. The child elements are appended in the same group
        ' order as the binary layout.
        For Each LegOrd In LegOrds
            Dim Group As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "LegOrd", "")
            node.AppendChild(Group)
            XMLUtil.SaveAttribute(Group, "LegAccount", LegOrd.LegAccount)
            XMLUtil.SaveAttribute(Group, "LegPositionEffect", LegOrd.LegPositionEffect)
        Next

        For Each Fill In Fills
            Dim Group As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "Fill", "")
            node.AppendChild(Group)
            XMLUtil.SaveAttribute(Group, "FillPx", Fill.FillPx)
            XMLUtil.SaveAttribute(Group, "FillQty", Fill.FillQty)
            XMLUtil.SaveAttribute(Group, "FillMatchID", Fill.FillMatchID)
            XMLUtil.SaveAttribute(Group, "FillExecID", Fill.FillExecID)
            XMLUtil.SaveAttribute(Group, "FillLiquidityInd", Fill.FillLiquidityInd)
        Next

        For Each LegExec In LegExecs
            ' The element name InstrumentLegExec differs from the list name LegExecs, so anything
            ' that consumes the XML must match on this name.
            Dim Group As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "InstrumentLegExec", "")
            node.AppendChild(Group)
            XMLUtil.SaveAttribute(Group, "LegSecurityID", LegExec.LegSecurityID)
            XMLUtil.SaveAttribute(Group, "LegLastPx", LegExec.LegLastPx)
            XMLUtil.SaveAttribute(Group, "LegLastQty", LegExec.LegLastQty)
            XMLUtil.SaveAttribute(Group, "LegExecID", LegExec.LegExecID)
            XMLUtil.SaveAttribute(Group, "LegSide", LegExec.LegSide)
            XMLUtil.SaveAttribute(Group, "NoFillsIndex", LegExec.NoFillsIndex)
        Next

        ' OuterXml of the root node returns the element and all its group children as a single
        ' string.
        Return node.OuterXml
    End Function

End Class
