''' <summary>
''' Reports an order's status for an account through AccountID, UniqueID, MarketID, Status and
''' StatusDetail. BuildMessageBytes writes these in that order, with Status as an Int32, and
''' ParseMessageBytes reads them back the same way. On receipt AccountID and UniqueID are
''' upper-cased, but MarketID is not. Unlike the other account messages here, it is filed under
''' MessageCategory.Order.
''' </summary>
Public Class MsgAccountOrderUpdate
    Inherits Message

    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 1

    '- properties -----------------------------------------
    Public AccountID As String
    Public UniqueID As String
    Public MarketID As String
    Public Status As OrderStatus
    Public StatusDetail As String

    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountOrderUpdate, MessageCategory.Order, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountOrderUpdate, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        UniqueID = ""
        MarketID = ""
        ' Status is not set here, so it keeps OrderStatus's zero value until assigned or parsed.
        StatusDetail = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBW.Write(IfNull(AccountID, ""))
        loBW.Write(IfNull(UniqueID, ""))
        loBW.Write(IfNull(MarketID, ""))
        ' Status travels as its numeric value; an Int32 of 3 converts back to whichever
        ' OrderStatus member has value 3, or to a bare 3 if no member does.
        loBW.Write(Convert.ToInt32(Status))
        loBW.Write(IfNull(StatusDetail, ""))
        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        AccountID = UCase(loBR.ReadString)
        ' UniqueID is upper-cased like AccountID, so a receiver matching orders by ID sees the
        ' upper-case form, whatever case the sender used.
        UniqueID = UCase(loBR.ReadString)
        MarketID = loBR.ReadString
        Status = CType(loBR.ReadInt32, OrderStatus)
        StatusDetail = loBR.ReadString
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "AccountID", AccountID)
        ' The XML lists MarketID before UniqueID, which differs from the binary order; attribute
        ' order has no bearing on the byte layout.
        XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loRoot, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(loRoot, "Status", Status.ToString)
        XMLUtil.SaveAttribute(loRoot, "StatusDetail", StatusDetail)

        Return loRoot.OuterXml
    End Function
End Class
