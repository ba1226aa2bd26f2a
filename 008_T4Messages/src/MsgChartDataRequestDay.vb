' Carries a chart data request for one market over a trade-date range, keyed by RequestID, and
' converts it between its fields, a binary body and an XML text view. The binary body writes
' RequestID first and the XML writes it later, so the two orders are independent. Only
' BuildMessageBytes and ParseMessageBytes must agree with each other.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

<Obsolete("This class not needed when 4.1.0 is minimum version.")> _
Public Class MsgChartDataRequestDay
    Inherits MsgChartDataRequestBase
    ''' <summary>
    ''' Version written by the sending constructor, and passed as the latest version when bytes are
    ''' parsed.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public MarketID As String
    Public TradeDateStart As Date
    Public TradeDateEnd As Date
    Public DataType As ChartDataType

    Public Sub New()
        MyBase.New(ChartDataRequestDay, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(ChartDataRequestDay, Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        RequestID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Create the byte array for writing
        Dim lmsData As New MemoryStream
        ' Create the binary writer
        Dim lbwData As New BinaryWriter(lmsData, Encoding.UTF8)

        ' Write out data
        WriteShortString(lbwData, RequestID)
        WriteShortString(lbwData, ExchangeID)
        WriteShortString(lbwData, ContractID)
        WriteShortString(lbwData, MarketID)
        ' Each date is 8 bytes of ticks. The reader rebuilds it with New Date(ticks), which gives
        ' Kind Unspecified whatever the sender's Kind was.
        lbwData.Write(TradeDateStart.Ticks)
        lbwData.Write(TradeDateEnd.Ticks)
        ' No size is passed here, but ParseMessageBytes reads at IntSize.Int, so the two must
        ' change together.
        WriteInt(lbwData, DataType)

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create the reader over the received bytes
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)

        ' Read in the order BuildMessageBytes writes
        RequestID = ReadShortString(lbrData)
        ExchangeID = ReadShortString(lbrData)
        ContractID = ReadShortString(lbrData)
        MarketID = ReadShortString(lbrData)
        TradeDateStart = New Date(lbrData.ReadInt64)
        TradeDateEnd = New Date(lbrData.ReadInt64)
        DataType = CType(ReadInt(lbrData, IntSize.Int), ChartDataType)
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
        ' Date.ToString uses the current culture, so the same date can print differently on
        ' different machines.
        SaveAttribute(lnMessage, "TradeDateStart", TradeDateStart.ToString)
        SaveAttribute(lnMessage, "TradeDateEnd", TradeDateEnd.ToString)
        SaveAttribute(lnMessage, "RequestID", RequestID)
        SaveAttribute(lnMessage, "DataType", DataType.ToString)
        ' The body written by BuildMessageBytes does not include MostRecentAllowedTime.
        SaveAttribute(lnMessage, "MostRecentAllowedTime", MostRecentAllowedTime.ToString)

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
