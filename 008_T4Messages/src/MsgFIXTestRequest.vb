' Holds a FIX test request that carries a single test request ID, in the Misc category. ParseTag
' fills the ID from an incoming tag stream, BuildMessageBytes writes it after the base fields as
' ASCII tag bytes, and BuildMessageXML saves it as an attribute of a root element named after the
' message type. InitMessageData resets the ID to an empty string.
Imports System.Text
Imports System.Xml

Public Class MsgFIXTestRequest
    Inherits MsgFIXBase

#Region "Standard Fields (Version Specific)"

    Public TestReqID As String      'Versions 1,2,4,5,6,7,8

#End Region


    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXTestRequest, T4.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXTestRequest, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        TestReqID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Derived classes must add each field in order
        Dim lsMessage As New Text.StringBuilder
        lsMessage.Append(BaseBuildMessage())

        ' Versions 1, 2, 4, 5, 6, 7 and 8 all write tag 112, and only version 4 passes False as
        ' the last AddTag argument. Any other version yields the base part alone.
        Select Case MessageVersion
            Case 2
                AddTag(lsMessage, "112", TestReqID, True)
            Case 1
                AddTag(lsMessage, "112", TestReqID, True)
            Case 4
                AddTag(lsMessage, "112", TestReqID, False)
            Case 5
                AddTag(lsMessage, "112", TestReqID, True)
            Case 6
                AddTag(lsMessage, "112", TestReqID, True)
            Case 7
                AddTag(lsMessage, "112", TestReqID, True)
            Case 8
                AddTag(lsMessage, "112", TestReqID, True)
        End Select

        Return Encoding.ASCII.GetBytes(lsMessage.ToString())
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                           ByVal psValue As String) As Boolean

        ' Only tag 112 is claimed; every other tag gets False, whatever the version.
        Select Case piTag
            Case 112
                TestReqID = psValue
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
        ' The ID is written to the XML whatever the version, even when it is empty.
        XMLUtil.SaveAttribute(root, "TestReqID", TestReqID, False)

        Return root.OuterXml
    End Function

End Class
