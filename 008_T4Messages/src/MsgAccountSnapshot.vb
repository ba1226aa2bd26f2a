' Carries an account header followed by the list held by the MessageArray base, in binary and XML
' form. The header fields are written first and the base list after them. The parser reads the
' header in the same order before passing the rest of the stream to BaseParseMessageBytes, so
' header order must match on both sides.
Imports System.IO

Public Class MsgAccountSnapshot
	Inherits MessageArray

	Public AccountID As String
	Public LastUpdateRequested As Long
	Public LastUpdateSupplied As Long
	Public Status As AccountStatus
	Public DueToConnection As Boolean


	Public Sub New()
		MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order, piMessageVersion, pbData)
	End Sub


	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		AccountID = ""
	End Sub


	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim moMemoryStream As New MemoryStream
		Dim moWriter As New BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)

		WriteShortString(moWriter, AccountID)
		moWriter.Write(LastUpdateRequested)
		moWriter.Write(LastUpdateSupplied)
		' Status is written at byte width and read back at the same width by ReadInt, so both
		' sides must keep IntSize.Byte.
		WriteInt(moWriter, Status, IntSize.Byte)
		WriteBoolean(moWriter, DueToConnection)

		' The base list goes through the same writer, so its bytes follow DueToConnection
		' directly.
		BaseBuildMessageBytes(moWriter)

		Return moMemoryStream.ToArray
	End Function


	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim moMemoryStream As New MemoryStream(pbData)
		Dim moReader As New BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)

		AccountID = ReadShortString(moReader)
		LastUpdateRequested = moReader.ReadInt64
		LastUpdateSupplied = moReader.ReadInt64
		Status = ReadInt(moReader, IntSize.Byte)
		DueToConnection = ReadBoolean(moReader)

		' The reader is handed on already positioned past the header.
		BaseParseMessageBytes(moReader)
	End Sub


	Protected Overrides Function BuildMessageXML() As String
		Dim moDoc As New Xml.XmlDocument
		Dim oMainNode As System.Xml.XmlNode

		oMainNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		moDoc.AppendChild(oMainNode)

		XMLUtil.SaveAttribute(oMainNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(oMainNode, "LastUpdateRequested", LastUpdateRequested.ToString)
		XMLUtil.SaveAttribute(oMainNode, "LastUpdateSupplied", LastUpdateSupplied.ToString)
		XMLUtil.SaveAttribute(oMainNode, "Status", Status.ToString)
		XMLUtil.SaveAttribute(oMainNode, "DueToConnection", DueToConnection.ToString)
		ListToXML(oMainNode)

		Return oMainNode.OuterXml
	End Function

End Class
