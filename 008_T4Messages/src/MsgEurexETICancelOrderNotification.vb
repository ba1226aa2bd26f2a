' Represents an order cancel notification and converts it between public nullable fields, a
' versioned binary layout that follows the RBC ME header, and an XML trace. Version 2 inserts
' MarketSegmentID after the cancelled quantity and Side after ProductComplex, and it cuts the
' trailing pad from six bytes to one. For each version the writer and reader use the same field
' order, so a change to one branch needs the matching change in the other.
Imports System.IO
Imports System.Xml

''' <summary>
''' Not CLS compliant because the public fields use unsigned types.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETICancelOrderNotification
    Inherits MsgEurexETIBase

    '//////////////////////////////////////////////////////////////////////////////////////
    '// Interface
    '//////////////////////////////////////////////////////////////////////////////////////
    Public Sub New()
        MyBase.New(MessageType.EurexETICancelOrderNotification, MessageCategory.Order)
    End Sub

    Public Sub New( _
            ByVal piMessageVersion As Short, _
            ByVal pbData As Byte())
        ' The version given here decides which layout both byte methods use.
        MyBase.New(MessageType.EurexETICancelOrderNotification, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////
    '// Table Events
    '//////////////////////////////////////////////////////////////////////////////////////
    Protected Overrides Sub InitMessageData()
        ' Resets every field, including MarketSegmentID and Side, which only version 2 reads or
        ' writes.
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        PartyIDEnteringTrader = Nothing
        ExecRestatementReason = Nothing
        PartyIDEnteringFirm = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        ProductComplex = Nothing
        MarketSegmentID = Nothing
        Side = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msStream As New MemoryStream
        Dim uStream As New BinaryWriter(msStream, System.Text.Encoding.UTF8)

        ' Versions other than 1 and 2 write nothing and return an empty array.
        Select Case MessageVersion
            Case 1
                WriteRBCHeaderME(uStream)
                ETIWriteUInt64(uStream, OrderID)
                ETIWriteUInt64(uStream, ClOrdID)
                ETIWriteUInt64(uStream, OrigClOrdID)
                ETIWriteInt64(uStream, SecurityID)
                ETIWriteUTCTimestamp(uStream, ExecID)
                ETIWriteQty(uStream, CumQty)
                ETIWriteQty(uStream, CxlQty)
                ' In version 1 the trader ID follows the quantities directly, while version 2
                ' places MarketSegmentID between them.
                ETIWriteUInt32(uStream, PartyIDEnteringTrader)
                ETIWriteUInt16(uStream, ExecRestatementReason)
                ETIWriteUInt8(uStream, PartyIDEnteringFirm)
                ETIWriteChar(uStream, OrdStatus)
                ETIWriteChar(uStream, ExecType)
                ETIWriteUInt8(uStream, ProductComplex)
                ' Six pad bytes close the version 1 layout.
                ETIWritePad(uStream, 6)
            Case 2
                WriteRBCHeaderME(uStream)
                ETIWriteUInt64(uStream, OrderID)
                ETIWriteUInt64(uStream, ClOrdID)
                ETIWriteUInt64(uStream, OrigClOrdID)
                ETIWriteInt64(uStream, SecurityID)
                ETIWriteUTCTimestamp(uStream, ExecID)
                ETIWriteQty(uStream, CumQty)
                ETIWriteQty(uStream, CxlQty)
                ' MarketSegmentID exists only in version 2 and sits directly after CxlQty.
                ETIWriteInt32(uStream, MarketSegmentID)
                ETIWriteUInt32(uStream, PartyIDEnteringTrader)
                ETIWriteUInt16(uStream, ExecRestatementReason)
                ETIWriteUInt8(uStream, PartyIDEnteringFirm)
                ETIWriteChar(uStream, OrdStatus)
                ETIWriteChar(uStream, ExecType)
                ETIWriteUInt8(uStream, ProductComplex)
                ' Side is the second version 2 addition; with it, the trailing pad drops to one
                ' byte.
                ETIWriteUInt8(uStream, Side)
                ETIWritePad(uStream, 1)
        End Select

        Return msStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes( _
            ByVal pbData As Byte())
        Dim msStream As New MemoryStream(pbData)
        Dim uStream As New BinaryReader(msStream, System.Text.Encoding.UTF8)

        ' Each branch reads exactly what the matching writer branch wrote; a version mismatch
        ' shifts every field after CxlQty.
        Select Case MessageVersion
            Case 1
                ReadRBCHeaderME(uStream)
                OrderID = ETIReadUInt64(uStream)
                ClOrdID = ETIReadUInt64(uStream)
                OrigClOrdID = ETIReadUInt64(uStream)
                SecurityID = ETIReadInt64(uStream)
                ExecID = ETIReadUTCTimestamp(uStream)
                CumQty = ETIReadQty(uStream)
                CxlQty = ETIReadQty(uStream)
                PartyIDEnteringTrader = ETIReadUInt32(uStream)
                ExecRestatementReason = ETIReadUInt16(uStream)
                PartyIDEnteringFirm = ETIReadUInt8(uStream)
                OrdStatus = ETIReadChar(uStream)
                ExecType = ETIReadChar(uStream)
                ProductComplex = ETIReadUInt8(uStream)
                ' Version 1 leaves MarketSegmentID and Side as they were before parsing.
                ETIReadPad(uStream, 6)
            Case 2
                ReadRBCHeaderME(uStream)
                OrderID = ETIReadUInt64(uStream)
                ClOrdID = ETIReadUInt64(uStream)
                OrigClOrdID = ETIReadUInt64(uStream)
                SecurityID = ETIReadInt64(uStream)
                ExecID = ETIReadUTCTimestamp(uStream)
                CumQty = ETIReadQty(uStream)
                CxlQty = ETIReadQty(uStream)
                MarketSegmentID = ETIReadInt32(uStream)
                PartyIDEnteringTrader = ETIReadUInt32(uStream)
                ExecRestatementReason = ETIReadUInt16(uStream)
                PartyIDEnteringFirm = ETIReadUInt8(uStream)
                OrdStatus = ETIReadChar(uStream)
                ExecType = ETIReadChar(uStream)
                ProductComplex = ETIReadUInt8(uStream)
                Side = ETIReadUInt8(uStream)
                ' Consuming the last pad byte leaves the reader at the end of the written layout.
                ETIReadPad(uStream, 1)
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim tXmlNode As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(tXmlNode)

        ' Header attributes are added first, followed by the message fields.
        TraceRBCHeaderME(tXmlNode)
        XMLUtil.SaveAttribute(tXmlNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute(tXmlNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(tXmlNode, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(tXmlNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(tXmlNode, "ExecID", ExecID)
        XMLUtil.SaveAttribute(tXmlNode, "CumQty", CumQty)
        XMLUtil.SaveAttribute(tXmlNode, "CxlQty", CxlQty)
        ' MarketSegmentID and Side are traced for every version, not only version 2.
        XMLUtil.SaveAttribute(tXmlNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(tXmlNode, "PartyIDEnteringTrader", PartyIDEnteringTrader)
        XMLUtil.SaveAttribute(tXmlNode, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(tXmlNode, "PartyIDEnteringFirm", PartyIDEnteringFirm)
        XMLUtil.SaveAttribute(tXmlNode, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(tXmlNode, "ExecType", ExecType)
        XMLUtil.SaveAttribute(tXmlNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(tXmlNode, "Side", Side)
        Return tXmlNode.OuterXml
    End Function

    ''' <summary>
    ''' All fields are nullable, so a field absent from the parsed version stays distinguishable
    ''' from zero.
    ''' </summary>
    Public OrderID As System.Nullable(Of ULong)
    Public ClOrdID As System.Nullable(Of ULong)
    Public OrigClOrdID As System.Nullable(Of ULong)
    Public SecurityID As System.Nullable(Of Long)
    Public ExecID As System.Nullable(Of Date)
    Public CumQty As System.Nullable(Of Integer)
    Public CxlQty As System.Nullable(Of Integer)
    Public PartyIDEnteringTrader As System.Nullable(Of UInteger)
    Public ExecRestatementReason As System.Nullable(Of UShort)
    Public PartyIDEnteringFirm As System.Nullable(Of Byte)
    Public OrdStatus As System.Nullable(Of Char)
    Public ExecType As System.Nullable(Of Char)
    Public ProductComplex As System.Nullable(Of Byte)
    Public MarketSegmentID As System.Nullable(Of Integer)
    Public Side As System.Nullable(Of Byte)

End Class
