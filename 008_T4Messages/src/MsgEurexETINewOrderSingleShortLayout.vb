' Carries a new single order in a short layout. Unlike the response classes here, it opens with
' MsgSeqNum and SenderSubID and has no timestamp header, then writes price, client order ID,
' quantity, instrument and five one-byte order flags. Both byte methods share one field order and
' end with a three-byte pad. The XML rendering lists the same fields as attributes.
Imports System.IO

<CLSCompliant(False)>
Public Class MsgEurexETINewOrderSingleShortLayout
  Inherits MsgEurexETIBase

  ''' <summary>
  ''' Price goes through the base price-type helpers rather than a plain Double write, so its wire
  ''' form is set by ETIWritePriceType and ETIReadPriceType.
  ''' </summary>
  Public Price As Double?
  Public ClOrdID As UInt64?
  Public OrderQty As Int32?
  Public SimpleSecurityID As UInt32?
  ''' <summary>
  ''' Side through TradingCapacity are each written as a single byte via ETIWriteUInt8, back to
  ''' back, and followed by the three-byte pad.
  ''' </summary>
  Public Side As Byte?
  Public PriceValidityCheckType As Byte?
  Public TimeInForce As Byte?
  Public ExecInst As Byte?
  Public TradingCapacity As Byte?

  Public Sub New()
    MyBase.New(MessageType.EurexETINewOrderSingleShortLayout, MessageCategory.Order)
  End Sub


  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.EurexETINewOrderSingleShortLayout, MessageCategory.Order, piMessageVersion, pbData)
  End Sub


  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()

    Price = Nothing
    ClOrdID = Nothing
    OrderQty = Nothing
    SimpleSecurityID = Nothing
    Side = Nothing
    PriceValidityCheckType = Nothing
    TimeInForce = Nothing
    ExecInst = Nothing
    TradingCapacity = Nothing

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMS As New MemoryStream
    Dim loBW As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

    ' MsgSeqNum and SenderSubID are inherited from MsgEurexETIBase. They open the body in place of
    ' the timestamp header used by the response messages.
    ETIWriteUInt32(loBW, MsgSeqNum) 'UInt32
    ETIWriteUInt32(loBW, SenderSubID) 'UInt32
    ETIWritePriceType(loBW, Price) 'PriceType
    ETIWriteUInt64(loBW, ClOrdID) 'UInt64
    ETIWriteQty(loBW, OrderQty) 'Qty
    ETIWriteUInt32(loBW, SimpleSecurityID) 'UInt32
    ETIWriteUInt8(loBW, Side) 'UInt8
    ETIWriteUInt8(loBW, PriceValidityCheckType) 'UInt8
    ETIWriteUInt8(loBW, TimeInForce) 'UInt8
    ETIWriteUInt8(loBW, ExecInst) 'UInt8
    ETIWriteUInt8(loBW, TradingCapacity) 'UInt8
    ETIWritePad(loBW, 3)

    Return loMS.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMS As New MemoryStream(pbData)
    Dim loBR As New BinaryReader(loMS, System.Text.Encoding.UTF8)

    ' Mirrors BuildMessageBytes position for position, including the closing three-byte pad.
    MsgSeqNum = ETIReadUInt32(loBR)
    SenderSubID = ETIReadUInt32(loBR)
    Price = ETIReadPriceType(loBR)
    ClOrdID = ETIReadUInt64(loBR)
    OrderQty = ETIReadQty(loBR)
    SimpleSecurityID = ETIReadUInt32(loBR)
    Side = ETIReadUInt8(loBR)
    PriceValidityCheckType = ETIReadUInt8(loBR)
    TimeInForce = ETIReadUInt8(loBR)
    ExecInst = ETIReadUInt8(loBR)
    TradingCapacity = ETIReadUInt8(loBR)
    ETIReadPad(loBR, 3)

  End Sub

  Protected Overrides Function BuildMessageXML() As String

    Dim loXmlDoc As New Xml.XmlDocument()
    Dim loXmlNode As Xml.XmlNode

    loXmlNode = loXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loXmlDoc.AppendChild(loXmlNode)

    XMLUtil.SaveAttribute(loXmlNode, "MsgSeqNum", MsgSeqNum)
    XMLUtil.SaveAttribute(loXmlNode, "SenderSubID", SenderSubID)
    XMLUtil.SaveAttribute(loXmlNode, "Price", Price)
    XMLUtil.SaveAttribute(loXmlNode, "ClOrdID", ClOrdID)
    XMLUtil.SaveAttribute(loXmlNode, "OrderQty", OrderQty)
    XMLUtil.SaveAttribute(loXmlNode, "SimpleSecurityID", SimpleSecurityID)
    XMLUtil.SaveAttribute(loXmlNode, "Side", Side)
    XMLUtil.SaveAttribute(loXmlNode, "PriceValidityCheckType", PriceValidityCheckType)
    XMLUtil.SaveAttribute(loXmlNode, "TimeInForce", TimeInForce)
    XMLUtil.SaveAttribute(loXmlNode, "ExecInst", ExecInst)
    XMLUtil.SaveAttribute(loXmlNode, "TradingCapacity", TradingCapacity)

    Return XMLUtil.FormatXML(loXmlNode.OuterXml())

  End Function

  ''' <summary>
  ''' Returns True for every instance, marking this message as one that carries MsgSeqNum.
  ''' </summary>
  Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
    Get
      UsesMsgSeqNum = True
    End Get
  End Property

End Class
