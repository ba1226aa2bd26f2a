Option Explicit On
Option Strict On

Imports System
Imports System.Xml

Public Class MsgRDSQLXMLResult
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1

	''' <summary>
	''' Index defaults to 0 and Complete to True in InitMessageData.
	''' </summary>
	Public RequestID As String
	Public Index As Integer
	Public ErrorMsg As String
	Public Complete As Boolean
	Public XML As String

	Public Sub New()

		MyBase.New(MessageType.RDSQLXMLResult, MessageCategory.Misc, MsgRDSQLXMLResult.mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())

		' This constructor is for creating a new instance of a message from
		' a wire or the database

		MyBase.New(MessageType.RDSQLXMLResult, MessageCategory.Misc, piMessageVersion, MsgRDSQLXMLResult.mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()

		RequestID = ""
		Index = 0
		ErrorMsg = ""
		Complete = True
		XML = ""
	End Sub


	''' <summary>
	''' Writes the header fields, then the XML text as UTF-8 bytes compressed by ZipUtil.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim oMemStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)
		Dim abOriginal() As Byte
		Dim abCompressed() As Byte

		oWriter.Write(Message.IfNull(RequestID, ""))
		oWriter.Write(Index)
		oWriter.Write(Message.IfNull(ErrorMsg, ""))
		oWriter.Write(Complete)

		' XML must not be Nothing, because Encoding.GetBytes throws on a null string.
		' InitMessageData sets it to "".
		abOriginal = System.Text.Encoding.UTF8.GetBytes(XML)
		abCompressed = T4.Utilities.ZipUtil.CompressBytes(abOriginal, abOriginal.Length)

		' Both lengths come before the data: the compressed length tells the reader how many bytes
		' to read, and the original length sizes the uncompress buffer.
		oWriter.Write(abOriginal.Length)
		oWriter.Write(abCompressed.Length)
		oWriter.Write(abCompressed)

		Return oMemStream.ToArray()

	End Function

	''' <summary>
	''' Reads the fields in the order BuildMessageBytes wrote them, then uncompresses the payload
	''' and decodes it back to the XML string.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())

		Dim oMemStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
		Dim abCompressed() As Byte
		Dim abOriginal() As Byte
		Dim liUncompSize As Integer
		Dim liCompSize As Integer

		' RequestID is upper-cased on read.
		RequestID = UCase(oReader.ReadString())
		Index = oReader.ReadInt32()
		ErrorMsg = oReader.ReadString()
		Complete = oReader.ReadBoolean()

		liUncompSize = oReader.ReadInt32()
		liCompSize = oReader.ReadInt32()
		abCompressed = oReader.ReadBytes(liCompSize)
		abOriginal = T4.Utilities.ZipUtil.UncompressBytes(abCompressed, liUncompSize, False)
		XML = System.Text.Encoding.UTF8.GetString(abOriginal, 0, abOriginal.Length)

	End Sub

	''' <summary>
	''' The XML form carries only the length of the XML text, not its content.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRoot As XmlNode

		' Get our root node.
		oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oRoot)

		XMLUtil.SaveAttribute(oRoot, "RequestID", RequestID)
		XMLUtil.SaveAttribute(oRoot, "Index", Index.ToString)
		XMLUtil.SaveAttribute(oRoot, "ErrorMsg", ErrorMsg)
		XMLUtil.SaveAttribute(oRoot, "Complete", Complete.ToString)
		XMLUtil.SaveAttribute(oRoot, "Length", XML.Length.ToString())

		Return XMLUtil.FormatXML(oRoot.OuterXml)

	End Function
End Class
