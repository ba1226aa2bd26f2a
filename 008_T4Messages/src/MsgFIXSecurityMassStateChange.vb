' Models a FIX security mass state change: a few segment-level fields plus a repeating list of
' per-instrument status entries held as FIXSymbol objects. BuildMessageBytes emits them only for
' EurexEMDI, writing the entry count and then each entry's four tags in order. ParseTag rebuilds
' the list by opening a new FIXSymbol on every SecurityID tag and filling the latest entry from
' the tags that follow it. BuildMessageXML writes the scalar fields as attributes and lets each
' FIXSymbol add its own XML.
Imports System.Text
Imports System.Xml

Public Class MsgFIXSecurityMassStateChange
  Inherits MsgFIXBase

  Public MarketSegmentID As String
  Public InstrumentScopeProductComplex As String
  Public SecurityMassTradingStatus As String
  Public FastMarketIndicator As String
  Public TransactTime As String
  ''' <summary>
  ''' Repeating group; the count tag sent on the wire is taken from this list's size and is not
  ''' stored separately.
  ''' </summary>
  Public Symbols As List(Of FIXSymbol)

  Public Sub New()
    MyBase.New(MessageType.FIXSecurityMassStateChange, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXSecurityMassStateChange, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    ' The list must exist before ParseTag adds to it or BuildMessageBytes counts it; otherwise
    ' both would hit a Nothing reference.
    Symbols = New List(Of FIXSymbol)
    MarketSegmentID = ""
    InstrumentScopeProductComplex = ""
    SecurityMassTradingStatus = ""
    FastMarketIndicator = ""
    TransactTime = ""
  End Sub

  ' Note: The FixMsg and all fields START WITH The 1st body field.  It does NOT include the message header! (which is seq no, sender, target)
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsbFixMsg As New StringBuilder
    lsbFixMsg.Append(BaseBuildMessage)  ' Inherited method to add common message header
    Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
      Case FixMessageVersion.EurexEMDI
        AddTag(lsbFixMsg, Tags.MarketSegmentID, MarketSegmentID, False) 'Position 4 - Required
        AddTag(lsbFixMsg, Tags.InstrumentScopeProductComplex, InstrumentScopeProductComplex, False) 'Position 5 - Optional
        AddTag(lsbFixMsg, Tags.SecurityMassTradingStatus, SecurityMassTradingStatus, False) 'Position 6 - Required
        ' The tag number is written here as the string "28828" and matched as the integer 28828 in
        ' ParseTag. Both literals must stay equal for FastMarketIndicator to round-trip.
        AddTag(lsbFixMsg, "28828", FastMarketIndicator, False) 'Position 7 - Required
        AddTag(lsbFixMsg, Tags.TransactTime, TransactTime, False) 'Position 8 - Required
        AddTag(lsbFixMsg, Tags.NoRelatedSym, Symbols.Count, False) 'Position 12 - Required
        ' Each entry must start with SecurityID, because that is the tag ParseTag uses to open a
        ' new entry. For example, two entries produce count 2 followed by SecurityID,
        ' SecurityIDSource, SecurityStatus, SecurityTradingStatus twice.
        For Each lfixSymbol As FIXSymbol In Symbols
          AddTag(lsbFixMsg, Tags.SecurityID, lfixSymbol.SecurityID, False) 'Position 13 - Required
          AddTag(lsbFixMsg, Tags.SecurityIDSource, lfixSymbol.SecurityIDSource, False) 'Position 14 - Required
          AddTag(lsbFixMsg, Tags.SecurityStatus, lfixSymbol.SecurityStatus, False) 'Position 15 - Optional
          AddTag(lsbFixMsg, Tags.SecurityTradingStatus, lfixSymbol.SecurityTradingStatus, False) 'Position 16 - Required
        Next
    End Select
    Return Encoding.ASCII.GetBytes(lsbFixMsg.ToString)
  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Select Case piTag
      'Repeating block tags must be processed first
      Case Tags.NoRelatedSym
      Case Tags.SecurityID
        Symbols.Add(New FIXSymbol())
        Symbols(Symbols.Count - 1).SecurityID = psValue
      ' These tags fill the most recently opened entry. If one arrives before any SecurityID,
      ' Symbols.Count - 1 is -1 and the List indexer throws ArgumentOutOfRangeException.
      Case Tags.SecurityIDSource
        Symbols(Symbols.Count - 1).SecurityIDSource = psValue
      Case Tags.SecurityStatus
        Symbols(Symbols.Count - 1).SecurityStatus = psValue
      Case Tags.SecurityTradingStatus
        Symbols(Symbols.Count - 1).SecurityTradingStatus = psValue

      Case Tags.MarketSegmentID
        MarketSegmentID = psValue
      Case Tags.InstrumentScopeProductComplex
        InstrumentScopeProductComplex = psValue
      Case Tags.SecurityMassTradingStatus
        SecurityMassTradingStatus = psValue
      Case 28828
        FastMarketIndicator = psValue
      Case Tags.TransactTime
        TransactTime = psValue
      Case Else
        Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' Root element named from MessageType's text, holding header and scalar attributes; each
  ''' FIXSymbol then appends its own XML under it in list order.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lxmlDoc As New XmlDocument
    Dim lxmlElem As XmlNode = lxmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    lxmlDoc.AppendChild(lxmlElem)

    ' Save Header info
    SaveBaseAttributes(lxmlElem)

    ' Save Attributes for this message
    XMLUtil.SaveAttribute(lxmlElem, "MarketSegmentID", MarketSegmentID, False)
    XMLUtil.SaveAttribute(lxmlElem, "InstrumentScopeProductComplex", InstrumentScopeProductComplex, False)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityMassTradingStatus", SecurityMassTradingStatus, False)
    XMLUtil.SaveAttribute(lxmlElem, "FastMarketIndicator", FastMarketIndicator, False)
    XMLUtil.SaveAttribute(lxmlElem, "TransactTime", TransactTime, False)
    ' Save repeated (sub-level) fields
    For Each lfixSymbol As FIXSymbol In Symbols
      lfixSymbol.AddMessageXML(lxmlElem)
    Next

    Return lxmlElem.OuterXml
  End Function
End Class
