''' <summary>
''' Represents a short-layout replace-order request as an Order-category message, with every field
''' Nullable so that an unset value stays distinct from zero. MsgSeqNum and SenderSubID come from
''' MsgEurexETIBase and lead the payload. The remaining fields follow in a fixed order written by
''' the ETIWrite helpers and read back in the same order by the ETIRead helpers, ending with a
''' padding call of length 3. InitMessageData resets the base state first and then sets every field
''' here to Nothing. CLSCompliant(False) is needed because the public fields use unsigned types.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIReplaceOrderSingleShortLayout
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nothing means unset; the ETIWrite helpers receive the Nullable as is and decide how an unset
    ''' value is written.
    ''' </summary>
    Public ClOrdID As ULong?
    Public OrigClOrdID As ULong?
    Public Price As Double?
    Public OrderQty As Integer?
    Public SimpleSecurityID As UInteger?
    Public Side As Byte?
    Public OrdType As Byte?
    Public PriceValidityCheckType As Byte?
    Public TimeInForce As Byte?
    Public ExecInst As Byte?
    Public TradingSessionSubID As Byte?
    Public TradingCapacity As Byte?

    Public Sub New()
        MyBase.New(MessageType.EurexETIReplaceOrderSingleShortLayout, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIReplaceOrderSingleShortLayout, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' New ULong? is an empty Nullable, so HasValue is False until a value is assigned.
        ClOrdID = New ULong?
        OrigClOrdID = New ULong?
        Price = New Double?
        OrderQty = New Integer?
        SimpleSecurityID = New UInteger?
        Side = New Byte?
        OrdType = New Byte?
        PriceValidityCheckType = New Byte?
        TimeInForce = New Byte?
        ExecInst = New Byte?
        TradingSessionSubID = New Byte?
        TradingCapacity = New Byte?
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        ' The order of these calls is the layout: moving, adding or resizing any call shifts every
        ' later field and must be mirrored in ParseMessageBytes.
        ETIWriteUInt32(oWriter, MsgSeqNum)
        ETIWriteUInt32(oWriter, SenderSubID)
        ETIWriteUInt64(oWriter, ClOrdID)
        ETIWriteUInt64(oWriter, OrigClOrdID)
        ETIWritePriceType(oWriter, Price)
        ETIWriteQty(oWriter, OrderQty)
        ETIWriteUInt32(oWriter, SimpleSecurityID)
        ETIWriteUInt8(oWriter, Side)
        ETIWriteUInt8(oWriter, OrdType)
        ETIWriteUInt8(oWriter, PriceValidityCheckType)
        ETIWriteUInt8(oWriter, TimeInForce)
        ETIWriteUInt8(oWriter, ExecInst)
        ETIWriteUInt8(oWriter, TradingSessionSubID)
        ETIWriteUInt8(oWriter, TradingCapacity)
        ' Padding closes the layout and is consumed on read by ETIReadPad with the same length.
        ETIWritePad(oWriter, 3)

        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)
        MsgSeqNum = ETIReadUInt32(oReader)
        SenderSubID = ETIReadUInt32(oReader)
        ClOrdID = ETIReadUInt64(oReader)
        OrigClOrdID = ETIReadUInt64(oReader)
        Price = ETIReadPriceType(oReader)
        OrderQty = ETIReadQty(oReader)
        SimpleSecurityID = ETIReadUInt32(oReader)
        Side = ETIReadUInt8(oReader)
        OrdType = ETIReadUInt8(oReader)
        PriceValidityCheckType = ETIReadUInt8(oReader)
        TimeInForce = ETIReadUInt8(oReader)
        ExecInst = ETIReadUInt8(oReader)
        TradingSessionSubID = ETIReadUInt8(oReader)
        TradingCapacity = ETIReadUInt8(oReader)
        ETIReadPad(oReader, 3)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLdoc As New System.Xml.XmlDocument
        Dim oMainNode As System.Xml.XmlNode
        oMainNode = oXMLdoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLdoc.AppendChild(oMainNode)
        ' Nullable values go straight to SaveAttribute, so how an unset field appears in the XML
        ' depends on that call.
        XMLUtil.SaveAttribute(oMainNode, "MsgSeqNum", MsgSeqNum)
        XMLUtil.SaveAttribute(oMainNode, "SenderSubID", SenderSubID)
        XMLUtil.SaveAttribute(oMainNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oMainNode, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oMainNode, "Price", Price)
        XMLUtil.SaveAttribute(oMainNode, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(oMainNode, "SimpleSecurityID", SimpleSecurityID)
        XMLUtil.SaveAttribute(oMainNode, "Side", Side)
        XMLUtil.SaveAttribute(oMainNode, "OrdType", OrdType)
        XMLUtil.SaveAttribute(oMainNode, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute(oMainNode, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(oMainNode, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(oMainNode, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(oMainNode, "TradingCapacity", TradingCapacity)

        Return XMLUtil.FormatXML(oMainNode.OuterXml)
    End Function

    ''' <summary>
    ''' Always True for this message, whose payload begins with MsgSeqNum.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
