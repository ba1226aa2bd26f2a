' Maps a cancel lean-order response between a fixed positional binary layout, public nullable
' fields and an XML rendering. The header values RequestTime, TrdRegTSTimeIn, TrdRegTSTimeOut,
' SendingTime, MsgSeqNum and LastFragment are read and written here but declared in
' MsgEurexETIBase. BuildMessageBytes and ParseMessageBytes walk the same field sequence through
' the base class's write and read helpers. Adding, removing or reordering a field therefore means
' changing both methods and their pad counts together.
Imports System.IO

<CLSCompliant(False)>
Public Class MsgEurexETICancelLeanOrderResponse
  Inherits MsgEurexETIBase

  ''' <summary>
  ''' Every field is nullable, and InitMessageData sets each one to Nothing, so a value that was
  ''' never received or assigned stays distinguishable from zero.
  ''' </summary>
  Public OrderID As UInt64?
  Public ClOrdID As UInt64?
  Public OrigClOrdID As UInt64?
  Public SecurityID As Int64?
  Public ExecID As DateTime?
  Public CumQty As Int32?
  Public CxlQty As Int32?
  Public OrdStatus As Char?
  Public ExecType As Char?
  Public ExecRestatementReason As UInt16?
  Public ProductComplex As Byte?


  Public Sub New()
    MyBase.New(MessageType.EurexETICancelLeanOrderResponse, MessageCategory.Order)
  End Sub


  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.EurexETICancelLeanOrderResponse, MessageCategory.Order, piMessageVersion, pbData)
  End Sub


  ''' <summary>
  ''' Calls the base reset before clearing the fields declared here, which leaves the inherited
  ''' header values to MsgEurexETIBase.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()

    OrderID = Nothing
    ClOrdID = Nothing
    OrigClOrdID = Nothing
    SecurityID = Nothing
    ExecID = Nothing
    CumQty = Nothing
    CxlQty = Nothing
    OrdStatus = Nothing
    ExecType = Nothing
    ExecRestatementReason = Nothing
    ProductComplex = Nothing

  End Sub


  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMS As New MemoryStream
    Dim loBW As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

    ' The header block is four timestamps, the sequence number and the fragment flag, then three
    ' pad bytes before the body fields begin. The reader must skip the same three bytes at the
    ' same point.
    ETIWriteUTCTimestamp(loBW, RequestTime) 'UTCTimestamp
    ETIWriteUTCTimestamp(loBW, TrdRegTSTimeIn) 'UTCTimestamp
    ETIWriteUTCTimestamp(loBW, TrdRegTSTimeOut) 'UTCTimestamp
    ETIWriteUTCTimestamp(loBW, SendingTime) 'UTCTimestamp
    ETIWriteUInt32(loBW, MsgSeqNum) 'UInt32
    ETIWriteUInt8(loBW, LastFragment) 'UInt8
    ETIWritePad(loBW, 3)
    ETIWriteUInt64(loBW, OrderID) 'UInt64
    ETIWriteUInt64(loBW, ClOrdID) 'UInt64
    ETIWriteUInt64(loBW, OrigClOrdID) 'UInt64
    ETIWriteInt64(loBW, SecurityID) ' Int64
    ETIWriteUTCTimestamp(loBW, ExecID) 'UTCTimestamp
    ETIWriteQty(loBW, CumQty) 'Qty
    ETIWriteQty(loBW, CxlQty) 'Qty
    ETIWriteChar(loBW, OrdStatus) 'Char
    ETIWriteChar(loBW, ExecType) 'Char
    ETIWriteUInt16(loBW, ExecRestatementReason) 'UInt16
    ETIWriteUInt8(loBW, ProductComplex) 'UInt8
    ' Trailing pad after ProductComplex. Its count has to match ETIReadPad(loBR, 3) in
    ' ParseMessageBytes, or the two sides disagree on the body length.
    ETIWritePad(loBW, 3)

    Return loMS.ToArray

  End Function


  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMS As New MemoryStream(pbData)
    Dim loBR As New BinaryReader(loMS, System.Text.Encoding.UTF8)

    ' Mirrors BuildMessageBytes field for field, including both pad skips. The layout carries no
    ' field tags, so position alone identifies each value.
    RequestTime = ETIReadUTCTimestamp(loBR)
    TrdRegTSTimeIn = ETIReadUTCTimestamp(loBR)
    TrdRegTSTimeOut = ETIReadUTCTimestamp(loBR)
    SendingTime = ETIReadUTCTimestamp(loBR)
    MsgSeqNum = ETIReadUInt32(loBR)
    LastFragment = ETIReadUInt8(loBR)
    ETIReadPad(loBR, 3) 'pad3
    OrderID = ETIReadUInt64(loBR)
    ClOrdID = ETIReadUInt64(loBR)
    OrigClOrdID = ETIReadUInt64(loBR)
    SecurityID = ETIReadInt64(loBR)
    ExecID = ETIReadUTCTimestamp(loBR)
    CumQty = ETIReadQty(loBR)
    CxlQty = ETIReadQty(loBR)
    OrdStatus = ETIReadChar(loBR)
    ExecType = ETIReadChar(loBR)
    ExecRestatementReason = ETIReadUInt16(loBR)
    ProductComplex = ETIReadUInt8(loBR)
    ETIReadPad(loBR, 3) 'pad3

  End Sub

  Protected Overrides Function BuildMessageXML() As String

    Dim loXmlDoc As New Xml.XmlDocument()
    Dim loXmlNode As Xml.XmlNode

    loXmlNode = loXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loXmlDoc.AppendChild(loXmlNode)

    ' Emits one attribute per field, header values included, on an element named after
    ' MessageType. FormatXML is applied to the element's OuterXml rather than to the whole
    ' document.
    XMLUtil.SaveAttribute(loXmlNode, "RequestTime", RequestTime)
    XMLUtil.SaveAttribute(loXmlNode, "TrdRegTSTimeIn", TrdRegTSTimeIn)
    XMLUtil.SaveAttribute(loXmlNode, "TrdRegTSTimeOut", TrdRegTSTimeOut)
    XMLUtil.SaveAttribute(loXmlNode, "SendingTime", SendingTime)
    XMLUtil.SaveAttribute(loXmlNode, "MsgSeqNum", MsgSeqNum)
    XMLUtil.SaveAttribute(loXmlNode, "LastFragment", LastFragment)
    XMLUtil.SaveAttribute(loXmlNode, "OrderID", OrderID)
    XMLUtil.SaveAttribute(loXmlNode, "ClOrdID", ClOrdID)
    XMLUtil.SaveAttribute(loXmlNode, "OrigClOrdID", OrigClOrdID)
    XMLUtil.SaveAttribute(loXmlNode, "SecurityID", SecurityID)
    XMLUtil.SaveAttribute(loXmlNode, "ExecID", ExecID)
    XMLUtil.SaveAttribute(loXmlNode, "CumQty", CumQty)
    XMLUtil.SaveAttribute(loXmlNode, "CxlQty", CxlQty)
    XMLUtil.SaveAttribute(loXmlNode, "OrdStatus", OrdStatus)
    XMLUtil.SaveAttribute(loXmlNode, "ExecType", ExecType)
    XMLUtil.SaveAttribute(loXmlNode, "ExecRestatementReason", ExecRestatementReason)
    XMLUtil.SaveAttribute(loXmlNode, "ProductComplex", ProductComplex)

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
