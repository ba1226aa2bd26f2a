' Builds a message that names one order book entry by a single key string. The byte form is the
' key followed by the inherited terminator, encoded as UTF-16. The XML form is an element with one
' Key attribute. The parameterless constructor empties the key through InitMessageData, the string
' constructor sets it directly, and the version-and-bytes constructor forwards the received
' payload and versions to the base class.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTOrderBookRemove
  Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

  Public Key As String

#End Region

  Const mciMessageVersion As Short = 2

#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTOrderBookRemove, mciMessageVersion)
    InitMessageData()
  End Sub

  ''' <summary>
  ''' The key is stored as given, without trimming or a check for Nothing.
  ''' </summary>
  Public Sub New(ByVal sKey As String)
    MyBase.New(MessageType.WTOrderBookRemove, mciMessageVersion)
    Key = sKey
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTOrderBookRemove, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  Protected Overrides Sub InitMessageData()
    Key = ""
  End Sub

  ''' <summary>
  ''' There is a single field, so no "©" separator is written; the key text runs straight into the
  ''' terminator.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(Key)
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    XMLUtil.SaveAttribute(objRootNode, "Key", Key)

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
