''' <summary>
''' Holds one order-cancel request as string fields and converts it between a tag-based byte form
''' and XML. ParseTag fills the fields one received tag at a time and rebuilds the leg and party
''' lists from their repeating tags. BuildMessageBytes appends a version-specific subset of fields
''' after the base output. BuildMessageXML writes every field whatever the version. InitMessageData
''' sets every string to empty and creates both lists, which the other three overrides of MsgFIXBase
''' members then use without checking for Nothing.
''' </summary>
Public Class MsgFIXCancel
  Inherits MsgFIXBase

  Public Account As String
  Public ClOrdID As String 'FW: ClOrdID=67=1
  Public OrderID As String
  Public OrderQty As String
  Public OrigClOrdID As String
  Public SecurityID As String
  Public Side As String
  Public Symbol As String
  ''' <summary>
  ''' Read from tag 207; only the version 8 branch writes it.
  ''' </summary>
  Public SecurityExchange As String 'ST: securityExchange=33=MGE
  Public CFICode As String
  ''' <summary>
  ''' Holds the legs in the order their 10004 tags arrive; version 4 writes the count as tag 10010,
  ''' then four tags per leg.
  ''' </summary>
  Public InstrumentLegs As List(Of FIXInstrumentLeg) 'ST: legs=9
  Public Text As String
  Public TransactTime As String
  Public SecurityDesc As String
  Public ClientID As String
  Public SecurityType As String
  ''' <summary>
  ''' Tag 9717; only the version 1 branch writes it.
  ''' </summary>
  Public CorrelationClOrdID As String
  Public OriginatorUserId As String
  ''' <summary>
  ''' Tag 76; only the version 6 branch writes it.
  ''' </summary>
  Public ExecBroker As String 'ST: execBroker=7
  Public SecurityIDSource As String
  Public MaturityMonthYear As String
  Public PutOrCall As String
  Public StrikePrice As String
  Public RiskID As String 'RL
  Public ManualOrderIndicator As String 'ICE classification
  Public CustOrderCapacity As String
  Public MarketSegmentID As String
  Public SimpleSecurityID As String
  Public TargetPartyIDSessionID As String
  ''' <summary>
  ''' Gets one entry per 448 tag parsed; version 5 writes it as a 453 count followed by a 448/452
  ''' pair per party.
  ''' </summary>
  Public Parties As List(Of FIXParty)

  ''' <summary>
  ''' Creates an empty cancel message of this type and category for the caller to fill and build.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.FIXCancel, MessageCategory.Order)
  End Sub

  ''' <summary>
  ''' Hands the received version and raw bytes, together with this message's type and category, to
  ''' the base constructor.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.FIXCancel, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets every field to an empty string and gives both lists new empty instances, so Count, Add
  ''' and For Each on them find a list rather than Nothing.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    Account = ""
    ClOrdID = ""
    OrderID = ""
    OrderQty = ""
    OrigClOrdID = ""
    SecurityID = ""
    Side = ""
    Symbol = ""
    SecurityExchange = ""
    CFICode = ""
    InstrumentLegs = New List(Of FIXInstrumentLeg)
    Text = ""
    TransactTime = ""
    SecurityDesc = ""
    ClientID = ""
    SecurityType = ""
    CorrelationClOrdID = ""
    OriginatorUserId = ""
    ExecBroker = ""
    SecurityIDSource = ""
    MaturityMonthYear = ""
    PutOrCall = ""
    StrikePrice = ""
    Parties = New List(Of FIXParty)
    RiskID = ""
    ManualOrderIndicator = ""
    CustOrderCapacity = ""
    MarketSegmentID = ""
    SimpleSecurityID = ""
    TargetPartyIDSessionID = ""
  End Sub

  ''' <summary>
  ''' Starts from the base output, then adds tags in the order listed by the branch MessageVersion
  ''' selects. Each branch has its own set of fields and its own order. A version with no branch,
  ''' such as 3, yields only the base output.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sMessage As New System.Text.StringBuilder
    sMessage.Append(BaseBuildMessage())
    Select Case MessageVersion
      Case 2 'FW
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "55", Symbol, False)
        AddTag(sMessage, "167", SecurityType)
        AddTag(sMessage, "54", Side, False)
        AddTag(sMessage, "60", TransactTime, False)
        AddTag(sMessage, "109", ClientID, False)
        AddTag(sMessage, "9139", OriginatorUserId, False)
      Case 1 'OM
        AddTag(sMessage, "1", Account)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "37", OrderID, False)
        AddTag(sMessage, "38", OrderQty)
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "48", SecurityID)
        AddTag(sMessage, "54", Side, False)
        AddTag(sMessage, "55", Symbol, False)
        AddTag(sMessage, "58", Text)
        AddTag(sMessage, "60", TransactTime, False)
        AddTag(sMessage, "107", SecurityDesc, False)
        AddTag(sMessage, "109", ClientID)
        AddTag(sMessage, "167", SecurityType, False)
        AddTag(sMessage, "9717", CorrelationClOrdID, False)
        AddTag(sMessage, "1028", ManualOrderIndicator, False)
      Case 4 'ST
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "37", OrderID, True)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "55", Symbol, False)
        AddTag(sMessage, "461", CFICode, False)
        ' The count is written even when there are no legs, giving tag 10010 with value "0" and no
        ' leg tags. With two legs the value is "2", followed by 10004, 10000, 541 and 10001 for
        ' the first leg and the same four for the second.
        AddTag(sMessage, "10010", CStr(InstrumentLegs.Count), False) 'no of legs
        Dim leg As FIXInstrumentLeg
        For Each leg In InstrumentLegs
          ' 10004 must lead each leg because ParseTag starts a new leg on that tag; emitted later,
          ' the reading side would attach this leg's other tags to the previous leg.
          AddTag(sMessage, "10004", leg.PromptType, False)
          AddTag(sMessage, "10000", leg.MaturityRollingPrompt)
          AddTag(sMessage, "541", leg.MaturityDate)
          AddTag(sMessage, "10001", leg.MaturityAveragePrompt)
        Next
        AddTag(sMessage, "202", StrikePrice)
        AddTag(sMessage, "54", Side) '1=Buy 2 = Sell
        AddTag(sMessage, "60", TransactTime)
        AddTag(sMessage, "38", OrderQty)
      Case 5 'HL
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "11", ClOrdID, False)
        ' The whole party group is left out when the list is empty. The version 4 leg count is
        ' different: it is always written.
        If Parties.Count > 0 Then
          AddTag(sMessage, "453", CStr(Parties.Count), False)
          Dim party As FIXParty
          For Each party In Parties
            ' 448 goes before 452 because ParseTag creates the party on 448 and sets the role on
            ' the last party in the list.
            AddTag(sMessage, "448", party.PartyID, False)
            AddTag(sMessage, "452", party.PartyRole, False)
          Next
        End If
        AddTag(sMessage, "55", Symbol, False)
        AddTag(sMessage, "54", Side, False)
        AddTag(sMessage, "60", TransactTime, False)
        AddTag(sMessage, "38", OrderQty, False)
        AddTag(sMessage, "582", CustOrderCapacity)
      Case 6 'FB
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "109", ClientID)
        AddTag(sMessage, "76", ExecBroker, False)
        AddTag(sMessage, "55", Symbol, False)
        AddTag(sMessage, "48", SecurityID)
        AddTag(sMessage, "22", SecurityIDSource)
        AddTag(sMessage, "167", SecurityType, False)
        AddTag(sMessage, "200", MaturityMonthYear)
        AddTag(sMessage, "201", PutOrCall)
        AddTag(sMessage, "202", StrikePrice)
        AddTag(sMessage, "54", Side, False)
        AddTag(sMessage, "38", OrderQty)
        AddTag(sMessage, "60", TransactTime, False)
      Case 7 'RL
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "41", OrigClOrdID)
        AddTag(sMessage, "37", OrderID)
        AddTag(sMessage, "60", TransactTime, False)
        AddTag(sMessage, "38", OrderQty, False)
        AddTag(sMessage, "22", SecurityIDSource, False)
        AddTag(sMessage, "48", SecurityID, False)
        AddTag(sMessage, "5837", RiskID)
        AddTag(sMessage, "54", Side, False)
      Case 8 'CN 
        AddTag(sMessage, "1", Account)
        AddTag(sMessage, "11", ClOrdID, False)
        AddTag(sMessage, "37", OrderID)
        AddTag(sMessage, "38", OrderQty)
        AddTag(sMessage, "41", OrigClOrdID, False)
        AddTag(sMessage, "48", SecurityID, False)
        AddTag(sMessage, "54", Side, False)
        AddTag(sMessage, "55", Symbol, False)
        AddTag(sMessage, "207", SecurityExchange, False)
        AddTag(sMessage, "58", Text)
        AddTag(sMessage, "60", TransactTime, False)
        AddTag(sMessage, "107", SecurityDesc)
        AddTag(sMessage, "109", ClientID)
        AddTag(sMessage, "167", SecurityType)
    End Select

    ' Encoding.ASCII replaces any character outside ASCII, for example in Text or Symbol, with
    ' '?'.
    Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString())
  End Function

  ''' <summary>
  ''' Stores one received tag value in its field and returns True; unknown tags return False. A
  ''' repeated scalar tag overwrites the earlier value. Repeating groups are rebuilt from their
  ''' members, not their counts. 10004 and 448 each append a new entry, and the other leg or party
  ''' tags update the last entry. If one of those tags arrives before any 10004 or 448, it indexes
  ''' -1 in an empty list and throws.
  ''' </summary>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Select Case piTag
      Case 1
        Account = psValue
      Case 11
        ClOrdID = psValue
      Case 37
        OrderID = psValue
      Case 38
        OrderQty = psValue
      Case 41
        OrigClOrdID = psValue
      Case 48
        SecurityID = psValue
      Case 54
        Side = psValue
      Case 55
        Symbol = psValue
      Case 207
        SecurityExchange = psValue
      Case 461
        CFICode = psValue
      ' Accepted so that the tag counts as known; the number of legs comes from how many 10004
      ' tags follow.
      Case 10010
        'no of legs
      Case 10004
        InstrumentLegs.Add(New FIXInstrumentLeg)
        InstrumentLegs(InstrumentLegs.Count - 1).PromptType = psValue
      Case 10000
        InstrumentLegs(InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue
      Case 541
        InstrumentLegs(InstrumentLegs.Count - 1).MaturityDate = psValue
      Case 10001
        InstrumentLegs(InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue
      Case 58
        Text = psValue
      Case 60
        TransactTime = psValue
      Case 107
        SecurityDesc = psValue
      Case 109
        ClientID = psValue
      Case 167
        SecurityType = psValue
      Case 9717
        CorrelationClOrdID = psValue
      Case 9139
        OriginatorUserId = psValue
      Case 76
        ExecBroker = psValue
      Case 22
        SecurityIDSource = psValue
      Case 200
        MaturityMonthYear = psValue
      Case 201
        PutOrCall = psValue
      Case 202
        StrikePrice = psValue
      Case 453
        'This is a Party length
      Case 448
        ' A 453 count of 2 followed by two 448/452 pairs produces two entries, each with its role
        ' set by the 452 that follows its 448.
        Parties.Add(New FIXParty)
        Parties(Parties.Count - 1).PartyID = psValue
      Case 452
        Parties(Parties.Count - 1).PartyRole = psValue
      Case 5837
        RiskID = psValue
      Case 1028
        ManualOrderIndicator = psValue
      Case 582
        CustOrderCapacity = psValue
      Case 1300
        MarketSegmentID = psValue
      Case 30048
        SimpleSecurityID = psValue
      Case 20655
        TargetPartyIDSessionID = psValue 'Nymex
      Case Else
        Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' Creates an element named after MessageType and adds the base attributes. Then it adds one
  ''' attribute per field for every field, whatever MessageVersion is, and lets each leg and each
  ''' party add its own content through AddMessageXML. Only the element's OuterXml is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim message As New Xml.XmlDocument()
    Dim n As Xml.XmlNode = message.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
    message.AppendChild(n)
    SaveBaseAttributes(n)
    XMLUtil.SaveAttribute(n, "Account", Account)
    XMLUtil.SaveAttribute(n, "ClOrdID", ClOrdID)
    XMLUtil.SaveAttribute(n, "OrderID", OrderID)
    XMLUtil.SaveAttribute(n, "OrderQty", OrderQty)
    XMLUtil.SaveAttribute(n, "OrigClOrdID", OrigClOrdID)
    XMLUtil.SaveAttribute(n, "SecurityID", SecurityID)
    XMLUtil.SaveAttribute(n, "Side", Side)
    XMLUtil.SaveAttribute(n, "Symbol", Symbol)
    XMLUtil.SaveAttribute(n, "SecurityExchange", SecurityExchange)
    XMLUtil.SaveAttribute(n, "CFICode", CFICode)
    For Each instrumentLeg As FIXInstrumentLeg In InstrumentLegs
      instrumentLeg.AddMessageXML(n)
    Next
    XMLUtil.SaveAttribute(n, "Text", Text)
    XMLUtil.SaveAttribute(n, "TransactTime", TransactTime)
    XMLUtil.SaveAttribute(n, "SecurityDesc", SecurityDesc)
    XMLUtil.SaveAttribute(n, "ClientID", ClientID)
    XMLUtil.SaveAttribute(n, "SecurityType", SecurityType)
    XMLUtil.SaveAttribute(n, "CorrelationClOrdID", CorrelationClOrdID)
    XMLUtil.SaveAttribute(n, "OriginatorUserId", OriginatorUserId)
    XMLUtil.SaveAttribute(n, "ExecBroker", ExecBroker)
    XMLUtil.SaveAttribute(n, "SecurityIDSource", SecurityIDSource)
    XMLUtil.SaveAttribute(n, "MaturityMonthYear", MaturityMonthYear)
    XMLUtil.SaveAttribute(n, "PutOrCall", PutOrCall)
    XMLUtil.SaveAttribute(n, "StrikePrice", StrikePrice)
    XMLUtil.SaveAttribute(n, "RiskID", RiskID)
    XMLUtil.SaveAttribute(n, "ManualOrderIndicator", ManualOrderIndicator)
    XMLUtil.SaveAttribute(n, "CustOrderCapacity", CustOrderCapacity)
    XMLUtil.SaveAttribute(n, "MarketSegmentID", MarketSegmentID)
    XMLUtil.SaveAttribute(n, "SimpleSecurityID", SimpleSecurityID)
    XMLUtil.SaveAttribute(n, "TargetPartyIDSessionID", TargetPartyIDSessionID)
    For Each party As FIXParty In Parties
      party.AddMessageXML(n)
    Next

    Return n.OuterXml
  End Function

End Class
