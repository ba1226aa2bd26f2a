' Collects statement-link messages and emits them together. BuildMessageBytes concatenates each
' link's own bytes and closes with CRLF, while BuildMessageXML nests each link's XML under one
' element that has a Count attribute. AddMessage relies on the list that InitMessageData creates.
Imports System.Text

Imports System.Xml


Public Class MsgWTStatementReady
	Inherits WTMessage


	Private Const mciMessageVersion As Int16 = 2

	Private p_cStatements As Collection
	Private p_iStatements As Integer

	Public Sub New()
		MyBase.New(MessageType.WTStatementReady, mciMessageVersion)

		InitMessageData()
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.WTStatementReady, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	Public Sub AddMessage(ByVal oMessage As WTMessage)
		' Only links are accepted; any other type raises error 400, and nothing is added.
		If oMessage.MessageType <> MessageType.WTStatementLink Then
			Err.Raise(400, , "Invalid message type")
		End If

		p_cStatements.Add(oMessage)
		' This separate counter, not the collection's Count, drives the byte loop, so it must rise
		' with every Add.
		p_iStatements += 1

		Unprepared()
	End Sub

	Protected Overrides Sub InitMessageData()

		p_cStatements = New Collection
		p_iStatements = 0

	End Sub
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim tsbBase As New StringBuilder
		Dim llnidx As Integer
		Dim loStatement As WTMessage


		' A VB Collection indexes from 1. With two links "a©…;" and "b©…;", the text becomes
		' "a©…;b©…;" followed by CRLF, so each link's own ";" is what separates the blocks.
		For llnidx = 1 To p_iStatements
			loStatement = p_cStatements.Item(llnidx)
			tsbBase.Append(Encoding.Unicode.GetString(loStatement.Bytes))
		Next llnidx

		tsbBase.Append(m_sTerminator)
		Return System.Text.Encoding.Unicode.GetBytes(tsbBase.ToString)

	End Function
	Protected Sub ListToXML(ByVal poNode As XmlNode)

		XMLUtil.SaveAttribute(poNode, "Count", p_cStatements.Count.ToString())

		Dim loMessage As Message
		Dim lsXML As New StringBuilder
		Dim llnIdx As Integer

		For llnIdx = 1 To p_cStatements.Count
			loMessage = p_cStatements(llnIdx)
			lsXML.Append(loMessage.ToXML())
		Next llnIdx
		poNode.InnerXml = lsXML.ToString

	End Sub
	Protected Overrides Function BuildMessageXML() As String

		Dim txml As New XmlDocument
		Dim tXmlBase As XmlNode

		tXmlBase = txml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		txml.AppendChild(tXmlBase)

		ListToXML(tXmlBase)

		Return tXmlBase.OuterXml


	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Throw New Exception("Not implemented")
	End Sub
End Class
