' Defines three order messages, each with a binary form and an XML form: a pull of orders and two
' layouts of an order revision. MsgOrderPull2 and MsgOrderRevision2 each hold account, exchange,
' user and session header fields and a private list of nested Order records. Their
' BuildMessageBytes writes the header, then the number of orders whose Send is True, then those
' orders and some trailing fields, and ParseMessageBytes reads the same fields back in the same
' order. MsgOrderRevision has no fields of its own. It wraps a MsgOrderRevision2 and writes it in
' a separate layout that uses BinaryWriter's own string format and a 4-byte PrimaryUser. In that
' layout TagClOrdId, SMPID and ATSRegulatoryID are absent.
Imports System.Xml

Public Class MsgOrderPull2
    Inherits Message

    ''' <summary>
    ''' Version this class builds with; the byte constructor passes it to the base together with the
    ''' version of the incoming data.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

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
    Public UserSvr As String
    Public PrimaryUser As PrimaryUserType
    Public RoutingUserID As String
    Public RoutingUserName As String
    Public AppType As ApplicationType
    Public ATSRegulatoryID As String


    ''' <summary>
    ''' Holds every order added, including those with Send False; InitMessageData creates it,
    ''' ParseMessageBytes replaces it, and Add, Item, Count, Remove, Clear and GetEnumerator all
    ''' work on it.
    ''' </summary>
    Private moOrders As List(Of Order)

    Public Sub New()
        ' Builds an empty outgoing pull message at the current version.
        MyBase.New(MessageType.OrderPull2, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        ' Builds a message from received bytes, passing the incoming version, the current version
        ' and the data to the base constructor.
        MyBase.New(MessageType.OrderPull2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Gives every string field a non-null empty value and creates an empty order list; Time,
    ''' PrimaryUser and AppType keep their type defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        ExchangeID = ""
        MarketID = ""
        ExchangeLoginID = ""
        ExecutingLoginID = ""
        ExchangeLocation = ""
        UserID = ""
        UserName = ""
        UserAddress = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        UserSvr = ""
        RoutingUserID = ""
        RoutingUserName = ""
        UserRoles = ""

        moOrders = New List(Of Order)
        ATSRegulatoryID = ""

    End Sub

    ''' <summary>
    ''' Order's constructor is Friend, so code outside this assembly gets new orders only through
    ''' Add; the order is already in the list and has Send True when the caller receives it.
    ''' </summary>
    Public Function Add() As Order
        Dim oNew As New Order
        moOrders.Add(oNew)
        Return oNew
    End Function

    ''' <summary>
    ''' Default property, so callers can write msg(i); an index outside 0 to Count - 1 throws
    ''' ArgumentOutOfRangeException from the list.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Order
        Get
            Return moOrders(index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moOrders.Count
        End Get
    End Property

    ''' <summary>
    ''' A public GetEnumerator lets For Each loop directly over the message's orders.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moOrders.GetEnumerator
    End Function

    ''' <summary>
    ''' Later orders shift down one index, so a caller removing several by index should go from the
    ''' highest index down.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        moOrders.RemoveAt(index)
    End Sub

    Public Sub Clear()
        moOrders.Clear()
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream()
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)
        Dim i As Integer
        Dim oOrder As Order

        ' Only orders with Send True are counted, so the prefix written below matches the records
        ' actually written; for example, 3 orders with one set to False write a count of 2 and two
        ' records.
        Dim iCount As Integer = 0
        For Each oOrder In moOrders
            If oOrder.Send Then iCount += 1
        Next


        ' Fields are positional with no tags, so this order must stay identical to the reads in
        ' ParseMessageBytes; inserting a field shifts every later read.
        WriteShortString(oWriter, AccountID)
        WriteShortString(oWriter, ExchangeID)
        WriteShortString(oWriter, MarketID)
        WriteShortString(oWriter, ExchangeLoginID)
        WriteShortString(oWriter, UserID)
        WriteShortString(oWriter, UserName)
        WriteShortString(oWriter, UserAddress)
        ' Time travels as an 8-byte tick count; the reader rebuilds it with New DateTime(ticks),
        ' so its Kind comes back as Unspecified.
        oWriter.Write(Time.Ticks)
        WriteShortString(oWriter, ExecutingLoginID)
        WriteShortString(oWriter, SessionID)
        WriteShortString(oWriter, AppID)
        WriteShortString(oWriter, AppName)
        WriteShortString(oWriter, UserSvr)
        ' PrimaryUser takes one byte here; MsgOrderRevision writes the same field as a 4-byte
        ' integer.
        WriteInt(oWriter, CInt(PrimaryUser), IntSize.Byte)
        WriteShortString(oWriter, RoutingUserID)
        WriteShortString(oWriter, RoutingUserName)
        WriteShortString(oWriter, ExchangeLocation)
        WriteShortString(oWriter, UserRoles)
        WriteInt(oWriter, CInt(AppType), IntSize.Byte)

        ' The order count is a 4-byte Int32.
        oWriter.Write(iCount)
        For i = 0 To moOrders.Count - 1
            oOrder = moOrders(i)
            If oOrder.Send Then oOrder.BuildMessageBytes(oWriter)
        Next

        ' ATSRegulatoryID comes after the order records, so a reader reaches it only after
        ' consuming every order exactly.
        WriteShortString(oWriter, ATSRegulatoryID)

        Return oMemStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        Dim iCount As Integer

        ' Reads the binary field order of BuildMessageBytes; every order read has Send True.
        AccountID = ReadShortString(oReader)
        ExchangeID = ReadShortString(oReader)
        MarketID = ReadShortString(oReader)
        ExchangeLoginID = ReadShortString(oReader)
        UserID = ReadShortString(oReader)
        UserName = ReadShortString(oReader)
        UserAddress = ReadShortString(oReader)
        Time = New DateTime(oReader.ReadInt64)
        ExecutingLoginID = ReadShortString(oReader)
        SessionID = ReadShortString(oReader)
        AppID = ReadShortString(oReader)
        AppName = ReadShortString(oReader)
        UserSvr = ReadShortString(oReader)
        PrimaryUser = CType(ReadInt(oReader, IntSize.Byte), PrimaryUserType)
        RoutingUserID = ReadShortString(oReader)
        RoutingUserName = ReadShortString(oReader)
        ExchangeLocation = ReadShortString(oReader)
        UserRoles = ReadShortString(oReader)
        AppType = CType(ReadInt(oReader, IntSize.Byte), ApplicationType)

        ' Replaces the list, so any orders held before parsing are dropped rather than merged.
        moOrders = New List(Of Order)
        iCount = oReader.ReadInt32
        ' A count of 0 reads no records and goes straight on to ATSRegulatoryID.
        For i As Integer = 0 To iCount - 1
            Dim oOrder As New Order
            oOrder.ParseMessageBytes(oReader)
            moOrders.Add(oOrder)
        Next

        ATSRegulatoryID = ReadShortString(oReader)
    End Sub

    ''' <summary>
    ''' Unlike the binary form, the XML includes every order whatever its Send flag, and the Count
    ''' attribute is the full list size: 3 orders with one unsent give Count 3 here but 2 in the
    ''' bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oMainNode As XmlNode, oOrder As Order

        ' The root element is named after this message's MessageType value.
        oMainNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMainNode)
        XMLUtil.SaveAttribute(oMainNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oMainNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oMainNode, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(oMainNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oMainNode, "UserName", UserName)
        XMLUtil.SaveAttribute(oMainNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(oMainNode, "MarketID", MarketID)
        ' Time uses DateTime.ToString, so its text follows the current culture rather than a fixed
        ' format.
        XMLUtil.SaveAttribute(oMainNode, "Time", Time.ToString)
        XMLUtil.SaveAttribute(oMainNode, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(oMainNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(oMainNode, "AppID", AppID)
        XMLUtil.SaveAttribute(oMainNode, "AppName", AppName)
        XMLUtil.SaveAttribute(oMainNode, "UserSvr", UserSvr)
        XMLUtil.SaveAttribute(oMainNode, "PrimaryUser", PrimaryUser.ToString)
        XMLUtil.SaveAttribute(oMainNode, "RoutingUserID", RoutingUserID)
        XMLUtil.SaveAttribute(oMainNode, "RoutingUserName", RoutingUserName)
        XMLUtil.SaveAttribute(oMainNode, "ExchangeLocation", ExchangeLocation)
        XMLUtil.SaveAttribute(oMainNode, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(oMainNode, "AppType", AppType.ToString)
        XMLUtil.SaveAttribute(oMainNode, "ATSRegulatoryID", ATSRegulatoryID)

        XMLUtil.SaveAttribute(oMainNode, "Count", moOrders.Count.ToString)

        For Each oOrder In moOrders
            oOrder.BuildMessageXML(oMainNode)
        Next

        ' Returns only the root element's markup, with no XML declaration.
        Return oMainNode.OuterXml
    End Function


    ''' <summary>
    ''' One order in a pull; Send decides whether the record goes into the binary form, and the XML
    ''' form shows it as an attribute.
    ''' </summary>
    Public Class Order

        Public UniqueID As String
        Public ExchangeOrderID As String
        Public Tag As String
        Public FirstExchangeTag As Long
        Public LastExchangeTag As Long
        Public TagClOrdId As String
        ''' <summary>
        ''' Not written to the bytes; parsed orders get True from the constructor, so a parsed
        ''' message re-serializes all its orders.
        ''' </summary>
        Public Send As Boolean

        Friend Sub New()
            UniqueID = ""
            ExchangeOrderID = ""
            Tag = ""
            FirstExchangeTag = 0
            LastExchangeTag = 0
            TagClOrdId = ""

            Send = True
        End Sub

        ''' <summary>
        ''' Writes this order's fields in the order its ParseMessageBytes reads them; the two
        ''' exchange tags are 8-byte Int64 values.
        ''' </summary>
        Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)

            WriteShortString(poWriter, UniqueID)
            WriteShortString(poWriter, ExchangeOrderID)
            WriteShortString(poWriter, Tag)
            poWriter.Write(FirstExchangeTag)
            poWriter.Write(LastExchangeTag)
            WriteShortString(poWriter, TagClOrdId)

        End Sub

        Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)

            ' UniqueID is upper-cased on read, so "ab12" sent comes back as "AB12"; the other
            ' strings keep their case.
            UniqueID = UCase(ReadShortString(poReader))
            ExchangeOrderID = ReadShortString(poReader)
            Tag = ReadShortString(poReader)
            FirstExchangeTag = poReader.ReadInt64
            LastExchangeTag = poReader.ReadInt64
            TagClOrdId = ReadShortString(poReader)

        End Sub

        ''' <summary>
        ''' Creates the Order element through the parent's OwnerDocument, which must be set, and
        ''' appends it under the message root.
        ''' </summary>
        Public Sub BuildMessageXML(ByVal poNode As XmlNode)
            Dim oMainNode As XmlNode

            oMainNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Order", "")
            poNode.AppendChild(oMainNode)

            XMLUtil.SaveAttribute(oMainNode, "UniqueID", UniqueID)
            XMLUtil.SaveAttribute(oMainNode, "ExchangeOrderID", ExchangeOrderID)
            XMLUtil.SaveAttribute(oMainNode, "Tag", Tag)
            XMLUtil.SaveAttribute(oMainNode, "Send", Send.ToString)
            XMLUtil.SaveAttribute(oMainNode, "FirstExchangeTag", FirstExchangeTag.ToString)
            XMLUtil.SaveAttribute(oMainNode, "LastExchangeTag", LastExchangeTag.ToString)
            XMLUtil.SaveAttribute(oMainNode, "TagClOrdId", TagClOrdId)

        End Sub
    End Class


End Class

''' <summary>
''' Compilers warn on any use of this class because of the Obsolete attribute.
''' </summary>
<Obsolete("This class not needed when 4.0.10 is minimum version.")> _
Public Class MsgOrderRevision
    Inherits Message

    Private Const mciMessageVersion As Int16 = 6

    ''' <summary>
    ''' The wrapped message that supplies every value written and receives every value parsed;
    ''' BuildMessageBytes and BuildMessageXML expect it to be assigned.
    ''' </summary>
    Public Revision As MsgOrderRevision2

    Public Sub New()
        MyBase.New(MessageType.OrderRevision, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.OrderRevision, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Stores a reference to poRevision, not a copy, so changes made to it after construction
    ''' appear in the bytes later built.
    ''' </summary>
    Public Sub New(ByVal poRevision As MsgOrderRevision2)
        MyBase.New(MessageType.OrderRevision, MessageCategory.Order, mciMessageVersion)
        Revision = poRevision
    End Sub

    ''' <summary>
    ''' Does nothing, so Revision stays Nothing until the third constructor or ParseMessageBytes
    ''' assigns it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub


    ''' <summary>
    ''' Uses BinaryWriter.Write(String), which prefixes each string with its byte length in a 7-bit
    ''' encoded form; ParseMessageBytes matches this with ReadString rather than ReadShortString.
    ''' Each string passes through IfNull with an empty default.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream()
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)
        Dim i As Integer
        Dim oOrder As MsgOrderRevision2.Order

        ' Counts only orders with Send True, matching the records written below; For Each works
        ' through Revision's public GetEnumerator.
        Dim iCount As Integer = 0
        For Each oOrder In Revision
            If oOrder.Send Then iCount += 1
        Next


        oWriter.Write(IfNull(Revision.AccountID, ""))
        oWriter.Write(IfNull(Revision.ExchangeID, ""))
        oWriter.Write(IfNull(Revision.MarketID, ""))
        oWriter.Write(IfNull(Revision.ExchangeLoginID, ""))
        oWriter.Write(IfNull(Revision.UserID, ""))
        oWriter.Write(IfNull(Revision.UserName, ""))
        oWriter.Write(IfNull(Revision.UserAddress, ""))
        oWriter.Write(Revision.Time.Ticks)
        oWriter.Write(IfNull(Revision.ExecutingLoginID, ""))
        oWriter.Write(IfNull(Revision.SessionID, ""))
        oWriter.Write(IfNull(Revision.AppID, ""))
        ' A fixed one-byte False sits between AppID and AppName; ParseMessageBytes reads and
        ' discards it, and both sides must keep it for later fields to line up.
        oWriter.Write(False)
        oWriter.Write(IfNull(Revision.AppName, ""))
        oWriter.Write(IfNull(Revision.UserSvr, ""))

        oWriter.Write(iCount)
        For i = 0 To Revision.Count - 1
            oOrder = Revision(i)
            If oOrder.Send Then

                ' Per-order layout: IDs, volume and price ticks, revision type, tag, trailing
                ' settings, activation value, the two Int64 exchange tags, working volume and max
                ' show. TagClOrdId is not part of it, so parsed orders keep the constructor's
                ' empty default.
                oWriter.Write(IfNull(oOrder.UniqueID, ""))
                oWriter.Write(IfNull(oOrder.ExchangeOrderID, ""))
                oWriter.Write(oOrder.Volume)
                oWriter.Write(oOrder.LimitTicks)
                oWriter.Write(oOrder.StopTicks)
                oWriter.Write(oOrder.RevisionType)
                oWriter.Write(IfNull(oOrder.Tag, ""))
                oWriter.Write(oOrder.TrailTicks)
                oWriter.Write(oOrder.TrailRevisionInterval)
                oWriter.Write(oOrder.TrailRevisionChange)
                oWriter.Write(IfNull(oOrder.ActivationValue, ""))
                oWriter.Write(oOrder.FirstExchangeTag)
                oWriter.Write(oOrder.LastExchangeTag)
                oWriter.Write(oOrder.WorkingVolume)
                oWriter.Write(oOrder.MaxShow)

            End If
        Next
        ' In this layout PrimaryUser follows the orders as a 4-byte Int32, read back with
        ' ReadInt32; MsgOrderRevision2 writes it as a single byte in its header.
        oWriter.Write(CInt(Revision.PrimaryUser))
        oWriter.Write(IfNull(Revision.RoutingUserID, ""))
        oWriter.Write(IfNull(Revision.RoutingUserName, ""))
        oWriter.Write(IfNull(Revision.ExchangeLocation, ""))
        oWriter.Write(IfNull(Revision.UserRoles, ""))
        ' AppType and AutoPull end this layout at one byte each; SMPID and ATSRegulatoryID are not
        ' written.
        WriteInt(oWriter, CInt(Revision.AppType), IntSize.Byte)
        WriteInt(oWriter, CInt(Revision.AutoPull), IntSize.Byte)


        Return oMemStream.ToArray
    End Function

    ''' <summary>
    ''' Reads this layout into a new wrapped MsgOrderRevision2.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        Dim iCount As Integer
        Dim oOrder As MsgOrderRevision2.Order

        ' Always builds a fresh MsgOrderRevision2, so any previously wrapped revision is not
        ' modified; orders are created through Revision.Add and so have Send True.
        Revision = New MsgOrderRevision2
        Revision.AccountID = oReader.ReadString
        Revision.ExchangeID = oReader.ReadString
        Revision.MarketID = oReader.ReadString
        Revision.ExchangeLoginID = oReader.ReadString
        Revision.UserID = oReader.ReadString
        Revision.UserName = oReader.ReadString
        Revision.UserAddress = oReader.ReadString
        Revision.Time = New DateTime(oReader.ReadInt64)
        Revision.ExecutingLoginID = oReader.ReadString
        Revision.SessionID = oReader.ReadString
        Revision.AppID = oReader.ReadString
        ' Consumes the one-byte False written between AppID and AppName; the value is not kept.
        oReader.ReadBoolean()
        Revision.AppName = oReader.ReadString
        Revision.UserSvr = oReader.ReadString

        iCount = oReader.ReadInt32
        For i As Integer = 0 To iCount - 1
            oOrder = Revision.Add()
            oOrder.UniqueID = oReader.ReadString
            oOrder.ExchangeOrderID = oReader.ReadString
            oOrder.Volume = oReader.ReadInt32
            oOrder.LimitTicks = oReader.ReadInt32
            oOrder.StopTicks = oReader.ReadInt32
            oOrder.RevisionType = oReader.ReadInt32
            oOrder.Tag = oReader.ReadString
            oOrder.TrailTicks = oReader.ReadInt32
            oOrder.TrailRevisionInterval = oReader.ReadInt32
            oOrder.TrailRevisionChange = oReader.ReadInt32
            oOrder.ActivationValue = oReader.ReadString
            oOrder.FirstExchangeTag = oReader.ReadInt64
            oOrder.LastExchangeTag = oReader.ReadInt64
            oOrder.WorkingVolume = oReader.ReadInt32
            oOrder.MaxShow = oReader.ReadInt32
        Next
        Revision.PrimaryUser = CType(oReader.ReadInt32, PrimaryUserType)
        Revision.RoutingUserID = oReader.ReadString
        Revision.RoutingUserName = oReader.ReadString
        Revision.ExchangeLocation = oReader.ReadString
        Revision.UserRoles = oReader.ReadString
        Revision.AppType = CType(ReadInt(oReader, IntSize.Byte), ApplicationType)
        Revision.AutoPull = CType(ReadInt(oReader, IntSize.Byte), AutoPullType)
    End Sub

    ''' <summary>
    ''' The XML form is whatever the wrapped revision's ToXML returns; this class adds nothing of
    ''' its own.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Return Revision.ToXML()

    End Function


End Class

Public Class MsgOrderRevision2
    Inherits Message

    ''' <summary>
    ''' Version this class builds with; the byte constructor passes it along with the incoming
    ''' version.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 3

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
    Public UserSvr As String
    Public PrimaryUser As PrimaryUserType
    Public RoutingUserID As String
    Public RoutingUserName As String
    Public AppType As ApplicationType
    ''' <summary>
    ''' Written as one byte directly after AppType in the header.
    ''' </summary>
    Public AutoPull As AutoPullType
    ''' <summary>
    ''' Written after the order records, followed by ATSRegulatoryID.
    ''' </summary>
    Public SMPID As String
    Public ATSRegulatoryID As String

    ''' <summary>
    ''' Holds every order, including those with Send False; the collection members below wrap it.
    ''' </summary>
    Private moOrders As List(Of Order)

    Public Sub New()
        MyBase.New(MessageType.OrderRevision2, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.OrderRevision2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Gives every string field, including SMPID, a non-null empty value and creates the order
    ''' list; Time and the enum fields keep their defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        ExchangeID = ""
        MarketID = ""
        ExchangeLoginID = ""
        ExecutingLoginID = ""
        ExchangeLocation = ""
        UserID = ""
        UserName = ""
        UserAddress = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        UserSvr = ""
        RoutingUserID = ""
        RoutingUserName = ""
        UserRoles = ""
        SMPID = ""

        moOrders = New List(Of Order)
        ATSRegulatoryID = ""

    End Sub

    ''' <summary>
    ''' Order's constructor is Friend, so outside code gets new revision orders only through Add;
    ''' each starts with Send True and all numeric fields 0.
    ''' </summary>
    Public Function Add() As Order
        Dim oNew As New Order
        moOrders.Add(oNew)
        Return oNew
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As Order
        Get
            Return moOrders(index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moOrders.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moOrders.GetEnumerator
    End Function

    ''' <summary>
    ''' Later orders shift down one index.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        moOrders.RemoveAt(index)
    End Sub

    Public Sub Clear()
        moOrders.Clear()
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)
        Dim i As Integer
        Dim oOrder As Order

        ' Only orders with Send True are counted and written; 4 orders with two unsent write a
        ' count of 2 and two records.
        Dim iCount As Integer = 0
        For Each oOrder In moOrders
            If oOrder.Send Then iCount += 1
        Next


        ' Same positional header as MsgOrderPull2 plus an AutoPull byte after AppType;
        ' ParseMessageBytes must read exactly this sequence.
        WriteShortString(oWriter, AccountID)
        WriteShortString(oWriter, ExchangeID)
        WriteShortString(oWriter, MarketID)
        WriteShortString(oWriter, ExchangeLoginID)
        WriteShortString(oWriter, UserID)
        WriteShortString(oWriter, UserName)
        WriteShortString(oWriter, UserAddress)
        oWriter.Write(Time.Ticks)
        WriteShortString(oWriter, ExecutingLoginID)
        WriteShortString(oWriter, SessionID)
        WriteShortString(oWriter, AppID)
        WriteShortString(oWriter, AppName)
        WriteShortString(oWriter, UserSvr)
        WriteInt(oWriter, CInt(PrimaryUser), IntSize.Byte)
        WriteShortString(oWriter, RoutingUserID)
        WriteShortString(oWriter, RoutingUserName)
        WriteShortString(oWriter, ExchangeLocation)
        WriteShortString(oWriter, UserRoles)
        WriteInt(oWriter, CInt(AppType), IntSize.Byte)
        WriteInt(oWriter, CInt(AutoPull), IntSize.Byte)

        oWriter.Write(iCount)
        For i = 0 To moOrders.Count - 1
            oOrder = moOrders(i)
            If oOrder.Send Then oOrder.BuildMessageBytes(oWriter)
        Next

        ' Both trailing strings follow the last order record and are read in this order.
        WriteShortString(oWriter, SMPID)
        WriteShortString(oWriter, ATSRegulatoryID)

        Return oMemStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        Dim iCount As Integer

        ' Reads the binary field order of BuildMessageBytes; every order read has Send True.
        AccountID = ReadShortString(oReader)
        ExchangeID = ReadShortString(oReader)
        MarketID = ReadShortString(oReader)
        ExchangeLoginID = ReadShortString(oReader)
        UserID = ReadShortString(oReader)
        UserName = ReadShortString(oReader)
        UserAddress = ReadShortString(oReader)
        Time = New DateTime(oReader.ReadInt64)
        ExecutingLoginID = ReadShortString(oReader)
        SessionID = ReadShortString(oReader)
        AppID = ReadShortString(oReader)
        AppName = ReadShortString(oReader)
        UserSvr = ReadShortString(oReader)
        PrimaryUser = CType(ReadInt(oReader, IntSize.Byte), PrimaryUserType)
        RoutingUserID = ReadShortString(oReader)
        RoutingUserName = ReadShortString(oReader)
        ExchangeLocation = ReadShortString(oReader)
        UserRoles = ReadShortString(oReader)
        AppType = CType(ReadInt(oReader, IntSize.Byte), ApplicationType)
        AutoPull = CType(ReadInt(oReader, IntSize.Byte), AutoPullType)

        ' Replaces the list, dropping any orders held before parsing; a count of 0 leaves it
        ' empty.
        moOrders = New List(Of Order)
        iCount = oReader.ReadInt32
        For i As Integer = 0 To iCount - 1
            Dim oOrder As New Order
            oOrder.ParseMessageBytes(oReader)
            moOrders.Add(oOrder)
        Next

        SMPID = ReadShortString(oReader)
        ATSRegulatoryID = ReadShortString(oReader)
    End Sub

    ''' <summary>
    ''' Like MsgOrderPull2's XML, lists every order whatever its Send flag, and Count is the full
    ''' list size rather than the binary count.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oMainNode As XmlNode, oOrder As Order

        oMainNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMainNode)
        XMLUtil.SaveAttribute(oMainNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oMainNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oMainNode, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(oMainNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oMainNode, "UserName", UserName)
        XMLUtil.SaveAttribute(oMainNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(oMainNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oMainNode, "Time", Time.ToString)
        XMLUtil.SaveAttribute(oMainNode, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(oMainNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(oMainNode, "AppID", AppID)
        XMLUtil.SaveAttribute(oMainNode, "AppName", AppName)
        XMLUtil.SaveAttribute(oMainNode, "UserSvr", UserSvr)
        XMLUtil.SaveAttribute(oMainNode, "PrimaryUser", PrimaryUser.ToString)
        XMLUtil.SaveAttribute(oMainNode, "RoutingUserID", RoutingUserID)
        XMLUtil.SaveAttribute(oMainNode, "RoutingUserName", RoutingUserName)
        XMLUtil.SaveAttribute(oMainNode, "ExchangeLocation", ExchangeLocation)
        XMLUtil.SaveAttribute(oMainNode, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(oMainNode, "AppType", AppType.ToString)
        XMLUtil.SaveAttribute(oMainNode, "AutoPull", AutoPull.ToString)
        XMLUtil.SaveAttribute(oMainNode, "SMPID", SMPID)
        XMLUtil.SaveAttribute(oMainNode, "ATSRegulatoryID", ATSRegulatoryID)


        XMLUtil.SaveAttribute(oMainNode, "Count", moOrders.Count.ToString)

        For Each oOrder In moOrders
            oOrder.BuildMessageXML(oMainNode)
        Next

        Return oMainNode.OuterXml
    End Function


    ''' <summary>
    ''' One revised order; the integer fields travel as 4-byte Int32 and the exchange tags as 8-byte
    ''' Int64.
    ''' </summary>
    Public Class Order
        Public UniqueID As String
        Public ExchangeOrderID As String
        Public Volume As Integer
        Public WorkingVolume As Integer
        Public LimitTicks As Integer
        Public StopTicks As Integer
        Public RevisionType As Integer
        Public MaxShow As Integer
        Public Tag As String
        Public TrailTicks As Integer
        Public TrailRevisionInterval As Integer
        Public TrailRevisionChange As Integer
        Public ActivationValue As String
        Public FirstExchangeTag As Long
        Public LastExchangeTag As Long
        Public TagClOrdId As String
        Public Send As Boolean

        ''' <summary>
        ''' Volume, WorkingVolume, LimitTicks, StopTicks, RevisionType, MaxShow and the trail
        ''' interval and change are left at their Integer default of 0.
        ''' </summary>
        Friend Sub New()
            UniqueID = ""
            ExchangeOrderID = ""
            Tag = ""
            TrailTicks = 0
            ActivationValue = ""
            FirstExchangeTag = 0
            LastExchangeTag = 0
            TagClOrdId = ""

            Send = True
        End Sub

        ''' <summary>
        ''' WorkingVolume and MaxShow are written after the exchange tags, not in declaration order,
        ''' and TagClOrdId comes last; ParseMessageBytes reads this same order. Send is not written.
        ''' </summary>
        Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)

            WriteShortString(poWriter, UniqueID)
            WriteShortString(poWriter, ExchangeOrderID)
            poWriter.Write(Volume)
            poWriter.Write(LimitTicks)
            poWriter.Write(StopTicks)
            poWriter.Write(RevisionType)
            WriteShortString(poWriter, Tag)
            poWriter.Write(TrailTicks)
            poWriter.Write(TrailRevisionInterval)
            poWriter.Write(TrailRevisionChange)
            WriteShortString(poWriter, ActivationValue)
            poWriter.Write(FirstExchangeTag)
            poWriter.Write(LastExchangeTag)
            poWriter.Write(WorkingVolume)
            poWriter.Write(MaxShow)
            WriteShortString(poWriter, TagClOrdId)

        End Sub

        Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)

            ' UniqueID is upper-cased on read, as in MsgOrderPull2.Order, so IDs compared after
            ' parsing are uppercase.
            UniqueID = UCase(ReadShortString(poReader))
            ExchangeOrderID = ReadShortString(poReader)
            Volume = poReader.ReadInt32
            LimitTicks = poReader.ReadInt32
            StopTicks = poReader.ReadInt32
            RevisionType = poReader.ReadInt32
            Tag = ReadShortString(poReader)
            TrailTicks = poReader.ReadInt32
            TrailRevisionInterval = poReader.ReadInt32
            TrailRevisionChange = poReader.ReadInt32
            ActivationValue = ReadShortString(poReader)
            FirstExchangeTag = poReader.ReadInt64
            LastExchangeTag = poReader.ReadInt64
            WorkingVolume = poReader.ReadInt32
            MaxShow = poReader.ReadInt32
            TagClOrdId = ReadShortString(poReader)

        End Sub

        ''' <summary>
        ''' Attribute order here differs from the binary field order; the XML carries Send, which
        ''' the bytes do not.
        ''' </summary>
        Public Sub BuildMessageXML(ByVal poNode As XmlNode)
            Dim oMainNode As XmlNode

            oMainNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Order", "")
            poNode.AppendChild(oMainNode)

            XMLUtil.SaveAttribute(oMainNode, "UniqueID", UniqueID)
            XMLUtil.SaveAttribute(oMainNode, "ExchangeOrderID", ExchangeOrderID)
            XMLUtil.SaveAttribute(oMainNode, "Volume", Volume.ToString)
            XMLUtil.SaveAttribute(oMainNode, "LimitTicks", LimitTicks.ToString)
            XMLUtil.SaveAttribute(oMainNode, "StopTicks", StopTicks.ToString)
            XMLUtil.SaveAttribute(oMainNode, "RevisionType", RevisionType.ToString)
            XMLUtil.SaveAttribute(oMainNode, "Tag", Tag)
            XMLUtil.SaveAttribute(oMainNode, "TrailTicks", TrailTicks.ToString)
            XMLUtil.SaveAttribute(oMainNode, "TrailRevisionInterval", TrailRevisionInterval.ToString)
            XMLUtil.SaveAttribute(oMainNode, "TrailRevisionChange", TrailRevisionChange.ToString)
            XMLUtil.SaveAttribute(oMainNode, "Send", Send.ToString)
            XMLUtil.SaveAttribute(oMainNode, "ActivationValue", ActivationValue)
            XMLUtil.SaveAttribute(oMainNode, "MaxShow", MaxShow.ToString)
            XMLUtil.SaveAttribute(oMainNode, "FirstExchangeTag", FirstExchangeTag.ToString)
            XMLUtil.SaveAttribute(oMainNode, "LastExchangeTag", LastExchangeTag.ToString)
            XMLUtil.SaveAttribute(oMainNode, "WorkingVolume", WorkingVolume.ToString)
            XMLUtil.SaveAttribute(oMainNode, "TagClOrdId", TagClOrdId)


        End Sub
    End Class


End Class
