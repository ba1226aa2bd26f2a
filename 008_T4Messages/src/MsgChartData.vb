' Defines chart data responses: a batch message and an older single-market message marked
' obsolete. The batch message carries several market entries, each with a date, format, text data,
' TTV and optional binary data. Both write through a UTF-8 BinaryWriter and store DateTime values
' as tick counts. The batch message uses the Message helpers for short strings and sized integers
' and lays out its entries in three passes: text fields first, then TTVs after the flags, then
' binary blocks. ParseMessageBytes rebuilds the list in its first pass and fills TTV and BinData
' by index afterwards. The XML builders summarise the fields but leave out the data contents.
Imports System.IO

Public Class MsgChartDataBatch
    Inherits MsgChartDataResponseBase

#Region "**** Constructors, destructors, and other. ****"

    ''' <summary>
    ''' Layout version 5 of the batch message, passed to the base constructors together with the
    ''' received version.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 5

    Public ExchangeID As String
    Public ContractID As String
    Public MarketID As String
    Public TradeDateStart As System.DateTime
    Public TradeDateEnd As System.DateTime
    Public SessionStartTime As System.DateTime
    Public SessionEndTime As System.DateTime
    Public DataType As ChartDataType
    Public LastTradeTime As System.DateTime
    Public RequestingApplication As ChartDataRequestApplication
    ''' <summary>
    ''' Entry order matters, because the later TTV and binary passes in ParseMessageBytes assign by
    ''' index into this list.
    ''' </summary>
    Public BatchData As List(Of MarketData)

    Public Sub New()
        MyBase.New(MessageType.ChartDataBatch, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.ChartDataBatch, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Assigning Nothing to a DateTime sets DateTime.MinValue, which serialises as zero ticks and
    ''' parses back to the same value.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        RequestID = ""
        Status = 0
        Flags = 0
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        TradeDateStart = Nothing
        TradeDateEnd = Nothing
        SessionStartTime = Nothing
        SessionEndTime = Nothing
        LastTradeTime = Nothing
        BatchData = New List(Of MarketData)
        RequestingApplication = 0
    End Sub

#End Region

#Region "**** MsgHeartbeat Exclusive methods. ****"

    ''' <summary>
    ''' The header holds the request ID, status, identifiers, four date/time tick values, data type
    ''' and last trade time. Then come an Int32 entry count and three passes over BatchData, with
    ''' Flags between the first and second pass. The requesting application goes last, in byte size.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream As New System.IO.MemoryStream
        Dim BinWriter As New BinaryWriter(MemStream, System.Text.Encoding.UTF8)

        Message.WriteShortString(BinWriter, RequestID)
        Message.WriteInt(BinWriter, CType(Status, Int32), Message.IntSize.Int)
        Message.WriteShortString(BinWriter, ExchangeID)
        Message.WriteShortString(BinWriter, ContractID)
        Message.WriteShortString(BinWriter, MarketID)
        BinWriter.Write(TradeDateStart.Ticks)
        BinWriter.Write(TradeDateEnd.Ticks)
        BinWriter.Write(SessionStartTime.Ticks)
        BinWriter.Write(SessionEndTime.Ticks)
        Message.WriteInt(BinWriter, CType(DataType, Int32), Message.IntSize.Int)
        BinWriter.Write(LastTradeTime.Ticks)
        ' Written with BinaryWriter as a plain Int32 because ParseMessageBytes reads it with
        ' ReadInt32 rather than Message.ReadInt.
        BinWriter.Write(BatchData.Count)
        For i As Int32 = 0 To BatchData.Count - 1
            Dim m As MarketData = BatchData.Item(i)
            Message.WriteShortString(BinWriter, m.MarketID)
            BinWriter.Write(m.TradeDate.Ticks)
            Message.WriteInt(BinWriter, CType(m.DataFormat, Int32), Message.IntSize.Int)
            ' Data uses the writer's own length-prefixed UTF-8 string rather than the short-string
            ' helper, so ParseMessageBytes reads it back with ReadString.
            BinWriter.Write(Message.IfNull(m.Data, ""))
        Next
        Message.WriteInt(BinWriter, CType(Flags, Int32), Message.IntSize.Int)
        For i As Int32 = 0 To BatchData.Count - 1
            Dim m As MarketData = BatchData.Item(i)
            Message.WriteInt(BinWriter, m.TTV, Message.IntSize.Int)
        Next
        ' Each binary block is a length followed by the bytes, and an entry with no BinData writes
        ' length 0 and no bytes. For example, blocks of 3 bytes and Nothing produce length 3,
        ' three bytes, then length 0.
        For i As Int32 = 0 To BatchData.Count - 1
            Dim m As MarketData = BatchData.Item(i)
            If m.BinData IsNot Nothing Then
                Message.WriteInt(BinWriter, m.BinData.Length, Message.IntSize.Int)
                BinWriter.Write(m.BinData)
            Else
                Message.WriteInt(BinWriter, 0, Message.IntSize.Int)
            End If
        Next
        ' Written with the Byte size, and read back with the same size in ParseMessageBytes.
        Message.WriteInt(BinWriter, CType(RequestingApplication, Int32), Message.IntSize.Byte)

        Return MemStream.ToArray()
    End Function

    ''' <summary>
    ''' Assigns every field from pbData in turn. A payload that ends early makes a read fail
    ''' part-way, after earlier fields have already been overwritten.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim MemStream As New System.IO.MemoryStream(pbData)
        Dim BinReader As New BinaryReader(MemStream, System.Text.Encoding.UTF8)

        ' Reads the three passes over the entries in the order BuildMessageBytes writes them.
        RequestID = Message.ReadShortString(BinReader)
        Status = CType(Message.ReadInt(BinReader, Message.IntSize.Int), ChartRequestStatus)
        ExchangeID = Message.ReadShortString(BinReader)
        ContractID = Message.ReadShortString(BinReader)
        MarketID = Message.ReadShortString(BinReader)
        TradeDateStart = New System.DateTime(BinReader.ReadInt64())
        TradeDateEnd = New System.DateTime(BinReader.ReadInt64())
        SessionStartTime = New System.DateTime(BinReader.ReadInt64())
        SessionEndTime = New System.DateTime(BinReader.ReadInt64())
        DataType = CType(Message.ReadInt(BinReader, Message.IntSize.Int), ChartDataType)
        LastTradeTime = New System.DateTime(BinReader.ReadInt64())
        BatchData = New List(Of MarketData)
        Dim iCount As Int32 = BinReader.ReadInt32()
        For i As Int32 = 0 To iCount - 1
            Dim m As New MarketData
            m.MarketID = Message.ReadShortString(BinReader)
            m.TradeDate = New System.DateTime(BinReader.ReadInt64())
            m.DataFormat = CType(Message.ReadInt(BinReader, Message.IntSize.Int), ChartDataFormat)
            m.Data = BinReader.ReadString()
            BatchData.Add(m)
        Next
        Flags = CType(Message.ReadInt(BinReader, Message.IntSize.Int), ChartDataResponseFlags)
        ' TTVs are matched to entries by position, relying on iCount from the first pass.
        For i As Int32 = 0 To iCount - 1
            BatchData.Item(i).TTV = Message.ReadInt(BinReader, Message.IntSize.Int)
        Next
        For i As Int32 = 0 To iCount - 1
            ' BinaryReader.ReadBytes(0) returns an empty array, so an entry sent with BinData =
            ' Nothing arrives with a zero-length array instead. The XML reports BinDataLen 0 in
            ' both cases.
            BatchData.Item(i).BinData = BinReader.ReadBytes(Message.ReadInt(BinReader, Message.IntSize.Int))
        Next
        RequestingApplication = CType(Message.ReadInt(BinReader, Message.IntSize.Byte), ChartDataRequestApplication)
    End Sub

    ''' <summary>
    ''' Summarises the batch, formatting dates with fixed patterns. Each entry becomes a MarketData
    ''' child with its TTV, format and binary length, while the Data text and binary contents are
    ''' left out.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim XmlNode As System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        XmlDoc.AppendChild(XmlNode)
        XMLUtil.SaveAttribute(XmlNode, "RequestID", RequestID.ToString())
        XMLUtil.SaveAttribute(XmlNode, "Status", Status.ToString())
        XMLUtil.SaveAttribute(XmlNode, "Flags", Flags.ToString())
        XMLUtil.SaveAttribute(XmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(XmlNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(XmlNode, "MarketID", MarketID)
        ' Custom format strings still use the current culture's separators for the '/' and ':'
        ' characters.
        XMLUtil.SaveAttribute(XmlNode, "TradeDateStart", TradeDateStart.ToString("MM/dd/yyyy"))
        XMLUtil.SaveAttribute(XmlNode, "TradeDateEnd", TradeDateEnd.ToString("MM/dd/yyyy"))
        XMLUtil.SaveAttribute(XmlNode, "SessionStartTime", SessionStartTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(XmlNode, "SessionEndTime", SessionEndTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(XmlNode, "DataType", DataType.ToString())
        XMLUtil.SaveAttribute(XmlNode, "LastTradeTime", LastTradeTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
        XMLUtil.SaveAttribute(XmlNode, "RequestingApplication", RequestingApplication.ToString())
        For i As Int32 = 0 To BatchData.Count - 1
            Dim m As MarketData = BatchData.Item(i)
            Dim N As System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element, "MarketData", "")
            XmlNode.AppendChild(N)
            XMLUtil.SaveAttribute(N, "MarketID", m.MarketID)
            XMLUtil.SaveAttribute(N, "TradeDate", m.TradeDate.ToString("MM/dd/yyyy"))
            XMLUtil.SaveAttribute(N, "TTV", m.TTV)
            XMLUtil.SaveAttribute(N, "DataFormat", m.DataFormat.ToString())
            If m.BinData IsNot Nothing Then
                XMLUtil.SaveAttribute(N, "BinDataLen", m.BinData.Length.ToString())
            Else
                XMLUtil.SaveAttribute(N, "BinDataLen", "0")
            End If
        Next
        Return XmlNode.OuterXml()
    End Function

#End Region

    ''' <summary>
    ''' Fields are public and filled piecemeal by ParseMessageBytes across its three passes, so TTV
    ''' and BinData stay at their defaults until the later passes run.
    ''' </summary>
    Public Class MarketData
        Public MarketID As String
        Public TradeDate As System.DateTime
        Public DataFormat As ChartDataFormat
        Public TTV As Int32
        Public Data As String
        Public BinData() As Byte

        Public Sub New()
        End Sub
    End Class

End Class

'This class not needed when 4.1.0 is obsolete.
<Obsolete("This class not needed when 4.1.0 is minimum version.")> Public Class MsgChartData
    Inherits MsgChartDataResponseBase

#Region "**** Constructors, destructors, and other. ****"

    ''' <summary>
    ''' Layout version 4 of the single-market message.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 4

    Public MarketID As String
    Public TradeDate As System.DateTime
    Public StartTime As System.DateTime
    Public EndTime As System.DateTime
    Public DataType As ChartDataType
    Public DataFormat As ChartDataFormat
    Public Data As String
    Public LastTradeTime As System.DateTime

    Public Sub New()
        MyBase.New(MessageType.ChartData, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.ChartData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' StartTime, EndTime and LastTradeTime reset to DateTime.MinValue; TradeDate, DataType and
    ''' DataFormat keep their defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MarketID = ""
        RequestID = ""
        Data = ""
        Status = 0
        Flags = 0
        StartTime = Nothing
        EndTime = Nothing
        LastTradeTime = Nothing
    End Sub

#End Region

#Region "**** MsgHeartbeat Exclusive methods. ****"

    ''' <summary>
    ''' Uses the writer's own length-prefixed strings and Int32 writes rather than the Message
    ''' helpers. Fields go out in this fixed order: market, trade date ticks, request ID, type,
    ''' format, data, status, three tick values, flags.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream As New System.IO.MemoryStream
        Dim BinWriter As New BinaryWriter(MemStream, System.Text.Encoding.UTF8)

        BinWriter.Write(Message.IfNull(MarketID, ""))
        BinWriter.Write(TradeDate.Ticks)
        BinWriter.Write(Message.IfNull(RequestID, ""))
        BinWriter.Write(CType(DataType, Int32))
        BinWriter.Write(CType(DataFormat, Int32))
        BinWriter.Write(Message.IfNull(Data, ""))
        BinWriter.Write(CType(Status, Int32))
        BinWriter.Write(StartTime.Ticks)
        BinWriter.Write(EndTime.Ticks)
        BinWriter.Write(LastTradeTime.Ticks)
        BinWriter.Write(CType(Flags, Int32))

        Return MemStream.ToArray()
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim XmlNode As System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        XmlDoc.AppendChild(XmlNode)
        XMLUtil.SaveAttribute(XmlNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(XmlNode, "TradeDate", TradeDate.ToString())
        ' Only hour and minute are shown for these bounds, so seconds and the date part are
        ' dropped from the XML.
        XMLUtil.SaveAttribute(XmlNode, "StartTime", StartTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(XmlNode, "EndTime", EndTime.ToString("HH:mm"))
        XMLUtil.SaveAttribute(XmlNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(XmlNode, "Status", Status.ToString())
        XMLUtil.SaveAttribute(XmlNode, "Flags", Flags.ToString())
        XMLUtil.SaveAttribute(XmlNode, "LastTradeTime", LastTradeTime.ToString("MM/dd/yyyy HH:mm:ss"))
        ' Reports the character count of Data rather than its UTF-8 byte length, or 0 when Data is
        ' Nothing; the data itself is not included.
        XMLUtil.SaveAttribute(XmlNode, "DataLength", If(Data Is Nothing, 0, Data.Length).ToString())
        XMLUtil.SaveAttribute(XmlNode, "DataType", DataType.ToString())
        XMLUtil.SaveAttribute(XmlNode, "DataFormat", DataFormat.ToString())

        Return XmlNode.OuterXml()
    End Function

#End Region

End Class
