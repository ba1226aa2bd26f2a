' Defines four Eurex ETI message classes on top of MsgEurexETIBase, each converting between public
' nullable fields and a binary wire layout. Each class has a parameterless constructor for
' composing a message and a version-plus-bytes constructor that hands raw data to the base.
' InitMessageData clears the fields, BuildMessageBytes writes them in a fixed order chosen by
' MessageVersion, and ParseMessageBytes reads them back in that same order. BuildMessageXML
' renders the same fields as attributes of one element named after the message type, for tracing.
' Build and parse branches must mirror each other field for field and width for width, so a layout
' change has to be made in both methods for the same version.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Collections.Concurrent
Imports T4.Applications
Imports T4.Common
Imports T4.Configuration
Imports T4.Trace


''' <summary>
''' Message layouts of all client messages used by Eurex ETI.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETINewOrderSingle
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Every field is nullable so an unset value stays distinct from zero; InitMessageData resets
    ''' each one to Nothing.
    ''' </summary>
    Public Price As Double?
    Public StopPx As Double?
    Public ClOrdID As UInt64?
    Public OrderQty As Int32?
    Public ExpireDate As UInt32?
    Public MarketSegmentID As Int32?
    Public SimpleSecurityID As UInt32?
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public ApplSeqIndicator As Byte?
    Public Side As Byte?
    Public OrdType As Byte?
    Public PriceValidityCheckType As Byte?
    Public TimeInForce As Byte?
    Public ExecInst As Byte?
    Public TradingSessionSubID As Byte?
    Public TradingCapacity As Byte?
    Public Account As String
    Public PositionEffect As Char?
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    ''' <summary>
    ''' Part of the version 2 layout only; version 1 neither writes nor reads it.
    ''' </summary>
    Public RegulatoryID As UInt32?
    ''' <summary>
    ''' This field and CustOrderHandlingInst exist only in the version 2 layout.
    ''' </summary>
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String

    ''' <summary>
    ''' Used when composing an outgoing message; type and category are fixed here, so callers only
    ''' fill the fields.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.EurexETINewOrderSingle, MessageCategory.Order)
    End Sub
    ''' <summary>
    ''' Used for received data: the version and the raw bytes go to the base unchanged, and the
    ''' version later picks the branch in BuildMessageBytes and ParseMessageBytes.
    ''' </summary>
    Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETINewOrderSingle, MessageCategory.Order, piMessageVersion, pbData)
    End Sub


    ''' <summary>
    ''' Calls the base reset first, then clears every field of this layout, including those that
    ''' only version 2 uses.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.Price = Nothing
        Me.StopPx = Nothing
        Me.ClOrdID = Nothing
        Me.OrderQty = Nothing
        Me.ExpireDate = Nothing
        Me.MarketSegmentID = Nothing
        Me.SimpleSecurityID = Nothing
        Me.PartyIDTakeUpTradingFirm = Nothing
        Me.PartyIDOrderOriginationFirm = Nothing
        Me.PartyIDBeneficiary = Nothing
        Me.ApplSeqIndicator = Nothing
        Me.Side = Nothing
        Me.OrdType = Nothing
        Me.PriceValidityCheckType = Nothing
        Me.TimeInForce = Nothing
        Me.ExecInst = Nothing
        Me.TradingSessionSubID = Nothing
        Me.TradingCapacity = Nothing
        Me.Account = Nothing
        Me.PositionEffect = Nothing
        Me.RegulatoryText = Nothing
        Me.FreeText1 = Nothing
        Me.FreeText2 = Nothing
        Me.FreeText3 = Nothing
        Me.RegulatoryID = Nothing
        Me.PartyIDLocationID = Nothing
        Me.CustOrderHandlingInst = Nothing
    End Sub


    ''' <summary>
    ''' Serializes into an in-memory stream. The version branch decides both which fields appear and
    ''' how wide the fixed strings are; a MessageVersion other than 1 or 2 runs no branch and yields
    ''' an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream = New MemoryStream
        Dim loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                ' The request header must come first; every field after it follows strict wire
                ' order.
                WriteRequestHeader(loWriter)
                ETIWritePriceType(loWriter, Me.Price)
                ETIWritePriceType(loWriter, Me.StopPx)
                ETIWriteUInt64(loWriter, Me.ClOrdID)
                ETIWriteQty(loWriter, Me.OrderQty)
                ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                ETIWriteInt32(loWriter, Me.MarketSegmentID)
                ETIWriteUInt32(loWriter, Me.SimpleSecurityID)
                ' The last argument is the fixed string width; version 1 gives
                ' PartyIDOrderOriginationFirm 3 characters where version 2 gives 7.
                ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 3)
                ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                ETIWriteUInt8(loWriter, Me.Side)
                ETIWriteUInt8(loWriter, Me.OrdType)
                ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                ETIWriteUInt8(loWriter, Me.TimeInForce)
                ETIWriteUInt8(loWriter, Me.ExecInst)
                ETIWriteUInt8(loWriter, Me.TradingSessionSubID)
                ETIWriteUInt8(loWriter, Me.TradingCapacity)
                ETIWriteString(loWriter, Me.Account, 2)
                ETIWriteChar(loWriter, Me.PositionEffect)
                ETIWriteString(loWriter, Me.RegulatoryText, 20)
                ETIWriteString(loWriter, Me.FreeText1, 12)
                ETIWriteString(loWriter, Me.FreeText2, 12)
                ETIWriteString(loWriter, Me.FreeText3, 12)
                ' The trailing pad is 4 here against 1 in version 2; the two layouts also differ
                ' in RegulatoryID, the origination firm width and two short strings.
                ETIWritePad(loWriter, 4)

            Case 2
                WriteRequestHeader(loWriter)
                ETIWritePriceType(loWriter, Me.Price)
                ETIWritePriceType(loWriter, Me.StopPx)
                ETIWriteUInt64(loWriter, Me.ClOrdID)
                ETIWriteQty(loWriter, Me.OrderQty)
                ETIWriteLocalMktDate(loWriter, Me.ExpireDate)
                ETIWriteInt32(loWriter, Me.MarketSegmentID)
                ETIWriteUInt32(loWriter, Me.SimpleSecurityID)
                ' RegulatoryID sits directly after SimpleSecurityID in version 2, shifting every
                ' later field compared with version 1.
                ETIWriteUInt32(loWriter, Me.RegulatoryID)
                ETIWriteString(loWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(loWriter, Me.PartyIDOrderOriginationFirm, 7)
                ETIWriteString(loWriter, Me.PartyIDBeneficiary, 9)
                ETIWriteUInt8(loWriter, Me.ApplSeqIndicator)
                ETIWriteUInt8(loWriter, Me.Side)
                ETIWriteUInt8(loWriter, Me.OrdType)
                ETIWriteUInt8(loWriter, Me.PriceValidityCheckType)
                ETIWriteUInt8(loWriter, Me.TimeInForce)
                ETIWriteUInt8(loWriter, Me.ExecInst)
                ETIWriteUInt8(loWriter, Me.TradingSessionSubID)
                ETIWriteUInt8(loWriter, Me.TradingCapacity)
                ETIWriteString(loWriter, Me.Account, 2)
                ETIWriteChar(loWriter, Me.PositionEffect)
                ' Version 2 inserts PartyIDLocationID (2 characters) and CustOrderHandlingInst (1
                ' character) between PositionEffect and RegulatoryText.
                ETIWriteString(loWriter, Me.PartyIDLocationID, 2)
                ETIWriteString(loWriter, Me.CustOrderHandlingInst, 1)
                ETIWriteString(loWriter, Me.RegulatoryText, 20)
                ETIWriteString(loWriter, Me.FreeText1, 12)
                ETIWriteString(loWriter, Me.FreeText2, 12)
                ETIWriteString(loWriter, Me.FreeText3, 12)
                ETIWritePad(loWriter, 1)
        End Select

        ' ToArray returns only the bytes written, not the stream's spare capacity.
        Return loMemoryStream.ToArray()
    End Function


    ''' <summary>
    ''' Mirrors BuildMessageBytes: same fields, same widths, same order. Fields absent from the
    ''' chosen version are not assigned, and an unknown version reads nothing.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim loMemoryStream = New MemoryStream(pbData)
        Dim loReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                ReadRequestHeader(loReader)
                Me.Price = ETIReadPriceType(loReader)
                Me.StopPx = ETIReadPriceType(loReader)
                Me.ClOrdID = ETIReadUInt64(loReader)
                Me.OrderQty = ETIReadQty(loReader)
                Me.ExpireDate = ETIReadLocalMktDate(loReader)
                Me.MarketSegmentID = ETIReadInt32(loReader)
                Me.SimpleSecurityID = ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = ETIReadString(loReader, 5)
                ' Width 3 matches the version 1 writer; reading 7 here would shift every field
                ' that follows.
                Me.PartyIDOrderOriginationFirm = ETIReadString(loReader, 3)
                Me.PartyIDBeneficiary = ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = ETIReadUInt8(loReader)
                Me.Side = ETIReadUInt8(loReader)
                Me.OrdType = ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = ETIReadUInt8(loReader)
                Me.TimeInForce = ETIReadUInt8(loReader)
                Me.ExecInst = ETIReadUInt8(loReader)
                Me.TradingSessionSubID = ETIReadUInt8(loReader)
                Me.TradingCapacity = ETIReadUInt8(loReader)
                Me.Account = ETIReadString(loReader, 2)
                Me.PositionEffect = ETIReadChar(loReader)
                Me.RegulatoryText = ETIReadString(loReader, 20)
                Me.FreeText1 = ETIReadString(loReader, 12)
                Me.FreeText2 = ETIReadString(loReader, 12)
                Me.FreeText3 = ETIReadString(loReader, 12)
                ' Consumes the pad so the reader ends exactly at the end of the layout.
                ETIReadPad(loReader, 4)

            Case 2
                ReadRequestHeader(loReader)
                Me.Price = ETIReadPriceType(loReader)
                Me.StopPx = ETIReadPriceType(loReader)
                Me.ClOrdID = ETIReadUInt64(loReader)
                Me.OrderQty = ETIReadQty(loReader)
                Me.ExpireDate = ETIReadLocalMktDate(loReader)
                Me.MarketSegmentID = ETIReadInt32(loReader)
                Me.SimpleSecurityID = ETIReadUInt32(loReader)
                ' Read at the same position the version 2 writer puts it, right after
                ' SimpleSecurityID.
                Me.RegulatoryID = ETIReadUInt32(loReader)
                Me.PartyIDTakeUpTradingFirm = ETIReadString(loReader, 5)
                Me.PartyIDOrderOriginationFirm = ETIReadString(loReader, 7)
                Me.PartyIDBeneficiary = ETIReadString(loReader, 9)
                Me.ApplSeqIndicator = ETIReadUInt8(loReader)
                Me.Side = ETIReadUInt8(loReader)
                Me.OrdType = ETIReadUInt8(loReader)
                Me.PriceValidityCheckType = ETIReadUInt8(loReader)
                Me.TimeInForce = ETIReadUInt8(loReader)
                Me.ExecInst = ETIReadUInt8(loReader)
                Me.TradingSessionSubID = ETIReadUInt8(loReader)
                Me.TradingCapacity = ETIReadUInt8(loReader)
                Me.Account = ETIReadString(loReader, 2)
                Me.PositionEffect = ETIReadChar(loReader)
                Me.PartyIDLocationID = ETIReadString(loReader, 2)
                Me.CustOrderHandlingInst = ETIReadString(loReader, 1)
                Me.RegulatoryText = ETIReadString(loReader, 20)
                Me.FreeText1 = ETIReadString(loReader, 12)
                Me.FreeText2 = ETIReadString(loReader, 12)
                Me.FreeText3 = ETIReadString(loReader, 12)
                ETIReadPad(loReader, 1)

        End Select

    End Sub


    ''' <summary>
    ''' Emits the request header and then one attribute per field. Version 2 only fields are
    ''' included whatever MessageVersion is, so the trace lists them even when the wire message
    ''' lacks them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loRoot = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loRoot)
        TraceRequestHeader(loRoot)

        XMLUtil.SaveAttribute(loRoot, "Price", Me.Price)
        XMLUtil.SaveAttribute(loRoot, "StopPx", Me.StopPx)
        XMLUtil.SaveAttribute(loRoot, "ClOrdID", Me.ClOrdID)
        XMLUtil.SaveAttribute(loRoot, "OrderQty", Me.OrderQty)
        XMLUtil.SaveAttribute(loRoot, "ExpireDate", Me.ExpireDate)
        XMLUtil.SaveAttribute(loRoot, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(loRoot, "SimpleSecurityID", Me.SimpleSecurityID)
        XMLUtil.SaveAttribute(loRoot, "RegulatoryID", Me.RegulatoryID)
        XMLUtil.SaveAttribute(loRoot, "PartyIDTakeUpTradingFirm", Me.PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(loRoot, "PartyIDOrderOriginationFirm", Me.PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(loRoot, "PartyIDBeneficiary", Me.PartyIDBeneficiary)
        XMLUtil.SaveAttribute(loRoot, "ApplSeqIndicator", Me.ApplSeqIndicator)
        XMLUtil.SaveAttribute(loRoot, "Side", Me.Side)
        XMLUtil.SaveAttribute(loRoot, "OrdType", Me.OrdType)
        XMLUtil.SaveAttribute(loRoot, "PriceValidityCheckType", Me.PriceValidityCheckType)
        XMLUtil.SaveAttribute(loRoot, "TimeInForce", Me.TimeInForce)
        XMLUtil.SaveAttribute(loRoot, "ExecInst", Me.ExecInst)
        XMLUtil.SaveAttribute(loRoot, "TradingSessionSubID", Me.TradingSessionSubID)
        XMLUtil.SaveAttribute(loRoot, "TradingCapacity", Me.TradingCapacity)
        XMLUtil.SaveAttribute(loRoot, "Account", Me.Account)
        XMLUtil.SaveAttribute(loRoot, "PositionEffect", Me.PositionEffect)
        XMLUtil.SaveAttribute(loRoot, "PartyIDLocationID", Me.PartyIDLocationID)
        XMLUtil.SaveAttribute(loRoot, "CustOrderHandlingInst", Me.CustOrderHandlingInst)
        XMLUtil.SaveAttribute(loRoot, "RegulatoryText", Me.RegulatoryText)
        XMLUtil.SaveAttribute(loRoot, "FreeText1", Me.FreeText1)
        XMLUtil.SaveAttribute(loRoot, "FreeText2", Me.FreeText2)
        XMLUtil.SaveAttribute(loRoot, "FreeText3", Me.FreeText3)

        Return loRoot.OuterXml
    End Function


    ''' <summary>
    ''' This message reports that it uses message sequence numbers; classes that don't override the
    ''' property keep the base default.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
''' <summary>
''' News broadcast holding a timestamp, a fixed 256-character headline and a variable-length text
''' whose length travels in a 16-bit counter ahead of the headline.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETINews
    Inherits MsgEurexETIBase

    Public OrigTime As DateTime?
    Public Headline As String
    Public VarText As String

    Sub New()
        MyBase.New(MessageType.EurexETINews, MessageCategory.Misc)
    End Sub
    Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETINews, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


    ''' <summary>
    ''' Resets the base and then the three news fields to Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.OrigTime = Nothing
        Me.Headline = Nothing
        Me.VarText = Nothing
    End Sub


    ''' <summary>
    ''' Versions 1 and 2 share one layout. The counter is written before the headline and pad even
    ''' though it describes VarText, which comes last.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream = New MemoryStream
        Dim loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)
        ' Stays 0 when VarText is Nothing, so the counter then announces no text.
        Dim lsVarText = 0US

        Select Case Me.MessageVersion
            Case 1, 2
                WriteRBCHeader(loWriter)
                ETIWriteUTCTimestamp(loWriter, Me.OrigTime)

                If Not Me.VarText Is Nothing Then
                    ' Convert.ToUInt16 throws OverflowException for a string longer than UInt16
                    ' can hold.
                    lsVarText = Convert.ToUInt16(Me.VarText.Length())
                    ' Rounds up to the next multiple of 8; the outer Mod 8 stops exact multiples
                    ' from gaining 8. Example: length 13 gives 13 Mod 8 = 5, (8 - 5) Mod 8 = 3, so
                    ' 16; length 16 gives (8 - 0) Mod 8 = 0 and stays 16.
                    lsVarText += Convert.ToUInt16((8 - lsVarText Mod 8) Mod 8)
                    ' Caps the rounded length at 2000: length 1998 rounds to 2000 and stays, while
                    ' 2001 rounds to 2008 and is cut back to 2000.
                    lsVarText = Math.Min(lsVarText, Convert.ToUInt16(2000))
                End If

                ' The counter carries the rounded, capped length, not the raw string length, so
                ' the reader uses the same width.
                ETIWriteCounter16(loWriter, lsVarText)
                ETIWriteString(loWriter, Me.Headline, 256)
                ETIWritePad(loWriter, 6)
                ' The width passed is the same value written to the counter, which keeps the
                ' writer and the reader in step.
                ETIWriteString(loWriter, Me.VarText, lsVarText)
        End Select

        Return loMemoryStream.ToArray()
    End Function


    ''' <summary>
    ''' Both version branches are identical. The counter is read in its wire position before the
    ''' headline but is only used once the pad has been consumed.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim loMemoryStream = New MemoryStream(pbData)
        Dim loReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                ReadRBCHeader(loReader)
                Me.OrigTime = ETIReadUTCTimestamp(loReader)

                Dim lsVarText = ETIReadCounter16(loReader)
                Me.Headline = ETIReadString(loReader, 256)
                ETIReadPad(loReader, 6)

                ' A zero counter yields Nothing rather than an empty string, so an empty VarText
                ' that was sent comes back as Nothing.
                If (lsVarText > 0) Then
                    ' The width is the rounded length from the counter, so the read covers the
                    ' fill bytes too; whether they are stripped depends on ETIReadString.
                    Me.VarText = ETIReadString(loReader, Convert.ToInt32(lsVarText))
                Else
                    Me.VarText = Nothing
                End If

            Case 2
                ReadRBCHeader(loReader)
                Me.OrigTime = ETIReadUTCTimestamp(loReader)

                Dim lsVarText = ETIReadCounter16(loReader)
                Me.Headline = ETIReadString(loReader, 256)
                ETIReadPad(loReader, 6)

                If (lsVarText > 0) Then
                    Me.VarText = ETIReadString(loReader, Convert.ToInt32(lsVarText))
                Else
                    Me.VarText = Nothing
                End If

        End Select

    End Sub


    ''' <summary>
    ''' Uses the RBC header trace, matching the header written by BuildMessageBytes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loRoot = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loRoot)
        TraceRBCHeader(loRoot)

        XMLUtil.SaveAttribute(loRoot, "OrigTime", Me.OrigTime)
        XMLUtil.SaveAttribute(loRoot, "Headline", Me.Headline)
        XMLUtil.SaveAttribute(loRoot, "VarText", Me.VarText)

        Return loRoot.OuterXml
    End Function

End Class
''' <summary>
''' Mass-cancellation notification: a fixed part followed by a repeating group of orders that were
''' not cancelled, whose size is a 16-bit counter inside the fixed part. It has no UsesMsgSeqNum
''' override, so the base default applies.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIOrderMassCancellationNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Held as a DateTime and encoded through the UTC timestamp helpers.
    ''' </summary>
    Public MassActionReportID As DateTime?
    Public SecurityID As Int64?
    Public MarketSegmentID As Int32?
    Public TargetPartyIDSessionID As UInt32?
    Public TargetPartyIDExecutingTrader As UInt32?
    Public PartyIDEnteringTrader As UInt32?
    Public PartyIDEnteringFirm As Byte?
    Public MassActionReason As Byte?
    Public ExecInst As Byte?
    ''' <summary>
    ''' Only in the version 1 layout; version 2 has 3 pad bytes in its place, so there the build
    ''' ignores this field and the parse leaves it unchanged.
    ''' </summary>
    Public TargetPartyIDDeskID As String
    ''' <summary>
    ''' Repeating group; the entry count is never stored separately, it is taken from the list when
    ''' building.
    ''' </summary>
    Public NotAffectedOrders As List(Of ETINotAffectedOrder)

    Sub New()
        MyBase.New(MessageType.EurexETIOrderMassCancellationNotification, MessageCategory.Order)
    End Sub
    Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIOrderMassCancellationNotification, MessageCategory.Order, piMessageVersion, pbData)
    End Sub


    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.MassActionReportID = Nothing
        Me.SecurityID = Nothing
        Me.MarketSegmentID = Nothing
        Me.TargetPartyIDSessionID = Nothing
        Me.TargetPartyIDExecutingTrader = Nothing
        Me.PartyIDEnteringTrader = Nothing
        Me.PartyIDEnteringFirm = Nothing
        Me.MassActionReason = Nothing
        Me.ExecInst = Nothing
        Me.TargetPartyIDDeskID = Nothing
        ' An empty list rather than Nothing, so Count and the For Each loops work on a fresh
        ' instance and a message built without entries sends a zero count.
        Me.NotAffectedOrders = New List(Of ETINotAffectedOrder)
    End Sub


    ''' <summary>
    ''' Uses the RBCHeaderME header. The group count comes from the list, and Convert.ToUInt16
    ''' throws once the list holds more entries than UInt16 can count.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream = New MemoryStream
        Dim loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                WriteRBCHeaderME(loWriter)
                ETIWriteUTCTimestamp(loWriter, Me.MassActionReportID)
                ETIWriteInt64(loWriter, Me.SecurityID)
                ETIWriteInt32(loWriter, Me.MarketSegmentID)
                ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                ETIWriteUInt32(loWriter, Me.TargetPartyIDExecutingTrader)
                ETIWriteUInt32(loWriter, Me.PartyIDEnteringTrader)
                ' The count goes out before the remaining fixed fields even though the entries
                ' come after them; the reader depends on this position.
                ETIWriteCounter16(loWriter, Convert.ToUInt16(Me.NotAffectedOrders.Count()))
                ETIWriteUInt8(loWriter, Me.PartyIDEnteringFirm)
                ETIWriteUInt8(loWriter, Me.MassActionReason)
                ETIWriteUInt8(loWriter, Me.ExecInst)
                ETIWriteString(loWriter, Me.TargetPartyIDDeskID, 3)

                ' Each entry is written as its two UInt64 values in list order, with no per-entry
                ' marker, so the count alone delimits the group.
                For Each loNotAffectedOrder As ETINotAffectedOrder In Me.NotAffectedOrders
                    ETIWriteUInt64(loWriter, loNotAffectedOrder.NotAffectedOrderID)
                    ETIWriteUInt64(loWriter, loNotAffectedOrder.NotAffOrigClOrdID)
                Next

            Case 2
                WriteRBCHeaderME(loWriter)
                ETIWriteUTCTimestamp(loWriter, Me.MassActionReportID)
                ETIWriteInt64(loWriter, Me.SecurityID)
                ETIWriteInt32(loWriter, Me.MarketSegmentID)
                ETIWriteUInt32(loWriter, Me.TargetPartyIDSessionID)
                ETIWriteUInt32(loWriter, Me.TargetPartyIDExecutingTrader)
                ETIWriteUInt32(loWriter, Me.PartyIDEnteringTrader)
                ETIWriteCounter16(loWriter, Convert.ToUInt16(Me.NotAffectedOrders.Count()))
                ETIWriteUInt8(loWriter, Me.PartyIDEnteringFirm)
                ETIWriteUInt8(loWriter, Me.MassActionReason)
                ETIWriteUInt8(loWriter, Me.ExecInst)
                ' Pad replaces the version 1 desk ID, keeping the group's start at the same
                ' offset.
                ETIWritePad(loWriter, 3)

                For Each loNotAffectedOrder As ETINotAffectedOrder In Me.NotAffectedOrders
                    ETIWriteUInt64(loWriter, loNotAffectedOrder.NotAffectedOrderID)
                    ETIWriteUInt64(loWriter, loNotAffectedOrder.NotAffOrigClOrdID)
                Next

        End Select

        Return loMemoryStream.ToArray()
    End Function


    ''' <summary>
    ''' Mirrors BuildMessageBytes for the chosen version, reading the group after all fixed fields.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim loMemoryStream = New MemoryStream(pbData)
        Dim loReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                ReadRBCHeaderME(loReader)
                Me.MassActionReportID = ETIReadUTCTimestamp(loReader)
                Me.SecurityID = ETIReadInt64(loReader)
                Me.MarketSegmentID = ETIReadInt32(loReader)
                Me.TargetPartyIDSessionID = ETIReadUInt32(loReader)
                Me.TargetPartyIDExecutingTrader = ETIReadUInt32(loReader)
                Me.PartyIDEnteringTrader = ETIReadUInt32(loReader)
                ' Kept in a local because the entries it counts start only after the remaining
                ' fixed fields.
                Dim lsNoNotAffectedOrders = ETIReadCounter16(loReader)
                Me.PartyIDEnteringFirm = ETIReadUInt8(loReader)
                Me.MassActionReason = ETIReadUInt8(loReader)
                Me.ExecInst = ETIReadUInt8(loReader)
                Me.TargetPartyIDDeskID = ETIReadString(loReader, 3)
                ' A fresh list replaces any previous one, so parsing again does not append to old
                ' entries.
                Me.NotAffectedOrders = New List(Of ETINotAffectedOrder)

                ' With a count of 0 the range is 0 To -1 and the loop body never runs.
                For i = 0 To Convert.ToInt32(lsNoNotAffectedOrders) - 1
                    Dim loNotAffectedOrder = New ETINotAffectedOrder
                    ' The entry is added before its fields are read, so a read that throws midway
                    ' leaves a partly filled entry in the list.
                    Me.NotAffectedOrders.Add(loNotAffectedOrder)
                    loNotAffectedOrder.NotAffectedOrderID = ETIReadUInt64(loReader)
                    loNotAffectedOrder.NotAffOrigClOrdID = ETIReadUInt64(loReader)
                Next


            Case 2
                ReadRBCHeaderME(loReader)
                Me.MassActionReportID = ETIReadUTCTimestamp(loReader)
                Me.SecurityID = ETIReadInt64(loReader)
                Me.MarketSegmentID = ETIReadInt32(loReader)
                Me.TargetPartyIDSessionID = ETIReadUInt32(loReader)
                Me.TargetPartyIDExecutingTrader = ETIReadUInt32(loReader)
                Me.PartyIDEnteringTrader = ETIReadUInt32(loReader)
                Dim lsNoNotAffectedOrders = ETIReadCounter16(loReader)
                Me.PartyIDEnteringFirm = ETIReadUInt8(loReader)
                Me.MassActionReason = ETIReadUInt8(loReader)
                Me.ExecInst = ETIReadUInt8(loReader)
                ' The pad is consumed but TargetPartyIDDeskID is not assigned in version 2.
                ETIReadPad(loReader, 3)

                Me.NotAffectedOrders = New List(Of ETINotAffectedOrder)

                For i = 0 To Convert.ToInt32(lsNoNotAffectedOrders) - 1
                    Dim loNotAffectedOrder = New ETINotAffectedOrder
                    Me.NotAffectedOrders.Add(loNotAffectedOrder)
                    loNotAffectedOrder.NotAffectedOrderID = ETIReadUInt64(loReader)
                    loNotAffectedOrder.NotAffOrigClOrdID = ETIReadUInt64(loReader)
                Next

        End Select

    End Sub


    ''' <summary>
    ''' Writes the fixed fields as attributes, then one NotAffectedOrder child per entry in list
    ''' order. TargetPartyIDDeskID is written whatever the version.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loRoot = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loRoot)
        TraceRBCHeaderME(loRoot)

        XMLUtil.SaveAttribute(loRoot, "MassActionReportID", Me.MassActionReportID)
        XMLUtil.SaveAttribute(loRoot, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(loRoot, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(loRoot, "TargetPartyIDSessionID", Me.TargetPartyIDSessionID)
        XMLUtil.SaveAttribute(loRoot, "TargetPartyIDExecutingTrader", Me.TargetPartyIDExecutingTrader)
        XMLUtil.SaveAttribute(loRoot, "PartyIDEnteringTrader", Me.PartyIDEnteringTrader)
        XMLUtil.SaveAttribute(loRoot, "PartyIDEnteringFirm", Me.PartyIDEnteringFirm)
        XMLUtil.SaveAttribute(loRoot, "MassActionReason", Me.MassActionReason)
        XMLUtil.SaveAttribute(loRoot, "ExecInst", Me.ExecInst)
        XMLUtil.SaveAttribute(loRoot, "TargetPartyIDDeskID", Me.TargetPartyIDDeskID)

        For Each loNotAffectedOrder As ETINotAffectedOrder In Me.NotAffectedOrders
            Dim loNotAffectedOrderNode = loXMLDoc.CreateNode(XmlNodeType.Element, "NotAffectedOrder", "")
            loRoot.AppendChild(loNotAffectedOrderNode)

            XMLUtil.SaveAttribute(loNotAffectedOrderNode, "NotAffectedOrderID", loNotAffectedOrder.NotAffectedOrderID)
            XMLUtil.SaveAttribute(loNotAffectedOrderNode, "NotAffOrigClOrdID", loNotAffectedOrder.NotAffOrigClOrdID)

        Next

        Return loRoot.OuterXml
    End Function

End Class
''' <summary>
''' Client quote request using the request header; version 2 inserts RegulatoryID between OrderQty
''' and Side and enlarges the trailing pad from 3 to 7.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIQuoteRequest
    Inherits MsgEurexETIBase

    Public SecurityID As Int64?
    Public MarketSegmentID As Int32?
    Public OrderQty As Int32?
    Public Side As Byte?
    Public RegulatoryText As String
    Public RegulatoryID As UInt32?

    Sub New()
        MyBase.New(MessageType.EurexETIQuoteRequest, MessageCategory.Order)
    End Sub
    Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIQuoteRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub


    ''' <summary>
    ''' Resets the base and then each quote request field to Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.SecurityID = Nothing
        Me.MarketSegmentID = Nothing
        Me.OrderQty = Nothing
        Me.Side = Nothing
        Me.RegulatoryText = Nothing
        Me.RegulatoryID = Nothing
    End Sub


    ''' <summary>
    ''' Serializes by version; an unknown MessageVersion writes nothing and returns an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream = New MemoryStream
        Dim loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                WriteRequestHeader(loWriter)
                ETIWriteInt64(loWriter, Me.SecurityID)
                ETIWriteInt32(loWriter, Me.MarketSegmentID)
                ETIWriteQty(loWriter, Me.OrderQty)
                ETIWriteUInt8(loWriter, Me.Side)
                ETIWriteString(loWriter, Me.RegulatoryText, 20)
                ' Version 1 ends with a 3-byte pad.
                ETIWritePad(loWriter, 3)

            Case 2
                WriteRequestHeader(loWriter)
                ETIWriteInt64(loWriter, Me.SecurityID)
                ETIWriteInt32(loWriter, Me.MarketSegmentID)
                ETIWriteQty(loWriter, Me.OrderQty)
                ' Version 2 only; it shifts Side and RegulatoryText back, and the closing pad
                ' changes from 3 to 7.
                ETIWriteUInt32(loWriter, Me.RegulatoryID)
                ETIWriteUInt8(loWriter, Me.Side)
                ETIWriteString(loWriter, Me.RegulatoryText, 20)
                ETIWritePad(loWriter, 7)

        End Select

        Return loMemoryStream.ToArray()
    End Function


    ''' <summary>
    ''' Mirrors BuildMessageBytes with the same order and widths for each version.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim loMemoryStream = New MemoryStream(pbData)
        Dim loReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                ReadRequestHeader(loReader)
                Me.SecurityID = ETIReadInt64(loReader)
                Me.MarketSegmentID = ETIReadInt32(loReader)
                Me.OrderQty = ETIReadQty(loReader)
                Me.Side = ETIReadUInt8(loReader)
                Me.RegulatoryText = ETIReadString(loReader, 20)
                ETIReadPad(loReader, 3)


            Case 2
                ReadRequestHeader(loReader)
                Me.SecurityID = ETIReadInt64(loReader)
                Me.MarketSegmentID = ETIReadInt32(loReader)
                Me.OrderQty = ETIReadQty(loReader)
                ' Assigns the same field as Me.RegulatoryID; version 1 leaves it unread.
                RegulatoryID = ETIReadUInt32(loReader)
                Me.Side = ETIReadUInt8(loReader)
                Me.RegulatoryText = ETIReadString(loReader, 20)
                ETIReadPad(loReader, 7)

        End Select

    End Sub


    ''' <summary>
    ''' Traces the request header and all fields, including RegulatoryID even for version 1.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loRoot = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loRoot)
        TraceRequestHeader(loRoot)

        XMLUtil.SaveAttribute(loRoot, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(loRoot, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(loRoot, "OrderQty", Me.OrderQty)
        XMLUtil.SaveAttribute(loRoot, "RegulatoryID", Me.RegulatoryID)
        XMLUtil.SaveAttribute(loRoot, "Side", Me.Side)
        XMLUtil.SaveAttribute(loRoot, "RegulatoryText", Me.RegulatoryText)

        Return loRoot.OuterXml
    End Function

    ''' <summary>
    ''' Like NewOrderSingle, this request reports that it uses message sequence numbers.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
