' Carries a client ID and a user name for the trader logout message type, in the Misc category.
' ParseTag fills them from tags 109 and 553, and BuildMessageBytes writes them after the base
' fields. BuildMessageXML saves both as attributes of a root element named after the message type,
' and InitMessageData resets them to empty strings.
Imports System.Text
Imports System.Xml

Public Class MsgFIXTraderLogout
    Inherits MsgFIXBase

#Region "Standard Fields (Version Specific)"

#End Region

#Region "Custom Fields (Version Specific)"
    Public ClientId As String
    Public Username As String
#End Region

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXTraderLogout, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXTraderLogout, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ClientId = ""
        Username = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Derived classes must add each field in order
        Dim lsMessage As New Text.StringBuilder
        lsMessage.Append(BaseBuildMessage())

        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(lsMessage, "109", ClientId, True)
                AddTag(lsMessage, "553", Username, False)
        End Select

        Return Encoding.ASCII.GetBytes(lsMessage.ToString())
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                           ByVal psValue As String) As Boolean

        Select Case piTag
            Case 109
                ClientId = psValue
            Case 553
                Username = psValue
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

        ' Both fields go to the XML whatever the version.
        XMLUtil.SaveAttribute(root, "ClientId", ClientId, False)
        XMLUtil.SaveAttribute(root, "Username", Username, False)

        Return root.OuterXml
    End Function

End Class
