' Carries a quote acknowledgment made of header fields, a list of quote sets that each hold their
' own quote entries, and a separate top-level entry list. BuildMessageBytes writes the header,
' then each set followed by its entries, using different tag sets for MessageVersion 1 and 2.
' ParseTag rebuilds the nesting from arrival order: it opens a set on tag 302 and an entry inside
' the latest set on tag 299. BuildMessageXML writes the header fields as attributes of one element
' and lets each set and each top-level entry add its own XML beneath it.
Imports System
Imports System.Xml
Imports System.Collections.Generic
Imports System.Text

Public Class MsgFIXQuoteAcknowledgment
  Inherits MsgFIXBase
  Public QuoteReqID As String
  Public QuoteAckStatus As String
  Public ExchangeQuoteReqID As String
  Public QuoteID As String
  Public QuoteRejectReason As String
  Public MMAccount As String
  Public NoProcessedEntries As String
  Public MMProtectionReset As String
  Public Text As String
  Public RefTagID As String
  Public QuoteResponseID As String
  Public MarketSegmentID As String
  Public ManualOrderIndicator As String
  Public RFQReqID As String
  Public OriginatorUserID As String
  Public RiskProtectionReset As String
  ''' <summary>
  ''' Quote sets in wire order. Entries read from the wire are stored inside these sets.
  ''' </summary>
  Public QuoteSets As List(Of FIXQuoteSet)
  ''' <summary>
  ''' Top-level entries are written only by BuildMessageXML. ParseTag fills the entries of the
  ''' latest quote set instead, and BuildMessageBytes writes only the entries inside sets.
  ''' </summary>
  Public QuoteEntries As List(Of FIXQuoteEntry)

  Public Sub New()
    MyBase.New(MessageType.FIXQuoteAcknowledgment, MessageCategory.Order)
  End Sub
  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXQuoteAcknowledgment, MessageCategory.Order, _
               piMessageVersion, pbData)
  End Sub
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    QuoteSets = New List(Of FIXQuoteSet)
    QuoteReqID = ""
    QuoteAckStatus = ""
    ExchangeQuoteReqID = ""
    QuoteID = ""
    QuoteRejectReason = ""
    MMAccount = ""
    NoProcessedEntries = ""
    MMProtectionReset = ""
    Text = ""
    RefTagID = ""
    QuoteResponseID = ""
    MarketSegmentID = ""
    QuoteEntries = New List(Of FIXQuoteEntry)
    ManualOrderIndicator = ""
    RFQReqID = ""
    OriginatorUserID = ""
    RiskProtectionReset = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New StringBuilder
    Dim quoteset As FIXQuoteSet
    Dim quoteentry As FIXQuoteEntry

    sb.Append(MyBase.BaseBuildMessage())

    ' Version 1 writes fields such as ExchangeQuoteReqID and MMAccount, plus security detail for
    ' each entry. Version 2 writes RFQReqID, OriginatorUserID and RiskProtectionReset, underlying
    ' fields for each set, and reject text and time for each entry. Any other version writes only
    ' the base message.
    Select Case MessageVersion
      Case 1
        AddTag(sb, "131", QuoteReqID, False)
        AddTag(sb, "1028", ManualOrderIndicator, False)
        AddTag(sb, "297", QuoteAckStatus, False)
        AddTag(sb, "9770", ExchangeQuoteReqID, False)
        AddTag(sb, "117", QuoteID, False)
        AddTag(sb, "300", QuoteRejectReason, False)
        AddTag(sb, "9771", MMAccount, False)
        AddTag(sb, "9772", NoProcessedEntries, False)
        AddTag(sb, "9773", MMProtectionReset, False)
        AddTag(sb, "58", Text, False)
        AddTag(sb, "371", RefTagID, False)
        ' The set count is computed from the list and is written even when the list is empty. For
        ' example, two sets produce 296=2.
        AddTag(sb, "296", CStr(QuoteSets.Count), False)
        For Each quoteset In QuoteSets
          AddTag(sb, "302", quoteset.QuoteSetID, False)
          ' Tags 304 and 295 both carry the same entry count, taken from the set's list. The
          ' TotQuoteEntries value stored by ParseTag is not used here.
          AddTag(sb, "304", CStr(quoteset.QuoteEntries.Count), False)
          AddTag(sb, "295", CStr(quoteset.QuoteEntries.Count), False)
          For Each quoteentry In quoteset.QuoteEntries
            ' QuoteEntryID leads each entry because ParseTag opens a new entry on tag 299.
            AddTag(sb, "299", quoteentry.QuoteEntryID, False)
            AddTag(sb, "55", quoteentry.Symbol, False)
            AddTag(sb, "107", quoteentry.SecurityDesc, False)
            AddTag(sb, "167", quoteentry.SecurityType, False)
            AddTag(sb, "48", quoteentry.SecurityID, False)
            AddTag(sb, "22", quoteentry.SecurityIDSource, False)
            AddTag(sb, "368", quoteentry.QuoteEntryRejectReason, False)
          Next
        Next
      Case 2
        AddTag(sb, "117", QuoteID, False)
        AddTag(sb, "131", QuoteReqID, False)
        AddTag(sb, "644", RFQReqID, False)
        AddTag(sb, "9139", OriginatorUserID, False)
        AddTag(sb, "9050", RiskProtectionReset, False)
        AddTag(sb, "297", QuoteAckStatus, False)
        AddTag(sb, "300", QuoteRejectReason, False)
        AddTag(sb, "58", Text, False)
        AddTag(sb, "296", CStr(QuoteSets.Count), False)
        For Each quoteset In QuoteSets
          ' QuoteSetID comes first in each set because ParseTag opens a new set on tag 302. The
          ' entry tags that follow it go into that set.
          AddTag(sb, "302", quoteset.QuoteSetID, False)
          AddTag(sb, "311", quoteset.UnderlyingSymbol, False)
          AddTag(sb, "309", quoteset.UnderlyingSecurityID, False)
          AddTag(sb, "304", CStr(quoteset.QuoteEntries.Count), False)
          AddTag(sb, "295", CStr(quoteset.QuoteEntries.Count), False)
          For Each quoteentry In quoteset.QuoteEntries
            AddTag(sb, "299", quoteentry.QuoteEntryID, False)
            AddTag(sb, "55", quoteentry.Symbol, False)
            AddTag(sb, "368", quoteentry.QuoteEntryRejectReason, False)
            AddTag(sb, "9051", quoteentry.QuoteEntryRejectReasonText, False)
            AddTag(sb, "60", quoteentry.TransactTime, False)
          Next
        Next

    End Select

    Return Encoding.ASCII.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                                        ByVal psValue As String) As Boolean
    ' Unknown tags return False. Every tag listed here returns True, even when its value is
    ' discarded.
    Select Case piTag
      Case 131
        QuoteReqID = psValue
      Case 1028
        ManualOrderIndicator = psValue
      Case 297
        QuoteAckStatus = psValue
      Case 9770
        ExchangeQuoteReqID = psValue
      Case 117
        QuoteID = psValue
      Case 300
        QuoteRejectReason = psValue
      Case 9771
        MMAccount = psValue
      Case 9772
        NoProcessedEntries = psValue
      Case 9773
        MMProtectionReset = psValue
      Case 58
        Text = psValue
      Case 371
        RefTagID = psValue
      ' Counts 296 and 295 are not stored. The byte builder recomputes them from the lists.
      Case 296
      Case 302
        QuoteSets.Add(New FIXQuoteSet)
        QuoteSets(QuoteSets.Count - 1).QuoteSetID = psValue
      Case 304
        ' Keeps the received entry total as text on the set. Tags 304, 311 and 309 need a prior
        ' tag 302; otherwise the index is -1 and the call throws ArgumentOutOfRangeException.
        QuoteSets(QuoteSets.Count - 1).TotQuoteEntries = psValue
      Case 311
        QuoteSets(QuoteSets.Count - 1).UnderlyingSymbol = psValue
      Case 309
        QuoteSets(QuoteSets.Count - 1).UnderlyingSecurityID = psValue
      Case 295
      Case 299
        ' Tag 299 opens a new entry inside the latest set. All entry tags below write to that
        ' entry, so each one needs a prior 302 and a prior 299.
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries.Add(New FIXQuoteEntry)
          .QuoteEntries(.QuoteEntries.Count - 1).QuoteEntryID = psValue
        End With
      Case 55
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).Symbol = psValue
        End With
      Case 60
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).TransactTime = psValue
        End With
      Case 107
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).SecurityDesc = psValue
        End With
      Case 167
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).SecurityType = psValue
        End With
      Case 48
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).SecurityID = psValue
        End With
      Case 22
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).SecurityIDSource = psValue
        End With
      Case 368
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).QuoteEntryRejectReason = psValue
        End With
      Case 9051
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).QuoteEntryRejectReasonText = psValue
        End With
      ' BidCxlSize, OfferCxlSize and QuoteEntryStatus are read here, but neither version of
      ' BuildMessageBytes writes them.
      Case 28547
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).BidCxlSize = psValue
        End With
      Case 28548
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).OfferCxlSize = psValue
        End With
      Case 1167
        With QuoteSets(QuoteSets.Count - 1)
          .QuoteEntries(.QuoteEntries.Count - 1).QuoteEntryStatus = psValue
        End With
      ' QuoteResponseID and MarketSegmentID appear only in the XML output. BuildMessageBytes
      ' writes neither of them.
      Case 693
        QuoteResponseID = psValue
      Case 1300
        MarketSegmentID = psValue
      Case 644
        RFQReqID = psValue
      Case 9139
        OriginatorUserID = psValue
      Case 9050
        RiskProtectionReset = psValue
      Case Else
        Return False
    End Select
    Return True
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim doc As New XmlDocument
    Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    Dim QuoteSetVar As FIXQuoteSet
    Dim QuoteEntryVar As FIXQuoteEntry

    doc.AppendChild(node)
    SaveBaseAttributes(node)
    XMLUtil.SaveAttribute(node, "QuoteReqID", QuoteReqID, False)
    XMLUtil.SaveAttribute(node, "ManualOrderIndicator", ManualOrderIndicator, False)
    XMLUtil.SaveAttribute(node, "QuoteAckStatus", QuoteAckStatus, False)
    XMLUtil.SaveAttribute(node, "ExchangeQuoteReqID", ExchangeQuoteReqID, False)
    XMLUtil.SaveAttribute(node, "QuoteID", QuoteID, False)
    XMLUtil.SaveAttribute(node, "QuoteRejectReason", QuoteRejectReason, False)
    XMLUtil.SaveAttribute(node, "MMAccount", MMAccount, False)
    XMLUtil.SaveAttribute(node, "NoProcessedEntries", NoProcessedEntries, False)
    XMLUtil.SaveAttribute(node, "MMProtectionReset", MMProtectionReset, False)
    XMLUtil.SaveAttribute(node, "text", Text, False)
    XMLUtil.SaveAttribute(node, "RefTagID", RefTagID, False)
    XMLUtil.SaveAttribute(node, "QuoteResponseID", QuoteResponseID, False)
    XMLUtil.SaveAttribute(node, "MarketSegmentID", MarketSegmentID, False)
    XMLUtil.SaveAttribute(node, "RFQReqID", RFQReqID, False)
    XMLUtil.SaveAttribute(node, "OriginatorUserID", OriginatorUserID, False)
    XMLUtil.SaveAttribute(node, "RiskProtectionReset", RiskProtectionReset, False)

    ' Sets are written before the top-level entries. Each object adds its own child markup under
    ' node.
    For Each QuoteSetVar In QuoteSets
      QuoteSetVar.AddMessageXML(node)
    Next

    For Each QuoteEntryVar In QuoteEntries
      QuoteEntryVar.AddMessageXML(node)
    Next

    ' Returns only this element's markup, with no XML declaration.
    Return node.OuterXml
  End Function
End Class
