''' <summary>
''' Identifies one user-contract entry and a StartDate to EndDate window as a
''' UserContractDataHistoryRequest Misc message. Four IDs go through the base short-string helpers,
''' followed by an integer ExpiryDate and two dates sent as 8-byte tick counts. ParseMessageBytes
''' reads the same seven fields in the same order, and BuildMessageXML lists them as attributes of
''' one element.
''' </summary>
Public Class MsgUserContractDataHistoryRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public UniqueID As String
  Public ExchangeID As String
  Public ContractID As String
  Public ExpiryDate As Integer
  Public StartDate As Date
  Public EndDate As Date

  Public Sub New()
    MyBase.New(MessageType.UserContractDataHistoryRequest, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.UserContractDataHistoryRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' ExpiryDate, StartDate and EndDate are not reset here. An unset date stays at Date's default
  ''' and travels as 0 ticks.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    UserID = ""
    UniqueID = ""
    ExchangeID = ""
    ContractID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    WriteShortString(oWriter, UserID)
    WriteShortString(oWriter, UniqueID)
    WriteShortString(oWriter, ExchangeID)
    WriteShortString(oWriter, ContractID)
    oWriter.Write(ExpiryDate)
    ' Only the tick count is sent, so the receiver gets an Unspecified Date with the same tick
    ' value.
    oWriter.Write(StartDate.Ticks)
    oWriter.Write(EndDate.Ticks)

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    UserID = ReadShortString(oReader)
    UniqueID = ReadShortString(oReader)
    ExchangeID = ReadShortString(oReader)
    ContractID = ReadShortString(oReader)
    ExpiryDate = oReader.ReadInt32()
    ' StartDate is read before EndDate to match the write order. Swapping the two would silently
    ' exchange the range ends.
    StartDate = New Date(oReader.ReadInt64())
    EndDate = New Date(oReader.ReadInt64())
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDocument As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode

    'Create the root element
    oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
    oDocument.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "UserID", UserID)
    XMLUtil.SaveAttribute(oNode, "UniqueID", UniqueID)
    XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
    XMLUtil.SaveAttribute(oNode, "ExpiryDate", ExpiryDate.ToString)
    ' Both dates render in the current culture's format, so this XML text varies by machine.
    XMLUtil.SaveAttribute(oNode, "StartDate", StartDate.ToString)
    XMLUtil.SaveAttribute(oNode, "EndDate", EndDate.ToString)

    Return oNode.OuterXml
  End Function
End Class
