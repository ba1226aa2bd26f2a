' Requests an account's trade history for one trade date and carries just those two values. The
' payload is the account ID as a short string followed by the date's 64-bit tick count.
' ParseMessageBytes reads them back in that order, and BuildMessageXML shows the same two values
' as attributes.
Imports System.IO
Imports System.Xml

Public Class MsgOrderTradeHistoryRequest
    Inherits Message

#Region " Class members "

    Private Const mciMessageVersion As Short = 1

    Public AccountID As String
    Public TradeDate As DateTime

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.OrderTradeHistoryRequest, MessageCategory.Order, MsgOrderTradeHistoryRequest.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderTradeHistoryRequest, MessageCategory.Order, piMessageVersion, MsgOrderTradeHistoryRequest.mciMessageVersion, pbData, True)
    End Sub

#End Region

    ''' <summary>
    ''' Only AccountID is reset; TradeDate keeps its prior value, which is DateTime.MinValue (tick
    ''' 0) on a new instance.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msData As New MemoryStream
        Dim mbw As New BinaryWriter(msData, System.Text.Encoding.UTF8)

        WriteShortString(mbw, AccountID)
        mbw.Write(TradeDate.Ticks)

        Return msData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim msData As New MemoryStream(pbData)
        Dim mbr As New BinaryReader(msData, System.Text.Encoding.UTF8)

        AccountID = ReadShortString(mbr)
        ' New DateTime(Int64) rebuilds the date from its ticks with Kind Unspecified, whatever
        ' Kind it had when sent.
        TradeDate = New DateTime(mbr.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim mXML As New XmlDocument
        Dim mXMLNode As XmlNode

        mXMLNode = mXML.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        mXML.AppendChild(mXMLNode)
        XMLUtil.SaveAttribute(mXMLNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(mXMLNode, "TradeDate", TradeDate)

        Return mXMLNode.OuterXml
    End Function

End Class
