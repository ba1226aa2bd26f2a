' Requests contract data for one exchange: only ExchangeID goes into the binary payload and the
' XML, while ResetExchangeID is kept on the instance and written to neither.
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class MsgContractRequest : Inherits Message
  Private Const mciMessageVersion As Short = 1

  Private msExchangeID As String
  Private mbResetExchangeID As Boolean

  Public Sub New()
    MyBase.New(MessageType.ContractRequest, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    msExchangeID = ""
    mbResetExchangeID = False
  End Sub

  Public Property ExchangeID() As String
    Get
      Return msExchangeID
    End Get
    Set(ByVal Value As String)
      ' No change tracking here, and Nothing is accepted; serialization handles that case.
      msExchangeID = Value
    End Set
  End Property

  Public Property ResetExchangeID() As Boolean
    Get
      Return mbResetExchangeID
    End Get
    Set(ByVal Value As Boolean)
      mbResetExchangeID = Value
    End Set
  End Property

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New IO.MemoryStream
    Dim oWriter As New IO.BinaryWriter(oStream, Encoding.UTF8)
    ' BinaryWriter.Write(String) throws on Nothing, so the value passes through IfNull with an
    ' empty fallback; ParseMessageBytes reads it back with the matching ReadString.
    oWriter.Write(IfNull(msExchangeID, ""))
    Return oStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New IO.MemoryStream(pbData)
    Dim oReader As New IO.BinaryReader(oStream, Encoding.UTF8)
    ' ResetExchangeID is not in the payload, so a parsed message keeps whatever value
    ' InitMessageData gave it.
    msExchangeID = oReader.ReadString
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode
    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
    Return oNode.OuterXml
  End Function
End Class
