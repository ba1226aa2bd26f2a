' Maps a replace lean-order response between a positional binary layout, public nullable fields
' and XML. Its layout matches the cancel response, with LeavesQty inserted before CumQty and a
' seven-byte closing pad instead of three. The header block comes from MsgEurexETIBase fields and
' the body from the fields declared here. Build and parse must agree on every position, and
' BuildMessageXML lists each field as an attribute.
Imports System.IO

<CLSCompliant(False)>
Public Class MsgEurexETIReplaceLeanOrderResponse
  Inherits MsgEurexETIBase

  Public OrderID As UInt64?
  Public ClOrdID As UInt64?
  Public OrigClOrdID As UInt64?
  Public SecurityID As Int64?
  Public ExecID As DateTime?
  ''' <summary>
  ''' LeavesQty, CumQty and CxlQty are written one after another through ETIWriteQty, in that order,
  ''' and must be read back in the same order.
  ''' </summary>
  Public LeavesQty As Int32?
  Public CumQty As Int32?
  Public CxlQty As Int32?
  Public OrdStatus As Char?
  Public ExecType As Char?
  Public ExecRestatementReason As UInt16?
  Public ProductComplex As Byte?


  Public Sub New()
    MyBase.New(MessageType.EurexETIReplaceLeanOrderResponse, MessageCategory.Order)
  End Sub


  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.EurexETIReplaceLeanOrderResponse, MessageCategory.Order, piMessageVersion, pbData)
  End Sub


  ''' <summary>
  ''' Calls the base reset first, then sets each field declared here to Nothing, so a missing value
  ''' stays distinct from zero.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()

    OrderID = Nothing
    ClOrdID = Nothing
    OrigClOrdID = Nothing
    SecurityID = Nothing
    ExecID = Nothing
    LeavesQty = Nothing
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

    ' Header block of inherited fields: four timestamps, the sequence number, the fragment flag
    ' and three pad bytes, in the same positions as the cancel and new-order responses.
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
    ETIWriteQty(loBW, LeavesQty) 'Qty
    ETIWriteQty(loBW, CumQty) 'Qty
    ETIWriteQty(loBW, CxlQty) 'Qty
    ETIWriteChar(loBW, OrdStatus) 'Char
    ETIWriteChar(loBW, ExecType) 'Char
    ETIWriteUInt16(loBW, ExecRestatementReason) 'UInt16
    ETIWriteUInt8(loBW, ProductComplex) 'UInt8
    ' Seven pad bytes close this layout, four more than the cancel response places after the same
    ' ProductComplex field. ParseMessageBytes skips exactly seven to stay in step.
    ETIWritePad(loBW, 7)

    Return loMS.ToArray

  End Function


  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMS As New MemoryStream(pbData)
    Dim loBR As New BinaryReader(loMS, System.Text.Encoding.UTF8)

    ' Reads in the exact order BuildMessageBytes writes, pad skips included. Changing either pad
    ' count on one side only shifts every later value.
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
    LeavesQty = ETIReadQty(loBR)
    CumQty = ETIReadQty(loBR)
    CxlQty = ETIReadQty(loBR)
    OrdStatus = ETIReadChar(loBR)
    ExecType = ETIReadChar(loBR)
    ExecRestatementReason = ETIReadUInt16(loBR)
    ProductComplex = ETIReadUInt8(loBR)
    ETIReadPad(loBR, 7) 'pad7

  End Sub

  Protected Overrides Function BuildMessageXML() As String

    Dim loXmlDoc As New Xml.XmlDocument()
    Dim loXmlNode As Xml.XmlNode

    loXmlNode = loXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loXmlDoc.AppendChild(loXmlNode)

    ' One attribute per field on an element named after MessageType. The header values appear
    ' alongside the body fields.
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
    XMLUtil.SaveAttribute(loXmlNode, "LeavesQty", LeavesQty)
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
