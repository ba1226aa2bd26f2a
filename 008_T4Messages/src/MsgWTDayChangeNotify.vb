' Builds a message that carries one market identifier string. The byte form is the identifier
' followed by the inherited terminator, encoded as UTF-16. The XML form is an element with a
' single MarketID attribute. The parameterless constructor empties the field through
' InitMessageData, the string constructor assigns it directly, and the version-and-bytes
' constructor forwards the received payload and versions to the base class.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTDayChangeNotify
  Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

  Public MarketID As String

#End Region

  Const mciMessageVersion As Short = 2

#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTDayChangeNotify, mciMessageVersion)
    InitMessageData()
  End Sub

  ''' <summary>
  ''' The identifier is stored as given, without trimming or a check for Nothing.
  ''' </summary>
  Public Sub New(ByVal sMarketID As String)
    MyBase.New(MessageType.WTDayChangeNotify, mciMessageVersion)
    MarketID = sMarketID
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTDayChangeNotify, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  Protected Overrides Sub InitMessageData()
    MarketID = ""
  End Sub

  ''' <summary>
  ''' There is only one field, so no separator is written; "ABC" becomes six UTF-16 bytes followed
  ''' by the terminator's bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(MarketID)
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    XMLUtil.SaveAttribute(objRootNode, "MarketID", MarketID)
    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
