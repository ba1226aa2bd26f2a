' Defines order-update messages that serialize a shared header through MsgExOrderUpdateBase and
' then their own fields. The binary form goes through a UTF-8 BinaryWriter, and a single XML
' element is built for display. Each class follows the same path: InitMessageData seeds defaults
' through BaseInitMessageData, BuildMessageBytes writes the header block and then its own block,
' ParseMessageBytes reads both back in the same order, and BuildMessageXML adds header attributes
' before its own. The binary layout carries no field names or tags, so the write order and read
' order must stay identical, or every later value shifts. MsgExOrderUpdateMulti instead derives
' from MessageArray and writes its two fields ahead of that class's data.
Imports System.IO
Imports System.Xml

Partial Public MustInherit Class MsgExOrderUpdateBase
    Inherits Message

    ''' <summary>
    ''' Header fields shared by the subclasses below; each of them writes this block first, so a
    ''' subclass's own fields always start right after it in the binary layout.
    ''' </summary>
    Public MessageID As String
    Public UniqueID As String
    Public AccountID As String
    Public MarketID As String
    ''' <summary>
    ''' Time and ExchangeTime travel as raw Ticks; a parsed value is rebuilt with New
    ''' DateTime(ticks), whose Kind is Unspecified whatever Kind the sender's value had.
    ''' </summary>
    Public Time As DateTime
    Public ExchangeTime As DateTime
    Public FirstExchangeTag As Long
    Public LastExchangeTag As Long
    Public ExchangeSvr As String

    ''' <summary>
    ''' Constructor for locally created messages; it fixes the category to Order, so subclasses only
    ''' choose the MessageType and the version they write.
    ''' </summary>
    Protected Sub New(ByVal penType As MessageType, ByVal piMessageVersion As Short)
        MyBase.New(penType, MessageCategory.Order, piMessageVersion)
    End Sub

    ''' <summary>
    ''' Constructor for received messages: the read version is the one the bytes were written with
    ''' and the latest version is the one this class knows, both passed unchanged with the raw bytes
    ''' to the Message constructor.
    ''' </summary>
    Protected Sub New(ByVal penType As MessageType, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penType, MessageCategory.Order, piReadMessageVersion, piLatestMessageVersion, pbData)
    End Sub

    Protected Sub BaseInitMessageData()
        ' Every new message gets a fresh identifier: a GUID in its 36-character hyphenated text
        ' form, upper-cased so its hex letters appear as A to F.
        MessageID = UCase(System.Guid.NewGuid.ToString)
        UniqueID = ""
        AccountID = ""
        MarketID = ""
        ExchangeSvr = ""
    End Sub

    ''' <summary>
    ''' Writes the header block. Strings are length-prefixed (a 7-bit encoded length, then the UTF-8
    ''' bytes), so an empty string costs one byte, and the four 64-bit values add a fixed 32 bytes;
    ''' with all five strings empty the block is 5 + 32 = 37 bytes.
    ''' </summary>
    Protected Sub BaseBuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)
        ' Each string passes through IfNull with an empty default, as BinaryWriter.Write(String)
        ' throws on Nothing; a field left as Nothing therefore parses back as an empty string.
        poWriter.Write(IfNull(MessageID, ""))
        poWriter.Write(IfNull(UniqueID, ""))
        poWriter.Write(IfNull(AccountID, ""))
        poWriter.Write(IfNull(MarketID, ""))
        poWriter.Write(Time.Ticks)
        poWriter.Write(ExchangeTime.Ticks)
        poWriter.Write(FirstExchangeTag)
        poWriter.Write(LastExchangeTag)
        poWriter.Write(IfNull(ExchangeSvr, ""))
    End Sub

    ''' <summary>
    ''' Reads the header in the exact order BaseBuildMessageBytes writes it and leaves the reader on
    ''' the first subclass field, so it must run before any subclass read.
    ''' </summary>
    Protected Sub BaseParseMessageBytes(ByVal poReader As System.IO.BinaryReader)
        MessageID = poReader.ReadString
        UniqueID = poReader.ReadString
        AccountID = poReader.ReadString
        MarketID = poReader.ReadString
        Time = New DateTime(poReader.ReadInt64)
        ExchangeTime = New DateTime(poReader.ReadInt64)
        FirstExchangeTag = poReader.ReadInt64
        LastExchangeTag = poReader.ReadInt64
        ExchangeSvr = poReader.ReadString
    End Sub

    ''' <summary>
    ''' Adds the header as attributes of the given node. Times are written as DateTime.ToString text
    ''' in the current culture rather than the ticks used in the binary form, and the tags are
    ''' written as decimal text.
    ''' </summary>
    Protected Sub BaseToXML(ByVal poNode As XmlNode)
        XMLUtil.SaveAttribute(poNode, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(poNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(poNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(poNode, "Time", Time.ToString)
        XMLUtil.SaveAttribute(poNode, "ExchangeTime", ExchangeTime.ToString)
        XMLUtil.SaveAttribute(poNode, "FirstExchangeTag", FirstExchangeTag.ToString)
        XMLUtil.SaveAttribute(poNode, "LastExchangeTag", LastExchangeTag.ToString)
        XMLUtil.SaveAttribute(poNode, "ExchangeSvr", ExchangeSvr)
    End Sub

End Class

''' <summary>
''' Adds an executing login, a Ticks value, working and total volumes, price and time types and
''' MaxShow after the shared header.
''' </summary>
Public Class MsgExOrderUpdateHandover 'order > recpient: new/amend/cancel
    Inherits MsgExOrderUpdateBase

    ''' <summary>
    ''' Version this class writes; the read constructor passes the literal 1 as the latest version,
    ''' so the two values must change together.
    ''' </summary>
    Const mciMessageVersion As Short = 1   'Version

    Public ExecutingLoginID As String
    Public Ticks As Integer
    Public WorkingVolume As Integer
    Public TotalVolume As Integer
    Public PriceType As PriceType
    Public TimeType As TimeType
    Public MaxShow As Integer

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateHandover, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Read constructor: piMessageVersion is the version the incoming bytes were written with.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg
        MyBase.New(MessageType.ExOrderUpdateHandover, piMessageVersion, 1, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        'Init Msg Variables
        ExecutingLoginID = ""
        ' MaxShow starts at -1 instead of the Integer default 0; the other numeric fields keep 0.
        MaxShow = -1
    End Sub
    ''' <summary>
    ''' The writer must use UTF-8 to match the reader in ParseMessageBytes, or strings holding
    ''' non-ASCII characters would decode differently.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseBuildMessageBytes(lbwData)

        'Write sub-Class data
        lbwData.Write(IfNull(ExecutingLoginID, ""))
        lbwData.Write(Ticks)
        lbwData.Write(WorkingVolume)
        lbwData.Write(TotalVolume)
        ' Enums go out as 32-bit integers and ParseMessageBytes assigns the Int32 straight back to
        ' the enum field, so the members' numeric values, not their names, must stay stable.
        lbwData.Write(Convert.ToInt32(PriceType))
        lbwData.Write(Convert.ToInt32(TimeType))
        lbwData.Write(MaxShow)

        ' ToArray returns only the bytes written; with all strings empty the payload is 37 header
        ' bytes + 1 login prefix byte + 6 × 4 = 62 bytes.
        Return lmsData.ToArray 'Return Buffer
    End Function

    ''' <summary>
    ''' Reads the fields in exactly the build order; input shorter than this layout makes
    ''' BinaryReader throw EndOfStreamException partway, with the earlier fields already assigned.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseParseMessageBytes(lbrData)

        'Read Custom data
        'Read Version 1 data
        ExecutingLoginID = lbrData.ReadString
        Ticks = lbrData.ReadInt32
        WorkingVolume = lbrData.ReadInt32
        TotalVolume = lbrData.ReadInt32
        PriceType = lbrData.ReadInt32
        TimeType = lbrData.ReadInt32
        MaxShow = lbrData.ReadInt32
    End Sub

    ''' <summary>
    ''' Builds one element named after the message type with every field as an attribute; the
    ''' attribute order here is independent of the binary order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim lxdDoc As New XmlDocument
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        MyBase.BaseToXML(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(lxnBase, "Ticks", Ticks.ToString)
        XMLUtil.SaveAttribute(lxnBase, "WorkingVolume", WorkingVolume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "TotalVolume", TotalVolume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "TimeType", TimeType.ToString)
        XMLUtil.SaveAttribute(lxnBase, "PriceType", PriceType.ToString)
        XMLUtil.SaveAttribute(lxnBase, "MaxShow", MaxShow.ToString)

        Return lxnBase.OuterXml
    End Function

End Class

''' <summary>
''' Derives from MessageArray, not MsgExOrderUpdateBase, so BaseInitMessageData,
''' BaseBuildMessageBytes, BaseParseMessageBytes and ListToXML here are that class's members, not
''' the order header above.
''' </summary>
Public Class MsgExOrderUpdateMulti
    Inherits MessageArray

    Public MarketID As String
    Public AccountID As String

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateMulti, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ExOrderUpdateMulti, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        MarketID = ""
        AccountID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Build message into Byte array
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        ' Unlike the order-update subclasses, this class writes its own two fields before the base
        ' data, so ParseMessageBytes must read them first as well.
        lbwData.Write(IfNull(MarketID, ""))
        lbwData.Write(IfNull(AccountID, ""))
        MyBase.BaseBuildMessageBytes(lbwData)
        Return lmsData.ToArray 'Return Buffer
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)

        MarketID = lbrData.ReadString
        ' AccountID is upper-cased on read but not on write, so a sender's "abc1" arrives as
        ' "ABC1"; MarketID is kept as sent.
        AccountID = UCase(lbrData.ReadString)
        MyBase.BaseParseMessageBytes(lbrData)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        'Build Message contents into XML
        Dim lxdDoc As New XmlDocument()
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "MarketID", MarketID)
        XMLUtil.SaveAttribute(lxnBase, "AccountID", AccountID)

        ' ListToXML from MessageArray receives the same element after the two attributes are set.
        ListToXML(lxnBase)
        Return lxnBase.OuterXml
    End Function

End Class

''' <summary>
''' Adds Success, Reason and Duration after the shared header.
''' </summary>
Public Class MsgExOrderUpdatePull
    Inherits MsgExOrderUpdateBase

    Const mciMessageVersion As Short = 1   'Version

    Public Success As Boolean
    Public Reason As String
    Public Duration As Integer

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdatePull, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg
        MyBase.New(MessageType.ExOrderUpdatePull, piMessageVersion, 1, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        'Init Msg Variables
        Reason = ""
    End Sub
    ''' <summary>
    ''' After the header come a Boolean (1 byte), the Reason string and a Duration Int32; with all
    ''' strings empty that is 37 + 1 + 1 + 4 = 43 bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseBuildMessageBytes(lbwData)

        'Write sub-Class data
        lbwData.Write(Success)
        lbwData.Write(IfNull(Reason, ""))
        lbwData.Write(Duration)

        Return lmsData.ToArray 'Return Buffer
    End Function

    ''' <summary>
    ''' Reads Success, Reason and Duration after the header, in the build order.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseParseMessageBytes(lbrData)

        'Read Custom data
        'Read Version 1 data
        Success = lbrData.ReadBoolean
        Reason = lbrData.ReadString
        Duration = lbrData.ReadInt32
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lxdDoc As New XmlDocument
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        MyBase.BaseToXML(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "Success", Success.ToString)
        XMLUtil.SaveAttribute(lxnBase, "Reason", Reason)
        XMLUtil.SaveAttribute(lxnBase, "Duration", Duration.ToString)

        Return lxnBase.OuterXml
    End Function

End Class

''' <summary>
''' Adds the result, order sizes, limit and stop ticks, time and price types, an exchange order ID,
''' fill volume, MaxShow and Duration after the shared header.
''' </summary>
Public Class MsgExOrderUpdateRevision
    Inherits MsgExOrderUpdateBase

    Const mciMessageVersion As Short = 1   'Version

    Public Success As Boolean
    Public Reason As String
    Public Volume As Integer
    Public LimitTicks As Integer
    Public StopTicks As Integer
    Public TimeType As TimeType
    Public PriceType As PriceType
    Public ExchangeOrderID As String
    Public WorkingVolume As Integer
    Public TotalFillVolume As Integer
    Public MaxShow As Integer
    Public Duration As Integer

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateRevision, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg
        MyBase.New(MessageType.ExOrderUpdateRevision, piMessageVersion, 1, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        'Init Msg Variables
        Reason = ""
        ' Volume, WorkingVolume, TotalFillVolume and MaxShow start at -1 rather than 0;
        ' LimitTicks, StopTicks and Duration stay 0.
        Volume = -1
        ExchangeOrderID = ""
        WorkingVolume = -1
        TotalFillVolume = -1
        MaxShow = -1
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseBuildMessageBytes(lbwData)

        'Write sub-Class data
        lbwData.Write(Success)
        lbwData.Write(IfNull(Reason, ""))
        lbwData.Write(Volume)
        lbwData.Write(LimitTicks)
        lbwData.Write(StopTicks)
        lbwData.Write(Convert.ToInt32(TimeType))
        lbwData.Write(Convert.ToInt32(PriceType))
        lbwData.Write(IfNull(ExchangeOrderID, ""))
        ' Duration is written between ExchangeOrderID and WorkingVolume, not in declaration order;
        ' ParseMessageBytes reads it at the same place, so any reordering must change both.
        lbwData.Write(Duration)
        lbwData.Write(WorkingVolume)
        lbwData.Write(TotalFillVolume)
        lbwData.Write(MaxShow)

        ' With all strings empty the payload is 37 + 1 + 1 + 5 × 4 + 1 + 4 × 4 = 76 bytes.
        Return lmsData.ToArray 'Return Buffer
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseParseMessageBytes(lbrData)

        'Read Custom data
        'Read Version 1 data
        Success = lbrData.ReadBoolean
        Reason = lbrData.ReadString
        Volume = lbrData.ReadInt32
        LimitTicks = lbrData.ReadInt32
        StopTicks = lbrData.ReadInt32
        TimeType = lbrData.ReadInt32
        PriceType = lbrData.ReadInt32
        ExchangeOrderID = lbrData.ReadString
        Duration = lbrData.ReadInt32
        WorkingVolume = lbrData.ReadInt32
        TotalFillVolume = lbrData.ReadInt32
        MaxShow = lbrData.ReadInt32
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lxdDoc As New XmlDocument
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        MyBase.BaseToXML(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "Success", Success.ToString)
        XMLUtil.SaveAttribute(lxnBase, "Reason", Reason)
        XMLUtil.SaveAttribute(lxnBase, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "LimitTicks", LimitTicks.ToString)
        XMLUtil.SaveAttribute(lxnBase, "StopTicks", StopTicks.ToString)
        XMLUtil.SaveAttribute(lxnBase, "TimeType", TimeType.ToString)
        XMLUtil.SaveAttribute(lxnBase, "PriceType", PriceType.ToString)
        XMLUtil.SaveAttribute(lxnBase, "ExchangeOrderID", ExchangeOrderID)
        XMLUtil.SaveAttribute(lxnBase, "Duration", Duration.ToString)
        XMLUtil.SaveAttribute(lxnBase, "WorkingVolume", WorkingVolume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "TotalFillVolume", TotalFillVolume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "MaxShow", MaxShow.ToString)

        Return lxnBase.OuterXml
    End Function

End Class

''' <summary>
''' Only Success and Reason follow the header, so with all strings empty the payload is 37 + 1 + 1 =
''' 39 bytes.
''' </summary>
Public Class MsgExOrderUpdateSent
    Inherits MsgExOrderUpdateBase

    Const mciMessageVersion As Short = 1   'Version

    Public Success As Boolean
    Public Reason As String

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateSent, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg
        MyBase.New(MessageType.ExOrderUpdateSent, piMessageVersion, 1, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        'Init Msg Variables
        Reason = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseBuildMessageBytes(lbwData)

        'Write sub-Class data
        lbwData.Write(Success)
        lbwData.Write(IfNull(Reason, ""))

        Return lmsData.ToArray 'Return Buffer
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseParseMessageBytes(lbrData)

        'Read Custom data
        'Read Version 1 data
        Success = lbrData.ReadBoolean
        Reason = lbrData.ReadString
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lxdDoc As New XmlDocument
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        MyBase.BaseToXML(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "Success", Success.ToString)
        XMLUtil.SaveAttribute(lxnBase, "Reason", Reason)

        Return lxnBase.OuterXml
    End Function

End Class

''' <summary>
''' Carries the same fields as MsgExOrderUpdateRevision plus an OrderStatus, but its binary tail
''' runs WorkingVolume, Status, Duration, TotalFillVolume, MaxShow, so the two layouts are not
''' interchangeable.
''' </summary>
Public Class MsgExOrderUpdateStatus
    Inherits MsgExOrderUpdateBase

    Const mciMessageVersion As Short = 1   'Version

    Public Success As Boolean
    Public Reason As String
    Public Volume As Integer
    Public LimitTicks As Integer
    Public StopTicks As Integer
    Public TimeType As TimeType
    Public PriceType As PriceType
    Public ExchangeOrderID As String
    Public WorkingVolume As Integer
    Public TotalFillVolume As Integer
    Public Status As OrderStatus
    Public MaxShow As Integer
    Public Duration As Integer

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateStatus, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg
        MyBase.New(MessageType.ExOrderUpdateStatus, piMessageVersion, 1, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        'Init Msg Variables
        Reason = ""
        Volume = -1
        ExchangeOrderID = ""
        WorkingVolume = -1
        TotalFillVolume = -1
        ' Same -1 defaults as the revision message; Status keeps its enum default of zero.
        MaxShow = -1
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseBuildMessageBytes(lbwData)

        'Write sub-Class data
        lbwData.Write(Success)
        lbwData.Write(IfNull(Reason, ""))
        lbwData.Write(Volume)
        lbwData.Write(LimitTicks)
        lbwData.Write(StopTicks)
        lbwData.Write(Convert.ToInt32(TimeType))
        lbwData.Write(Convert.ToInt32(PriceType))
        lbwData.Write(IfNull(ExchangeOrderID, ""))
        lbwData.Write(WorkingVolume)
        ' Status is written as an Int32 between WorkingVolume and Duration, and the parse reads it
        ' at the same position.
        lbwData.Write(Convert.ToInt32(Status))
        lbwData.Write(Duration)
        lbwData.Write(TotalFillVolume)
        lbwData.Write(MaxShow)

        ' With all strings empty the payload is the revision message's 76 bytes plus 4 for Status,
        ' 80 bytes.
        Return lmsData.ToArray 'Return Buffer
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseParseMessageBytes(lbrData)

        'Read Custom data
        'Read Version 1 data
        Success = lbrData.ReadBoolean
        Reason = lbrData.ReadString
        Volume = lbrData.ReadInt32
        LimitTicks = lbrData.ReadInt32
        StopTicks = lbrData.ReadInt32
        TimeType = lbrData.ReadInt32
        PriceType = lbrData.ReadInt32
        ExchangeOrderID = lbrData.ReadString
        WorkingVolume = lbrData.ReadInt32
        ' The Int32 read here is assigned directly to the OrderStatus field, with no check that it
        ' names a defined member.
        Status = lbrData.ReadInt32
        Duration = lbrData.ReadInt32
        TotalFillVolume = lbrData.ReadInt32
        MaxShow = lbrData.ReadInt32

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lxdDoc As New XmlDocument
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        MyBase.BaseToXML(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "Success", Success.ToString)
        XMLUtil.SaveAttribute(lxnBase, "Reason", Reason)
        XMLUtil.SaveAttribute(lxnBase, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "LimitTicks", LimitTicks.ToString)
        XMLUtil.SaveAttribute(lxnBase, "StopTicks", StopTicks.ToString)
        XMLUtil.SaveAttribute(lxnBase, "TimeType", TimeType.ToString)
        XMLUtil.SaveAttribute(lxnBase, "PriceType", PriceType.ToString)
        XMLUtil.SaveAttribute(lxnBase, "ExchangeOrderID", ExchangeOrderID)
        XMLUtil.SaveAttribute(lxnBase, "Duration", Duration.ToString)
        XMLUtil.SaveAttribute(lxnBase, "WorkingVolume", WorkingVolume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "Status", Status.ToString)
        XMLUtil.SaveAttribute(lxnBase, "TotalFillVolume", TotalFillVolume.ToString)
        XMLUtil.SaveAttribute(lxnBase, "MaxShow", MaxShow.ToString)

        Return lxnBase.OuterXml
    End Function

End Class

''' <summary>
''' Adds Success, Reason and ExchangeOrderID after the shared header, with no numeric fields of its
''' own.
''' </summary>
Public Class MsgExOrderUpdateStatusText
    Inherits MsgExOrderUpdateBase

    Const mciMessageVersion As Short = 1   'Version

    Public Success As Boolean
    Public Reason As String
    Public ExchangeOrderID As String

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateStatusText, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg
        MyBase.New(MessageType.ExOrderUpdateStatusText, piMessageVersion, 1, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        'Init Msg Variables
        Reason = ""
        ExchangeOrderID = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseBuildMessageBytes(lbwData)

        'Write sub-Class data
        lbwData.Write(Success)
        lbwData.Write(IfNull(Reason, ""))
        ' ExchangeOrderID follows Reason, so both strings must be read in this order.
        lbwData.Write(IfNull(ExchangeOrderID, ""))

        Return lmsData.ToArray 'Return Buffer
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseParseMessageBytes(lbrData)

        'Read Custom data
        'Read Version 1 data
        Success = lbrData.ReadBoolean
        Reason = lbrData.ReadString
        ExchangeOrderID = lbrData.ReadString
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lxdDoc As New XmlDocument
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        MyBase.BaseToXML(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "Success", Success.ToString)
        XMLUtil.SaveAttribute(lxnBase, "Reason", Reason)
        XMLUtil.SaveAttribute(lxnBase, "ExchangeOrderID", ExchangeOrderID)

        Return lxnBase.OuterXml
    End Function

End Class

''' <summary>
''' Same fields as MsgExOrderUpdateStatusText with a Duration Int32 at the end.
''' </summary>
Public Class MsgExOrderUpdateSubmission
    Inherits MsgExOrderUpdateBase

    Const mciMessageVersion As Short = 1   'Version

    Public Success As Boolean
    Public Reason As String
    Public ExchangeOrderID As String
    Public Duration As Integer

    Public Sub New()
        MyBase.New(MessageType.ExOrderUpdateSubmission, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg
        MyBase.New(MessageType.ExOrderUpdateSubmission, piMessageVersion, 1, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        'Init Msg Variables
        Reason = ""
        ExchangeOrderID = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmsData As New MemoryStream
        Dim lbwData As New BinaryWriter(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseBuildMessageBytes(lbwData)

        'Write sub-Class data
        lbwData.Write(Success)
        lbwData.Write(IfNull(Reason, ""))
        lbwData.Write(IfNull(ExchangeOrderID, ""))
        ' Duration is the last field written; with all strings empty the payload is 37 + 1 + 1 + 1
        ' + 4 = 44 bytes.
        lbwData.Write(Duration)

        Return lmsData.ToArray 'Return Buffer
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'Copy Msg contents into Byte array
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, System.Text.Encoding.UTF8)
        MyBase.BaseParseMessageBytes(lbrData)

        'Read Custom data
        'Read Version 1 data
        Success = lbrData.ReadBoolean
        Reason = lbrData.ReadString
        ExchangeOrderID = lbrData.ReadString
        ' Reads Duration last, matching its position in BuildMessageBytes.
        Duration = lbrData.ReadInt32
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lxdDoc As New XmlDocument
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        MyBase.BaseToXML(lxnBase)

        XMLUtil.SaveAttribute(lxnBase, "Success", Success.ToString)
        XMLUtil.SaveAttribute(lxnBase, "Reason", Reason)
        XMLUtil.SaveAttribute(lxnBase, "ExchangeOrderID", ExchangeOrderID)
        XMLUtil.SaveAttribute(lxnBase, "Duration", Duration.ToString)

        Return lxnBase.OuterXml
    End Function

End Class
