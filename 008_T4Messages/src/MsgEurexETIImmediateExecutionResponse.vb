Option Explicit On
Option Strict On
Imports System.IO
Imports System.Xml
Imports T4.Utility

''' <summary>
''' Immediate execution response, an Order-category message. It holds the matching-engine
''' response header and the fixed order fields. Repeating fill records follow, then repeating
''' leg execution records. Versions 1 and 2 share one layout.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIImmediateExecutionResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' The scalar fields are nullable. InitMessageData resets each of them to Nothing, and
    ''' ParseMessageBytes assigns each one from the matching ETIRead helper. A field that was never
    ''' set is passed to its ETIWrite helper as Nothing.
    ''' </summary>
    Public OrderID As ULong?
    Public ClOrdID As ULong?
    Public OrigClOrdID As ULong?
    Public SecurityID As Long?
    ''' <summary>
    ''' Although it is an ID, ExecID is a Date. It is written and read with the same UTC timestamp
    ''' helpers as the two TrdRegTS fields, so any change to its type must change both helper calls.
    ''' </summary>
    Public ExecID As Date?
    Public TrdRegTSEntryTime As Date?
    Public TrdRegTSTimePriority As Date?
    Public MarketSegmentID As Integer?
    ''' <summary>
    ''' LeavesQty, CumQty and CxlQty go through the ETIWriteQty and ETIReadQty helpers rather than
    ''' the plain Int32 ones. Keep that pairing if the quantity encoding changes.
    ''' </summary>
    Public LeavesQty As Integer?
    Public CumQty As Integer?
    Public CxlQty As Integer?
    Public ExecRestatementReason As UShort?
    Public ProductComplex As Byte?
    Public OrdStatus As Char?
    Public ExecType As Char?
    Public Triggered As Byte?
    ''' <summary>
    ''' List order is wire order and XML order. Fills can hold at most 255 entries and LegExecs at
    ''' most 65535, because their counts are converted to Byte and UInt16 when the message is built.
    ''' </summary>
    Public Fills As List(Of ETIFill)
    Public LegExecs As List(Of ETIInstrumentLegExec)

    ''' <summary>
    ''' This constructor passes only the type and category, so no message version is set here.
    ''' BuildMessageBytes writes bytes only when MessageVersion is 1 or 2.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIImmediateExecutionResponse, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' The version given here chooses the Select Case branch that BuildMessageBytes and
    ''' ParseMessageBytes run. Only versions 1 and 2 have a layout.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIImmediateExecutionResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The lists start empty rather than Nothing, so the build and trace code can take Count
    ''' and iterate without null checks.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base class resets its own state first, and only then are the fields declared in this
        ' class cleared.
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        TrdRegTSEntryTime = Nothing
        TrdRegTSTimePriority = Nothing
        MarketSegmentID = Nothing
        LeavesQty = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        ExecRestatementReason = Nothing
        ProductComplex = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        Triggered = Nothing
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Every write appends to this MemoryStream in call order, and ToArray returns exactly what
        ' was written. The UTF8 encoding given to the BinaryWriter applies to any characters the
        ' writer itself encodes.
        Dim objMemoryStream As New MemoryStream
        Dim objBW As New BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        ' There is no Case Else, so any version other than 1 or 2 yields an empty byte array.
        Select Case MessageVersion
            Case 1
                ' The matching-engine response header always comes first. From here to the seven
                ' pad bytes, the call sequence is the wire order. ParseMessageBytes reads the same
                ' sequence, so reordering, adding or removing a call here shifts every later field
                ' unless the parse side changes with it.
                Me.WriteResponseHeaderME(objBW)
                Me.ETIWriteUInt64(objBW, Me.OrderID)
                Me.ETIWriteUInt64(objBW, Me.ClOrdID)
                Me.ETIWriteUInt64(objBW, Me.OrigClOrdID)
                ' SecurityID is signed, while the three IDs above it are unsigned. The helper
                ' chosen here must match the one ParseMessageBytes uses: ETIReadInt64 here,
                ' ETIReadUInt64 for the three IDs.
                Me.ETIWriteInt64(objBW, Me.SecurityID)
                Me.ETIWriteUTCTimestamp(objBW, Me.ExecID)
                Me.ETIWriteUTCTimestamp(objBW, Me.TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(objBW, Me.TrdRegTSTimePriority)
                Me.ETIWriteInt32(objBW, Me.MarketSegmentID)
                Me.ETIWriteQty(objBW, Me.LeavesQty)
                Me.ETIWriteQty(objBW, Me.CumQty)
                Me.ETIWriteQty(objBW, Me.CxlQty)
                ' Both group counters come from the list sizes and sit in the fixed block; the
                ' records follow the seven pad bytes. The counters run leg execs first, but
                ' the records run fills first, and ParseMessageBytes depends on both orders.
                Me.ETIWriteCounter16(objBW, Convert.ToUInt16(Me.LegExecs.Count))
                Me.ETIWriteUInt16(objBW, Me.ExecRestatementReason)
                Me.ETIWriteUInt8(objBW, Me.ProductComplex)
                Me.ETIWriteChar(objBW, Me.OrdStatus)
                Me.ETIWriteChar(objBW, Me.ExecType)
                Me.ETIWriteUInt8(objBW, Me.Triggered)
                ' Convert.ToByte throws OverflowException above 255 fills. The
                ' Convert.ToUInt16 above throws above 65535 leg execs.
                Me.ETIWriteCounter8(objBW, Convert.ToByte(Me.Fills.Count))
                ' Example: with two fills and one leg exec, the fixed block carries a leg exec
                ' counter of 1, then later a fill counter of 2. After these seven pad bytes come
                ' two fill records, then one leg exec record.
                Me.ETIWritePad(objBW, Convert.ToUInt16(7))
                ' Each fill ends with three pad bytes and each leg exec with six.
                ' ParseMessageBytes skips exactly these counts, so a change here must be
                ' matched there.
                For Each objFill As ETIFill In Me.Fills
                    ' Each fill is written in the same field order that ParseMessageBytes reads
                    ' it: price, quantity, match ID, exec ID, liquidity indicator, then padding.
                    Me.ETIWritePriceType(objBW, objFill.FillPx)
                    Me.ETIWriteQty(objBW, objFill.FillQty)
                    Me.ETIWriteUInt32(objBW, objFill.FillMatchID)
                    Me.ETIWriteInt32(objBW, objFill.FillExecID)
                    Me.ETIWriteUInt8(objBW, objFill.FillLiquidityInd)
                    Me.ETIWritePad(objBW, Convert.ToUInt16(3))
                Next
                ' Leg exec records are written only after every fill record. A reader therefore
                ' has to consume all the fills before it reaches the first leg.
                For Each objLegExec As ETIInstrumentLegExec In Me.LegExecs
                    Me.ETIWriteInt64(objBW, objLegExec.LegSecurityID)
                    Me.ETIWritePriceType(objBW, objLegExec.LegLastPx)
                    Me.ETIWriteQty(objBW, objLegExec.LegLastQty)
                    Me.ETIWriteInt32(objBW, objLegExec.LegExecID)
                    Me.ETIWriteUInt8(objBW, objLegExec.LegSide)
                    ' NoFillsIndex is written as a single byte, so it can hold values from 0 to
                    ' 255.
                    Me.ETIWriteUInt8(objBW, objLegExec.NoFillsIndex)
                    Me.ETIWritePad(objBW, Convert.ToUInt16(6))
                Next
            ' This branch repeats Case 1 byte for byte. For the two versions to stay identical, a
            ' layout change must be made in both branches here and in both branches of
            ' ParseMessageBytes.
            Case 2
                Me.WriteResponseHeaderME(objBW)
                Me.ETIWriteUInt64(objBW, Me.OrderID)
                Me.ETIWriteUInt64(objBW, Me.ClOrdID)
                Me.ETIWriteUInt64(objBW, Me.OrigClOrdID)
                Me.ETIWriteInt64(objBW, Me.SecurityID)
                Me.ETIWriteUTCTimestamp(objBW, Me.ExecID)
                Me.ETIWriteUTCTimestamp(objBW, Me.TrdRegTSEntryTime)
                Me.ETIWriteUTCTimestamp(objBW, Me.TrdRegTSTimePriority)
                Me.ETIWriteInt32(objBW, Me.MarketSegmentID)
                Me.ETIWriteQty(objBW, Me.LeavesQty)
                Me.ETIWriteQty(objBW, Me.CumQty)
                Me.ETIWriteQty(objBW, Me.CxlQty)
                Me.ETIWriteCounter16(objBW, Convert.ToUInt16(Me.LegExecs.Count))
                Me.ETIWriteUInt16(objBW, Me.ExecRestatementReason)
                Me.ETIWriteUInt8(objBW, Me.ProductComplex)
                Me.ETIWriteChar(objBW, Me.OrdStatus)
                Me.ETIWriteChar(objBW, Me.ExecType)
                Me.ETIWriteUInt8(objBW, Me.Triggered)
                Me.ETIWriteCounter8(objBW, Convert.ToByte(Me.Fills.Count))
                Me.ETIWritePad(objBW, Convert.ToUInt16(7))
                For Each objFill As ETIFill In Me.Fills
                    Me.ETIWritePriceType(objBW, objFill.FillPx)
                    Me.ETIWriteQty(objBW, objFill.FillQty)
                    Me.ETIWriteUInt32(objBW, objFill.FillMatchID)
                    Me.ETIWriteInt32(objBW, objFill.FillExecID)
                    Me.ETIWriteUInt8(objBW, objFill.FillLiquidityInd)
                    Me.ETIWritePad(objBW, Convert.ToUInt16(3))
                Next
                For Each objLegExec As ETIInstrumentLegExec In Me.LegExecs
                    Me.ETIWriteInt64(objBW, objLegExec.LegSecurityID)
                    Me.ETIWritePriceType(objBW, objLegExec.LegLastPx)
                    Me.ETIWriteQty(objBW, objLegExec.LegLastQty)
                    Me.ETIWriteInt32(objBW, objLegExec.LegExecID)
                    Me.ETIWriteUInt8(objBW, objLegExec.LegSide)
                    Me.ETIWriteUInt8(objBW, objLegExec.NoFillsIndex)
                    Me.ETIWritePad(objBW, Convert.ToUInt16(6))
                Next
        End Select

        ' If no Case matched, nothing was written and the array has zero length.
        Return objMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        ' The reader walks pbData from its start in strict sequence. Nothing checks the position
        ' once the last record has been read, so bytes beyond the layout are ignored.
        Dim objMemoryStream As New MemoryStream(pbData)
        Dim objBR As New BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

        ' This must mirror BuildMessageBytes field for field and pad for pad. Other versions
        ' leave all fields as they were.
        Select Case MessageVersion
            Case 1
                ' The header is consumed first, which leaves the stream positioned at OrderID, the
                ' first field of this message.
                Me.ReadResponseHeaderME(objBR)
                Me.OrderID = Me.ETIReadUInt64(objBR)
                Me.ClOrdID = Me.ETIReadUInt64(objBR)
                Me.OrigClOrdID = Me.ETIReadUInt64(objBR)
                Me.SecurityID = Me.ETIReadInt64(objBR)
                Me.ExecID = Me.ETIReadUTCTimestamp(objBR)
                Me.TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(objBR)
                Me.TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(objBR)
                Me.MarketSegmentID = Me.ETIReadInt32(objBR)
                Me.LeavesQty = Me.ETIReadQty(objBR)
                Me.CumQty = Me.ETIReadQty(objBR)
                Me.CxlQty = Me.ETIReadQty(objBR)
                ' The counts are held in locals because the records they govern only start
                ' after the fixed block and its seven pad bytes.
                Dim iNoLegExecs As UInt16? = Me.ETIReadCounter16(objBR)
                Me.ExecRestatementReason = Me.ETIReadUInt16(objBR)
                Me.ProductComplex = Me.ETIReadUInt8(objBR)
                Me.OrdStatus = Me.ETIReadChar(objBR)
                Me.ExecType = Me.ETIReadChar(objBR)
                Me.Triggered = Me.ETIReadUInt8(objBR)
                ' The fill counter sits in the same place ETIWriteCounter8 put it, between
                ' Triggered and the pad bytes. Reading it anywhere else would misalign every field
                ' after it.
                Dim iNoFills As Byte? = Me.ETIReadCounter8(objBR)
                ' Skipping the seven pad bytes leaves the stream at the first fill record. With a
                ' fill count of 0, it is at the first leg exec record instead.
                Me.ETIReadPad(objBR, Convert.ToUInt16(7))
                ' Both lists are replaced here, so any entries held before the parse are
                ' discarded.
                Me.Fills = New List(Of ETIFill)
                ' A null counter converts to 0, so the loop then runs no times.
                For iIdx = 0 To Convert.ToInt32(iNoFills) - 1
                    Dim objFill As New ETIFill
                    ' The fill is added before its fields are read. If a read fails partway,
                    ' the list keeps a partly filled entry.
                    Me.Fills.Add(objFill)
                    ' Example: a fill counter of 3 runs the loop for 0 To 2. It reads three
                    ' records, each made of five fields and three pad bytes, before the leg exec
                    ' loop starts.
                    objFill.FillPx = Me.ETIReadPriceType(objBR)
                    objFill.FillQty = Me.ETIReadQty(objBR)
                    objFill.FillMatchID = Me.ETIReadUInt32(objBR)
                    objFill.FillExecID = Me.ETIReadInt32(objBR)
                    objFill.FillLiquidityInd = Me.ETIReadUInt8(objBR)
                    Me.ETIReadPad(objBR, Convert.ToUInt16(3))
                Next
                Me.LegExecs = New List(Of ETIInstrumentLegExec)
                ' The leg exec count was read back in the fixed block, ahead of the fill counter,
                ' but it is used only now. A count of 0 or Nothing gives 0 To -1, so the loop does
                ' not run and LegExecs stays empty.
                For iIdx = 0 To Convert.ToInt32(iNoLegExecs) - 1
                    Dim objLegExec As New ETIInstrumentLegExec
                    ' As with fills, each leg exec is added before its fields are read. A read
                    ' that fails partway therefore leaves a partly filled last entry in LegExecs.
                    Me.LegExecs.Add(objLegExec)
                    objLegExec.LegSecurityID = Me.ETIReadInt64(objBR)
                    objLegExec.LegLastPx = Me.ETIReadPriceType(objBR)
                    objLegExec.LegLastQty = Me.ETIReadQty(objBR)
                    objLegExec.LegExecID = Me.ETIReadInt32(objBR)
                    objLegExec.LegSide = Me.ETIReadUInt8(objBR)
                    objLegExec.NoFillsIndex = Me.ETIReadUInt8(objBR)
                    Me.ETIReadPad(objBR, Convert.ToUInt16(6))
                Next
            ' This branch mirrors Case 1 read for read, so for the two versions to stay identical,
            ' both branches must change together with BuildMessageBytes.
            Case 2
                Me.ReadResponseHeaderME(objBR)
                Me.OrderID = Me.ETIReadUInt64(objBR)
                Me.ClOrdID = Me.ETIReadUInt64(objBR)
                Me.OrigClOrdID = Me.ETIReadUInt64(objBR)
                Me.SecurityID = Me.ETIReadInt64(objBR)
                Me.ExecID = Me.ETIReadUTCTimestamp(objBR)
                Me.TrdRegTSEntryTime = Me.ETIReadUTCTimestamp(objBR)
                Me.TrdRegTSTimePriority = Me.ETIReadUTCTimestamp(objBR)
                Me.MarketSegmentID = Me.ETIReadInt32(objBR)
                Me.LeavesQty = Me.ETIReadQty(objBR)
                Me.CumQty = Me.ETIReadQty(objBR)
                Me.CxlQty = Me.ETIReadQty(objBR)
                Dim iNoLegExecs As UInt16? = Me.ETIReadCounter16(objBR)
                Me.ExecRestatementReason = Me.ETIReadUInt16(objBR)
                Me.ProductComplex = Me.ETIReadUInt8(objBR)
                Me.OrdStatus = Me.ETIReadChar(objBR)
                Me.ExecType = Me.ETIReadChar(objBR)
                Me.Triggered = Me.ETIReadUInt8(objBR)
                Dim iNoFills As Byte? = Me.ETIReadCounter8(objBR)
                Me.ETIReadPad(objBR, Convert.ToUInt16(7))
                Me.Fills = New List(Of ETIFill)
                For iIdx = 0 To Convert.ToInt32(iNoFills) - 1
                    Dim objFill As New ETIFill
                    Me.Fills.Add(objFill)
                    objFill.FillPx = Me.ETIReadPriceType(objBR)
                    objFill.FillQty = Me.ETIReadQty(objBR)
                    objFill.FillMatchID = Me.ETIReadUInt32(objBR)
                    objFill.FillExecID = Me.ETIReadInt32(objBR)
                    objFill.FillLiquidityInd = Me.ETIReadUInt8(objBR)
                    Me.ETIReadPad(objBR, Convert.ToUInt16(3))
                Next
                Me.LegExecs = New List(Of ETIInstrumentLegExec)
                For iIdx = 0 To Convert.ToInt32(iNoLegExecs) - 1
                    Dim objLegExec As New ETIInstrumentLegExec
                    Me.LegExecs.Add(objLegExec)
                    objLegExec.LegSecurityID = Me.ETIReadInt64(objBR)
                    objLegExec.LegLastPx = Me.ETIReadPriceType(objBR)
                    objLegExec.LegLastQty = Me.ETIReadQty(objBR)
                    objLegExec.LegExecID = Me.ETIReadInt32(objBR)
                    objLegExec.LegSide = Me.ETIReadUInt8(objBR)
                    objLegExec.NoFillsIndex = Me.ETIReadUInt8(objBR)
                    Me.ETIReadPad(objBR, Convert.ToUInt16(6))
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Fills and leg execs become child elements in list order. Counters and pad bytes are not
    ''' traced, so the counts are only visible as the number of child elements.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' Each call builds a new XmlDocument. Its root element is named after MessageType's string
        ' form and carries no namespace.
        Dim objXMLDoc As New XmlDocument
        Dim objXMLNode As XmlNode
        objXMLNode = objXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(objXMLNode)

        ' The header attributes go onto the root element before this class's own attributes.
        ' Attribute order therefore follows the wire order of the fixed block.
        Me.TraceResponseHeaderME(objXMLNode)
        XMLUtil.SaveAttribute(objXMLNode, "OrderID", Me.OrderID)
        XMLUtil.SaveAttribute(objXMLNode, "ClOrdID", Me.ClOrdID)
        XMLUtil.SaveAttribute(objXMLNode, "OrigClOrdID", Me.OrigClOrdID)
        XMLUtil.SaveAttribute(objXMLNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(objXMLNode, "ExecID", Me.ExecID)
        XMLUtil.SaveAttribute(objXMLNode, "TrdRegTSEntryTime", Me.TrdRegTSEntryTime)
        XMLUtil.SaveAttribute(objXMLNode, "TrdRegTSTimePriority", Me.TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(objXMLNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(objXMLNode, "LeavesQty", Me.LeavesQty)
        XMLUtil.SaveAttribute(objXMLNode, "CumQty", Me.CumQty)
        XMLUtil.SaveAttribute(objXMLNode, "CxlQty", Me.CxlQty)
        XMLUtil.SaveAttribute(objXMLNode, "ExecRestatementReason", Me.ExecRestatementReason)
        XMLUtil.SaveAttribute(objXMLNode, "ProductComplex", Me.ProductComplex)
        XMLUtil.SaveAttribute(objXMLNode, "OrdStatus", Me.OrdStatus)
        XMLUtil.SaveAttribute(objXMLNode, "ExecType", Me.ExecType)
        XMLUtil.SaveAttribute(objXMLNode, "Triggered", Me.Triggered)
        ' Every Fill element is appended before any InstrumentLegExec element. This matches the
        ' record order on the wire, not the counter order in the fixed block.
        For Each objFill As ETIFill In Me.Fills
            Dim objEntryNode As XmlNode
            objEntryNode = objXMLDoc.CreateNode(XmlNodeType.Element, "Fill", "")
            objXMLNode.AppendChild(objEntryNode)
            XMLUtil.SaveAttribute(objEntryNode, "FillPx", objFill.FillPx)
            XMLUtil.SaveAttribute(objEntryNode, "FillQty", objFill.FillQty)
            XMLUtil.SaveAttribute(objEntryNode, "FillMatchID", objFill.FillMatchID)
            XMLUtil.SaveAttribute(objEntryNode, "FillExecID", objFill.FillExecID)
            XMLUtil.SaveAttribute(objEntryNode, "FillLiquidityInd", objFill.FillLiquidityInd)
        Next
        For Each objLegExec As ETIInstrumentLegExec In Me.LegExecs
            Dim objEntryNode As XmlNode
            ' The element name InstrumentLegExec is fixed here and is separate from the class
            ' name, so renaming ETIInstrumentLegExec leaves the trace unchanged.
            objEntryNode = objXMLDoc.CreateNode(XmlNodeType.Element, "InstrumentLegExec", "")
            objXMLNode.AppendChild(objEntryNode)
            XMLUtil.SaveAttribute(objEntryNode, "LegSecurityID", objLegExec.LegSecurityID)
            XMLUtil.SaveAttribute(objEntryNode, "LegLastPx", objLegExec.LegLastPx)
            XMLUtil.SaveAttribute(objEntryNode, "LegLastQty", objLegExec.LegLastQty)
            XMLUtil.SaveAttribute(objEntryNode, "LegExecID", objLegExec.LegExecID)
            XMLUtil.SaveAttribute(objEntryNode, "LegSide", objLegExec.LegSide)
            XMLUtil.SaveAttribute(objEntryNode, "NoFillsIndex", objLegExec.NoFillsIndex)
        Next

        ' OuterXml is taken from the root element rather than the document, so the string contains
        ' only that element and its children, with no XML declaration.
        Return objXMLNode.OuterXml
    End Function

    ''' <summary>
    ''' Of the classes in this group, only this one overrides UsesMsgSeqNum, and it returns True
    ''' for every instance and version.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' The value is fixed. It does not depend on MessageVersion or on any field set by
            ' parsing or by callers.
            Return True
        End Get
    End Property

End Class
