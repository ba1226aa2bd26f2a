' Carries a chart data reply for a trade-date range: the request it answers, its status and flags,
' and the chart payload as one string of a stated type and format. The base holds RequestID,
' Status and Flags, and this class writes and reads them in its own body. The XML view logs the
' payload's length instead of its text.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

<Obsolete("This class not needed when 4.1.0 is minimum version.")> _
Public Class MsgChartDataDay
    Inherits MsgChartDataResponseBase
    Private Const mciMessageVersion As Short = 3

    Public MarketID As String
    Public TradeDateStart As Date
    Public TradeDateEnd As Date
    Public DataType As ChartDataType
    Public DataFormat As ChartDataFormat
    Public Data As String

    Public Sub New()
        MyBase.New(ChartDataDay, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(ChartDataDay, Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MarketID = ""
        RequestID = ""
        Data = ""
        ' Nothing on an enum field resets it to 0.
        Status = Nothing
        Flags = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Create the byte array for writing
        Dim lmsData As New MemoryStream
        ' Create the binary writer
        Dim lbwData As New BinaryWriter(lmsData, Encoding.UTF8)

        ' Write out data
        WriteShortString(lbwData, RequestID)
        ' Status, DataType, DataFormat and Flags go through WriteInt with no size and come back at
        ' IntSize.Int, so both sides must agree on that width.
        WriteInt(lbwData, Status)
        WriteShortString(lbwData, MarketID)
        lbwData.Write(TradeDateStart.Ticks)
        lbwData.Write(TradeDateEnd.Ticks)
        WriteInt(lbwData, DataType)
        WriteInt(lbwData, DataFormat)
        ' Data uses BinaryWriter's own length-prefixed string, a 7-bit encoded byte count followed
        ' by the UTF-8 bytes, and is read back with ReadString. Write throws on a Nothing string,
        ' so "" is passed to IfNull as the fallback.
        lbwData.Write(IfNull(Data, ""))
        WriteInt(lbwData, Flags)

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create the reader over the received bytes
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)

        ' Read in the order BuildMessageBytes writes
        RequestID = ReadShortString(lbrData)
        Status = CType(ReadInt(lbrData, IntSize.Int), ChartRequestStatus)
        MarketID = ReadShortString(lbrData)
        TradeDateStart = New Date(lbrData.ReadInt64)
        TradeDateEnd = New Date(lbrData.ReadInt64)
        DataType = CType(ReadInt(lbrData, IntSize.Int), ChartDataType)
        DataFormat = CType(ReadInt(lbrData, IntSize.Int), ChartDataFormat)
        ' Pairs with the plain length-prefixed Write in BuildMessageBytes, not with
        ' ReadShortString.
        Data = lbrData.ReadString
        Flags = CType(ReadInt(lbrData, IntSize.Int), ChartDataResponseFlags)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' Create the XML Document
        Dim ldocMessage As New XmlDocument
        ' Create the main node for the XML message
        Dim lnMessage As XmlNode = ldocMessage.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        ldocMessage.AppendChild(lnMessage)

        ' Add the properties
        SaveAttribute(lnMessage, "MarketID", MarketID)
        SaveAttribute(lnMessage, "TradeDateStart", TradeDateStart.ToString)
        SaveAttribute(lnMessage, "TradeDateEnd", TradeDateEnd.ToString)
        SaveAttribute(lnMessage, "RequestID", RequestID)
        SaveAttribute(lnMessage, "Status", Status.ToString)
        SaveAttribute(lnMessage, "Flags", Flags.ToString)
        ' Only the payload size is logged: for Data = "abcde" this writes "5", and a Nothing Data
        ' writes "0" instead of failing on .Length. Length counts characters, not bytes.
        SaveAttribute(lnMessage, "DataLength", If(Data Is Nothing, 0, Data.Length).ToString)
        SaveAttribute(lnMessage, "DataType", DataType.ToString)
        SaveAttribute(lnMessage, "DataFormat", DataFormat.ToString)

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
