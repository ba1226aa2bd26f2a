' Carries a request for chart trade data for one market on one trade date, using BinaryWriter's
' native length-prefixed strings and an Int64 tick count. The layout is ExchangeID, ContractID,
' MarketID, TradeDate, RequestID, and ParseMessageBytes reads the same sequence.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

<Obsolete("This class not needed when 4.1.0 is minimum version.")> _
Public Class MsgChartTradeDataRequest
    Inherits MsgChartDataRequestBase
    Private Const mciMessageVersion As Short = 1

    Public MarketID As String
    Public TradeDate As Date

    Public Sub New()
        MyBase.New(MessageType.ChartTradeDataRequest, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChartTradeDataRequest, Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        RequestID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, Encoding.UTF8)

        ' BinaryWriter.Write throws on a Nothing string, so every string goes through IfNull with
        ' "" as the fallback, and ReadString then returns "" for it.
        lbwData.Write(IfNull(ExchangeID, ""))
        lbwData.Write(IfNull(ContractID, ""))
        lbwData.Write(IfNull(MarketID, ""))
        ' TradeDate sits between MarketID and RequestID as 8 bytes of ticks; moving it would shift
        ' RequestID for the reader.
        lbwData.Write(TradeDate.Ticks)
        lbwData.Write(IfNull(RequestID, ""))

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)

        ExchangeID = lbrData.ReadString
        ContractID = lbrData.ReadString
        MarketID = lbrData.ReadString
        ' New Date(ticks) throws ArgumentOutOfRangeException if the eight bytes read fall outside
        ' the Date range, as can happen when the body is shifted.
        TradeDate = New Date(lbrData.ReadInt64)
        RequestID = lbrData.ReadString
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' Create the XML Document
        Dim ldocMessage As New XmlDocument
        ' Create the main node for the XML message
        Dim lnMessage As XmlNode = ldocMessage.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        ldocMessage.AppendChild(lnMessage)

        ' Add the properties
        SaveAttribute(lnMessage, "ExchangeID", ExchangeID)
        SaveAttribute(lnMessage, "ContractID", ContractID)
        SaveAttribute(lnMessage, "MarketID", MarketID)
        ' Includes the time of day and uses the current culture's format.
        SaveAttribute(lnMessage, "TradeDate", TradeDate.ToString)
        SaveAttribute(lnMessage, "RequestID", RequestID)
        ' The binary body does not include MostRecentAllowedTime.
        SaveAttribute(lnMessage, "MostRecentAllowedTime", MostRecentAllowedTime.ToString)

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
