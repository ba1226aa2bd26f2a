'''<summary>
'''This class is used to report order status to GTS clients 
'''</summary>
Public Class MsgOrderUpdateTradeLeg
    Inherits MsgOrderUpdateBase
    ''' <summary>
    ''' Wire version of this layout, counted apart from MsgOrderUpdateTradeLeg2.
    ''' </summary>
    Const mciMessageVersion As Short = 2

#Region "Member vars"
    Public LegIndex As Integer
    Public Volume As Integer
    Public Ticks As Integer
    Public ExchangeTradeID As String
    Public ContraTrader As String
    Public ContraBroker As String
    Public ResidualVolume As Integer
    Public TradeDate As Date
    Public SequenceOrder As Integer
#End Region

#Region "Constructors"
    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New()
        MyBase.New(MessageType.OrderUpdateTradeLeg, mciMessageVersion)
    End Sub
    '''<summary>
    ''' Initializes new instnace of the class and populates fields
    '''</summary>
    '''<param name="piMessageVersion">Message version from incoming message </param>
    '''<param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderUpdateTradeLeg, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region "Protected Methods"
    '''<summary>
    ''' Resets all fields 
    '''</summary>
    Protected Overrides Sub InitMessageData()
        ' Only the string fields are set here. Numeric fields and TradeDate keep their values.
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
        ' LegIndex is a full Int32 here but a single byte in MsgOrderUpdateTradeLeg2.
        oWriter.Write(Me.LegIndex)
        oWriter.Write(Me.Volume)
        oWriter.Write(Me.Ticks)
        oWriter.Write(Message.IfNull(Me.ExchangeTradeID))
        oWriter.Write(Message.IfNull(Me.ContraTrader))
        oWriter.Write(Message.IfNull(Me.ContraBroker))
        ' ResidualVolume comes after the contra fields in this layout. In MsgOrderUpdateTrade it
        ' comes before ExchangeTradeID, and each class keeps its own order.
        oWriter.Write(Me.ResidualVolume)
        ' Only Ticks is written, so DateTime.Kind is not encoded.
        oWriter.Write(Me.TradeDate.Ticks)
        oWriter.Write(Me.SequenceOrder)

        Return oMemStream.ToArray

    End Function

    '''<summary>
    ''' Decodes message data from the byte array
    '''</summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        MyBase.BaseParseMessageBytes(oReader)
        Me.LegIndex = oReader.ReadInt32
        Me.Volume = oReader.ReadInt32
        Me.Ticks = oReader.ReadInt32
        Me.ExchangeTradeID = oReader.ReadString
        Me.ContraTrader = oReader.ReadString
        Me.ContraBroker = oReader.ReadString
        Me.ResidualVolume = oReader.ReadInt32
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
        XMLUtil.SaveAttribute(oXMLNode, "LegIndex", LegIndex.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "Ticks", Ticks.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ResidualVolume", ResidualVolume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(oXMLNode, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(oXMLNode, "ContraBroker", ContraBroker)
        ' This attribute is culture-dependent text, unlike the Int64 ticks in the binary form.
        XMLUtil.SaveAttribute(oXMLNode, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "SequenceOrder", SequenceOrder)

        Return oXMLNode.OuterXml
    End Function
#End Region
End Class


'''<summary>
'''This class is used to report status for a single leg of multileg order to GTS clients 
'''</summary>
Public Class MsgOrderUpdateTradeLeg2
    Inherits Message
    Const mciMessageVersion As Short = 2

#Region "Member vars"
    Public Update As MsgOrderUpdateTradeLeg
#End Region

#Region "Constructors"
    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New()
        MyBase.New(MessageType.OrderUpdateTradeLeg2, MessageCategory.Order, mciMessageVersion)
    End Sub

    '''<summary>
    ''' Initializes new instnace of the class and populates fields
    '''</summary>
    '''<param name="piMessageVersion">Message version from incoming message </param>
    '''<param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderUpdateTradeLeg2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New(ByVal poUpdate As MsgOrderUpdateTradeLeg)
        ' Shares poUpdate by reference rather than copying it.
        MyBase.New(MessageType.OrderUpdateTradeLeg2, MessageCategory.Order, mciMessageVersion)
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
        ' LegIndex is written in one byte via IntSize.Byte, so it must fit that size. The
        ' remaining fields keep MsgOrderUpdateTradeLeg's order.
        Message.WriteInt(oWriter, Update.LegIndex, Message.IntSize.[Byte])
        oWriter.Write(Update.Volume)
        oWriter.Write(Update.Ticks)
        Message.WriteShortString(oWriter, Update.ExchangeTradeID)
        Message.WriteShortString(oWriter, Update.ContraTrader)
        Message.WriteShortString(oWriter, Update.ContraBroker)
        oWriter.Write(Update.ResidualVolume)
        oWriter.Write(Update.TradeDate.Ticks)
        oWriter.Write(Update.SequenceOrder)

        Return oMemStream.ToArray

    End Function

    '''<summary>
    ''' Decodes message data into a new MsgOrderUpdateTradeLeg
    '''</summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        Update = New MsgOrderUpdateTradeLeg()
        MsgOrderUpdateBase.BaseParseMessageBytes2(oReader, Update)
        Update.LegIndex = Message.ReadInt(oReader, Message.IntSize.[Byte])
        Update.Volume = oReader.ReadInt32
        Update.Ticks = oReader.ReadInt32
        Update.ExchangeTradeID = Message.ReadShortString(oReader)
        Update.ContraTrader = Message.ReadShortString(oReader)
        Update.ContraBroker = Message.ReadShortString(oReader)
        Update.ResidualVolume = oReader.ReadInt32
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
        ' Update must be set. The XML is that of the wrapped leg.
        Return Update.ToXML()
    End Function
#End Region

End Class
