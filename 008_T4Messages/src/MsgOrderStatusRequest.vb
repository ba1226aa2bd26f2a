' Builds and reads a status request for a set of orders: a header of account, exchange, user,
' session and routing strings, followed by a list of order entries identified by unique id,
' exchange order id and tag. Callers add entries with Add and fill them in place, then read them
' back through Item, Count or For Each. Each entry carries a Send flag. BuildMessageBytes writes
' the header, then a count and the records of only the entries with Send True, then the trailing
' fields, and ParseMessageBytes reads that same sequence back, so the two must change together.
' BuildMessageXML renders the same data as one element with an Order child for each entry,
' including unsent ones.
Imports System.IO
Imports System.Text

Public Class MsgOrderStatusRequest
  Inherits Message

#Region "INITIALIZATIONS"
  ''' <summary>
  ''' Layout version handed to the base by both constructors; when building from received bytes, the
  ''' sender's version travels alongside it.
  ''' </summary>
  Private Const mciMessageVersion As Short = 5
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
  ''' <summary>
  ''' Has no public accessor and is assigned only in ParseMessageBytes, so a request built locally
  ''' writes the Boolean default False in its slot.
  ''' </summary>
  Private RiskManager As Boolean
  Public AppName As String
  Public UserRoles As String
  Public Time As DateTime
  Public UserSvr As String
  Public PrimaryUser As PrimaryUserType
  Public RoutingUserID As String
  Public RoutingUserName As String
  Public AppType As ApplicationType
  ''' <summary>
  ''' Filled only by Add and ParseMessageBytes, always with Order instances, which the CType casts
  ''' in Item and the build loops depend on.
  ''' </summary>
  Private moCol As ArrayList
#End Region '/ DATA

#Region "CONSTRUCTORS"
  ''' <summary>
  ''' Empty request for sending, tagged with the OrderStatusRequest type, the Order category and
  ''' this class's layout version.
  ''' </summary>
  Sub New()

    MyBase.New( _
     MessageType.OrderStatusRequest, _
     MessageCategory.Order, _
     MsgOrderStatusRequest.mciMessageVersion)

  End Sub
  ''' <summary>
  ''' Payload path: the received version, this class's version and the raw bytes all go to the base
  ''' constructor.
  ''' </summary>
  Sub New( _
   ByVal piMessageVersion As Short, _
   ByVal pbData As Byte())

    MyBase.New( _
     MessageType.OrderStatusRequest, _
     MessageCategory.Order, _
     piMessageVersion, _
     MsgOrderStatusRequest.mciMessageVersion, _
     pbData, _
     True, _
     False)

  End Sub
#End Region '/ CONSTRUCTORS

#Region "METHODS"
  ''' <summary>
  ''' Every text field starts as an empty string and the order list starts empty, so Add, Count and
  ''' the builders work before anything is set; Time, PrimaryUser and AppType keep their type
  ''' defaults.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

    Me.AccountID = ""
    Me.ExchangeID = ""
    Me.MarketID = ""
    Me.ExchangeLoginID = ""
    Me.ExecutingLoginID = ""
    Me.ExchangeLocation = ""
    Me.UserID = ""
    Me.UserName = ""
    Me.UserAddress = ""
    Me.SessionID = ""
    Me.AppID = ""
    Me.AppName = ""
    Me.UserSvr = ""
    Me.RoutingUserID = ""
    Me.RoutingUserName = ""
    Me.UserRoles = ""

    Me.moCol = New ArrayList

  End Sub

  ''' <summary>
  ''' The new entry has Send True and empty ids; the list keeps the same reference, so fields set on
  ''' the returned object are what gets written.
  ''' </summary>
  Public Function Add() As Order

    Dim oOrder As New Order()
    Me.moCol.Add(oOrder)

    Add = oOrder

  End Function

  '/ return Order with specified index
  Default Public ReadOnly Property Item(ByVal index As Integer) As Order
    Get
      ' Index is zero based; ArrayList throws ArgumentOutOfRangeException outside 0 to Count - 1.
      Return CType(moCol(index), Order)
    End Get
  End Property

  '/ return count of Order's
  Public ReadOnly Property Count() As Integer
    Get
      ' Counts every stored entry, including those with Send False that BuildMessageBytes leaves
      ' out.
      Count = moCol.Count
    End Get
  End Property

  '/ return enumerator for this message
  Public Function GetEnumerator() As IEnumerator

    ' Lets For Each run over the message itself and walk the entries in insertion order.
    GetEnumerator = moCol.GetEnumerator()

  End Function


  ''' <summary>
  ''' BinaryWriter writes each string as a length prefix plus UTF-8 text and numbers in
  ''' little-endian form; the field order below is the contract with ParseMessageBytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim bytes As MemoryStream = New MemoryStream
    Dim writer As BinaryWriter = New BinaryWriter(bytes, Encoding.UTF8)

    Dim iCount As Integer = 0

    ' The count precedes the records, so it is worked out first from the Send flags: with three
    ' entries where the second has Send False, 2 is written and only the first and third records
    ' follow.
    For Each oOrder As Order In Me.moCol
      If oOrder.Send Then iCount += 1
    Next

    writer.Write(Message.IfNull(Me.AccountID, ""))
    writer.Write(Message.IfNull(Me.ExchangeID, ""))
    writer.Write(Message.IfNull(Me.MarketID, ""))
    writer.Write(Message.IfNull(Me.ExchangeLoginID, ""))
    writer.Write(Message.IfNull(Me.UserID, ""))
    writer.Write(Message.IfNull(Me.UserName, ""))
    writer.Write(Message.IfNull(Me.UserAddress, ""))
    ' Time goes out as its Int64 tick count; Kind is not written, so the parsed value comes back
    ' with Kind Unspecified.
    writer.Write(Me.Time.Ticks)
    writer.Write(Message.IfNull(Me.ExecutingLoginID, ""))
    writer.Write(Message.IfNull(Me.SessionID, ""))
    writer.Write(Message.IfNull(Me.AppID, ""))
    writer.Write(Me.RiskManager)
    writer.Write(Message.IfNull(Me.AppName, ""))
    writer.Write(Message.IfNull(Me.UserSvr, ""))
    writer.Write(iCount)
    For i As Integer = 0 To Me.moCol.Count - 1
      Dim oOrder As Order
      oOrder = CType(Me.moCol(i), Order)
      ' Skipping unsent entries keeps the number of records equal to the count just written.
      If oOrder.Send Then oOrder.BuildMessageBytes(writer)
    Next
    writer.Write(Convert.ToInt32(Me.PrimaryUser))
    writer.Write(Message.IfNull(Me.RoutingUserID, ""))
    writer.Write(Message.IfNull(Me.RoutingUserName, ""))
    writer.Write(Message.IfNull(Me.ExchangeLocation, ""))
    writer.Write(Message.IfNull(Me.UserRoles, ""))
    ' AppType goes through Message.WriteInt with the Byte size rather than BinaryWriter, and
    ' ParseMessageBytes reads it with the same helper and size.
    Message.WriteInt(writer, Me.AppType, Message.IntSize.Byte)

    Return bytes.ToArray()
  End Function

  ''' <summary>
  ''' Reads the binary field order of BuildMessageBytes; every order read has Send True.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    ' Reads strictly in write order; a payload that ends early makes BinaryReader throw
    ' EndOfStreamException.
    Dim bytes As MemoryStream = New MemoryStream(pbData)
    Dim reader As BinaryReader = New BinaryReader(bytes, Encoding.UTF8)
    Dim iCount As Integer
    Me.AccountID = reader.ReadString()
    Me.ExchangeID = reader.ReadString()
    Me.MarketID = reader.ReadString()
    Me.ExchangeLoginID = reader.ReadString()
    Me.UserID = reader.ReadString()
    Me.UserName = reader.ReadString()
    Me.UserAddress = reader.ReadString()
    Me.Time = New DateTime(reader.ReadInt64())
    Me.ExecutingLoginID = reader.ReadString()
    Me.SessionID = reader.ReadString()
    Me.AppID = reader.ReadString()
    Me.RiskManager = reader.ReadBoolean()
    Me.AppName = reader.ReadString()
    Me.UserSvr = reader.ReadString()
    ' A new list replaces the old one, so parsing discards any entries added before.
    Me.moCol = New ArrayList
    iCount = reader.ReadInt32()
    For i As Integer = 0 To iCount - 1
      Dim oOrder As New Order()
      ' Each entry reads its own three strings from the shared reader, leaving it at the start of
      ' the next record.
      oOrder.ParseMessageBytes(reader)
      Me.moCol.Add(oOrder)
    Next
    ' The Int32 is cast straight to the enum, and a number with no named member is kept as it is.
    Me.PrimaryUser = CType(reader.ReadInt32(), PrimaryUserType)
    Me.RoutingUserID = reader.ReadString()
    Me.RoutingUserName = reader.ReadString()
    Me.ExchangeLocation = reader.ReadString()
    Me.UserRoles = reader.ReadString()
    Me.AppType = CType(Message.ReadInt(reader, Message.IntSize.Byte), ApplicationType)
  End Sub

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
    XMLUtil.SaveAttribute(node, "Time", Me.Time.ToString())
    XMLUtil.SaveAttribute(node, "ExecutingLoginID", Me.ExecutingLoginID)
    XMLUtil.SaveAttribute(node, "SessionID", Me.SessionID)
    XMLUtil.SaveAttribute(node, "AppID", Me.AppID)
    XMLUtil.SaveAttribute(node, "RiskManager", Me.RiskManager.ToString())
    XMLUtil.SaveAttribute(node, "AppName", Me.AppName)
    XMLUtil.SaveAttribute(node, "UserSvr", Me.UserSvr)
    XMLUtil.SaveAttribute(node, "PrimaryUser", Me.PrimaryUser.ToString())
    XMLUtil.SaveAttribute(node, "RoutingUserID", Me.RoutingUserID)
    XMLUtil.SaveAttribute(node, "RoutingUserName", Me.RoutingUserName)
    XMLUtil.SaveAttribute(node, "ExchangeLocation", Me.ExchangeLocation)
    XMLUtil.SaveAttribute(node, "UserRoles", Me.UserRoles)
    XMLUtil.SaveAttribute(node, "AppType", Me.AppType.ToString)
    ' Here Count is the full list size, unlike the Send-only count in the byte layout.
    XMLUtil.SaveAttribute(node, "Count", Me.moCol.Count.ToString)
    For Each oOrder As Order In Me.moCol
      oOrder.BuildMessageXML(node)
    Next

    Return node.OuterXml
  End Function
#End Region '/ METHODS

#Region "NESTED TYPES"
  ''' <summary>
  ''' One entry of the request: three identifying strings and a Send flag that decides whether
  ''' BuildMessageBytes includes it. The constructor is Friend, so outside this assembly entries
  ''' come only from Add.
  ''' </summary>
  Public Class Order

#Region "DATA"
    Private msUniqueID As String
    Private msExchangeOrderID As String
    Private msTag As String
    Private mbSend As Boolean
#End Region '/ DATA

#Region "INTERFACE"
    Public Property Send() As Boolean
      Get
        Return Me.mbSend
      End Get
      Set(ByVal value As Boolean)
        Me.mbSend = value
      End Set
    End Property
    Public Property UniqueID() As String
      Get
        Return Me.msUniqueID
      End Get
      Set(ByVal Value As String)
        Me.msUniqueID = Value
      End Set
    End Property

    Public Property ExchangeOrderID() As String
      Get
        Return Me.msExchangeOrderID
      End Get
      Set(ByVal Value As String)
        Me.msExchangeOrderID = Value
      End Set
    End Property

    Public Property Tag() As String
      Get
        Return Me.msTag
      End Get
      Set(ByVal Value As String)
        Me.msTag = Value
      End Set
    End Property

#End Region '/ INTERFACE

#Region "CONSTRUCTORS"
    Friend Sub New()
      Me.msUniqueID = ""
      Me.msExchangeOrderID = ""
      Me.msTag = ""
      ' New entries are sent by default; clearing Send keeps an entry in the list but leaves it
      ' out of the bytes.
      Me.mbSend = True
    End Sub
#End Region '/ CONSTRUCTORS

#Region "METHODS"
    Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)
      ' Written in the same order that ParseMessageBytes reads: UniqueID, ExchangeOrderID, Tag.
      poWriter.Write(Message.IfNull(Me.msUniqueID, ""))
      poWriter.Write(Message.IfNull(Me.msExchangeOrderID, ""))
      poWriter.Write(Message.IfNull(Me.msTag, ""))
    End Sub

    Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)

      ' Only UniqueID is upper-cased on read, so "abc1" comes back as "ABC1" while ExchangeOrderID
      ' and Tag keep their case.
      Me.msUniqueID = UCase(poReader.ReadString())
      Me.msExchangeOrderID = poReader.ReadString()
      Me.msTag = poReader.ReadString()

    End Sub

    Public Sub BuildMessageXML(ByVal poNode As Xml.XmlNode)

      ' The child is created from the parent's own document so it can be appended to the parent.
      Dim node As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
      poNode.AppendChild(node)
      XMLUtil.SaveAttribute(node, "UniqueID", Me.UniqueID)
      XMLUtil.SaveAttribute(node, "ExchangeOrderID", Me.ExchangeOrderID)
      XMLUtil.SaveAttribute(node, "Tag", Me.Tag)
      XMLUtil.SaveAttribute(node, "Send", Me.Send.ToString)
    End Sub
#End Region

  End Class
#End Region '/ NESTED TYPES


End Class
