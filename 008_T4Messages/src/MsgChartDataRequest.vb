' Carries a chart data request for one market, one trade date and a start and end time. It is
' serialised entirely with BinaryWriter's native calls, not with the short-string and sized-int
' helpers of the other chart messages. The wire order differs from the XML order, and
' ParseMessageBytes must read in exactly the order BuildMessageBytes writes.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

<Obsolete("This class not needed when 4.1.0 is minimum version.")> _
Public Class MsgChartDataRequest
    Inherits MsgChartDataRequestBase
    Private Const mciMessageVersion As Short = 2

    Public MarketID As String
    Public TradeDate As Date
    Public StartTime As Date
    Public EndTime As Date
    Public DataType As ChartDataType

    Public Sub New()
        MyBase.New(ChartDataRequest, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(ChartDataRequest, Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        RequestID = ""
        StartTime = Nothing
        EndTime = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, Encoding.UTF8)

        ' Each string is length-prefixed by BinaryWriter and read back with ReadString. Write
        ' throws on a Nothing string, hence the IfNull fallback to "".
        lbwData.Write(IfNull(ExchangeID, ""))
        lbwData.Write(IfNull(ContractID, ""))
        lbwData.Write(IfNull(MarketID, ""))
        lbwData.Write(TradeDate.Ticks)
        lbwData.Write(IfNull(RequestID, ""))
        ' CInt makes the enum a fixed 4-byte Int32, which matches ReadInt32 in ParseMessageBytes.
        lbwData.Write(CInt(DataType))
        lbwData.Write(StartTime.Ticks)
        lbwData.Write(EndTime.Ticks)

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)

        ExchangeID = lbrData.ReadString
        ContractID = lbrData.ReadString
        MarketID = lbrData.ReadString
        TradeDate = New Date(lbrData.ReadInt64)
        RequestID = lbrData.ReadString
        ' CType does not check the integer against ChartDataType, so an unknown value is kept as a
        ' bare number.
        DataType = CType(lbrData.ReadInt32, ChartDataType)
        StartTime = New Date(lbrData.ReadInt64)
        EndTime = New Date(lbrData.ReadInt64)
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
        SaveAttribute(lnMessage, "TradeDate", TradeDate.ToString)
        ' Only hour and minute reach the XML: an EndTime of 14:05:30 on any date prints "14:05".
        SaveAttribute(lnMessage, "StartTime", StartTime.ToString("HH:mm"))
        SaveAttribute(lnMessage, "EndTime", EndTime.ToString("HH:mm"))
        SaveAttribute(lnMessage, "RequestID", RequestID)
        SaveAttribute(lnMessage, "DataType", DataType.ToString)
        SaveAttribute(lnMessage, "MostRecentAllowedTime", MostRecentAllowedTime.ToString)

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
