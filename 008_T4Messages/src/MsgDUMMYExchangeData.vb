''' <summary>
''' Carries an exchange ID, its description and a tick timestamp as a DUMMYExchangeData message in
''' the Depth category. New() starts an outgoing version-1 message, and New(version, bytes) handles
''' a received one. BuildMessageBytes writes two length-prefixed UTF-8 strings and then the 8-byte
''' Time. ParseMessageBytes must read them in that same order for the fields to line up.
''' </summary>
Public Class MsgDUMMYExchangeData
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public ExchangeID As String
	Public Description As String
  Public Time As Long

	Public Sub New()
    MyBase.New(MessageType.DUMMYExchangeData, MessageCategory.Depth, mciMessageVersion)
	End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.DUMMYExchangeData, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

	Protected Overrides Sub InitMessageData()
		ExchangeID = ""
		Description = ""
    ' Time is local-clock ticks in 100-nanosecond units, taken when the message data is
    ' initialised.
    Time = Now.Ticks
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

		' An ExchangeID of "X" with an empty Description gives 2 + 1 + 8 = 11 bytes.
		oWriter.Write(IfNull(ExchangeID, ""))
		oWriter.Write(IfNull(Description, ""))
    oWriter.Write(Time)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim oStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

		' A truncated payload raises EndOfStreamException from whichever read runs out of bytes.
		ExchangeID = oReader.ReadString
		Description = oReader.ReadString
    Time = oReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDocument As New System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		'Create the root element
		oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(oNode, "Description", Description)
    XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)

    Return oNode.OuterXml
	End Function

End Class
