''' <summary>
''' Carries an exchange ID, a contract ID, a description and a tick timestamp as a DUMMYContractData
''' message in the Depth category. New() creates an outgoing message at version 1, while
''' New(version, bytes) is for a received one. The binary layout is three length-prefixed UTF-8
''' strings followed by an 8-byte Time. ParseMessageBytes reads them back in exactly that order, so
''' reordering either side shifts every later field.
''' </summary>
Public Class MsgDUMMYContractData
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public ExchangeID As String
	Public ContractID As String
	Public Description As String
  Public Time As Long

	Public Sub New()
    MyBase.New(MessageType.DUMMYContractData, MessageCategory.Depth, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.DUMMYContractData, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		ExchangeID = ""
		ContractID = ""
		Description = ""
    ' Now is local time, so Time counts 100-nanosecond ticks of the sender's local clock rather
    ' than UTC.
    Time = Now.Ticks
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

		oWriter.Write(IfNull(ExchangeID, ""))
		oWriter.Write(IfNull(ContractID, ""))
		oWriter.Write(IfNull(Description, ""))
    ' Time is the last 8 bytes, so the total payload is the three strings' byte lengths plus their
    ' length prefixes plus 8.
    oWriter.Write(Time)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim oStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

		ExchangeID = oReader.ReadString
		ContractID = oReader.ReadString
		Description = oReader.ReadString
    ' A payload cut short raises EndOfStreamException here or in one of the ReadString calls
    ' above.
    Time = oReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDocument As New System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		'Create the root element
		oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
		XMLUtil.SaveAttribute(oNode, "Description", Description)
    XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)

		Return oNode.OuterXml
	End Function

End Class
