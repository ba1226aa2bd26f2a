' Carries one order-tag record as public fields (account, exchange, market, user, session,
' application, roles, server, unique ID, tag text and a timestamp) and turns it into a binary
' payload and back, plus a one-way XML view. BuildMessageBytes and ParseMessageBytes must walk the
' fields in exactly the same order with matching write and read calls, because nothing in the
' payload marks where one field ends. BuildMessageXML renders the same values as attributes, and
' its attribute order is independent of the binary layout.
Imports System.IO
Imports System.Xml

Public Class MsgOrderTag
    Inherits Message

#Region " Class members "

    ''' <summary>
    ''' Version stamped on new instances; the parsing constructor hands it to the base together with
    ''' the version it received.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public AccountID As String
    Public ExchangeID As String
    Public MarketID As String
    Public UserID As String
    Public UserName As String
    Public UserAddress As String
    Public SessionID As String
    Public AppID As String
    Public AppName As String
    Public UserRoles As String
    Public UserSvr As String
    Public UniqueID As String
    Public Tag As String
    Public Time As DateTime

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.OrderTag, MessageCategory.Order, MsgOrderTag.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderTag, MessageCategory.Order, piMessageVersion, MsgOrderTag.mciMessageVersion, pbData, True)
    End Sub

#End Region

    ''' <summary>
    ''' Resets every string field to empty so the writers never meet Nothing; Time is not assigned
    ''' here and keeps its current value, DateTime.MinValue on a fresh instance.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        ExchangeID = ""
        MarketID = ""
        UserID = ""
        UserName = ""
        UserAddress = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        UserRoles = ""
        UserSvr = ""
        UniqueID = ""
        Tag = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msData As New MemoryStream
        Dim mbw As New BinaryWriter(msData, System.Text.Encoding.UTF8)

        WriteShortString(mbw, AccountID)
        WriteShortString(mbw, ExchangeID)
        WriteShortString(mbw, MarketID)
        WriteShortString(mbw, UserID)
        WriteShortString(mbw, UserName)
        WriteShortString(mbw, UserAddress)
        WriteShortString(mbw, SessionID)
        WriteShortString(mbw, AppID)
        WriteShortString(mbw, AppName)
        ' UserRoles alone goes through BinaryWriter.Write(String), which writes a 7-bit-encoded
        ' byte length before the UTF-8 bytes, instead of WriteShortString, so ParseMessageBytes
        ' must read it with ReadString at the same position.
        mbw.Write(UserRoles)
        WriteShortString(mbw, UserSvr)
        WriteShortString(mbw, UniqueID)
        WriteShortString(mbw, Tag)
        ' The timestamp travels as its 64-bit tick count; DateTimeKind is not part of Ticks, so a
        ' parsed Time comes back with Kind Unspecified.
        mbw.Write(Time.Ticks)

        Return msData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim msData As New MemoryStream(pbData)
        Dim mbr As New BinaryReader(msData, System.Text.Encoding.UTF8)

        ' Fields are read in the exact order BuildMessageBytes wrote them; a short buffer makes
        ' BinaryReader throw EndOfStreamException partway, with the fields before that point
        ' already overwritten.
        AccountID = ReadShortString(mbr)
        ExchangeID = ReadShortString(mbr)
        MarketID = ReadShortString(mbr)
        UserID = ReadShortString(mbr)
        UserName = ReadShortString(mbr)
        UserAddress = ReadShortString(mbr)
        SessionID = ReadShortString(mbr)
        AppID = ReadShortString(mbr)
        AppName = ReadShortString(mbr)
        UserRoles = mbr.ReadString
        UserSvr = ReadShortString(mbr)
        UniqueID = ReadShortString(mbr)
        Tag = ReadShortString(mbr)
        Time = New DateTime(mbr.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim mXML As New XmlDocument
        Dim mXMLNode As XmlNode

        mXMLNode = mXML.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        mXML.AppendChild(mXMLNode)
        XMLUtil.SaveAttribute(mXMLNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(mXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(mXMLNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(mXMLNode, "UserID", UserID)
        XMLUtil.SaveAttribute(mXMLNode, "UserName", UserName)
        XMLUtil.SaveAttribute(mXMLNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(mXMLNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(mXMLNode, "AppID", AppID)
        XMLUtil.SaveAttribute(mXMLNode, "AppName", AppName)
        XMLUtil.SaveAttribute(mXMLNode, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(mXMLNode, "UserSvr", UserSvr)
        XMLUtil.SaveAttribute(mXMLNode, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(mXMLNode, "Tag", Tag)
        ' Time.ToString formats with the current culture, so this attribute's text depends on
        ' machine settings, while the other attributes are the raw strings.
        XMLUtil.SaveAttribute(mXMLNode, "Time", Time.ToString)

        Return mXMLNode.OuterXml
    End Function

End Class
