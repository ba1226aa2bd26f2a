''' <summary>
''' Holds one cancel-reject reply as string fields and converts it between the tag-based byte form
''' and XML. ParseTag fills fields tag by tag and rebuilds the allocation list from repeated 79
''' tags. BuildMessageBytes appends a version-specific set of tags after the base output and encodes
''' it as ASCII. BuildMessageXML writes every field whatever the version. InitMessageData empties
''' every string and creates Allocs, and the other overrides use that list without checking for
''' Nothing.
''' </summary>
Public Class MsgFIXCancelReject
  Inherits MsgFIXBase

  Public Account As String 'RL Account
  Public ClOrdID As String 'FW: ClOrdID=67=1
  ''' <summary>
  ''' Tag 17; only the version 1 branch writes it.
  ''' </summary>
  Public ExecID As String
  Public OrderID As String
  Public OrdStatus As String
  Public OrigClOrdID As String
  Public Text As String
  Public TransactTime As String 'ST: tradeDate=75
  Public CxlRejReason As String
  Public CxlRejResponseTo As String
  Public CorrelationClOrdID As String
  Public ClientId As String
  Public OriginatorUserId As String
  Public ExecBroker As String
  ''' <summary>
  ''' Tag 5555; only the version 7 branch writes it.
  ''' </summary>
  Public ReturnCode As String
  Public RiskID As String 'RL
  Public ManualOrderIndicator As String 'ICE classification
  Public Side As String 'HL
  Public Symbol As String 'HL
  ''' <summary>
  ''' Tag 66; only the version 8 branch writes it.
  ''' </summary>
  Public ListID As String
  ''' <summary>
  ''' Gets one entry per 79 tag parsed; only version 1 writes it, as a 78 count followed by one 79
  ''' per entry.
  ''' </summary>
  Public Allocs As List(Of FIXAlloc)
  ''' <summary>
  ''' Tag 7928; only the version 1 branch writes it.
  ''' </summary>
  Public SelfMatchPreventionID As String
  ''' <summary>
  ''' Tag 9121; only the version 2 branch writes it.
  ''' </summary>
  Public MemoField As String

  ''' <summary>
  ''' Creates an empty reject message of this type and category for the caller to fill and build.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.FIXCancelReject, MessageCategory.Order)
  End Sub

  ''' <summary>
  ''' Hands the received version and raw bytes, with this message's type and category, to the base
  ''' constructor.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.FIXCancelReject, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Clears every string field and replaces Allocs with a new empty list, so its Count is 0 until
  ''' 79 tags are parsed.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    Account = ""
    ClOrdID = ""
    ExecID = ""
    OrderID = ""
    OrdStatus = ""
    OrigClOrdID = ""
    Text = ""
    TransactTime = ""
    CxlRejReason = ""
    CxlRejResponseTo = ""
    CorrelationClOrdID = ""
    ClientId = ""
    OriginatorUserId = ""
    ExecBroker = ""
    ReturnCode = ""
    RiskID = ""
    ManualOrderIndicator = ""
    Side = ""
    Symbol = ""
    ListID = ""
    Allocs = New List(Of FIXAlloc)
    SelfMatchPreventionID = ""
    MemoField = ""
  End Sub

  ''' <summary>
  ''' Each MessageVersion branch lists its own tags in its own order; for example, OrderID leads in
  ''' versions 2, 4, 5 and 6 but comes third in version 7. Versions with no branch produce only the
  ''' base output. The text is ASCII-encoded, so non-ASCII characters become '?'.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sMessage As New System.Text.StringBuilder
    sMessage.Append(BaseBuildMessage())
    Select Case MessageVersion
      Case 2 'FW
        AddTag(sMessage, "37", OrderID, False)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "39", OrdStatus, False)
        AddTag(sMessage, "109", ClientId, False)
        AddTag(sMessage, "9139", OriginatorUserId, False)
        AddTag(sMessage, "434", CxlRejResponseTo, False)
        AddTag(sMessage, "102", CxlRejReason, False)
        AddTag(sMessage, "58", Text)
        AddTag(sMessage, "9121", MemoField)
      Case 1 'OM
        AddTag(sMessage, "1", Account, False)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "17", ExecID, False)
        AddTag(sMessage, "37", OrderID, False)
        AddTag(sMessage, "39", OrdStatus, False)
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "58", Text, False)
        AddTag(sMessage, "60", TransactTime, False)
        AddTag(sMessage, "102", CxlRejReason, False)
        AddTag(sMessage, "434", CxlRejResponseTo, False)
        AddTag(sMessage, "9717", CorrelationClOrdID, False)
        AddTag(sMessage, "1028", ManualOrderIndicator, False)
        ' The group is skipped when the list is empty. With two allocations, the output is tag 78
        ' with value "2", then two 79 tags holding the accounts in list order.
        If Allocs.Count > 0 Then
          AddTag(sMessage, "78", CStr(Allocs.Count), False)
          Dim alloc As FIXAlloc
          For Each alloc In Allocs
            AddTag(sMessage, "79", alloc.AllocAccount, False)
          Next
        End If
        AddTag(sMessage, "7928", SelfMatchPreventionID)
      Case 4 'ST
        AddTag(sMessage, "37", OrderID)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "39", OrdStatus, False)
        AddTag(sMessage, "434", CxlRejResponseTo, False)
        AddTag(sMessage, "102", CxlRejReason, False)
        AddTag(sMessage, "58", Text, False)
      Case 6 'FB
        AddTag(sMessage, "37", OrderID, False)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "39", OrdStatus, False)
        AddTag(sMessage, "76", ExecBroker, False)
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "60", TransactTime, False)
        AddTag(sMessage, "102", CxlRejReason, False)
        AddTag(sMessage, "434", CxlRejResponseTo, False)
        AddTag(sMessage, "58", Text, False)
      Case 5 'HL
        AddTag(sMessage, "37", OrderID, False)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "39", OrdStatus, False)
        AddTag(sMessage, "434", CxlRejResponseTo, False)
        AddTag(sMessage, "102", CxlRejReason, False)
        AddTag(sMessage, "58", Text)
        AddTag(sMessage, "55", Symbol, False)
        AddTag(sMessage, "54", Side, False)
      Case 7 'RL
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "41", OrigClOrdID)
        AddTag(sMessage, "37", OrderID, False)
        AddTag(sMessage, "434", CxlRejResponseTo, False)
        AddTag(sMessage, "5555", ReturnCode)
        AddTag(sMessage, "102", CxlRejReason)
        AddTag(sMessage, "58", Text)
        AddTag(sMessage, "5837", RiskID)
        AddTag(sMessage, "39", OrdStatus, False)
      Case 8 'CN
        AddTag(sMessage, "1", Account)
        AddTag(sMessage, "37", OrderID, False)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "41", OrigClOrdID)
        AddTag(sMessage, "66", ListID)
        AddTag(sMessage, "39", OrdStatus, False)
        AddTag(sMessage, "434", CxlRejResponseTo, False)
        AddTag(sMessage, "102", CxlRejReason)
        AddTag(sMessage, "58", Text)
        AddTag(sMessage, "60", TransactTime)
        AddTag(sMessage, "1028", ManualOrderIndicator)
    End Select

    Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString())
  End Function

  ''' <summary>
  ''' Copies one tag value into its field and returns True, or returns False for a tag this message
  ''' does not handle. A repeated scalar tag overwrites the earlier value.
  ''' </summary>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Select Case piTag
      Case 1
        Account = psValue
      Case 11
        ClOrdID = psValue
      Case 17
        ExecID = psValue
      Case 37
        OrderID = psValue
      Case 39
        OrdStatus = psValue
      Case 41
        OrigClOrdID = psValue
      Case 58
        Text = psValue
      Case 60
        TransactTime = psValue
      Case 76
        ExecBroker = psValue
      Case 102
        CxlRejReason = psValue
      Case 434
        CxlRejResponseTo = psValue
      Case 9717
        CorrelationClOrdID = psValue
      Case 109
        ClientId = psValue
      Case 9139
        OriginatorUserId = psValue
      Case 5555
        ReturnCode = psValue
      Case 5837
        RiskID = psValue
      Case 1028
        ManualOrderIndicator = psValue
      Case 54
        Side = psValue
      Case 55
        Symbol = psValue
      Case 66
        ListID = psValue
      ' Accepted with no action, so the count tag is reported as known while the list length is
      ' taken from the 79 tags themselves.
      Case 78
      Case 79
        ' Each 79 appends a new allocation, so three 79 tags give three entries even if a 78 tag
        ' said otherwise.
        Allocs.Add(New FIXAlloc)
        Allocs(Allocs.Count - 1).AllocAccount = psValue
      Case 7928
        SelfMatchPreventionID = psValue
      Case 9121
        MemoField = psValue
      Case Else
        Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' Adds the base attributes, then one attribute per field whatever MessageVersion is, then lets
  ''' each allocation add its own content through AddMessageXML. Only the element's OuterXml is
  ''' returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim message As New Xml.XmlDocument()
    Dim n As Xml.XmlNode = message.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
    message.AppendChild(n)
    SaveBaseAttributes(n)
    XMLUtil.SaveAttribute(n, "Account", Account)
    XMLUtil.SaveAttribute(n, "ClOrdID", ClOrdID)
    XMLUtil.SaveAttribute(n, "ExecID", ExecID)
    XMLUtil.SaveAttribute(n, "ExecBroker", ExecBroker)
    XMLUtil.SaveAttribute(n, "OrderID", OrderID)
    XMLUtil.SaveAttribute(n, "OrdStatus", OrdStatus)
    XMLUtil.SaveAttribute(n, "OrigClOrdID", OrigClOrdID)
    XMLUtil.SaveAttribute(n, "ListID", ListID)
    XMLUtil.SaveAttribute(n, "Text", Text)
    XMLUtil.SaveAttribute(n, "TransactTime", TransactTime)
    XMLUtil.SaveAttribute(n, "CxlRejReason", CxlRejReason)
    XMLUtil.SaveAttribute(n, "CxlRejResponseTo", CxlRejResponseTo)
    XMLUtil.SaveAttribute(n, "CorrelationClOrdID", CorrelationClOrdID)
    XMLUtil.SaveAttribute(n, "ClientId", ClientId)
    XMLUtil.SaveAttribute(n, "OriginatorUserId", OriginatorUserId)
    XMLUtil.SaveAttribute(n, "ReturnCode", ReturnCode)
    XMLUtil.SaveAttribute(n, "RiskID", RiskID)
    XMLUtil.SaveAttribute(n, "ManualOrderIndicator", ManualOrderIndicator)
    XMLUtil.SaveAttribute(n, "Side", Side)
    XMLUtil.SaveAttribute(n, "Symbol", Symbol)
    XMLUtil.SaveAttribute(n, "SelfMatchPreventionID", SelfMatchPreventionID)
    XMLUtil.SaveAttribute(n, "MemoField", MemoField)
    For Each alloc As FIXAlloc In Allocs
      alloc.AddMessageXML(n)
    Next

    Return n.OuterXml
  End Function

End Class
