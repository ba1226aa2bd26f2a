Imports System.Xml
Imports System.IO

''' <summary>
''' Replace request for a multi-leg order. Versions 1 and 2 share one build branch that forks only
''' where fields differ. Parsing has a full branch per version, so a layout change must be made in
''' both places.
''' </summary>
<CLSCompliant(False)> Public Class MsgEurexETIReplaceOrderMultiLeg
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' The body fields map one to one onto the wire fields that BuildMessageBytes writes and
    ''' ParseMessageBytes reads. The numeric fields are Nullable so that InitMessageData can clear
    ''' each of them to Nothing.
    ''' </summary>
    Public OrderID As Nullable(Of UInt64)
    Public ClOrdID As Nullable(Of UInt64)
    Public OrigClOrdID As Nullable(Of UInt64)
    Public SecurityID As Nullable(Of Int64)
    Public Price As Nullable(Of Double)
    Public MarketSegmentID As Nullable(Of Int32)
    Public OrderQty As Nullable(Of Int32)
    Public ExpireDate As Nullable(Of UInt32)
    Public TargetPartyIDSessionID As Nullable(Of UInt32)
    ''' <summary>
    ''' RegulatoryID is on the wire only in version 2. A version 1 build neither writes it nor reads
    ''' it, so for version 1 it only carries whatever value the caller set.
    ''' </summary>
    Public RegulatoryID As Nullable(Of UInt32)
    ''' <summary>
    ''' The three party strings occupy fixed widths of 5, 3 or 7, and 9 bytes. The middle width
    ''' depends on the version.
    ''' </summary>
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public ApplSeqIndicator As Nullable(Of Byte)
    Public ProductComplex As Nullable(Of Byte)
    Public Side As Nullable(Of Byte)
    Public OrdType As Nullable(Of Byte)
    Public PriceValidityCheckType As Nullable(Of Byte)
    Public ExecInst As Nullable(Of Byte)
    Public TimeInForce As Nullable(Of Byte)
    Public TradingCapacity As Nullable(Of Byte)
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String
    Public RegulatoryText As String
    ''' <summary>
    ''' Each free text has a fixed 12-byte width. The three together make up the 36 bytes counted in
    ''' the padding sums in BuildMessageBytes.
    ''' </summary>
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    ''' <summary>
    ''' Each entry becomes one repeating group after the counter byte. The list order is the wire
    ''' order, both when writing and when reading.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)

    ''' <summary>
    ''' This constructor is for composing a message. Only the type and category reach the base, so
    ''' MessageVersion must be 1 or 2 before building, or no body is produced.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIReplaceOrderMultiLeg, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' The version is supplied with the raw bytes because the version alone decides which field
    ''' layout ParseMessageBytes applies to pbData.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIReplaceOrderMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base resets its own state first, then every body field is cleared. LegOrds gets a new
    ''' empty list rather than Nothing, so the For Each loops in BuildMessageBytes and
    ''' BuildMessageXML can iterate without a null check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        Price = Nothing
        MarketSegmentID = Nothing
        OrderQty = Nothing
        ExpireDate = Nothing
        TargetPartyIDSessionID = Nothing
        RegulatoryID = Nothing
        PartyIDTakeUpTradingFirm = Nothing
        PartyIDOrderOriginationFirm = Nothing
        PartyIDBeneficiary = Nothing
        ApplSeqIndicator = Nothing
        ProductComplex = Nothing
        Side = Nothing
        OrdType = Nothing
        PriceValidityCheckType = Nothing
        ExecInst = Nothing
        TimeInForce = Nothing
        TradingCapacity = Nothing
        PartyIDLocationID = Nothing
        CustOrderHandlingInst = Nothing
        RegulatoryText = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        LegOrds = New List(Of ETILegOrd)
    End Sub

    ''' <summary>
    ''' The request header and then the fixed-width body are written into an in-memory stream, and
    ''' that stream's contents are returned.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim m As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(m, Text.Encoding.UTF8)

        ' Any version other than 1 or 2 writes nothing and returns an empty array.
        Select Case Me.MessageVersion
            Case 1, 2
                ' The header must come first. The receiving side reads it with ReadRequestHeader
                ' before any body field.
                Me.WriteRequestHeader(w)

                ETIWriteUInt64(w, OrderID)
                ETIWriteUInt64(w, ClOrdID)
                ETIWriteUInt64(w, OrigClOrdID)
                ETIWriteInt64(w, SecurityID)
                ' Price, OrderQty and ExpireDate each go through a type-specific helper. Their
                ' on-wire encoding therefore comes from those helpers, not from the field's .NET
                ' type.
                ETIWritePriceType(w, Price)
                ETIWriteInt32(w, MarketSegmentID)
                ETIWriteQty(w, OrderQty)
                ETIWriteLocalMktDate(w, ExpireDate)
                ETIWriteUInt32(w, TargetPartyIDSessionID)
                ' Version 1 has no RegulatoryID and a 3-byte order origination firm. Version 2
                ' adds the 4-byte RegulatoryID before the party strings and widens that firm to 7
                ' bytes.
                If MessageVersion = 1 Then
                    ETIWriteString(w, PartyIDTakeUpTradingFirm, 5)
                    ETIWriteString(w, PartyIDOrderOriginationFirm, 3)
                    ETIWriteString(w, PartyIDBeneficiary, 9)
                ElseIf MessageVersion = 2 Then
                    ETIWriteUInt32(w, RegulatoryID)
                    ETIWriteString(w, PartyIDTakeUpTradingFirm, 5)
                    ETIWriteString(w, PartyIDOrderOriginationFirm, 7)
                    ETIWriteString(w, PartyIDBeneficiary, 9)
                End If
                ' These eight one-byte codes are written back to back, making up the 8 bytes
                ' counted in the padding sums.
                ETIWriteUInt8(w, ApplSeqIndicator)
                ETIWriteUInt8(w, ProductComplex)
                ETIWriteUInt8(w, Side)
                ETIWriteUInt8(w, OrdType)
                ETIWriteUInt8(w, PriceValidityCheckType)
                ETIWriteUInt8(w, ExecInst)
                ETIWriteUInt8(w, TimeInForce)
                ETIWriteUInt8(w, TradingCapacity)
                ETIWriteString(w, PartyIDLocationID, 2)
                ' CustOrderHandlingInst (1 byte) and RegulatoryText (20 bytes) exist only in
                ' version 2. They sit between PartyIDLocationID and the free texts.
                If MessageVersion = 2 Then
                    ETIWriteString(w, CustOrderHandlingInst, 1)
                    ETIWriteString(w, RegulatoryText, 20)
                End If
                ETIWriteString(w, FreeText1, 12)
                ETIWriteString(w, FreeText2, 12)
                ETIWriteString(w, FreeText3, 12)
                ' The count is a single byte, so Convert.ToByte throws OverflowException for more
                ' than 255 legs. This happens before any leg is written.
                ETIWriteCounter8(w, Convert.ToByte(LegOrds.Count))
                ' The padding after the counter differs by version. From PartyIDTakeUpTradingFirm
                ' through this pad, the widths add to 5+3+9+8+2+36+1+6 = 70 bytes in version 1. In
                ' version 2, counting from RegulatoryID, they add to 4+5+7+9+8+2+1+20+36+1+3 = 96
                ' bytes.
                If MessageVersion = 1 Then
                    ETIWritePad(w, 6)
                ElseIf MessageVersion = 2 Then
                    ETIWritePad(w, 3)
                End If
                ' Each leg is written as a 2-byte account, the position effect char, then 5
                ' padding bytes. Legs go on the wire in list order.
                For Each oLegOrd As ETILegOrd In LegOrds
                    ' The counter byte and this loop both read LegOrds during the same build. The
                    ' count therefore matches the number of groups written as long as the list is
                    ' not changed while building.
                    ETIWriteString(w, oLegOrd.LegAccount, 2)
                    ETIWriteChar(w, oLegOrd.LegPositionEffect)
                    ETIWritePad(w, 5)
                Next
        End Select

        ' ToArray returns only the bytes actually written, not the stream's spare capacity.
        Return m.ToArray()
    End Function

    ''' <summary>
    ''' Reading must follow the write order exactly. One extra or missing field shifts every later
    ''' field.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Reading starts at offset 0, so pbData must begin with the request header that
        ' ReadRequestHeader expects.
        Dim m As New IO.MemoryStream(pbData)
        Dim r As New IO.BinaryReader(m, Text.Encoding.UTF8)
        ' The list is replaced before any branch runs, so legs left from an earlier parse or build
        ' do not survive. For a version other than 1 or 2, nothing is read: LegOrds ends up empty
        ' and every other field keeps its previous value.
        LegOrds = New List(Of ETILegOrd)

        Select Case Me.MessageVersion
            Case 1
                Me.ReadRequestHeader(r)

                OrderID = ETIReadUInt64(r)
                ClOrdID = ETIReadUInt64(r)
                OrigClOrdID = ETIReadUInt64(r)
                SecurityID = ETIReadInt64(r)
                Price = ETIReadPriceType(r)
                MarketSegmentID = ETIReadInt32(r)
                OrderQty = ETIReadQty(r)
                ExpireDate = ETIReadLocalMktDate(r)
                TargetPartyIDSessionID = ETIReadUInt32(r)
                ' In version 1 the order origination firm is 3 bytes, and no RegulatoryID precedes
                ' the party strings.
                PartyIDTakeUpTradingFirm = ETIReadString(r, 5)
                PartyIDOrderOriginationFirm = ETIReadString(r, 3)
                PartyIDBeneficiary = ETIReadString(r, 9)
                ApplSeqIndicator = ETIReadUInt8(r)
                ProductComplex = ETIReadUInt8(r)
                Side = ETIReadUInt8(r)
                OrdType = ETIReadUInt8(r)
                PriceValidityCheckType = ETIReadUInt8(r)
                ExecInst = ETIReadUInt8(r)
                TimeInForce = ETIReadUInt8(r)
                TradingCapacity = ETIReadUInt8(r)
                PartyIDLocationID = ETIReadString(r, 2)
                FreeText1 = ETIReadString(r, 12)
                FreeText2 = ETIReadString(r, 12)
                FreeText3 = ETIReadString(r, 12)
                ' The counter gives the number of leg groups that follow the 6 pad bytes. For
                ' example, a counter of 3 runs i from 0 to 2 and reads three groups, each an
                ' account string, a char and 5 pad bytes. A counter of 0 reads no groups.
                Dim iLegOrdsCount As Nullable(Of Byte) = ETIReadCounter8(r)
                ETIReadPad(r, 6)
                ' Legs are appended to LegOrds in wire order. Each leg is added before its fields
                ' are read.
                For i As Integer = 0 To Convert.ToInt32(iLegOrdsCount) - 1
                    ' Because the leg is added before its fields are read, a read that throws
                    ' partway leaves a partly filled leg at the end of LegOrds.
                    Dim LegOrd As New ETILegOrd
                    LegOrds.Add(LegOrd)
                    LegOrd.LegAccount = ETIReadString(r, 2)
                    LegOrd.LegPositionEffect = ETIReadChar(r)
                    ETIReadPad(r, 5)
                Next
            Case 2
                Me.ReadRequestHeader(r)

                OrderID = ETIReadUInt64(r)
                ClOrdID = ETIReadUInt64(r)
                OrigClOrdID = ETIReadUInt64(r)
                SecurityID = ETIReadInt64(r)
                Price = ETIReadPriceType(r)
                MarketSegmentID = ETIReadInt32(r)
                OrderQty = ETIReadQty(r)
                ExpireDate = ETIReadLocalMktDate(r)
                TargetPartyIDSessionID = ETIReadUInt32(r)
                ' Only the version 2 branch reads RegulatoryID, taken between
                ' TargetPartyIDSessionID and the party strings. Every field after it is therefore
                ' at a later offset than in version 1.
                RegulatoryID = ETIReadUInt32(r)
                PartyIDTakeUpTradingFirm = ETIReadString(r, 5)
                ' The origination firm here is read as 7 bytes to match the version 2 write, not 3
                ' as in version 1.
                PartyIDOrderOriginationFirm = ETIReadString(r, 7)
                PartyIDBeneficiary = ETIReadString(r, 9)
                ApplSeqIndicator = ETIReadUInt8(r)
                ProductComplex = ETIReadUInt8(r)
                Side = ETIReadUInt8(r)
                OrdType = ETIReadUInt8(r)
                PriceValidityCheckType = ETIReadUInt8(r)
                ExecInst = ETIReadUInt8(r)
                TimeInForce = ETIReadUInt8(r)
                TradingCapacity = ETIReadUInt8(r)
                PartyIDLocationID = ETIReadString(r, 2)
                ' These two version 2 fields are read right after PartyIDLocationID and before the
                ' free texts, mirroring the build order.
                CustOrderHandlingInst = ETIReadString(r, 1)
                RegulatoryText = ETIReadString(r, 20)
                FreeText1 = ETIReadString(r, 12)
                FreeText2 = ETIReadString(r, 12)
                FreeText3 = ETIReadString(r, 12)
                Dim iLegOrdsCount As Nullable(Of Byte) = ETIReadCounter8(r)
                ' Version 2 pads 3 bytes here where version 1 pads 6, matching BuildMessageBytes.
                ETIReadPad(r, 3)
                ' The leg loop is the same as in version 1. Only the padding before it differs, so
                ' the groups start at a different offset from the counter's end.
                For i As Integer = 0 To Convert.ToInt32(iLegOrdsCount) - 1
                    Dim LegOrd As New ETILegOrd
                    LegOrds.Add(LegOrd)
                    LegOrd.LegAccount = ETIReadString(r, 2)
                    LegOrd.LegPositionEffect = ETIReadChar(r)
                    ETIReadPad(r, 5)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Builds one element named after MessageType, adds the header through TraceRequestHeader, and
    ''' stores each body field as an attribute. Each leg becomes a child element.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        ' The element is created with an empty namespace, so its name is the enum name of
        ' MessageType.
        Dim oMsg As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsg)

        ' The XML includes the version 2 fields for either version. For a version 1 message they
        ' keep whatever values they held, because the version 1 parse never sets them.
        Me.TraceRequestHeader(oMsg)

        XMLUtil.SaveAttribute(oMsg, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oMsg, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oMsg, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oMsg, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oMsg, "Price", Price)
        XMLUtil.SaveAttribute(oMsg, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oMsg, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(oMsg, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute(oMsg, "TargetPartyIDSessionID", TargetPartyIDSessionID)
        XMLUtil.SaveAttribute(oMsg, "RegulatoryID", RegulatoryID)
        XMLUtil.SaveAttribute(oMsg, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(oMsg, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(oMsg, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute(oMsg, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute(oMsg, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oMsg, "Side", Side)
        XMLUtil.SaveAttribute(oMsg, "OrdType", OrdType)
        XMLUtil.SaveAttribute(oMsg, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute(oMsg, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(oMsg, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(oMsg, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(oMsg, "PartyIDLocationID", PartyIDLocationID)
        XMLUtil.SaveAttribute(oMsg, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(oMsg, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(oMsg, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(oMsg, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(oMsg, "FreeText3", FreeText3)
        Dim oLegOrdNode As XmlNode
        ' One LegOrd child element is appended per leg, in list order. With an empty list, the
        ' message element has attributes only.
        For Each oLegOrd As ETILegOrd In LegOrds
            oLegOrdNode = oDoc.CreateNode(XmlNodeType.Element, "LegOrd", "")
            oMsg.AppendChild(oLegOrdNode)
            XMLUtil.SaveAttribute(oLegOrdNode, "LegAccount", oLegOrd.LegAccount)
            XMLUtil.SaveAttribute(oLegOrdNode, "LegPositionEffect", oLegOrd.LegPositionEffect)
        Next

        ' The element's OuterXml is returned rather than the document's, so the string holds just
        ' the message element and its children.
        Return oMsg.OuterXml
    End Function

    ''' <summary>
    ''' Reports True for every instance of this message, whatever its version.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
