' Builds a message that has no body fields. The byte form is only the inherited terminator encoded
' as UTF-16, and the XML form is an empty element named after the message type. The
' version-and-bytes constructor forwards the received version, this class's current version and
' the raw payload to the base class.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTHistoryFailed
  Inherits WTMessage
  Const mciMessageVersion As Short = 2
#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTHistoryFailed, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTHistoryFailed, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  ''' <summary>
  ''' With nothing before the terminator, the payload is the terminator alone at two bytes per
  ''' character.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
