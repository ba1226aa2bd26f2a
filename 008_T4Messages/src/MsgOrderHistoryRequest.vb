' Asks for the history of one order. UniqueID and TradeDate are written as a BinaryWriter
' length-prefixed string followed by the date's Int64 ticks, read back in that order, and rendered
' as two XML attributes.
Imports System.Xml

Public Class MsgOrderHistoryRequest
	Inherits Message

	Private Const mciMessageVersion As Int16 = 2

	Public UniqueID As String
	Public TradeDate As DateTime

	Public Sub New()
		MyBase.New(MessageType.OrderHistoryRequest, MessageCategory.Order, mciMessageVersion)
	End Sub
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
		MyBase.New(MessageType.OrderHistoryRequest, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		UniqueID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim ms As IO.MemoryStream = New IO.MemoryStream
		Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

		' BinaryWriter.Write(String) rejects Nothing, so IfNull with an empty default is passed
		' instead. The length prefix is BinaryWriter's own 7-bit encoding, not the ShortString
		' helpers used by the other messages here.
		bw.Write(IfNull(UniqueID, ""))
		bw.Write(TradeDate.Ticks)
		Return ms.ToArray

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
		Dim ms As IO.MemoryStream = New IO.MemoryStream(pbData)
		Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

		' ReadString matches Write(String) above. TradeDate is not set in InitMessageData, so an
		' unset date goes out as 0 ticks.
		UniqueID = br.ReadString
		TradeDate = New DateTime(br.ReadInt64)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDoc As XmlDocument = New XmlDocument()
		Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "UniqueID", Me.UniqueID)
		XMLUtil.SaveAttribute(oNode, "TradeDate", Me.TradeDate.ToString)

		Return oNode.OuterXml
	End Function

End Class
