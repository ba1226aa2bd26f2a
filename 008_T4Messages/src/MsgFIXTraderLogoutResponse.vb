' Carries a client ID, a user name and free text for the trader logout response message type, in
' the Misc category. ParseTag fills the fields from tags 109, 553 and 58, and BuildMessageBytes
' writes them after the base fields. BuildMessageXML saves all three as attributes of a root
' element named after the message type, and InitMessageData resets them to empty strings first.
Imports System.Text
Imports System.Xml

Public Class MsgFIXTraderLogoutResponse
    Inherits MsgFIXBase

#Region "Standard Fields (Version Specific)"

#End Region

#Region "Custom Fields (Version Specific)"
    Public ClientId As String
    Public Username As String
    Public Text As String
#End Region

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXTraderLogoutResponse, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXTraderLogoutResponse, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ClientId = ""
        Username = ""
        Text = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Derived classes must add each field in order
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage())

        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(lsMessage, "109", ClientId, True)
                AddTag(lsMessage, "553", Username, False)
                AddTag(lsMessage, "58", Text, False)
        End Select

        Return Encoding.ASCII.GetBytes(lsMessage.ToString())
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                           ByVal psValue As String) As Boolean

        ' No version is checked here, so the three tags are accepted under any version, while an
        ' unknown tag returns False.
        Select Case piTag
            Case 109
                ClientId = psValue
            Case 553
                Username = psValue
            Case 58
                Text = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim xmldoc As New XmlDocument
        Dim root As XmlNode

        'Root node is message type
        root = xmldoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmldoc.AppendChild(root)

        SaveBaseAttributes(root)

        ' The XML holds all three fields whatever the version, so it can show values that the byte
        ' form leaves out.
        XMLUtil.SaveAttribute(root, "ClientId", ClientId, False)
        XMLUtil.SaveAttribute(root, "Username", Username, False)
        XMLUtil.SaveAttribute(root, "Text", Text, False)

        Return root.OuterXml
    End Function

End Class
