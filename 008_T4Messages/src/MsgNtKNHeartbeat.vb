' Sends a Misc-category heartbeat that has no fields of its own and no starting values for
' InitMessageData to set. BuildMessageBytes always produces the two UTF-8 bytes of the empty JSON
' array "[]". ParseMessageBytes discards whatever payload arrives. BuildMessageXML yields an empty
' element named from MessageType.
Imports System.Xml
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' MsgNtKNHeartbeat
''' Initiator:	client
''' Security Token:	required
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgNtKNHeartbeat : Inherits Message

#Region " Private Constants "

    Private Const mciMessageVersion As Short = 1

#End Region

#Region " Private Members "

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.NtKNHeartbeat, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, _
     ByVal pbData() As Byte)
        MyBase.New(MessageType.NtKNHeartbeat, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, _
         True, True)
    End Sub

#End Region

#Region " Overridable Methods "

    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Return System.Text.Encoding.UTF8.GetBytes("[]")
    End Function

    ''' <summary>
    ''' Any payload, empty or not, is accepted and discarded, so no heartbeat body can make this
    ''' method fail.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXmlDocument As New XmlDocument
        Dim loXmlNode As XmlNode = _
         loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

        Return loXmlNode.OuterXml

    End Function

#End Region

End Class
