' Carries a text notification with exchange, market, firm and user IDs, an Important flag and a
' MessageID, as a Misc-category message at version 2. InitMessageData blanks the strings and sets
' MessageID to fresh GUID text. BuildMessageBytes writes each string in BinaryWriter's
' length-prefixed form, using "" for Nothing. ParseMessageBytes reads the fields back in the same
' order and reads MessageID only for versions above 1. BuildMessageXML shows all seven values as
' attributes.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' MsgNotification
''' Initiator:	client
''' Security Token:	required
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgNotification : Inherits Message

#Region " Private Constants "

	Private Const mciMessageVersion As Short = 2

#End Region

#Region " Private Members "

	Public ExchangeID As String
	Public MarketID As String
	Public Text As String
    Public FirmID As String
    Public UserID As String
	Public Important As Boolean
	''' <summary>
	''' A very unique string for the Notification. (Mainly to prevent duplicates).
	''' </summary>
	Public MessageID As String

#End Region

#Region " Constructors "

	Public Sub New()
		MyBase.New(MessageType.Notification, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, _
	 ByVal pbData() As Byte)
		MyBase.New(MessageType.Notification, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, _
		 False)
	End Sub

#End Region

#Region " Overridable Methods "

	Protected Overrides Sub InitMessageData()

		ExchangeID = ""
		MarketID = ""
		Text = ""
        FirmID = ""
        UserID = ""
		Important = False
		' A new GUID per message, in its hyphenated text form, so notifications built separately
		' do not share a MessageID.
		MessageID = Guid.NewGuid.ToString

	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As New MemoryStream
		Dim loBinaryWriter As New BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		loBinaryWriter.Write(IfNull(ExchangeID, ""))
		loBinaryWriter.Write(IfNull(MarketID, ""))
		loBinaryWriter.Write(IfNull(Text, ""))
		' Important sits between Text and FirmID on the wire, not where it is declared, and
		' ParseMessageBytes reads it at this same position.
		loBinaryWriter.Write(Important)
        loBinaryWriter.Write(IfNull(FirmID, ""))
        loBinaryWriter.Write(IfNull(UserID, ""))
		' MessageID comes last, so a version-1 payload, which ends after UserID, still lines up
		' field for field with the reads above it.
		loBinaryWriter.Write(IfNull(MessageID, ""))

		Return loMemoryStream.ToArray

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As New MemoryStream(pbData)
		Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		ExchangeID = loBinaryReader.ReadString
		MarketID = loBinaryReader.ReadString
		Text = loBinaryReader.ReadString
		Important = loBinaryReader.ReadBoolean
        FirmID = loBinaryReader.ReadString
        UserID = loBinaryReader.ReadString
		' A version-1 payload has no MessageID, and reading on would hit the end of the stream, so
		' it is set to "" instead; this also replaces any GUID that InitMessageData set.
		If (MessageVersion > 1) Then
			MessageID = loBinaryReader.ReadString
		Else
			MessageID = ""
		End If

	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New XmlDocument
		Dim loXmlNode As XmlNode = _
		 loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		loXmlDocument.AppendChild(loXmlNode)

		XMLUtil.SaveAttribute(loXmlNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(loXmlNode, "MarketID", MarketID)
		XMLUtil.SaveAttribute(loXmlNode, "Text", Text)
		XMLUtil.SaveAttribute(loXmlNode, "Important", Important.ToString)
        XMLUtil.SaveAttribute(loXmlNode, "FirmID", FirmID)
        XMLUtil.SaveAttribute(loXmlNode, "UserID", UserID)
		XMLUtil.SaveAttribute(loXmlNode, "MessageID", MessageID)

		Return loXmlNode.OuterXml

	End Function

#End Region

End Class
