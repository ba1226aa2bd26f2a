''' <summary>
''' Sends a market ID with an integer Mode and a tick timestamp as a DUMMYControlMode message in the
''' Depth category. New() builds an outgoing version-1 message, and New(version, bytes) wraps a
''' received one. The payload is a length-prefixed UTF-8 string, a 4-byte Mode and an 8-byte Time.
''' ParseMessageBytes reads them back in that same order.
''' </summary>
Public Class MsgDUMMYControlMode
	Inherits Message

	Private Const mciMessageVersion As Short = 1

  Public MarketID As String
  Public Mode As Integer
  Public Time As Long

	Public Sub New()
    MyBase.New(MessageType.DUMMYControlMode, MessageCategory.Depth, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.DUMMYControlMode, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
    MarketID = ""
    Time = Now.Ticks
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    ' A MarketID of "AB" costs 3 bytes: one length byte and two UTF-8 bytes. That makes the whole
    ' payload 15 bytes.
    oWriter.Write(IfNull(MarketID, ""))
    ' Mode is written as a raw Int32 with no range check, so any integer round-trips unchanged.
    oWriter.Write(Mode)
    oWriter.Write(Time)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim oStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    MarketID = oReader.ReadString
    Mode = oReader.ReadInt32
    Time = oReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDocument As New System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		'Create the root element
		oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)
    XMLUtil.SaveAttribute(oNode, "Mode", Mode.ToString)
    XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)

    Return oNode.OuterXml
	End Function

End Class
