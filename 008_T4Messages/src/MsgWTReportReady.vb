' Signals that a report is ready and carries no data. Its byte form is just CRLF in UTF-16 and its
' XML form is one empty element named after the message type. With no fields there is nothing for
' InitMessageData to reset, so it is not overridden.
Imports System.Text

Imports System.Xml


Public Class MsgWTReportReady
	Inherits WTMessage


	Private Const mciMessageVersion As Int16 = 2

	Public Sub New()
		MyBase.New(MessageType.WTReportReady, mciMessageVersion)

	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.WTReportReady, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim tsbBase As New StringBuilder

		tsbBase.Append(m_sTerminator)
		Return System.Text.Encoding.Unicode.GetBytes(tsbBase.ToString)

	End Function
	''' <summary>
	''' Returns only the bare element's markup; nothing is added to it.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim txml As New XmlDocument
		Dim tXmlBase As XmlNode

		tXmlBase = txml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		txml.AppendChild(tXmlBase)

		Return tXmlBase.OuterXml

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Throw New Exception("Not implemented")
	End Sub
End Class
