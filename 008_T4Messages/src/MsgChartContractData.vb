' Defines a request for per-market data of one contract on one trade date, and the matching
' response. The response lists each market with an integer TTV value, plus a status and flags.
' Both classes serialise with a UTF-8 BinaryWriter, writing strings with the writer's length
' prefix and dates as tick counts, and parse with a BinaryReader in the same order. The request's
' exchange, contract and request identifiers come from MsgChartDataRequestBase; the response's
' request ID, status and flags come from MsgChartDataResponseBase. Each class also builds an XML
' rendering of its fields.
Imports System.IO

Public Class MsgChartContractDataRequest
    Inherits MsgChartDataRequestBase

#Region "**** Constructors, destructors, and other. ****"

    Private Const mciMessageVersion As Int16 = 1

    ''' <summary>
    ''' Sent as DateTime.Ticks and rebuilt with New DateTime(ticks), so the value's Kind is not
    ''' carried across.
    ''' </summary>
    Public TradeDate As System.DateTime

    Public Sub New()
        MyBase.New(MessageType.ChartContractDataRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.ChartContractDataRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only the inherited string identifiers are reset. TradeDate keeps its default, which
    ''' serialises as zero ticks.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        RequestID = ""
    End Sub

#End Region

#Region "**** MsgHeartbeat Exclusive methods. ****"

    ''' <summary>
    ''' Message.IfNull replaces Nothing with an empty string, because BinaryWriter.Write(String)
    ''' throws on Nothing. The order (exchange, contract, ticks, request ID) must match
    ''' ParseMessageBytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream As New MemoryStream
        Dim BinWriter As New BinaryWriter(MemStream, System.Text.Encoding.UTF8)

        BinWriter.Write(Message.IfNull(ExchangeID, ""))
        BinWriter.Write(Message.IfNull(ContractID, ""))
		BinWriter.Write(TradeDate.Ticks)
        BinWriter.Write(Message.IfNull(RequestID, ""))

        Return MemStream.ToArray()
    End Function
    ''' <summary>
    ''' ReadString consumes the length prefix BinaryWriter wrote, so reading these fields out of
    ''' order would misread every later value.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim MemStream As New MemoryStream(pbData)
        Dim BinReader As New BinaryReader(MemStream, System.Text.Encoding.UTF8)

        ExchangeID = BinReader.ReadString()
        ContractID = BinReader.ReadString()
        TradeDate = New System.DateTime(BinReader.ReadInt64())
        RequestID = BinReader.ReadString()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc as System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim XmlNode as System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element,Me.MessageType.ToString(),"")
        XmlDoc.AppendChild(XmlNode)
        XMLUtil.SaveAttribute(XmlNode,"ExchangeID",ExchangeID)
        XMLUtil.SaveAttribute(XmlNode,"ContractID",ContractID)
        XMLUtil.SaveAttribute(XmlNode,"TradeDate",TradeDate.ToString())
        XMLUtil.SaveAttribute(XmlNode,"RequestID",RequestID)
        ' MostRecentAllowedTime is inherited. It appears here in the XML but is not among the
        ' fields BuildMessageBytes writes.
        XMLUtil.SaveAttribute(XmlNode,"MostRecentAllowedTime",MostRecentAllowedTime.ToString())

        Return XmlNode.OuterXml() 
    End Function
#End Region

End Class

Public Class MsgChartContractData
    Inherits MsgChartDataResponseBase

#Region "**** Constructors, destructors, and other. ****"

    ''' <summary>
    ''' Response layout version 3, passed to the base constructors together with the received
    ''' version.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 3

    Public ExchangeID As String
    Public ContractID As String
    Public TradeDate As System.DateTime 
    ''' <summary>
    ''' Holds MarketData objects in an untyped list. Items are assigned to MarketData variables
    ''' without a cast, so any other object raises InvalidCastException when the message is built or
    ''' rendered.
    ''' </summary>
    Public Markets As Collections.ArrayList   'MarketData
    
    Public Sub New()
        MyBase.New(MessageType.ChartContractData, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' New from byte array.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.ChartContractData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        RequestID = ""
        Markets = New ArrayList
        Status = 0
        Flags = 0
    End Sub

#End Region

#Region "**** MsgHeartbeat Exclusive methods. ****"

    ''' <summary>
    ''' Builds the message data array (message header not included).
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' After the common header fields, writes an Int32 count, then MarketID and TTV for each
        ' market, then Status and Flags as Int32; ParseMessageBytes reads the same sequence. For
        ' example, two markets give count 2 followed by two string-plus-4-byte pairs.
        Dim MemStream As New MemoryStream
        Dim BinWriter As New BinaryWriter(MemStream, System.Text.Encoding.UTF8)

        BinWriter.Write(Message.IfNull(ExchangeID, ""))
        BinWriter.Write(Message.IfNull(ContractID, ""))
		BinWriter.Write(TradeDate.Ticks)
        BinWriter.Write(Message.IfNull(RequestID, ""))
        BinWriter.Write(Markets.Count)
        For i As Int32 = 0 To Markets.Count - 1
            Dim m As MarketData = Markets.Item(i)
            BinWriter.Write(Message.IfNull(m.MarketID, ""))
            BinWriter.Write(m.TTV)
        Next
        BinWriter.Write(CType(Status, Int32))
        BinWriter.Write(CType(Flags, Int32))

        Return MemStream.ToArray()
    End Function
    ''' <summary>
    ''' Parses the message data array (message header not included).
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim MemStream As New MemoryStream(pbData)
        Dim BinReader As New BinaryReader(MemStream, System.Text.Encoding.UTF8)

        ExchangeID = BinReader.ReadString()
        ContractID = BinReader.ReadString()
        TradeDate = New System.DateTime(BinReader.ReadInt64())
        RequestID = BinReader.ReadString()
        Markets = New ArrayList
        ' The count comes straight from the payload. A zero count yields an empty list, and a
        ' count larger than the data present makes a read throw EndOfStreamException.
        Dim iCount As Int32 = BinReader.ReadInt32()
        For i As Int32 = 0 To iCount - 1
            Dim m As New MarketData
            m.MarketID = BinReader.ReadString()
            m.TTV = BinReader.ReadInt32()
            Markets.Add(m)
        Next
        ' Integers are cast back to the enum types without range checks, so an unknown value is
        ' kept as its number.
        Status = CType(BinReader.ReadInt32(), ChartRequestStatus)
        Flags = CType(BinReader.ReadInt32(), ChartDataResponseFlags)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc as System.Xml.XmlDocument = new System.Xml.XmlDocument()
        Dim XmlNode as System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element,Me.MessageType.ToString(),"")
        XmlDoc.AppendChild(XmlNode)
        XMLUtil.SaveAttribute(XmlNode,"ExchangeID",ExchangeID)
        XMLUtil.SaveAttribute(XmlNode,"ContractID",ContractID)
        XMLUtil.SaveAttribute(XmlNode,"TradeDate",TradeDate.ToString())
        XMLUtil.SaveAttribute(XmlNode,"RequestID",RequestID.ToString())
        XMLUtil.SaveAttribute(XmlNode,"Status",Status.ToString())
        XMLUtil.SaveAttribute(XmlNode,"Flags",Flags.ToString())

        For i As Int32 = 0 To Markets.Count - 1
            Dim m As MarketData = Markets.Item(i)
            Dim Node as System.Xml.XmlNode = XmlDoc.CreateNode(Xml.XmlNodeType.Element,"Market","")
            XmlNode.AppendChild(Node)
            XMLUtil.SaveAttribute(Node,"MarketID",m.MarketID) 
            XMLUtil.SaveAttribute(Node,"TTV",m.TTV.ToString()) 
        Next        
        Return XmlNode.OuterXml() 
    End Function
#End Region

    ''' <summary>
    ''' Has a parameterless constructor so ParseMessageBytes can fill the fields one at a time.
    ''' </summary>
    Public Class MarketData
        Public MarketID As String
        Public TTV As Int32
        Public Sub New
        End Sub
        Public Sub New(psMarketId as String, piTTv As Int32)
            MarketID=psMarketId
            TTV=piTTv
        End Sub
    End Class
    
End Class
