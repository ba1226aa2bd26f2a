''' <summary>
''' Carries one currency's code, rate and import factor as a versioned Message. In binary it is a
''' length-prefixed string followed by two 8-byte doubles; in XML it is three attributes.
''' ParseMessageBytes reads ImportFactor only from version 2 payloads and gives version 1 data a
''' fallback value.
''' </summary>
Public Class MsgAccountCurrency : Inherits Message

	Const mciMessageVersion As Short = 2
	'Version	Date		T4Ver	Change
	'1			24 Apr 2007	2.180
	'2			12 Feb 2009	2.660	Add ImportFactor field

	Public Currency As String
	Public Rate As Double
	Public ImportFactor As Double

	Public Sub New()
		MyBase.New(MessageType.AccountCurrency, MessageCategory.Account, mciMessageVersion)
	End Sub

	Public Sub New( _
	ByVal piMessageVersion As Short, _
	ByVal pbData() As Byte)

		MyBase.New(MessageType.AccountCurrency, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()

		Currency = ""
		' Rate and ImportFactor start at 1.0 instead of the Double default of zero.
		Rate = 1.0
		ImportFactor = 1.0
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loMemoryStream, Text.Encoding.UTF8)

		loWriter.Write(IfNull(Currency, ""))
		loWriter.Write(Rate)
		loWriter.Write(ImportFactor)

		Return loMemoryStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loMemoryStream, Text.Encoding.UTF8)

		' Currency codes are upper-cased on read, so 'abc' is held as 'ABC'.
		Currency = UCase(loReader.ReadString)
		Rate = loReader.ReadDouble

		' A version 1 payload ends after Rate, and reading further would make BinaryReader throw
		' at end of stream, so ImportFactor falls back to 1.0 instead.
		If MessageVersion > 1 Then
			ImportFactor = loReader.ReadDouble
		Else
			ImportFactor = 1.0
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		loXmlDocument.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "Currency", Currency)
		XMLUtil.SaveAttribute(loNode, "Rate", Rate.ToString())
		XMLUtil.SaveAttribute(loNode, "ImportFactor", ImportFactor.ToString())

		Return loNode.OuterXml
	End Function

End Class
