' Describes one statement as seven text fields and renders it as a UTF-16 byte block or a single
' XML element. Unlike the report messages, its byte form ends with ";" instead of CRLF, so several
' blocks can sit end to end inside a statement-ready message. InitMessageData blanks the fields
' but sets Balance to "0".
Imports System.Text

Imports System.Xml


Public Class MsgWTStatementLink
	Inherits WTMessage

	Public StatementDate As String
	Public Merge As String
	Public Account As String
	Public AccountID As String
	Public FileType As String
	Public Name As String
	Public Balance As String

	Private Const mciMessageVersion As Int16 = 2

	Public Sub New()
		MyBase.New(MessageType.WTStatementLink, mciMessageVersion)

		InitMessageData()
	End Sub

	Public Sub New(ByVal sStatementDate As String, ByVal sMerge As String, ByVal sAccount As String, ByVal sAccountID As String, ByVal sFileType As String, ByVal sName As String, ByVal sBalance As String)
		MyBase.New(MessageType.WTStatementLink, mciMessageVersion)

		StatementDate = sStatementDate
		Merge = sMerge
		Account = sAccount
		AccountID = sAccountID
		FileType = sFileType
		Name = sName
		Balance = sBalance
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.WTStatementLink, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	Protected Overrides Sub InitMessageData()

		StatementDate = ""
		Merge = ""
		Account = ""
		AccountID = ""
		FileType = ""
		Name = ""
		' A fresh link therefore shows a zero balance, rather than an empty slot, in both output
		' forms.
		Balance = "0"
	End Sub

	''' <summary>
	''' Six © separators join the seven values and a ";" closes the block, matching
	''' m_sBlockTerminator; no CRLF is added here. For example, StatementDate "D" and Name "N" with
	''' the other fields at their defaults gives "D©©©©©N©0;", which is 10 characters, or 20 bytes.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim tsbBase As New StringBuilder

		tsbBase.Append(StatementDate)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Merge)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Account)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(AccountID)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(FileType)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Name)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Balance)
		tsbBase.Append(";")

		Return System.Text.Encoding.Unicode.GetBytes(tsbBase.ToString)

	End Function
	''' <summary>
	''' The attributes carry the same seven values under the field names.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim txml As New XmlDocument
		Dim tXmlBase As XmlNode

		tXmlBase = txml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		txml.AppendChild(tXmlBase)

		XMLUtil.SaveAttribute(tXmlBase, "StatementDate", StatementDate)
		XMLUtil.SaveAttribute(tXmlBase, "Merge", Merge)
		XMLUtil.SaveAttribute(tXmlBase, "Account", Account)
		XMLUtil.SaveAttribute(tXmlBase, "AccountID", AccountID)
		XMLUtil.SaveAttribute(tXmlBase, "FileType", FileType)
		XMLUtil.SaveAttribute(tXmlBase, "Name", Name)
		XMLUtil.SaveAttribute(tXmlBase, "Balance", Balance)

		Return tXmlBase.OuterXml

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)


		Throw New Exception("Not implemented")
	End Sub
End Class
