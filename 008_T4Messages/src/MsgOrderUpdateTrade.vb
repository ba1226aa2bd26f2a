'''<summary>
'''This class is used to report trade information to GTS clients 
'''</summary>
Public Class MsgOrderUpdateTrade
    Inherits MsgOrderUpdateBase
    ''' <summary>
    ''' Wire version of this layout, counted apart from MsgOrderUpdateTrade2.
    ''' </summary>
    Const mciMessageVersion As Short = 2

#Region "Member vars"
    Public TotalFillVolume As Integer
    Public WorkingVolume As Integer
    Public Volume As Integer
    Public Ticks As Integer
    Public ResidualVolume As Integer
    Public ExchangeTradeID As String
    Public ContraTrader As String
    Public ContraBroker As String
    Public TradeDate As Date
    Public SequenceOrder As Integer
#End Region


#Region "Constructors"
    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New()
        MyBase.New(MessageType.OrderUpdateTrade, mciMessageVersion)
    End Sub

    '''<summary>
    ''' Initializes new instnace of the class and populates fields
    '''</summary>
    '''<param name="piMessageVersion">Message version from incoming message </param>
    '''<param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderUpdateTrade, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region


#Region "Protected Methods"
    '''<summary>
    ''' Resets all fields 
    '''</summary>
    Protected Overrides Sub InitMessageData()
        ' Only the string fields are set here, so they are never Nothing after a reset. Numeric
        ' fields and TradeDate keep their values.
        MyBase.BaseInitMessageData()
        ExchangeTradeID = ""
        ContraTrader = ""
        ContraBroker = ""
    End Sub

    '''<summary>
    ''' Encodes message data into BinaryWriter
    '''</summary>
    '''<returns> Byte array containing encoded message data</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()

        ' Create memory stream and binary writer
        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        ' Write the data to the stream
        MyBase.BaseBuildMessageBytes(oWriter)
        ' Field order here is the wire format: five Int32 values, three UTF-8 length-prefixed
        ' strings, TradeDate as Int64, then SequenceOrder.
        oWriter.Write(Me.TotalFillVolume)
        oWriter.Write(Me.WorkingVolume)
        oWriter.Write(Me.Volume)
        oWriter.Write(Me.Ticks)
        oWriter.Write(Me.ResidualVolume)
        oWriter.Write(Message.IfNull(Me.ExchangeTradeID))
        oWriter.Write(Message.IfNull(Me.ContraTrader))
        oWriter.Write(Message.IfNull(Me.ContraBroker))
        ' Only the Ticks count is written, in 100-nanosecond units (one day is 864,000,000,000).
        ' DateTime.Kind is not carried.
        oWriter.Write(Me.TradeDate.Ticks)
        oWriter.Write(SequenceOrder)

        Return oMemStream.ToArray

    End Function

    '''<summary>
    ''' Decodes message data from the byte array
    '''</summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create memory stream and binary reader
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        ' Base fields come first on the wire, matching BaseBuildMessageBytes in the writer.
        MyBase.BaseParseMessageBytes(oReader)
        Me.TotalFillVolume = oReader.ReadInt32
        Me.WorkingVolume = oReader.ReadInt32
        Me.Volume = oReader.ReadInt32
        Me.Ticks = oReader.ReadInt32
        Me.ResidualVolume = oReader.ReadInt32
        Me.ExchangeTradeID = oReader.ReadString
        Me.ContraTrader = oReader.ReadString
        Me.ContraBroker = oReader.ReadString
        Me.TradeDate = New Date(oReader.ReadInt64)
        ' -1 means the sender's version had no SequenceOrder.
        If MessageVersion > 1 Then
            Me.SequenceOrder = oReader.ReadInt32
        Else
            Me.SequenceOrder = -1
        End If
    End Sub

    '''<summary>
    ''' Encodes message data into XML structure
    '''</summary>
    '''<returns> XML Node containing encoded message data</returns>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        MyBase.BaseToXML(oXMLNode)
        XMLUtil.SaveAttribute(oXMLNode, "TotalFillVolume", TotalFillVolume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "WorkingVolume", WorkingVolume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "Ticks", Ticks.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ResidualVolume", ResidualVolume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(oXMLNode, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(oXMLNode, "ContraBroker", ContraBroker)
        ' Date.ToString follows the current culture, so this attribute's text differs between
        ' machines. The binary form does not.
        XMLUtil.SaveAttribute(oXMLNode, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "SequenceOrder", SequenceOrder)

        Return oXMLNode.OuterXml
    End Function
#End Region
End Class


'''<summary>
'''This class is used to report trade information to GTS clients 
'''</summary>
Public Class MsgOrderUpdateTrade2
    Inherits Message
    ''' <summary>
    ''' Version of the compact form, counted apart from MsgOrderUpdateTrade.
    ''' </summary>
    Const mciMessageVersion As Short = 2

#Region "Member vars"
    Public Update As MsgOrderUpdateTrade
#End Region


#Region "Constructors"
    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New()
        MyBase.New(MessageType.OrderUpdateTrade2, MessageCategory.Order, mciMessageVersion)
    End Sub

    '''<summary>
    ''' Initializes new instnace of the class and populates fields
    '''</summary>
    '''<param name="piMessageVersion">Message version from incoming message </param>
    '''<param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderUpdateTrade2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New(ByVal poUpdate As MsgOrderUpdateTrade)
        ' Keeps a reference to poUpdate. Changes made to it afterwards appear in the encoded
        ' bytes.
        MyBase.New(MessageType.OrderUpdateTrade2, MessageCategory.Order, mciMessageVersion)
        Update = poUpdate
    End Sub

#End Region

#Region "Protected Methods"
    '''<summary>
    ''' Resets all fields 
    '''</summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    '''<summary>
    ''' Encodes message data into BinaryWriter
    '''</summary>
    '''<returns> Byte array containing encoded message data</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()

        ' Create memory stream and binary writer
        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        ' Write the data to the stream
        MsgOrderUpdateBase.BaseBuildMessageBytes2(oWriter, Update)
        oWriter.Write(Update.TotalFillVolume)
        oWriter.Write(Update.WorkingVolume)
        oWriter.Write(Update.Volume)
        oWriter.Write(Update.Ticks)
        oWriter.Write(Update.ResidualVolume)
        Message.WriteShortString(oWriter, Update.ExchangeTradeID)
        Message.WriteShortString(oWriter, Update.ContraTrader)
        Message.WriteShortString(oWriter, Update.ContraBroker)
        oWriter.Write(Update.TradeDate.Ticks)
        oWriter.Write(Update.SequenceOrder)
        Return oMemStream.ToArray

    End Function


    '''<summary>
    ''' Decodes message data from the byte array
    '''</summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create memory stream and binary reader
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        ' A new MsgOrderUpdateTrade receives the parsed values, so no earlier Update object is
        ' changed.
        Update = New MsgOrderUpdateTrade()
        MsgOrderUpdateBase.BaseParseMessageBytes2(oReader, Update)
        Update.TotalFillVolume = oReader.ReadInt32
        Update.WorkingVolume = oReader.ReadInt32
        Update.Volume = oReader.ReadInt32
        Update.Ticks = oReader.ReadInt32
        Update.ResidualVolume = oReader.ReadInt32
        Update.ExchangeTradeID = Message.ReadShortString(oReader)
        Update.ContraTrader = Message.ReadShortString(oReader)
        Update.ContraBroker = Message.ReadShortString(oReader)
        Update.TradeDate = New Date(oReader.ReadInt64)
        ' -1 means the sender's version had no SequenceOrder.
        If MessageVersion > 1 Then
            Update.SequenceOrder = oReader.ReadInt32
        Else
            Update.SequenceOrder = -1
        End If
    End Sub

    '''<summary>
    ''' Encodes message data into XML structure
    '''</summary>
    '''<returns> XML Node containing encoded message data</returns>

    Protected Overrides Function BuildMessageXML() As String
        ' Renders the wrapped trade, so Update must be set.
        Return Update.ToXML()
    End Function
#End Region
End Class
