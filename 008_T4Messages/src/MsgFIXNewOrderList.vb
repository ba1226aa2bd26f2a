' Holds a list of new orders as one message and converts it three ways: to tag=value bytes, from
' parsed tags, and to XML. InitMessageData sets every text field to an empty string and gives
' Orders a fresh list. BuildMessageBytes writes the list header and then one block of tags per
' order, with each block led by tag 11. ParseTag reverses this: it starts a new MsgFIXNewOrder
' whenever tag 11 arrives and sends the order tags that follow to that latest entry.
' BuildMessageXML writes the same data as one root element with an Order child for each order.
Imports System
Imports System.Xml
Imports System.Collections.Generic
Imports System.Text

Public Class MsgFIXNewOrderList
  Inherits MsgFIXBase
  Public ListID As String
  Public BidType As String
  Public ListExecInstType As String
  Public ListExecInst As String
  Public ContingencyType As String
  Public ManualOrderIndicator As String
  Public Text As String
  ''' <summary>
  ''' Order entries in wire order. BuildMessageBytes takes the group count from this list, and
  ''' ParseTag appends one entry for each tag 11 it receives.
  ''' </summary>
  Public Orders As List(Of MsgFIXNewOrder)

  Public Sub New()
    MyBase.New(MessageType.FIXNewOrderList, MessageCategory.Order)
  End Sub
  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXNewOrderList, MessageCategory.Order, _
               piMessageVersion, pbData)
  End Sub
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    ListID = ""
    BidType = ""
    ListExecInstType = ""
    ListExecInst = ""
    ContingencyType = ""
    ManualOrderIndicator = ""
    Text = ""
    ' A new empty list lets BuildMessageBytes and ParseTag use Orders without a null check. Any
    ' orders held before are dropped.
    Orders = New List(Of MsgFIXNewOrder)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New StringBuilder
    Dim order As MsgFIXNewOrder

    sb.Append(MyBase.BaseBuildMessage())

    ' Only the T4 layout writes list fields. For any other version the result holds just the base
    ' message text.
    Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
      Case FIXUtil.FixMessageVersion.T4
        AddTag(sb, "66", ListID, False)
        AddTag(sb, "1385", ContingencyType, False)
        AddTag(sb, "394", BidType, True)
        AddTag(sb, "433", ListExecInstType, True)
        AddTag(sb, "69", ListExecInst, True)
        AddTag(sb, "1028", ManualOrderIndicator, True)
        AddTag(sb, "58", Text, True)
        ' The count tag and the order blocks are skipped for an empty list, so zero orders produce
        ' no tag 68 at all.
        If (Orders.Count > 0) Then
          ' The count comes from the list itself. For example, two orders give 68=2 followed by
          ' two blocks, each starting with tag 11.
          AddTag(sb, "68", CStr(Orders.Count), False)
          For Each order In Orders
            ' ClOrdID must lead each block because ParseTag opens a new order on tag 11. If it
            ' were moved later, the tags written before it would attach to the previous order, or
            ' fail for the first order.
            AddTag(sb, "11", order.ClOrdID, False)
            AddTag(sb, "1", order.Account, False)
            AddTag(sb, "54", order.Side, False)
            AddTag(sb, "38", order.OrderQty, False)
            AddTag(sb, "48", order.SecurityID, False)
            AddTag(sb, "55", order.Symbol, False)
            AddTag(sb, "207", order.SecurityExchange, False)
            AddTag(sb, "167", order.SecurityType, True)
            AddTag(sb, "107", order.SecurityDesc, True)
            AddTag(sb, "201", order.PutOrCall, True)
            AddTag(sb, "202", order.StrikePrice, True)
            AddTag(sb, "200", order.MaturityMonthYear, True)
            AddTag(sb, "110", order.MinQty, True)
            AddTag(sb, "210", order.MaxShow, True)
            AddTag(sb, "40", order.OrdType, False)
            AddTag(sb, "44", order.Price, True)
            AddTag(sb, "99", order.StopPx, True)
            AddTag(sb, "59", order.TimeInForce, False)
            AddTag(sb, "21", order.HandlInst, True)
            AddTag(sb, "60", order.TransactTime, True)
            AddTag(sb, "77", order.OpenClose, True)
            AddTag(sb, "204", order.CustomerOrFirm, True)
            AddTag(sb, "10100", order.TrailingDelta, True)
            AddTag(sb, "10101", order.TriggerPrice, True)
            AddTag(sb, "10102", order.ActivationType, True)
            AddTag(sb, "10103", order.ActivationValue, True)
          Next order
        End If
    End Select

    ' Encoding.ASCII replaces any character outside 0-127 with '?', so non-ASCII text in a field
    ' does not survive the conversion to bytes.
    Return Encoding.ASCII.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                                        ByVal psValue As String) As Boolean
    ' Returns True for every tag listed here, including ignored ones, and False for any other tag.
    Select Case piTag
      Case 66
        ListID = psValue
      Case 394
        BidType = psValue
      Case 433
        ListExecInstType = psValue
      Case 69
        ListExecInst = psValue
      Case 1385
        ContingencyType = psValue
      Case 1028
        ManualOrderIndicator = psValue
      Case 58
        Text = psValue
      ' The received group count is not stored. BuildMessageBytes recomputes it from Orders.Count.
      Case 68
        '
        ' do nothing
        '
      Case 11
        ' Tag 11 opens a new order. Every order tag below writes to the last entry in Orders.
        Orders.Add(New MsgFIXNewOrder)
        Orders(Orders.Count - 1).ClOrdID = psValue
      Case 1
        ' Precondition: an order tag that arrives before any tag 11 indexes Orders(-1) and throws
        ' ArgumentOutOfRangeException. A repeated tag within one order overwrites the earlier
        ' value.
        Orders(Orders.Count - 1).Account = psValue
      Case 54
        Orders(Orders.Count - 1).Side = psValue
      Case 38
        Orders(Orders.Count - 1).OrderQty = psValue
      Case 48
        Orders(Orders.Count - 1).SecurityID = psValue
      Case 55
        Orders(Orders.Count - 1).Symbol = psValue
      Case 207
        Orders(Orders.Count - 1).SecurityExchange = psValue
      Case 167
        Orders(Orders.Count - 1).SecurityType = psValue
      Case 107
        Orders(Orders.Count - 1).SecurityDesc = psValue
      Case 201
        Orders(Orders.Count - 1).PutOrCall = psValue
      Case 202
        Orders(Orders.Count - 1).StrikePrice = psValue
      Case 200
        Orders(Orders.Count - 1).MaturityMonthYear = psValue
      Case 110
        Orders(Orders.Count - 1).MinQty = psValue
      Case 210
        Orders(Orders.Count - 1).MaxShow = psValue
      Case 40
        Orders(Orders.Count - 1).OrdType = psValue
      Case 44
        Orders(Orders.Count - 1).Price = psValue
      Case 99
        Orders(Orders.Count - 1).StopPx = psValue
      Case 59
        Orders(Orders.Count - 1).TimeInForce = psValue
      Case 21
        Orders(Orders.Count - 1).HandlInst = psValue
      Case 60
        Orders(Orders.Count - 1).TransactTime = psValue
      Case 77
        Orders(Orders.Count - 1).OpenClose = psValue
      Case 204
        Orders(Orders.Count - 1).CustomerOrFirm = psValue
      Case 10100
        Orders(Orders.Count - 1).TrailingDelta = psValue
      Case 10101
        Orders(Orders.Count - 1).TriggerPrice = psValue
      Case 10102
        Orders(Orders.Count - 1).ActivationType = psValue
      Case 10103
        Orders(Orders.Count - 1).ActivationValue = psValue
      Case Else
        Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' Renders the list fields as attributes of one element named after the message type, with one
  ''' child Order element per order holding that order's fields as attributes.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    ' The root element takes its name from MessageType.ToString.
    Dim doc As New XmlDocument
    Dim Node As XmlNode = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")

    doc.AppendChild(Node)
    SaveBaseAttributes(Node)
    XMLUtil.SaveAttribute(Node, "ListID", ListID, False)
    XMLUtil.SaveAttribute(Node, "BidType", BidType, False)
    XMLUtil.SaveAttribute(Node, "ListExecInstType", ListExecInstType, False)
    XMLUtil.SaveAttribute(Node, "ListExecInst", ListExecInst, False)
    XMLUtil.SaveAttribute(Node, "ContingencyType", ContingencyType, False)
    XMLUtil.SaveAttribute(Node, "ManualOrderIndicator", ManualOrderIndicator, False)
    XMLUtil.SaveAttribute(Node, "Text", Text, False)
    For Each order As MsgFIXNewOrder In Orders
      ' Node now points at the new Order element. Appending to DocumentElement rather than to Node
      ' keeps each Order a direct child of the root, instead of nesting it inside the previous
      ' order.
      Node = doc.DocumentElement.AppendChild(doc.CreateNode(XmlNodeType.Element, "Order", ""))
      XMLUtil.SaveAttribute(Node, "ClOrdID", order.ClOrdID, False)
      XMLUtil.SaveAttribute(Node, "Account", order.Account, False)
      XMLUtil.SaveAttribute(Node, "Side", order.Side, False)
      XMLUtil.SaveAttribute(Node, "OrderQty", order.OrderQty, False)
      XMLUtil.SaveAttribute(Node, "SecurityID", order.SecurityID, False)
      XMLUtil.SaveAttribute(Node, "Symbol", order.Symbol, False)
      XMLUtil.SaveAttribute(Node, "SecurityExchange", order.SecurityExchange, False)
      XMLUtil.SaveAttribute(Node, "SecurityType", order.SecurityType, False)
      XMLUtil.SaveAttribute(Node, "SecurityDesc", order.SecurityDesc, False)
      XMLUtil.SaveAttribute(Node, "PutOrCall", order.PutOrCall, False)
      XMLUtil.SaveAttribute(Node, "StrikePrice", order.StrikePrice, False)
      XMLUtil.SaveAttribute(Node, "MaturityMonthYear", order.MaturityMonthYear, False)
      XMLUtil.SaveAttribute(Node, "MinQty", order.MinQty, False)
      XMLUtil.SaveAttribute(Node, "MaxShow", order.MaxShow, False)
      XMLUtil.SaveAttribute(Node, "OrdType", order.OrdType, False)
      XMLUtil.SaveAttribute(Node, "Price", order.Price, False)
      XMLUtil.SaveAttribute(Node, "StopPx", order.StopPx, False)
      XMLUtil.SaveAttribute(Node, "TimeInForce", order.TimeInForce, False)
      XMLUtil.SaveAttribute(Node, "HandlInst", order.HandlInst, False)
      XMLUtil.SaveAttribute(Node, "TransactTime", order.TransactTime, False)
      XMLUtil.SaveAttribute(Node, "OpenClose", order.OpenClose, False)
      XMLUtil.SaveAttribute(Node, "CustomerOrFirm", order.CustomerOrFirm, False)
      XMLUtil.SaveAttribute(Node, "TrailingDelta", order.TrailingDelta, False)
      XMLUtil.SaveAttribute(Node, "TriggerPrice", order.TriggerPrice, False)
      XMLUtil.SaveAttribute(Node, "ActivationType", order.ActivationType, False)
      XMLUtil.SaveAttribute(Node, "ActivationValue", order.ActivationValue, False)
    Next order
    ' Only the root element's markup is returned, with no XML declaration.
    Return doc.DocumentElement.OuterXml
  End Function
End Class
