' Maps a new lean-order response between a positional binary layout, public nullable fields and
' XML. It carries the same header block as the cancel and replace responses but has a shorter
' body, with no OrigClOrdID and no quantity fields. BuildMessageBytes and ParseMessageBytes must
' list the fields in identical order with identical pad counts. BuildMessageXML emits one
' attribute per field, header fields included.
Imports System.IO

<CLSCompliant(False)>
Public Class MsgEurexETINewLeanOrderResponse
  Inherits MsgEurexETIBase

  ''' <summary>
  ''' Every field is nullable, and InitMessageData resets each to Nothing after the base reset, so
  ''' an unset value differs from zero.
  ''' </summary>
  Public OrderID As UInt64?
  Public ClOrdID As UInt64?
  Public SecurityID As Int64?
  Public ExecID As DateTime?
  Public OrdStatus As Char?
  Public ExecType As Char?
  Public ExecRestatementReason As UInt16?
  Public ProductComplex As Byte?

  Public Sub New()
    MyBase.New(MessageType.EurexETINewLeanOrderResponse, MessageCategory.Order)
  End Sub


  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.EurexETINewLeanOrderResponse, MessageCategory.Order, piMessageVersion, pbData)
  End Sub


  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()

    OrderID = Nothing
    ClOrdID = Nothing
    SecurityID = Nothing
    ExecID = Nothing
    OrdStatus = Nothing
    ExecType = Nothing
    ExecRestatementReason = Nothing
    ProductComplex = Nothing

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMS As New MemoryStream
    Dim loBW As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

    ' Header block of inherited fields: four timestamps, the sequence number, the fragment flag
    ' and three pad bytes, in the same positions as the other response layouts.
    ETIWriteUTCTimestamp(loBW, RequestTime) 'UTCTimestamp
    ETIWriteUTCTimestamp(loBW, TrdRegTSTimeIn) 'UTCTimestamp
    ETIWriteUTCTimestamp(loBW, TrdRegTSTimeOut) 'UTCTimestamp
    ETIWriteUTCTimestamp(loBW, SendingTime) 'UTCTimestamp
    ETIWriteUInt32(loBW, MsgSeqNum) 'UInt32
    ETIWriteUInt8(loBW, LastFragment) 'UInt8
    ETIWritePad(loBW, 3)
    ' The body starts here. ClOrdID follows OrderID directly, with no OrigClOrdID between them,
    ' unlike the cancel and replace responses.
    ETIWriteUInt64(loBW, OrderID) 'UInt64
    ETIWriteUInt64(loBW, ClOrdID) 'UInt64
    ETIWriteInt64(loBW, SecurityID) ' Int64
    ETIWriteUTCTimestamp(loBW, ExecID) 'UTCTimestamp
    ETIWriteChar(loBW, OrdStatus) 'Char
    ETIWriteChar(loBW, ExecType) 'Char
    ETIWriteUInt16(loBW, ExecRestatementReason) 'UInt16
    ETIWriteUInt8(loBW, ProductComplex) 'UInt8
    ' Closing pad of three bytes, matched by ETIReadPad(loBR, 3) at the end of ParseMessageBytes.
    ETIWritePad(loBW, 3)

    Return loMS.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMS As New MemoryStream(pbData)
    Dim loBR As New BinaryReader(loMS, System.Text.Encoding.UTF8)

    ' Reads strictly in the order BuildMessageBytes writes, because each value is identified only
    ' by its position in pbData.
    RequestTime = ETIReadUTCTimestamp(loBR)
    TrdRegTSTimeIn = ETIReadUTCTimestamp(loBR)
    TrdRegTSTimeOut = ETIReadUTCTimestamp(loBR)
    SendingTime = ETIReadUTCTimestamp(loBR)
    MsgSeqNum = ETIReadUInt32(loBR)
    LastFragment = ETIReadUInt8(loBR)
    ETIReadPad(loBR, 3) 'pad3
    OrderID = ETIReadUInt64(loBR)
    ClOrdID = ETIReadUInt64(loBR)
    SecurityID = ETIReadInt64(loBR)
    ExecID = ETIReadUTCTimestamp(loBR)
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

    ' One attribute per field on an element named after MessageType. The result is passed through
    ' FormatXML before it is returned.
    XMLUtil.SaveAttribute(loXmlNode, "RequestTime", RequestTime)
    XMLUtil.SaveAttribute(loXmlNode, "TrdRegTSTimeIn", TrdRegTSTimeIn)
    XMLUtil.SaveAttribute(loXmlNode, "TrdRegTSTimeOut", TrdRegTSTimeOut)
    XMLUtil.SaveAttribute(loXmlNode, "SendingTime", SendingTime)
    XMLUtil.SaveAttribute(loXmlNode, "MsgSeqNum", MsgSeqNum)
    XMLUtil.SaveAttribute(loXmlNode, "LastFragment", LastFragment)
    XMLUtil.SaveAttribute(loXmlNode, "OrderID", OrderID)
    XMLUtil.SaveAttribute(loXmlNode, "ClOrdID", ClOrdID)
    XMLUtil.SaveAttribute(loXmlNode, "SecurityID", SecurityID)
    XMLUtil.SaveAttribute(loXmlNode, "ExecID", ExecID)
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
