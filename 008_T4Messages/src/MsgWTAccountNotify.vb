' Builds a notification message that carries one free-text string. It can be written two ways: as
' a Unicode byte payload holding that text followed by the inherited terminator, or as a single
' XML element with one Message attribute. The parameterless constructor starts from an empty
' string through InitMessageData. The string constructor sets the text directly, and the
' version-and-bytes constructor hands the received payload and both version numbers to the base
' class.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTAccountNotify
  Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

  Public Message As String

#End Region

  Const mciMessageVersion As Short = 2

#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTAccountNotify, mciMessageVersion)
    InitMessageData()
  End Sub

  ''' <summary>
  ''' InitMessageData is not called here, because the only body field is assigned straight away.
  ''' </summary>
  Public Sub New(ByVal sMessage As String)
    MyBase.New(MessageType.WTAccountNotify, mciMessageVersion)
    Me.Message = sMessage
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTAccountNotify, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  Protected Overrides Sub InitMessageData()
    Message = ""
  End Sub

  ''' <summary>
  ''' Encoding.Unicode is UTF-16 little-endian, so every character costs two bytes: a Message of
  ''' "Hi" encodes to four bytes before the terminator's bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(Message)
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    XMLUtil.SaveAttribute(objRootNode, "Message", Message)

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
