''' <summary>
''' Pairs a market ID with a Boolean Available flag and a tick timestamp in a DUMMYControlStatus
''' message of the Depth category. New() builds an outgoing version-1 message, and New(version,
''' bytes) wraps a received payload. The binary layout is a length-prefixed UTF-8 string, one
''' Boolean byte and an 8-byte Time. ParseMessageBytes reads them in that order.
''' </summary>
Public Class MsgDUMMYControlStatus
	Inherits Message

	Private Const mciMessageVersion As Short = 1

  Public MarketID As String
  Public Available As Boolean
  Public Time As Long

	Public Sub New()
    MyBase.New(MessageType.DUMMYControlStatus, MessageCategory.Depth, mciMessageVersion)
	End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.DUMMYControlStatus, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

	Protected Overrides Sub InitMessageData()
    MarketID = ""
    Time = Now.Ticks
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    oWriter.Write(IfNull(MarketID, ""))
    ' BinaryWriter stores the Boolean as a single byte, 1 or 0. ReadBoolean treats any non-zero
    ' byte as True.
    oWriter.Write(Available)
    oWriter.Write(Time)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim oStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    MarketID = oReader.ReadString
    Available = oReader.ReadBoolean
    ' With an empty MarketID the payload is 10 bytes: 1 length byte, 1 flag byte and 8 for Time.
    Time = oReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDocument As New System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		'Create the root element
		oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)
    ' Boolean.ToString yields "True" or "False" regardless of culture.
    XMLUtil.SaveAttribute(oNode, "Available", Available.ToString)
    XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)

    Return oNode.OuterXml
	End Function

End Class
