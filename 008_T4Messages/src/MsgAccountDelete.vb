''' <summary>
''' Carries an account ID with a Deleted flag as a versioned Message. In binary it is a
''' length-prefixed string and a one-byte Boolean; in XML it is two attributes. ParseMessageBytes
''' reads the same two fields back in order and upper-cases the ID.
''' </summary>
Public Class MsgAccountDelete : Inherits Message

	Const mciMessageVersion As Short = 1
	'Version	Date		T4Ver	Change
	'1			31 Mar 2008	2.500

	Public AccountID As String
	Public Deleted As Boolean

	Public Sub New()
		MyBase.New(MessageType.AccountDelete, MessageCategory.Account, mciMessageVersion)
	End Sub

	Public Sub New( _
	ByVal piMessageVersion As Short, _
	ByVal pbData() As Byte)

		MyBase.New(MessageType.AccountDelete, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()

		' Deleted is not reset here, so it keeps its earlier value or the Boolean default of
		' False.
		AccountID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loMemoryStream, Text.Encoding.UTF8)

		loWriter.Write(IfNull(AccountID, ""))
		loWriter.Write(Deleted)

		Return loMemoryStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loMemoryStream, Text.Encoding.UTF8)

		' There is only one layout, so MessageVersion is not checked before reading.
		AccountID = UCase(loReader.ReadString)
		Deleted = loReader.ReadBoolean
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		loXmlDocument.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(loNode, "Deleted", Deleted.ToString())

		Return loNode.OuterXml
	End Function

End Class
