''' <summary>
''' Carries four IDs and a MinExpiryDate as a UserContractDataRequest Misc message. The IDs go
''' through the base short-string helpers, and MinExpiryDate follows them as a 4-byte integer. New()
''' builds an outgoing version-1 message, and New(version, bytes) wraps a received one.
''' ParseMessageBytes must read the fields in the order BuildMessageBytes writes them.
''' </summary>
Public Class MsgUserContractDataRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public UniqueID As String
  Public ExchangeID As String
  Public ContractID As String
  Public MinExpiryDate As Integer

  Public Sub New()
    MyBase.New(MessageType.UserContractDataRequest, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.UserContractDataRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' MinExpiryDate is not reset here and stays 0 unless the caller sets it.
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
    ' MinExpiryDate is the last field, so the payload ends right after these 4 bytes. Any field
    ' added later must be written and read after it.
    oWriter.Write(MinExpiryDate)

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    UserID = ReadShortString(oReader)
    UniqueID = ReadShortString(oReader)
    ExchangeID = ReadShortString(oReader)
    ContractID = ReadShortString(oReader)
    ' A payload shorter than the four strings plus 4 bytes raises EndOfStreamException on this
    ' read.
    MinExpiryDate = oReader.ReadInt32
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
    ' The XML carries the same five fields as the binary payload, with MinExpiryDate passed as an
    ' integer rather than a string.
    XMLUtil.SaveAttribute(oNode, "MinExpiryDate", MinExpiryDate)

    Return oNode.OuterXml
  End Function
End Class
