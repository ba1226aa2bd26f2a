' Represents one book order execution message as public nullable fields plus two repeating groups,
' fills and instrument leg executions, and converts it between those fields, a fixed binary layout
' and an XML trace. BuildMessageBytes writes the fields in wire order and ParseMessageBytes reads
' them back in the same order, so a field added to one must be added at the same position in the
' other. Both group counts sit in the fixed block ahead of the groups, and all fill rows precede
' the leg rows. InitMessageData resets the object to an empty state with both lists allocated.
Imports System.IO
Imports System.Xml

''' <summary>
''' Marked as not CLS compliant because the public fields expose unsigned types such as ULong and
''' UShort.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIBookOrderExecution
    Inherits MsgEurexETIBase

    '//////////////////////////////////////////////////////////////////////////////////////
    '// Interface
    '//////////////////////////////////////////////////////////////////////////////////////
    Public Sub New()
        ' Empty constructor for an outgoing message; the type and category passed here are the
        ' same for every instance of this class.
        MyBase.New(MessageType.EurexETIBookOrderExecution, MessageCategory.Order)
    End Sub

    Public Sub New( _
            ByVal piMessageVersion As Short, _
            ByVal pbData As Byte())
        ' Passes the version and raw bytes to the base class along with the same type and
        ' category; this version decides which Select Case branch both byte methods take.
        MyBase.New(MessageType.EurexETIBookOrderExecution, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////
    '// Table Events
    '//////////////////////////////////////////////////////////////////////////////////////
    Protected Overrides Sub InitMessageData()
        ' Base state is reset first, then each field of this message goes back to Nothing, so an
        ' unset value stays distinguishable from zero.
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        MarketSegmentID = Nothing
        LeavesQty = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        ExecRestatementReason = Nothing
        ProductComplex = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        Triggered = Nothing
        ' The lists are allocated rather than left as Nothing because BuildMessageBytes reads
        ' Fills.Count and LegExecs.Count and both builders iterate them; an empty message
        ' therefore writes counts of zero and no rows.
        Fills = New List(Of ETIFill)
        LegExecs = New List(Of ETIInstrumentLegExec)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The stream grows as fields are written, and the result holds only what the selected
        ' version branch writes.
        Dim msStream As New MemoryStream
        Dim uStream As New BinaryWriter(msStream, System.Text.Encoding.UTF8)

        ' Versions 1 and 2 share one layout here; for any other version nothing is written and an
        ' empty array is returned.
        Select Case MessageVersion
            Case 1, 2
                WriteRBCHeaderME(uStream)
                ETIWriteUInt64(uStream, OrderID)
                ETIWriteUInt64(uStream, ClOrdID)
                ETIWriteUInt64(uStream, OrigClOrdID)
                ETIWriteInt64(uStream, SecurityID)
                ETIWriteUTCTimestamp(uStream, ExecID)
                ETIWriteInt32(uStream, MarketSegmentID)
                ETIWriteQty(uStream, LeavesQty)
                ETIWriteQty(uStream, CumQty)
                ETIWriteQty(uStream, CxlQty)
                ' The leg count is written before the fill count even though fill rows come first
                ' on the wire; Convert.ToUInt16 throws OverflowException if the list holds more
                ' than 65,535 entries.
                ETIWriteCounter16(uStream, Convert.ToUInt16(LegExecs.Count))
                ETIWriteUInt16(uStream, ExecRestatementReason)
                ETIWriteUInt8(uStream, ProductComplex)
                ETIWriteChar(uStream, OrdStatus)
                ETIWriteChar(uStream, ExecType)
                ETIWriteUInt8(uStream, Triggered)
                ' The fill counter is a single byte, so Convert.ToByte throws OverflowException
                ' for 256 or more fills; for example, 3 fills write the byte 3 followed by exactly
                ' three fill rows.
                ETIWriteCounter8(uStream, Convert.ToByte(Fills.Count))
                ' Seven pad bytes close the fixed block before the repeating groups begin.
                ETIWritePad(uStream, 7)
                ' Each fill row holds price, quantity, match ID, exec ID and liquidity indicator,
                ' then three pad bytes, written in list order so the reader can rebuild the list
                ' by position.
                For Each vRow As ETIFill In Fills
                    ETIWritePriceType(uStream, vRow.FillPx)
                    ETIWriteQty(uStream, vRow.FillQty)
                    ETIWriteUInt32(uStream, vRow.FillMatchID)
                    ETIWriteInt32(uStream, vRow.FillExecID)
                    ETIWriteUInt8(uStream, vRow.FillLiquidityInd)
                    ETIWritePad(uStream, 3)
                Next vRow
                ' Each leg row holds leg security ID, price, quantity, exec ID, side and
                ' NoFillsIndex, then six pad bytes, and all leg rows follow the last fill row.
                For Each vRow As ETIInstrumentLegExec In LegExecs
                    ETIWriteInt64(uStream, vRow.LegSecurityID)
                    ETIWritePriceType(uStream, vRow.LegLastPx)
                    ETIWriteQty(uStream, vRow.LegLastQty)
                    ETIWriteInt32(uStream, vRow.LegExecID)
                    ETIWriteUInt8(uStream, vRow.LegSide)
                    ETIWriteUInt8(uStream, vRow.NoFillsIndex)
                    ETIWritePad(uStream, 6)
                Next vRow
        End Select

        ' ToArray returns every byte written to the stream, whatever the stream's current
        ' position.
        Return msStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes( _
            ByVal pbData As Byte())
        ' The reader walks the array from its start, and each read must match the width and order
        ' of the corresponding write in BuildMessageBytes.
        Dim msStream As New MemoryStream(pbData)
        Dim uStream As New BinaryReader(msStream, System.Text.Encoding.UTF8)
        ' The counts are kept in locals rather than fields because, once parsing is done, they are
        ' implied by the list sizes.
        Dim LegExecsCount As System.Nullable(Of UShort)
        Dim FillsCount As System.Nullable(Of Byte)

        ' Versions 1 and 2 decode the same layout in two identical branches; any other version
        ' reads nothing and leaves the fields as they were.
        Select Case MessageVersion
            Case 1
                ReadRBCHeaderME(uStream)
                OrderID = ETIReadUInt64(uStream)
                ClOrdID = ETIReadUInt64(uStream)
                OrigClOrdID = ETIReadUInt64(uStream)
                SecurityID = ETIReadInt64(uStream)
                ExecID = ETIReadUTCTimestamp(uStream)
                MarketSegmentID = ETIReadInt32(uStream)
                LeavesQty = ETIReadQty(uStream)
                CumQty = ETIReadQty(uStream)
                CxlQty = ETIReadQty(uStream)
                ' The leg count is read here but used only after all fill rows have been consumed,
                ' mirroring the write order.
                LegExecsCount = ETIReadCounter16(uStream)
                ExecRestatementReason = ETIReadUInt16(uStream)
                ProductComplex = ETIReadUInt8(uStream)
                OrdStatus = ETIReadChar(uStream)
                ExecType = ETIReadChar(uStream)
                Triggered = ETIReadUInt8(uStream)
                ' The loop below runs once per counted fill, and a count of 0 leaves Fills empty.
                FillsCount = ETIReadCounter8(uStream)
                ' Skipping the seven pad bytes puts the reader at the first fill row.
                ETIReadPad(uStream, 7)
                ' A fresh list replaces whatever the object held before, so parsing again does not
                ' append to earlier rows.
                Fills = New List(Of ETIFill)
                ' For example, a count of 2 gives vI = 0 To 1 and reads two fill rows.
                For vI As Integer = 0 To Convert.ToInt32(FillsCount) - 1
                    Dim NewFill As New ETIFill
                    Fills.Add(NewFill)
                    NewFill.FillPx = ETIReadPriceType(uStream)
                    NewFill.FillQty = ETIReadQty(uStream)
                    NewFill.FillMatchID = ETIReadUInt32(uStream)
                    NewFill.FillExecID = ETIReadInt32(uStream)
                    NewFill.FillLiquidityInd = ETIReadUInt8(uStream)
                    ' The three pad bytes must be consumed, or every later fill and leg field
                    ' would be read from the wrong offset.
                    ETIReadPad(uStream, 3)
                Next vI
                ' Leg rows are read only after every fill row because their position in the buffer
                ' depends on how many fills came first.
                LegExecs = New List(Of ETIInstrumentLegExec)
                For vIR As Integer = 0 To Convert.ToInt32(LegExecsCount) - 1
                    Dim NewInstrumentLegExec As New ETIInstrumentLegExec
                    LegExecs.Add(NewInstrumentLegExec)
                    NewInstrumentLegExec.LegSecurityID = ETIReadInt64(uStream)
                    NewInstrumentLegExec.LegLastPx = ETIReadPriceType(uStream)
                    NewInstrumentLegExec.LegLastQty = ETIReadQty(uStream)
                    NewInstrumentLegExec.LegExecID = ETIReadInt32(uStream)
                    NewInstrumentLegExec.LegSide = ETIReadUInt8(uStream)
                    NewInstrumentLegExec.NoFillsIndex = ETIReadUInt8(uStream)
                    ETIReadPad(uStream, 6)
                Next vIR
            ' These are the same reads as in the version 1 branch; because the writer handles both
            ' versions in one case, a layout change for only one version must also split that
            ' case.
            Case 2
                ReadRBCHeaderME(uStream)
                OrderID = ETIReadUInt64(uStream)
                ClOrdID = ETIReadUInt64(uStream)
                OrigClOrdID = ETIReadUInt64(uStream)
                SecurityID = ETIReadInt64(uStream)
                ExecID = ETIReadUTCTimestamp(uStream)
                MarketSegmentID = ETIReadInt32(uStream)
                LeavesQty = ETIReadQty(uStream)
                CumQty = ETIReadQty(uStream)
                CxlQty = ETIReadQty(uStream)
                LegExecsCount = ETIReadCounter16(uStream)
                ExecRestatementReason = ETIReadUInt16(uStream)
                ProductComplex = ETIReadUInt8(uStream)
                OrdStatus = ETIReadChar(uStream)
                ExecType = ETIReadChar(uStream)
                Triggered = ETIReadUInt8(uStream)
                FillsCount = ETIReadCounter8(uStream)
                ETIReadPad(uStream, 7)
                Fills = New List(Of ETIFill)
                For vIR As Integer = 0 To Convert.ToInt32(FillsCount) - 1
                    Dim NewFill As New ETIFill
                    Fills.Add(NewFill)
                    NewFill.FillPx = ETIReadPriceType(uStream)
                    NewFill.FillQty = ETIReadQty(uStream)
                    NewFill.FillMatchID = ETIReadUInt32(uStream)
                    NewFill.FillExecID = ETIReadInt32(uStream)
                    NewFill.FillLiquidityInd = ETIReadUInt8(uStream)
                    ETIReadPad(uStream, 3)
                Next vIR
                LegExecs = New List(Of ETIInstrumentLegExec)
                For vIR As Integer = 0 To Convert.ToInt32(LegExecsCount) - 1
                    Dim NewInstrumentLegExec As New ETIInstrumentLegExec
                    LegExecs.Add(NewInstrumentLegExec)
                    NewInstrumentLegExec.LegSecurityID = ETIReadInt64(uStream)
                    NewInstrumentLegExec.LegLastPx = ETIReadPriceType(uStream)
                    NewInstrumentLegExec.LegLastQty = ETIReadQty(uStream)
                    NewInstrumentLegExec.LegExecID = ETIReadInt32(uStream)
                    NewInstrumentLegExec.LegSide = ETIReadUInt8(uStream)
                    NewInstrumentLegExec.NoFillsIndex = ETIReadUInt8(uStream)
                    ETIReadPad(uStream, 6)
                Next vIR
        End Select
    End Sub

    ''' <summary>
    ''' Builds a trace as a single element named after the message type, with the header and scalar
    ''' fields as attributes and one child element for each group row.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim tXmlNode As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(tXmlNode)

        ' Header attributes are added before the message fields, so they appear first on the
        ' element.
        TraceRBCHeaderME(tXmlNode)
        XMLUtil.SaveAttribute(tXmlNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute(tXmlNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(tXmlNode, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(tXmlNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(tXmlNode, "ExecID", ExecID)
        XMLUtil.SaveAttribute(tXmlNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(tXmlNode, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(tXmlNode, "CumQty", CumQty)
        XMLUtil.SaveAttribute(tXmlNode, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(tXmlNode, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(tXmlNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(tXmlNode, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(tXmlNode, "ExecType", ExecType)
        XMLUtil.SaveAttribute(tXmlNode, "Triggered", Triggered)
        ' No count attribute is written, because the number of Fill children carries it, in list
        ' order.
        For Each vRow As ETIFill In Fills
            Dim vChildElement As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "Fill", "")
            tXmlNode.AppendChild(vChildElement)
            XMLUtil.SaveAttribute(vChildElement, "FillPx", vRow.FillPx)
            XMLUtil.SaveAttribute(vChildElement, "FillQty", vRow.FillQty)
            XMLUtil.SaveAttribute(vChildElement, "FillMatchID", vRow.FillMatchID)
            XMLUtil.SaveAttribute(vChildElement, "FillExecID", vRow.FillExecID)
            XMLUtil.SaveAttribute(vChildElement, "FillLiquidityInd", vRow.FillLiquidityInd)
        Next vRow
        ' InstrumentLegExec children come after all Fill children, as they do on the wire.
        For Each vRow As ETIInstrumentLegExec In LegExecs
            Dim vChildElement As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "InstrumentLegExec", "")
            tXmlNode.AppendChild(vChildElement)
            XMLUtil.SaveAttribute(vChildElement, "LegSecurityID", vRow.LegSecurityID)
            XMLUtil.SaveAttribute(vChildElement, "LegLastPx", vRow.LegLastPx)
            XMLUtil.SaveAttribute(vChildElement, "LegLastQty", vRow.LegLastQty)
            XMLUtil.SaveAttribute(vChildElement, "LegExecID", vRow.LegExecID)
            XMLUtil.SaveAttribute(vChildElement, "LegSide", vRow.LegSide)
            XMLUtil.SaveAttribute(vChildElement, "NoFillsIndex", vRow.NoFillsIndex)
        Next vRow
        ' Only the root element's markup is returned, not a full document.
        Return tXmlNode.OuterXml
    End Function

    ''' <summary>
    ''' Every field is nullable, so Nothing marks a value that was never set or read; the ETIWrite
    ''' helpers receive these nullable values directly.
    ''' </summary>
    Public OrderID As System.Nullable(Of ULong)
    Public ClOrdID As System.Nullable(Of ULong)
    Public OrigClOrdID As System.Nullable(Of ULong)
    Public SecurityID As System.Nullable(Of Long)
    Public ExecID As System.Nullable(Of Date)
    Public MarketSegmentID As System.Nullable(Of Integer)
    Public LeavesQty As System.Nullable(Of Integer)
    Public CumQty As System.Nullable(Of Integer)
    Public CxlQty As System.Nullable(Of Integer)
    Public ExecRestatementReason As System.Nullable(Of UShort)
    Public ProductComplex As System.Nullable(Of Byte)
    Public OrdStatus As System.Nullable(Of Char)
    Public ExecType As System.Nullable(Of Char)
    Public Triggered As System.Nullable(Of Byte)
    ''' <summary>
    ''' The two lists are the repeating groups, and their Count values are what the writer sends as
    ''' counters.
    ''' </summary>
    Public Fills As List(Of ETIFill)
    Public LegExecs As List(Of ETIInstrumentLegExec)

End Class
