' Carries a trading session status request in the Depth category, with a request ID and a
' subscription request type. ParseTag fills them from tags 335 and 263, and BuildMessageBytes
' writes them only for the NADEX version. BuildMessageXML saves both as attributes of a root
' element named after the message type, and InitMessageData resets them to empty strings.
Imports System.Text
Imports System.Xml

Public Class MsgFIXTradingSessionStatusRequest
    Inherits MsgFIXBase

#Region "Standard Fields (Version Specific)"
    Public TradSesReqID As String
    Public SubscriptionRequestType As String

#End Region

#Region "Custom Fields (Version Specific)"


#End Region

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXTradingSessionStatusRequest, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXTradingSessionStatusRequest, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        TradSesReqID = ""
        SubscriptionRequestType = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Derived classes must add each field in order

        Dim lsMessage As New Text.StringBuilder
        lsMessage.Append(BaseBuildMessage())

        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(lsMessage, "335", TradSesReqID, False)
                AddTag(lsMessage, "263", SubscriptionRequestType, False)

        End Select

        Return Encoding.ASCII.GetBytes(lsMessage.ToString())
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                           ByVal psValue As String) As Boolean

        Select Case piTag
            Case 335
                TradSesReqID = psValue
            Case 263
                SubscriptionRequestType = psValue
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
        ' SaveAttribute is called here with two arguments, whereas the other messages pass False
        ' as a third.
        XMLUtil.SaveAttribute(root, "TradSesReqID", TradSesReqID)
        XMLUtil.SaveAttribute(root, "SubscriptionRequestType", SubscriptionRequestType)

        Return root.OuterXml
    End Function

End Class
