''' <summary>
''' Carries a driver mode, a string of supported exchanges and a tick timestamp as a
''' DUMMYConnectionData message in the Misc category. New() builds an outgoing message at version 1,
''' and New(version, bytes) takes a received version and payload. BuildMessageBytes and
''' ParseMessageBytes must keep the same field order and types. BuildMessageXML renders the same
''' three fields as attributes of one element.
''' </summary>
Public Class MsgDUMMYConnectionData
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public DriverMode As DriverMode
	Public SupportedExchanges As String
  Public Time As Long

	Public Sub New()
		MyBase.New(MessageType.DUMMYConnectionData, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.DUMMYConnectionData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		SupportedExchanges = ""
    ' Now is local time, so Time holds 100-nanosecond ticks of the sender's local clock, not UTC.
    Time = Now.Ticks
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

		' DriverMode travels as a raw Int32, and the reader casts it back without checking the
		' value.
		oWriter.Write(CType(DriverMode, Integer))
		oWriter.Write(IfNull(SupportedExchanges, ""))
    oWriter.Write(Time)

		' With an empty SupportedExchanges the payload is 13 bytes: 4 for the mode, 1 length byte
		' for the empty string, and 8 for Time.
		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim oStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

		DriverMode = CType(oReader.ReadInt32, DriverMode)
		SupportedExchanges = oReader.ReadString
    Time = oReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDocument As New System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		'Create the root element
		oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "DriverMode", DriverMode.ToString)
		XMLUtil.SaveAttribute(oNode, "SupportedExchanges", SupportedExchanges)
    XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)

		Return oNode.OuterXml
	End Function

End Class
