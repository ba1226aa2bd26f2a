' Carries a client's request for a batch of chart data over a trade-date range and a session time
' window. It converts the request between its fields, a binary body and an XML text view. The
' constructor without bytes stamps mciMessageVersion for sending, and the one with bytes hands the
' received version and the raw body to the base. The body has no field tags, so BuildMessageBytes
' and ParseMessageBytes must keep the same field order and widths.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

''' <summary>
''' This data is from the client to a ChartServer requesting a batch of chart information.
''' </summary>
Public Class MsgChartDataBatchRequest
    Inherits MsgChartDataRequestBase
    ''' <summary>
    ''' Version this class writes; the parsing constructor also passes it to the base as the latest
    ''' version, next to the version read from the wire.
    ''' </summary>
    Private Const mciMessageVersion As Short = 2

    Public MarketID As String
    Public TradeDateStart As Date
    Public TradeDateEnd As Date
    Public SessionStartTime As Date
    Public SessionEndTime As Date
    Public DataType As ChartDataType
    Public RequestingApplication As ChartDataRequestApplication

    Public Sub New()
        MyBase.New(ChartDataBatchRequest, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(ChartDataBatchRequest, Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        RequestID = ""
        ' Nothing resets a Date to DateTime.MinValue, so an unset session time goes out as 0
        ' ticks.
        SessionStartTime = Nothing
        SessionEndTime = Nothing
        RequestingApplication = Nothing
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
        ' Each date travels as its Int64 tick count, 8 bytes. New Date(ticks) on the reading side
        ' gives Kind Unspecified, so a Local or Utc marking is lost.
        lbwData.Write(TradeDateStart.Ticks)
        lbwData.Write(TradeDateEnd.Ticks)
        lbwData.Write(SessionStartTime.Ticks)
        lbwData.Write(SessionEndTime.Ticks)
        WriteInt(lbwData, DataType)
        ' Written one byte wide, so RequestingApplication values must fit in a byte;
        ' ParseMessageBytes reads it back at IntSize.Byte.
        WriteInt(lbwData, RequestingApplication, IntSize.Byte)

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
        SessionStartTime = New Date(lbrData.ReadInt64)
        SessionEndTime = New Date(lbrData.ReadInt64)
        ' The writer passes no size for DataType, so this IntSize.Int has to match WriteInt's
        ' default width, or every later field shifts.
        DataType = CType(ReadInt(lbrData, IntSize.Int), ChartDataType)
        RequestingApplication = CType(ReadInt(lbrData, IntSize.Byte), ChartDataRequestApplication)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' Create the XML Document
        Dim ldocMessage As New XmlDocument
        ' Create the main node for the XML message
        Dim lnMessage As XmlNode = ldocMessage.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        ldocMessage.AppendChild(lnMessage)

        ' Add the properties
        SaveAttribute(lnMessage, "RequestID", RequestID)
        SaveAttribute(lnMessage, "ExchangeID", ExchangeID)
        SaveAttribute(lnMessage, "ContractID", ContractID)
        SaveAttribute(lnMessage, "MarketID", MarketID)
        SaveAttribute(lnMessage, "TradeDateStart", TradeDateStart.ToString)
        SaveAttribute(lnMessage, "TradeDateEnd", TradeDateEnd.ToString)
        SaveAttribute(lnMessage, "SessionStartTime", SessionStartTime.ToString)
        SaveAttribute(lnMessage, "SessionEndTime", SessionEndTime.ToString)
        SaveAttribute(lnMessage, "DataType", DataType.ToString)
        ' MostRecentAllowedTime appears only here; the binary body does not carry it.
        ' Date.ToString uses the current culture, so this text depends on the machine's settings.
        SaveAttribute(lnMessage, "MostRecentAllowedTime", MostRecentAllowedTime.ToString)
        SaveAttribute(lnMessage, "RequestingApplication", RequestingApplication.ToString)

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
