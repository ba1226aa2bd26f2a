' Carries a snapshot request for one contract as public fields, written to a fixed-order binary
' payload and to an XML element. InitMessageData gives each new instance a fresh uppercase GUID as
' RequestID, and ParseMessageBytes overwrites every field, RequestID included, with the sent
' values in the same order they were written.
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class MsgContractSnapshotRequest : Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public ExchangeID As String
  Public ContractID As String
  Public ExpiryDate As Integer
  Public StrategyType As StrategyType
  Public Include As SnapshotInclude

  Public Sub New()
    MyBase.New(MessageType.ContractSnapshotRequest, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractSnapshotRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    ' Uppercase GUID string with hyphens, 36 characters, distinct for each instance built.
    RequestID = UCase(Guid.NewGuid.ToString)
    ExchangeID = ""
    ContractID = ""
    ExpiryDate = 0
    StrategyType = StrategyType.Any
    Include = SnapshotInclude.None
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New IO.MemoryStream
    Dim oWriter As New IO.BinaryWriter(oStream, Encoding.UTF8)

    Message.WriteShortString(oWriter, RequestID)
    Message.WriteShortString(oWriter, ExchangeID)
    Message.WriteShortString(oWriter, ContractID)
    ' ExpiryDate goes out as a 4-byte Int32, StrategyType at IntSize.Byte width and Include as a
    ' full Int32; ParseMessageBytes reads them back at the same widths.
    oWriter.Write(ExpiryDate)
    WriteInt(oWriter, StrategyType, IntSize.Byte)
    oWriter.Write(CType(Include, Integer))

    Return oStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New IO.MemoryStream(pbData)
    Dim oReader As New IO.BinaryReader(oStream, Encoding.UTF8)

    RequestID = Message.ReadShortString(oReader)
    ExchangeID = Message.ReadShortString(oReader)
    ContractID = Message.ReadShortString(oReader)
    ExpiryDate = oReader.ReadInt32
    StrategyType = CType(Message.ReadInt(oReader, IntSize.Byte), StrategyType)
    ' CType from Int32 to the enum does no range check, so an unknown value survives as its
    ' number.
    Include = CType(oReader.ReadInt32, SnapshotInclude)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode
    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "RequestID", RequestID)
    XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
    XMLUtil.SaveAttribute(oNode, "ExpiryDate", ExpiryDate)
    ' In the XML StrategyType appears as its number while Include appears as its enum name.
    XMLUtil.SaveAttribute(oNode, "StrategyType", CInt(StrategyType))
    XMLUtil.SaveAttribute(oNode, "Include", Include.ToString)

    Return oNode.OuterXml
  End Function
End Class
