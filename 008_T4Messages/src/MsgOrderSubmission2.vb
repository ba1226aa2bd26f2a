' Holds an order submission: a header of account, clearing, user, session and routing fields, plus
' a list of orders with side, price and time types, volume, tick offsets, trailing, activation and
' display settings. Callers fill the header, call Add for each order and set its fields on the
' returned object, and manage the list with Item, Count, Remove, Clear and GetEnumerator.
' BuildMessageBytes writes the header with Message's short-string and sized-integer helpers, then
' a count and the records of orders with Send True, then SMPID and ATSRegulatoryID.
' ParseMessageBytes reads that exact sequence back. MsgOrderSubmission reads and writes these same
' fields through the public members in its own layout.
Imports System.IO
Imports System.Text

Public Class MsgOrderSubmission2
  Inherits Message

#Region "INITIALIZATIONS"
  ''' <summary>
  ''' Layout version handed to the base; when building from bytes, the received version goes
  ''' alongside it.
  ''' </summary>
  Private Const mciMessageVersion As Short = 3
#End Region '/ INITIALIZATIONS

#Region "DATA"
  Public AccountID As String
  Public ExchangeID As String
  Public MarketID As String
  Public ExchangeLoginID As String
  Public ExecutingLoginID As String
  Public ExchangeLocation As String
  Public UserID As String
  Public UserName As String
  Public UserAddress As String
  Public SessionID As String
  Public AppID As String
  Public AppName As String
  Public UserRoles As String
  Public Time As DateTime
  Public TradeDate As DateTime
  Public AccountNumber As String
  ''' <summary>
  ''' CTI, Origin, AccountCode, BillingFee and OrderLink go out through Message.WriteInt with the
  ''' Byte size here, but as full Int32 values in MsgOrderSubmission's layout.
  ''' </summary>
  Public CTI As CTI
  Public Origin As Origin
  Public AccountCode As AccountCode
  Public MemberAllocation As String
  Public TraderAllocation As String
  Public CustomerReference As String
  Public BillingFee As BillingFee
  Public OmnibusAccount As String
  Public ExecutingGroupID As String
  Public OrderLink As OrderLink
  Public OrdersLinked As String
  Public UserSvr As String
  Public PrimaryUser As PrimaryUserType
  Public RoutingUserID As String
  Public RoutingUserName As String
  Public OrderSource As OrderSource
  Public OrderSourceMethod As OrderSourceMethod
  Public AppType As ApplicationType
  Public AutoPull As AutoPullType
  Public MasterType As MasterType
  ''' <summary>
  ''' SMPID and ATSRegulatoryID are written after the order records, at the very end of the byte
  ''' layout.
  ''' </summary>
  Public SMPID As String
  Public ATSRegulatoryID As String
  ''' <summary>
  ''' A typed list, so Item needs no cast; Add and ParseMessageBytes are where this class creates
  ''' its entries.
  ''' </summary>
  Private moOrders As List(Of MsgOrderSubmission2.Order)
#End Region '/ DATA

#Region "CONSTRUCTORS"
  ''' <summary>
  ''' Empty submission for sending, tagged with the OrderSubmission2 type and the Order category.
  ''' </summary>
  Sub New()

    MyBase.New( _
     MessageType.OrderSubmission2, _
     MessageCategory.Order, _
     MsgOrderSubmission2.mciMessageVersion)

  End Sub
  ''' <summary>
  ''' Payload path: the received version, this class's version and the raw bytes go to the base
  ''' constructor.
  ''' </summary>
  Sub New( _
   ByVal piMessageVersion As Short, _
   ByVal pbData As Byte())

    MyBase.New( _
     MessageType.OrderSubmission2, _
     MessageCategory.Order, _
     piMessageVersion, _
     MsgOrderSubmission2.mciMessageVersion, _
     pbData, _
     True, _
     False)

  End Sub

#End Region '/ CONSTRUCTORS

#Region "METHODS"
  ''' <summary>
  ''' Text fields start as empty strings, OrderLink, OrderSource and OrderSourceMethod start as 0,
  ''' and the order list starts empty; the other enums, Time and TradeDate keep their type defaults.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

    Me.AccountID = ""
    Me.ExchangeID = ""
    Me.MarketID = ""
    Me.ExchangeLoginID = ""
    Me.ExecutingLoginID = ""
    ' ExchangeLocation starts as "" like the other text fields. A message built
    ' without setting it writes an empty string.
    Me.ExchangeLocation = ""
    Me.UserID = ""
    Me.UserName = ""
    Me.UserAddress = ""
    Me.SessionID = ""
    Me.AppID = ""
    Me.AppName = ""
    Me.AccountNumber = ""
    Me.MemberAllocation = ""
    Me.TraderAllocation = ""
    Me.CustomerReference = ""
    Me.OmnibusAccount = ""
    Me.ExecutingGroupID = ""
    Me.OrderLink = 0
    Me.OrdersLinked = ""
    Me.UserSvr = ""
    Me.RoutingUserID = ""
    Me.RoutingUserName = ""
    Me.UserRoles = ""
    Me.OrderSource = 0
    Me.OrderSourceMethod = 0
    Me.SMPID = ""
    Me.moOrders = New List(Of MsgOrderSubmission2.Order)
    Me.ATSRegulatoryID = ""
  End Sub

  ''' <summary>
  ''' The new order has Send True and empty strings; set its fields on the returned reference, which
  ''' is the one the list holds.
  ''' </summary>
  Public Function Add() As Order

    Dim oOrder As New Order()
    Me.moOrders.Add(oOrder)

    Return oOrder

  End Function

  ''' <summary>
  ''' Index is zero based; List throws ArgumentOutOfRangeException outside 0 to Count - 1.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal index As Integer) As Order
    Get
      Return Me.moOrders(index)
    End Get
  End Property

  ''' <summary>
  ''' Counts every order, including those with Send False that BuildMessageBytes leaves out.
  ''' </summary>
  Public ReadOnly Property Count() As Integer
    Get
      Return Me.moOrders.Count
    End Get
  End Property

  ''' <summary>
  ''' Makes For Each over the message work, as MsgOrderSubmission's count loop uses it.
  ''' </summary>
  Public Function GetEnumerator() As IEnumerator
    Return Me.moOrders.GetEnumerator()
  End Function

  ''' <summary>
  ''' Later orders move down one index, so a forward loop by index that removes entries skips the
  ''' order right after each one removed.
  ''' </summary>
  Public Sub Remove(ByVal index As Integer)
    Me.moOrders.RemoveAt(index)
  End Sub

  Public Sub Clear()
    Me.moOrders.Clear()
  End Sub

  ''' <summary>
  ''' Writes the header fields up to AutoPull, then the order count and records, then SMPID and
  ''' ATSRegulatoryID; ParseMessageBytes must read each field with the same helper and size, in the
  ''' same position.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim bytes As MemoryStream = New MemoryStream
    Dim writer As BinaryWriter = New BinaryWriter(bytes, Encoding.UTF8)

    Dim iCount As Integer = 0

    ' The count is worked out before anything is written because it precedes the records: for
    ' orders with Send True, False, True, 2 is written and two records follow.
    For Each oOrder As Order In Me.moOrders
      If oOrder.Send Then iCount += 1
    Next

    ' Strings here go through Message.WriteShortString and must be read with
    ' Message.ReadShortString, not BinaryReader.ReadString.
    Message.WriteShortString(writer, Me.AccountID)
    Message.WriteShortString(writer, Me.ExchangeID)
    Message.WriteShortString(writer, Me.MarketID)
    Message.WriteShortString(writer, Me.ExchangeLoginID)
    Message.WriteShortString(writer, Me.UserID)
    Message.WriteShortString(writer, Me.UserName)
    Message.WriteShortString(writer, Me.UserAddress)
    ' Time and TradeDate go out as Int64 tick counts; Kind is not written, so parsed values have
    ' Kind Unspecified.
    writer.Write(Me.Time.Ticks)
    writer.Write(Me.TradeDate.Ticks)
    Message.WriteShortString(writer, Me.AccountNumber)
    Message.WriteInt(writer, Convert.ToInt32(Me.CTI), Message.IntSize.Byte)
    Message.WriteInt(writer, Convert.ToInt32(Me.Origin), Message.IntSize.Byte)
    Message.WriteInt(writer, Convert.ToInt32(Me.AccountCode), Message.IntSize.Byte)
    Message.WriteShortString(writer, Me.MemberAllocation)
    Message.WriteShortString(writer, Me.TraderAllocation)
    Message.WriteShortString(writer, Me.CustomerReference)
    Message.WriteInt(writer, Convert.ToInt32(Me.BillingFee), Message.IntSize.Byte)
    Message.WriteShortString(writer, Me.OmnibusAccount)
    Message.WriteShortString(writer, Me.ExecutingGroupID)
    Message.WriteInt(writer, Convert.ToInt32(Me.OrderLink), Message.IntSize.Byte)
    Message.WriteShortString(writer, Me.ExecutingLoginID)
    Message.WriteShortString(writer, Me.SessionID)
    Message.WriteShortString(writer, Me.AppID)
    Message.WriteShortString(writer, Me.AppName)
    Message.WriteShortString(writer, Me.UserSvr)
    Message.WriteInt(writer, Convert.ToInt32(Me.PrimaryUser), Message.IntSize.Byte)
    Message.WriteShortString(writer, Me.RoutingUserID)
    Message.WriteShortString(writer, Me.RoutingUserName)
    Message.WriteShortString(writer, Me.ExchangeLocation)
    Message.WriteShortString(writer, Me.OrdersLinked)
    Message.WriteShortString(writer, Me.UserRoles)
    Message.WriteInt(writer, Convert.ToInt32(Me.OrderSource), Message.IntSize.Byte)
    Message.WriteInt(writer, Me.AppType, Message.IntSize.Byte)
    Message.WriteInt(writer, Me.MasterType, Message.IntSize.Byte)
    Message.WriteInt(writer, Convert.ToInt32(Me.OrderSourceMethod), Message.IntSize.Byte)
    Message.WriteInt(writer, Me.AutoPull, Message.IntSize.Byte)
    ' The count is a plain Int32 and comes after every header field.
    writer.Write(iCount)

    For i As Integer = 0 To Me.moOrders.Count - 1
      Dim oOrder As Order
      oOrder = Me.moOrders(i)
      ' Unsent orders produce no bytes, which keeps the number of records equal to iCount.
      If oOrder.Send Then
        oOrder.BuildMessageBytes(writer)
      End If
    Next
    ' These follow the orders, so the reader has to consume every record before it reaches them.
    Message.WriteShortString(writer, Me.SMPID)
    Message.WriteShortString(writer, Me.ATSRegulatoryID)

    Return bytes.ToArray()

  End Function

  ''' <summary>
  ''' Reads the layout of BuildMessageBytes; every order read goes into the list with Send True.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    ' Reads strictly in write order; a payload that ends early fails at the first read past its
    ' end.
    Dim bytes As MemoryStream = New MemoryStream(pbData)
    Dim reader As BinaryReader = New BinaryReader(bytes, Encoding.UTF8)
    Dim iCount As Integer

    Me.AccountID = Message.ReadShortString(reader)
    Me.ExchangeID = Message.ReadShortString(reader)
    Me.MarketID = Message.ReadShortString(reader)
    Me.ExchangeLoginID = Message.ReadShortString(reader)
    Me.UserID = Message.ReadShortString(reader)
    Me.UserName = Message.ReadShortString(reader)
    Me.UserAddress = Message.ReadShortString(reader)
    Me.Time = New DateTime(reader.ReadInt64())
    Me.TradeDate = New DateTime(reader.ReadInt64())
    Me.AccountNumber = Message.ReadShortString(reader)
    ' Values read with the Byte size are assigned to enum fields by implicit conversion; a number
    ' with no named member is kept as it is.
    Me.CTI = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.Origin = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.AccountCode = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.MemberAllocation = Message.ReadShortString(reader)
    Me.TraderAllocation = Message.ReadShortString(reader)
    Me.CustomerReference = Message.ReadShortString(reader)
    Me.BillingFee = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.OmnibusAccount = Message.ReadShortString(reader)
    Me.ExecutingGroupID = Message.ReadShortString(reader)
    Me.OrderLink = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.ExecutingLoginID = Message.ReadShortString(reader)
    Me.SessionID = Message.ReadShortString(reader)
    Me.AppID = Message.ReadShortString(reader)
    Me.AppName = Message.ReadShortString(reader)
    Me.UserSvr = Message.ReadShortString(reader)
    Me.PrimaryUser = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.RoutingUserID = Message.ReadShortString(reader)
    Me.RoutingUserName = Message.ReadShortString(reader)
    Me.ExchangeLocation = Message.ReadShortString(reader)
    Me.OrdersLinked = Message.ReadShortString(reader)
    Me.UserRoles = Message.ReadShortString(reader)
    Me.OrderSource = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.AppType = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.MasterType = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.OrderSourceMethod = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.AutoPull = Message.ReadInt(reader, Message.IntSize.Byte)
    ' A new list replaces the old one, so parsing drops any orders added before.
    Me.moOrders = New List(Of MsgOrderSubmission2.Order)
    iCount = reader.ReadInt32()
    For i As Integer = 0 To iCount - 1
      Dim oOrder As New Order()
      oOrder.ParseMessageBytes(reader)
      Me.moOrders.Add(oOrder)
    Next
    Me.SMPID = Message.ReadShortString(reader)
    Me.ATSRegulatoryID = Message.ReadShortString(reader)
  End Sub

  ''' <summary>
  ''' Unlike the bytes, the XML includes every order with its Send flag, and its Count attribute is
  ''' the full list size.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String

    Dim xmlDoc As New Xml.XmlDocument
    Dim node As Xml.XmlNode

    ' Root element is named after the message type, and each field becomes one of its attributes.
    node = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmlDoc.AppendChild(node)

    XMLUtil.SaveAttribute(node, "AccountID", Me.AccountID)
    XMLUtil.SaveAttribute(node, "ExchangeID", Me.ExchangeID)
    XMLUtil.SaveAttribute(node, "ExchangeLoginID", Me.ExchangeLoginID)
    XMLUtil.SaveAttribute(node, "UserID", Me.UserID)
    XMLUtil.SaveAttribute(node, "UserName", Me.UserName)
    XMLUtil.SaveAttribute(node, "UserAddress", Me.UserAddress)
    XMLUtil.SaveAttribute(node, "MarketID", Me.MarketID)
    ' DateTime.ToString follows the current culture, so this text can differ from one machine to
    ' another.
    XMLUtil.SaveAttribute(node, "Time", Me.Time.ToString())
    XMLUtil.SaveAttribute(node, "TradeDate", Me.TradeDate.ToString())
    XMLUtil.SaveAttribute(node, "AccountNumber", Me.AccountNumber)
    XMLUtil.SaveAttribute(node, "CTI", Me.CTI.ToString())
    XMLUtil.SaveAttribute(node, "Origin", Me.Origin.ToString())
    XMLUtil.SaveAttribute(node, "AccountCode", Me.AccountCode.ToString())
    XMLUtil.SaveAttribute(node, "MemberAllocation", Me.MemberAllocation)
    XMLUtil.SaveAttribute(node, "TraderAllocation", Me.TraderAllocation)
    XMLUtil.SaveAttribute(node, "CustomerReference", Me.CustomerReference)
    XMLUtil.SaveAttribute(node, "BillingFee", Me.BillingFee.ToString())
    XMLUtil.SaveAttribute(node, "OmnibusAccount", Me.OmnibusAccount)
    XMLUtil.SaveAttribute(node, "ExecutingGroupID", Me.ExecutingGroupID)
    XMLUtil.SaveAttribute(node, "OrderLink", Me.OrderLink.ToString())
    XMLUtil.SaveAttribute(node, "ExecutingLoginID", Me.ExecutingLoginID)
    XMLUtil.SaveAttribute(node, "SessionID", Me.SessionID)
    XMLUtil.SaveAttribute(node, "AppID", Me.AppID)
    XMLUtil.SaveAttribute(node, "AppName", Me.AppName)
    XMLUtil.SaveAttribute(node, "UserSvr", Me.UserSvr)
    XMLUtil.SaveAttribute(node, "PrimaryUser", Me.PrimaryUser.ToString())
    XMLUtil.SaveAttribute(node, "RoutingUserID", Me.RoutingUserID)
    XMLUtil.SaveAttribute(node, "RoutingUserName", Me.RoutingUserName)
    XMLUtil.SaveAttribute(node, "ExchangeLocation", Me.ExchangeLocation)
    XMLUtil.SaveAttribute(node, "OrdersLinked", Me.OrdersLinked)
    XMLUtil.SaveAttribute(node, "UserRoles", Me.UserRoles)
    XMLUtil.SaveAttribute(node, "OrderSource", Me.OrderSource.ToString())
    XMLUtil.SaveAttribute(node, "OrderSourceMethod", Me.OrderSourceMethod.ToString())
    XMLUtil.SaveAttribute(node, "AppType", Me.AppType.ToString())
    XMLUtil.SaveAttribute(node, "AutoPull", Me.AutoPull.ToString())
    XMLUtil.SaveAttribute(node, "MasterType", Me.MasterType.ToString())
    XMLUtil.SaveAttribute(node, "SMPID", Me.SMPID)
    XMLUtil.SaveAttribute(node, "ATSRegulatoryID", Me.ATSRegulatoryID)
    XMLUtil.SaveAttribute(node, "Count", Me.moOrders.Count.ToString)

    For Each oOrder As Order In Me.moOrders
      oOrder.BuildMessageXML(node)
    Next

    Return node.OuterXml
  End Function
#End Region '/ METHODS

#Region "NESTED TYPES"
  ''' <summary>
  ''' One order line with public fields that callers set directly after Add. Send decides whether
  ''' the parent writes it to bytes. The constructor is Friend, so outside this assembly orders come
  ''' only from Add.
  ''' </summary>
  Public Class Order

#Region "DATA"
    Public UniqueID As String
    Public ExchangeOrderID As String
    Public BuySell As BuySell
    Public PriceType As PriceType
    Public TimeType As TimeType
    Public Volume As Integer
    Public LimitTicks As Integer
    Public StopTicks As Integer
    Public MaxShow As Integer
    Public OpenClose As OpenClose
    Public Tag As String
    Public TrailTicks As Integer
    Public TrailRevisionInterval As Integer
    Public TrailRevisionChange As Integer
    Public ActivationType As ActivationType
    Public ActivationValue As String
    Public TagClOrdId As String
    Public TagRelationID As String
    Public Send As Boolean
#End Region '/ DATA

#Region "CONSTRUCTORS"
    ''' <summary>
    ''' Text fields start empty and Send starts True; the numeric and enum fields keep 0.
    ''' </summary>
    Friend Sub New()
      Me.UniqueID = ""
      Me.ExchangeOrderID = ""
      Me.Tag = ""
      Me.TrailTicks = 0
      Me.ActivationValue = ""
      Me.TagClOrdId = ""
      Me.TagRelationID = ""
      Me.Send = True
    End Sub
#End Region '/ CONSTRUCTORS

#Region "METHODS"
    ''' <summary>
    ''' Enums use Message.WriteInt with the Byte size and quantities use four-byte Int32 values;
    ''' TagClOrdId and TagRelationID come last and have no slot in MsgOrderSubmission's layout.
    ''' </summary>
    Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)

      Message.WriteShortString(poWriter, Me.UniqueID)
      Message.WriteShortString(poWriter, Me.ExchangeOrderID)
      Message.WriteInt(poWriter, Convert.ToInt32(Me.BuySell), Message.IntSize.Byte)
      Message.WriteInt(poWriter, Convert.ToInt32(Me.PriceType), Message.IntSize.Byte)
      Message.WriteInt(poWriter, Convert.ToInt32(Me.TimeType), Message.IntSize.Byte)
      poWriter.Write(Me.Volume)
      poWriter.Write(Me.LimitTicks)
      poWriter.Write(Me.StopTicks)
      Message.WriteInt(poWriter, Convert.ToInt32(Me.OpenClose), Message.IntSize.Byte)
      Message.WriteShortString(poWriter, Me.Tag)
      poWriter.Write(Me.TrailTicks)
      poWriter.Write(Me.TrailRevisionInterval)
      poWriter.Write(Me.TrailRevisionChange)
      Message.WriteInt(poWriter, Convert.ToInt32(Me.ActivationType), Message.IntSize.Byte)
      Message.WriteShortString(poWriter, Me.ActivationValue)
      poWriter.Write(Me.MaxShow)
      Message.WriteShortString(poWriter, Me.TagClOrdId)
      Message.WriteShortString(poWriter, Me.TagRelationID)

    End Sub

    Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)
      ' Only UniqueID is upper-cased on read, so "ab12" comes back as "AB12" while the other
      ' strings keep their case.
      Me.UniqueID = UCase(Message.ReadShortString(poReader))
      Me.ExchangeOrderID = Message.ReadShortString(poReader)
      Me.BuySell = Message.ReadInt(poReader, Message.IntSize.Byte)
      Me.PriceType = Message.ReadInt(poReader, Message.IntSize.Byte)
      Me.TimeType = Message.ReadInt(poReader, Message.IntSize.Byte)
      Me.Volume = poReader.ReadInt32()
      Me.LimitTicks = poReader.ReadInt32()
      Me.StopTicks = poReader.ReadInt32()
      Me.OpenClose = Message.ReadInt(poReader, Message.IntSize.Byte)
      Me.Tag = Message.ReadShortString(poReader)
      Me.TrailTicks = poReader.ReadInt32()
      Me.TrailRevisionInterval = poReader.ReadInt32()
      Me.TrailRevisionChange = poReader.ReadInt32()
      Me.ActivationType = Message.ReadInt(poReader, Message.IntSize.Byte)
      Me.ActivationValue = Message.ReadShortString(poReader)
      Me.MaxShow = poReader.ReadInt32()
      Me.TagClOrdId = Message.ReadShortString(poReader)
      ' Last field of the record, which leaves the reader at the next order or at SMPID.
      Me.TagRelationID = Message.ReadShortString(poReader)
    End Sub

    Public Sub BuildMessageXML(ByVal poNode As Xml.XmlNode)

      ' The child is created from the parent's own document so it can be appended to the parent.
      Dim node As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
      poNode.AppendChild(node)
      XMLUtil.SaveAttribute(node, "UniqueID", Me.UniqueID)
      XMLUtil.SaveAttribute(node, "ExchangeOrderID", Me.ExchangeOrderID)
      XMLUtil.SaveAttribute(node, "BuySell", Me.BuySell.ToString())
      XMLUtil.SaveAttribute(node, "PriceType", Me.PriceType.ToString())
      XMLUtil.SaveAttribute(node, "TimeType", Me.TimeType.ToString())
      XMLUtil.SaveAttribute(node, "Volume", Me.Volume.ToString())
      XMLUtil.SaveAttribute(node, "LimitTicks", Me.LimitTicks.ToString())
      XMLUtil.SaveAttribute(node, "StopTicks", Me.StopTicks.ToString())
      XMLUtil.SaveAttribute(node, "OpenClose", Me.OpenClose.ToString())
      XMLUtil.SaveAttribute(node, "Tag", Me.Tag)
      XMLUtil.SaveAttribute(node, "TrailTicks", Me.TrailTicks.ToString)
      XMLUtil.SaveAttribute(node, "TrailRevisionInterval", Me.TrailRevisionInterval.ToString)
      XMLUtil.SaveAttribute(node, "TrailRevisionChange", Me.TrailRevisionChange.ToString)
      XMLUtil.SaveAttribute(node, "Send", Me.Send.ToString)
      XMLUtil.SaveAttribute(node, "ActivationType", Me.ActivationType.ToString)
      XMLUtil.SaveAttribute(node, "ActivationValue", Me.ActivationValue)
      XMLUtil.SaveAttribute(node, "MaxShow", Me.MaxShow.ToString)
      XMLUtil.SaveAttribute(node, "TagClOrdId", Me.TagClOrdId)
      XMLUtil.SaveAttribute(node, "TagRelationID", Me.TagRelationID)

    End Sub
#End Region

  End Class
#End Region '/ NESTED TYPES

End Class
