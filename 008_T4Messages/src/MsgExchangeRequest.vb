''' <summary>
''' Exchange request carrying a user. A version 1 body carries no data, and version 2 added
''' UserID.
''' </summary>
<Obsolete("This class not needed when 4.1.0 is minimum version.")>
Public Class MsgExchangeRequest
    Inherits Message

    'Persistent Message Data:
    Private Const mciMessageVersion As Short = 2
    Public UserID As String  'not really needed once we move to a single broker login per account as this is an account setting
    'and UserID should really move to the MsgExchangeDetailsMulti message A.S.A.P. when we are able to update this message.

#Region " Construction "

    Public Sub New()
        MyBase.new(MessageType.ExchangeRequest, MessageCategory.Depth, MsgExchangeRequest.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.ExchangeRequest, MessageCategory.Depth, piMessageVersion, MsgExchangeRequest.mciMessageVersion, pbData)
    End Sub

#End Region

    Protected Overrides Sub InitMessageData()
        UserID = ""
    End Sub

    ''' <summary>
    ''' Always writes the version 2 layout, which is a single short string.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loDataStream As New IO.MemoryStream
        Dim loDataWriter As New IO.BinaryWriter(loDataStream, System.Text.Encoding.UTF8)

        Message.WriteShortString(loDataWriter, UserID)

        Return loDataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loDataStream As New IO.MemoryStream(pbData)
        Dim loDataReader As New IO.BinaryReader(loDataStream, System.Text.Encoding.UTF8)

        ' A version 1 body is empty, so nothing is read and UserID falls back to empty.
        If MessageVersion > 1 Then
            UserID = Message.ReadShortString(loDataReader)
        Else : UserID = ""
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "UserID", UserID)

        Return oMsgNode.OuterXml
    End Function

End Class
