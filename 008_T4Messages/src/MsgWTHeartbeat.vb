' Builds a heartbeat that reports whether the site is available, whether the connection is
' dropped, and a logout reason. The byte form joins the three values with "©" before the inherited
' terminator and encodes the result as UTF-16. The XML form puts the same three values in
' attributes, but with different text for each. The parameterless constructor resets all three
' fields through InitMessageData, while the three-argument constructor assigns them directly.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTHeartbeat
  Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

  Public IsSiteAvailable As Boolean
  Public IsDisconnected As Boolean
  ''' <summary>
  ''' Defaults to LoginResult.Unknown, so a heartbeat built without arguments reports no specific
  ''' reason.
  ''' </summary>
  Public LogoutReason As LoginResult

#End Region

  Const mciMessageVersion As Short = 2

#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTHeartbeat, mciMessageVersion)
    InitMessageData()
  End Sub

  Public Sub New(ByVal bSiteAvailable As Boolean,
                 ByVal bDisconnected As Boolean,
                 ByVal eLogoutReason As LoginResult)

    MyBase.New(MessageType.WTHeartbeat, mciMessageVersion)
    IsSiteAvailable = bSiteAvailable
    IsDisconnected = bDisconnected
    LogoutReason = eLogoutReason
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTHeartbeat, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  Protected Overrides Sub InitMessageData()
    IsSiteAvailable = False
    IsDisconnected = False
    LogoutReason = LoginResult.Unknown
  End Sub

  ''' <summary>
  ''' The booleans become "1" or "0" and the enum becomes its member name: available, not
  ''' disconnected and Unknown give "1©0©Unknown" plus the terminator.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(CStr(IIf(IsSiteAvailable, 1, 0)))
    s.Append("©")
    s.Append(CStr(IIf(IsDisconnected, 1, 0)))
    s.Append("©")
    s.Append(LogoutReason.ToString())
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  ''' <summary>
  ''' Unlike the byte form, the XML form writes booleans through CStr as "True" or "False", and
  ''' writes LogoutReason as its integer value rather than its name.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    XMLUtil.SaveAttribute(objRootNode, "IsSiteAvailable", CStr(IsSiteAvailable))
    XMLUtil.SaveAttribute(objRootNode, "IsDisconnected", CStr(IsDisconnected))
    XMLUtil.SaveAttribute(objRootNode, "LogoutReason", CStr(CInt(LogoutReason)))

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
