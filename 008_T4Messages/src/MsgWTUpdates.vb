' Builds a message that names a server and an integer update identifier under the
' WTUpdateCollection message type. The byte form writes the server name, a "©" separator and the
' identifier as decimal text, then the inherited terminator, all encoded as UTF-16. The XML form
' writes both values as attributes of one element. The parameterless constructor resets the fields
' through InitMessageData, while the two-argument constructor takes the identifier first and the
' name second.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTUpdates
Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

  Public ServerName As String
  Public UpdateID As Integer

#End Region

  ''' <summary>
  ''' The current version is 3000 here, and it is passed to the base class as the version this class
  ''' writes.
  ''' </summary>
  Const mciMessageVersion As Short = 3000
#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTUpdateCollection, mciMessageVersion)
    InitMessageData()
  End Sub

  Public Sub New(ByVal iUpdateID As Integer,
                 ByVal sServerName As String)

    MyBase.New(MessageType.WTUpdateCollection, mciMessageVersion)
    ServerName = sServerName
    UpdateID = iUpdateID
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTUpdateCollection, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  Protected Overrides Sub InitMessageData()
    ServerName = ""
    UpdateID = 0
  End Sub

  ''' <summary>
  ''' StringBuilder.Append of an Integer writes its decimal text, so ServerName "S1" with UpdateID
  ''' 42 gives "S1©42" followed by the terminator.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(ServerName)
    s.Append("©")
    s.Append(UpdateID)
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    XMLUtil.SaveAttribute(objRootNode, "ServerName", ServerName)
    ' UpdateID is handed to SaveAttribute as an Integer, while the byte form writes it as text.
    XMLUtil.SaveAttribute(objRootNode, "UpdateID", UpdateID)

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
