' Holds the fields that order update messages share and writes them in two binary layouts.
' BaseBuildMessageBytes and BaseParseMessageBytes write each enum as an Int32 and each string
' through BinaryWriter's length-prefixed form, and subclasses call them from their own build and
' parse code. The Shared BaseBuildMessageBytes2 and BaseParseMessageBytes2 use the compact
' byte-sized layout and take the message as a parameter, so wrappers that derive only from Message
' can call them. Within each pair, writer and reader handle the same fields in the same order, and
' callers append their own fields after them.
Imports T4
Imports System.Xml

''' <summary>
''' Nothing here runs by itself; subclasses such as MsgOrderUpdateFailed call these helpers from
''' their own overrides.
''' </summary>
Public MustInherit Class MsgOrderUpdateBase
  Inherits Message

  Public Bandwidth As BandwidthType
  Public UniqueID As String
  Public AccountID As String
  Public MarketID As String
  Public Time As DateTime
  Public ExchangeTime As DateTime
  Public Change As OrderChange
  Public Status As OrderStatus
  Public StatusDetail As String
  Public ResponsePending As ResponsePending
  Public FirstExchangeTag As Long
  Public LastExchangeTag As Long
  Public ExchangeSvr As String
  Public AccountSvr As String
  Public UserSvr As String

  Protected Sub New(ByVal penType As MessageType, ByVal piMessageVersion As Short)
    MyBase.New(penType, MessageCategory.Order, piMessageVersion)
  End Sub
  ''' <summary>
  ''' Receive-side constructor: passes the version read from the data and the subclass's latest
  ''' version on to Message.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(penType, MessageCategory.Order, piReadMessageVersion, piLatestMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Sets every string to empty so BaseBuildMessageBytes can write a fresh message without hitting
  ''' Nothing. Bandwidth becomes Normal, while dates, tags and the other enums keep their field
  ''' defaults.
  ''' </summary>
  Protected Sub BaseInitMessageData()

    Me.Bandwidth = BandwidthType.Normal
    Me.UniqueID = ""
    Me.AccountID = ""
    Me.MarketID = ""
    Me.StatusDetail = ""
    Me.ExchangeSvr = ""
    Me.AccountSvr = ""
    Me.UserSvr = ""
  End Sub
  ''' <summary>
  ''' Int32 layout: each enum takes 4 bytes via CInt. Each string goes through
  ''' BinaryWriter.Write(String), which prefixes a 7-bit encoded length and throws on Nothing, hence
  ''' the IfNull fallback to an empty string.
  ''' </summary>
  Protected Sub BaseBuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)

    poWriter.Write(CInt(Me.Bandwidth))
    poWriter.Write(IfNull(Me.UniqueID, ""))
    poWriter.Write(IfNull(Me.AccountID, ""))
    poWriter.Write(IfNull(Me.MarketID, ""))
    ' Dates travel as Int64 ticks, and BaseParseMessageBytes rebuilds them with New DateTime,
    ' which gives Kind Unspecified.
    poWriter.Write(Me.Time.Ticks)
    poWriter.Write(Me.ExchangeTime.Ticks)
    poWriter.Write(CInt(Me.Change))
    poWriter.Write(CInt(Me.Status))
    poWriter.Write(IfNull(Me.StatusDetail, ""))
    poWriter.Write(CInt(Me.ResponsePending))
    poWriter.Write(Me.FirstExchangeTag)
    poWriter.Write(Me.LastExchangeTag)
    poWriter.Write(IfNull(Me.ExchangeSvr, ""))
    poWriter.Write(IfNull(Me.AccountSvr, ""))
    poWriter.Write(IfNull(Me.UserSvr, ""))
  End Sub
  ''' <summary>
  ''' Same fields and order as BaseBuildMessageBytes, but enums go through WriteInt at IntSize.Byte
  ''' and strings through WriteShortString. The two layouts therefore cannot be read with each
  ''' other's parser.
  ''' </summary>
  Friend Shared Sub BaseBuildMessageBytes2(ByVal poWriter As System.IO.BinaryWriter, ByVal poMsg As MsgOrderUpdateBase)

    WriteInt(poWriter, poMsg.Bandwidth, IntSize.Byte)
    WriteShortString(poWriter, poMsg.UniqueID)
    WriteShortString(poWriter, poMsg.AccountID)
    WriteShortString(poWriter, poMsg.MarketID)
    poWriter.Write(poMsg.Time.Ticks)
    poWriter.Write(poMsg.ExchangeTime.Ticks)
    WriteInt(poWriter, poMsg.Change, IntSize.Byte)
    WriteInt(poWriter, poMsg.Status, IntSize.Byte)
    WriteShortString(poWriter, poMsg.StatusDetail)
    WriteInt(poWriter, poMsg.ResponsePending, IntSize.Byte)
    poWriter.Write(poMsg.FirstExchangeTag)
    poWriter.Write(poMsg.LastExchangeTag)
    WriteShortString(poWriter, poMsg.ExchangeSvr)
    WriteShortString(poWriter, poMsg.AccountSvr)
    WriteShortString(poWriter, poMsg.UserSvr)
  End Sub

  ''' <summary>
  ''' Reads the original layout written by BaseBuildMessageBytes.
  ''' </summary>
  Protected Sub BaseParseMessageBytes(ByVal poReader As System.IO.BinaryReader)

    ' Each ReadInt32 here pairs with a CInt write at the same position in BaseBuildMessageBytes;
    ' changing one side alone shifts every later field.
    Me.Bandwidth = CType(poReader.ReadInt32, BandwidthType)
    Me.UniqueID = poReader.ReadString
    Me.AccountID = poReader.ReadString
    Me.MarketID = poReader.ReadString
    Me.Time = New DateTime(poReader.ReadInt64)
    Me.ExchangeTime = New DateTime(poReader.ReadInt64)
    Me.Change = CType(poReader.ReadInt32, OrderChange)
    Me.Status = CType(poReader.ReadInt32, OrderStatus)
    Me.StatusDetail = poReader.ReadString
    Me.ResponsePending = CType(poReader.ReadInt32, ResponsePending)
    Me.FirstExchangeTag = poReader.ReadInt64
    Me.LastExchangeTag = poReader.ReadInt64
    Me.ExchangeSvr = poReader.ReadString
    Me.AccountSvr = poReader.ReadString
    Me.UserSvr = poReader.ReadString
  End Sub
  ''' <summary>
  ''' Reads the compact layout written by BaseBuildMessageBytes2 into poMsg.
  ''' </summary>
  Friend Shared Sub BaseParseMessageBytes2(ByVal poReader As System.IO.BinaryReader, ByVal poMsg As MsgOrderUpdateBase)

    ' Each byte-sized read pairs with the WriteInt at the same position in BaseBuildMessageBytes2.
    ' CType casts the value back to its enum without checking that it is a defined member.
    poMsg.Bandwidth = CType(ReadInt(poReader, IntSize.Byte), BandwidthType)
    poMsg.UniqueID = ReadShortString(poReader)
    poMsg.AccountID = ReadShortString(poReader)
    poMsg.MarketID = ReadShortString(poReader)
    poMsg.Time = New DateTime(poReader.ReadInt64)
    poMsg.ExchangeTime = New DateTime(poReader.ReadInt64)
    poMsg.Change = CType(ReadInt(poReader, IntSize.Byte), OrderChange)
    poMsg.Status = CType(ReadInt(poReader, IntSize.Byte), OrderStatus)
    poMsg.StatusDetail = ReadShortString(poReader)
    poMsg.ResponsePending = CType(ReadInt(poReader, IntSize.Byte), ResponsePending)
    poMsg.FirstExchangeTag = poReader.ReadInt64
    poMsg.LastExchangeTag = poReader.ReadInt64
    poMsg.ExchangeSvr = ReadShortString(poReader)
    poMsg.AccountSvr = ReadShortString(poReader)
    poMsg.UserSvr = ReadShortString(poReader)
  End Sub

  ''' <summary>
  ''' Adds the base fields as attributes on the caller's root node. Their order differs from the
  ''' binary order, which is harmless because attributes are found by name. Dates use the default
  ''' ToString, so their text depends on the current culture.
  ''' </summary>
  Protected Sub BaseToXML(ByVal poNode As XmlNode)

    XMLUtil.SaveAttribute(poNode, "UniqueID", Me.UniqueID)
    XMLUtil.SaveAttribute(poNode, "AccountID", Me.AccountID)
    XMLUtil.SaveAttribute(poNode, "MarketID", Me.MarketID)
    XMLUtil.SaveAttribute(poNode, "Time", Me.Time.ToString)
    XMLUtil.SaveAttribute(poNode, "ExchangeTime", Me.ExchangeTime.ToString)
    XMLUtil.SaveAttribute(poNode, "Change", Me.Change.ToString)
    XMLUtil.SaveAttribute(poNode, "Status", Me.Status.ToString)
    XMLUtil.SaveAttribute(poNode, "StatusDetail", Me.StatusDetail)
    XMLUtil.SaveAttribute(poNode, "ResponsePending", Me.ResponsePending.ToString)
    XMLUtil.SaveAttribute(poNode, "FirstExchangeTag", Me.FirstExchangeTag.ToString)
    XMLUtil.SaveAttribute(poNode, "LastExchangeTag", Me.LastExchangeTag.ToString)
    XMLUtil.SaveAttribute(poNode, "Bandwidth", Me.Bandwidth.ToString)
    XMLUtil.SaveAttribute(poNode, "ExchangeSvr", Me.ExchangeSvr)
    XMLUtil.SaveAttribute(poNode, "AccountSvr", Me.AccountSvr)
    XMLUtil.SaveAttribute(poNode, "UserSvr", Me.UserSvr)

  End Sub

End Class
