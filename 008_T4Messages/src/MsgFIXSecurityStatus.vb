' Models a FIX security status message whose body layout differs per MessageVersion. TMXVAN, ICE,
' CME_GBOX, BSE, HKEX and EurexEMDI each get their own tag sequence in BuildMessageBytes, and
' other versions get only the header. ParseTag ignores the version and accepts the union of all
' those tags. It stores scalars directly and grows the instrument-leg, instrument-attribute and
' underlying lists by opening a new entry on each group's first tag. InitMessageData must run
' before parsing or building, since both expect the collections to exist, and BuildMessageXML
' writes every field and lets each list entry add its own XML.
Imports System.Text
Imports System.Xml
Imports System.Collections.Specialized

Public Class MsgFIXSecurityStatus
  Inherits MsgFIXBase

  ''' <summary>
  ''' Collects every Symbol tag seen while parsing. TMXVAN and ICE send all of them, while CME_GBOX,
  ''' BSE and HKEX send only the first.
  ''' </summary>
  Public Symbols As StringCollection
  Public SecurityTradingStatus As String
  Public SecurityID As String
  Public SecurityIDSource As String
  Public HighPx As String
  Public LowPx As String
  Public HaltReason As String
  Public SecurityTradingEvent As String
  Public SecurityStatusReqID As String
  Public CFICode As String
  Public TradingSessionID As String
  Public UnsolicitedIndicator As String
  Public LastPx As String
  Public SecurityType As String
  Public MaturityMonthYear As String
  Public MaturityDay As String
  Public PutOrCall As String
  Public StrikePrice As String
  Public SecurityExchange As String
  Public SecurityDesc As String
  Public TransactTime As String
  Public TradeDate As String
  Public Text As String
  Public MDSource As String
  Public MarketSegmentID As String
  Public SecurityStatus As String
  Public FastMarketIndicator As String
  ''' <summary>
  ''' Repeating groups rebuilt by ParseTag; each Underlyings entry also holds its own nested
  ''' UnderlyingSecurityAltID list.
  ''' </summary>
  Public InstAttribs As List(Of FIXInstAttrib)
  Public Underlyings As List(Of FIXUnderlying)
  Public InstrumentLegs As List(Of FIXInstrumentLeg)

  Public Sub New()
    MyBase.New(MessageType.FIXSecurityStatus, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXSecurityStatus, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    ' The collections are created here, so each reset starts them empty and ParseTag's Add calls
    ' never meet Nothing.
    Symbols = New StringCollection
    SecurityTradingStatus = ""
    SecurityID = ""
    SecurityIDSource = ""
    HighPx = ""
    LowPx = ""
    HaltReason = ""
    SecurityTradingEvent = ""
    SecurityStatusReqID = ""
    CFICode = ""
    TradingSessionID = ""
    UnsolicitedIndicator = ""
    LastPx = ""
    SecurityType = ""
    MaturityMonthYear = ""
    MaturityDay = ""
    PutOrCall = ""
    StrikePrice = ""
    SecurityExchange = ""
    SecurityDesc = ""
    TransactTime = ""
    TradeDate = ""
    Text = ""
    MDSource = ""
    MarketSegmentID = ""
    SecurityStatus = ""
    FastMarketIndicator = ""
    InstAttribs = New List(Of FIXInstAttrib)
    Underlyings = New List(Of FIXUnderlying)
    InstrumentLegs = New List(Of FIXInstrumentLeg)
  End Sub

  ' Note: The FixMsg and all fields START WITH The 1st body field.  It does NOT include the message header! (which is seq no, sender, target)
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsbFixMsg As New StringBuilder
    lsbFixMsg.Append(BaseBuildMessage)  ' Inherited method to add common message header

    Select Case MessageVersion
      Case FixMessageVersion.TMXVAN
        ' Writes one Symbol tag per collected entry; with an empty collection no Symbol tag is
        ' written at all.
        For Each lsSymbol As String In Symbols
          AddTag(lsbFixMsg, Tags.Symbol, lsSymbol, False) 'Position 4 - Required
        Next
        AddTag(lsbFixMsg, Tags.SecurityTradingStatus, SecurityTradingStatus, False)  'Position 5 - Required
      Case FixMessageVersion.ICE
        For Each lsSymbol As String In Symbols
          AddTag(lsbFixMsg, Tags.Symbol, lsSymbol, False) 'Position 4 - Required
        Next
        AddTag(lsbFixMsg, Tags.SecurityID, SecurityID, False)      ' Position 5 - Optional
        AddTag(lsbFixMsg, Tags.SecurityIDSource, SecurityIDSource, False)   'Position 6 - Optional

        AddTag(lsbFixMsg, Tags.HighPx, HighPx, False)        'Position 7 - Required
        AddTag(lsbFixMsg, Tags.LowPx, LowPx, False)         'Position 8 - Required
        AddTag(lsbFixMsg, Tags.SecurityTradingStatus, SecurityTradingStatus, False) 'Position 9 - Required
        AddTag(lsbFixMsg, Tags.HaltReason, HaltReason, False)          'Position 10 - Optional
        AddTag(lsbFixMsg, Tags.SecurityTradingEvent, SecurityTradingEvent, False)  'Position 11 - Optional
        ' TradeDate is sent in the ICE layout only.
        AddTag(lsbFixMsg, Tags.TradeDate, TradeDate, True)        'position 11 - optional
      Case FixMessageVersion.CME_GBOX
        AddTag(lsbFixMsg, Tags.SecurityStatusReqID, SecurityStatusReqID, False) 'Position 4 - Required
        AddTag(lsbFixMsg, Tags.SecurityTradingStatus, SecurityTradingStatus, False)  'Position 5 - Required
        AddTag(lsbFixMsg, Tags.HaltReason, HaltReason, False)  'Position 6 - Required
        AddTag(lsbFixMsg, Tags.Text, Text, False) 'Position 7 - Optional
        ' The raw tag literals here (10035, 10010, 10004, 10000, 541, 10001) are matched by the
        ' same integers in ParseTag. Changing one side without the other leaves that field
        ' unparsed.
        AddTag(lsbFixMsg, "10035", MDSource, False)  'Position 8 - Optional
        ' Only the first symbol is sent: Symbols = {"A","B"} writes Symbol A and drops B. The
        ' guard avoids indexing an empty StringCollection, which would throw.
        If Symbols.Count > 0 Then
          AddTag(lsbFixMsg, Tags.Symbol, Symbols(0), False)  'Position 9 - Conditionally Required
        End If
        AddTag(lsbFixMsg, Tags.CFICode, CFICode, False) 'Position 10 - Required
        'Add InstrumentLeg data
        AddTag(lsbFixMsg, "10010", InstrumentLegs.Count, False) 'Position 11 - Required
        For Each lfixLeg As FIXInstrumentLeg In InstrumentLegs
          AddTag(lsbFixMsg, "10004", lfixLeg.PromptType, False) 'Position 12 - Required
          AddTag(lsbFixMsg, "10000", lfixLeg.MaturityRollingPrompt, True) 'Position 13 - Required
          AddTag(lsbFixMsg, "541", lfixLeg.MaturityDate, True) 'Position 14 - Required
          AddTag(lsbFixMsg, "10001", lfixLeg.MaturityAveragePrompt, True) 'Position 15 - Required
        Next
        AddTag(lsbFixMsg, Tags.StrikePrice, StrikePrice, True) 'Position 16 - Optional 
        AddTag(lsbFixMsg, Tags.TradingSessionID, TradingSessionID, False)  'Position 17 - Optional
      Case FixMessageVersion.BSE
        AddTag(lsbFixMsg, Tags.SecurityStatusReqID, SecurityStatusReqID, False) 'Position 4 - Required
        If Symbols.Count > 0 Then
          AddTag(lsbFixMsg, Tags.Symbol, Symbols(0), False)  'Position 5 - Optional
        End If
        'Add Instrument Attributes
        If InstAttribs.Count > 0 Then
          AddTag(lsbFixMsg, Tags.NoInstAttrib, InstAttribs.Count, False)  'Position 6 - Optional
          For Each lfixInstAttrib As FIXInstAttrib In InstAttribs
            AddTag(lsbFixMsg, Tags.InstAttribType, lfixInstAttrib.InstAttribType, False)  'Position 7 - Optional
            AddTag(lsbFixMsg, Tags.InstAttribValue, lfixInstAttrib.InstAttribValue, False)  'Position 8 - Optional
          Next
        End If
        'Add Underlyings
        AddTag(lsbFixMsg, Tags.NoUnderlyings, Underlyings.Count, False)  'Position 9 - Optional
        For Each lfixUnderlying As FIXUnderlying In Underlyings
          AddTag(lsbFixMsg, Tags.UnderlyingSymbol, lfixUnderlying.UnderlyingSymbol, False)  'Position 10 - Optional
          AddTag(lsbFixMsg, Tags.UnderlyingEndValue, lfixUnderlying.UnderlyingEndValue, False)  'Position 11 - Optional
          AddTag(lsbFixMsg, Tags.NoUnderlyingSecurityAltID, lfixUnderlying.UnderlyingSecurityAltID.Count, False)  'Position 12 - Optional
          For Each lfixSecurityAltID As FIXSecurityAltID In lfixUnderlying.UnderlyingSecurityAltID
            AddTag(lsbFixMsg, Tags.UnderlyingSecurityAltID, lfixSecurityAltID.SecurityAltID, False)  'Position 13 - Optional
            AddTag(lsbFixMsg, Tags.UnderlyingSecurityAltIDSource, lfixSecurityAltID.SecurityAltIDSource, False)  'Position 14 - Optional
          Next
        Next
        AddTag(lsbFixMsg, Tags.UnsolicitedIndicator, UnsolicitedIndicator, False)  'Position 15 - Optional
        AddTag(lsbFixMsg, Tags.SecurityTradingStatus, SecurityTradingStatus, False)  'Position 16 - Optional
        AddTag(lsbFixMsg, Tags.LastPx, LastPx, False)  'Position 17 - Optional
      Case FixMessageVersion.HKEX
        ' HKEX leads with the request ID and at most the first symbol, then sends SecurityID and
        ' SecurityIDSource before the instrument description fields.
        AddTag(lsbFixMsg, Tags.SecurityStatusReqID, SecurityStatusReqID, False) 'Position 4 - Required
        If Symbols.Count > 0 Then
          AddTag(lsbFixMsg, Tags.Symbol, Symbols(0), False)  'Position 5 - Optional
        End If
        AddTag(lsbFixMsg, Tags.SecurityID, SecurityID, False)  'Position 6 - Required
        AddTag(lsbFixMsg, Tags.SecurityIDSource, SecurityIDSource, False)  'Position 7 - Required
        AddTag(lsbFixMsg, Tags.SecurityType, SecurityType, True)  'Position 8 - Optional
        AddTag(lsbFixMsg, Tags.MaturityMonthYear, MaturityMonthYear, True)  'Position 9 - Optional
        AddTag(lsbFixMsg, Tags.MaturityDay, MaturityDay, True)  'Position 10 - Optional
        AddTag(lsbFixMsg, Tags.PutOrCall, PutOrCall, True)  'Position 11 - Optional
        AddTag(lsbFixMsg, Tags.StrikePrice, StrikePrice, True)  'Position 12 - Optional
        AddTag(lsbFixMsg, Tags.SecurityExchange, SecurityExchange, True)  'Position 13 - Optional
        AddTag(lsbFixMsg, Tags.SecurityDesc, SecurityDesc, True)  'Position 14 - Optional
        AddTag(lsbFixMsg, Tags.TradingSessionID, TradingSessionID, False)  'Position 15 - Optional
        AddTag(lsbFixMsg, Tags.UnsolicitedIndicator, UnsolicitedIndicator, True)  'Position 16 - Optional
        AddTag(lsbFixMsg, Tags.SecurityTradingStatus, SecurityTradingStatus, True)  'Position 17 - Optional
        AddTag(lsbFixMsg, Tags.TransactTime, TransactTime, True) 'Position 18 - Optional

      'EurexEMDI
      Case FixMessageVersion.EurexEMDI
        ' EurexEMDI reuses the raw 28828 tag for FastMarketIndicator, matched by the integer case
        ' in ParseTag.
        AddTag(lsbFixMsg, Tags.MarketSegmentID, MarketSegmentID, False) 'Position 4 - Required
        AddTag(lsbFixMsg, Tags.SecurityID, SecurityID, False)  'Position 5 - Required
        AddTag(lsbFixMsg, Tags.SecurityIDSource, SecurityIDSource, False)  'Position 6 - Required
        AddTag(lsbFixMsg, Tags.SecurityStatus, SecurityStatus, False)  'Position 7 - Required
        AddTag(lsbFixMsg, Tags.SecurityTradingStatus, SecurityTradingStatus, False)  'Position 8 - Required
        AddTag(lsbFixMsg, "28828", FastMarketIndicator, False) 'Position 9 - Required
        AddTag(lsbFixMsg, Tags.TransactTime, TransactTime, False) 'Position 10 - Required
    End Select

    Return Encoding.ASCII.GetBytes(lsbFixMsg.ToString)
  End Function

  ''' <summary>
  ''' Returns True for any tag this class stores, whichever version it came from, and False
  ''' otherwise. Group member tags assume their group's opening tag came first because they write
  ''' into the last list entry. With an empty list, Count - 1 is -1 and the List indexer throws
  ''' ArgumentOutOfRangeException.
  ''' </summary>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Select Case piTag
      Case Tags.Symbol
        ' Appends rather than overwrites, so repeated Symbol tags build up in arrival order.
        Symbols.Add(psValue)
      Case Tags.Text
        Text = psValue
      Case Tags.SecurityTradingStatus
        SecurityTradingStatus = psValue
      Case Tags.SecurityID
        SecurityID = psValue
      Case Tags.SecurityIDSource
        SecurityIDSource = psValue
      Case Tags.HighPx
        HighPx = psValue
      Case Tags.LowPx
        LowPx = psValue
      Case Tags.HaltReason
        HaltReason = psValue
      Case Tags.SecurityTradingEvent
        SecurityTradingEvent = psValue
      Case Tags.SecurityStatusReqID
        SecurityStatusReqID = psValue
      Case Tags.CFICode
        CFICode = psValue

        'Repeating block
      Case 10010
      ' PromptType opens a new leg, and tags 10000, 541 and 10001 then fill that same leg.
      Case 10004
        InstrumentLegs.Add(New FIXInstrumentLeg)
        InstrumentLegs(InstrumentLegs.Count - 1).PromptType = psValue
      Case 10000
        InstrumentLegs(InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue
      Case 541
        InstrumentLegs(InstrumentLegs.Count - 1).MaturityDate = psValue
      Case 10001
        InstrumentLegs(InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue

      Case Tags.TradingSessionID
        TradingSessionID = psValue
      Case Tags.UnsolicitedIndicator
        UnsolicitedIndicator = psValue
      Case Tags.LastPx
        LastPx = psValue
      Case Tags.TradeDate
        TradeDate = psValue

      ' The count is ignored. Each InstAttribType opens a new attribute, and the InstAttribValue
      ' after it completes that attribute.
      Case Tags.NoInstAttrib
      Case Tags.InstAttribType
        InstAttribs.Add(New FIXInstAttrib)
        InstAttribs(InstAttribs.Count - 1).InstAttribType = psValue
      Case Tags.InstAttribValue
        InstAttribs(InstAttribs.Count - 1).InstAttribValue = psValue
      Case Tags.SecurityType
        SecurityType = psValue
      Case Tags.MaturityMonthYear
        MaturityMonthYear = psValue
      Case Tags.MaturityDay
        MaturityDay = psValue
      Case Tags.PutOrCall
        PutOrCall = psValue
      Case Tags.StrikePrice
        StrikePrice = psValue
      ' VB identifiers are case-insensitive, so these upper-case names are the same Tags members
      ' used in BuildMessageBytes.
      Case Tags.SECURITYEXCHANGE
        SecurityExchange = psValue
      Case Tags.SECURITYDESC
        SecurityDesc = psValue
      Case Tags.TransactTime
        TransactTime = psValue

      Case Tags.NoUnderlyings
      Case Tags.UnderlyingSymbol
        ' Underlying symbol and end value are trimmed of surrounding spaces on the way in; no
        ' other field is.
        Underlyings.Add(New FIXUnderlying)
        Underlyings(Underlyings.Count - 1).UnderlyingSymbol = Trim(psValue)
      Case Tags.UnderlyingEndValue
        Underlyings(Underlyings.Count - 1).UnderlyingEndValue = Trim(psValue)
      Case Tags.NoUnderlyingSecurityAltID
      ' Each alt ID is added to the latest underlying's nested list, so it needs a preceding
      ' UnderlyingSymbol. The source tag then fills the latest alt ID of that same underlying.
      Case Tags.UnderlyingSecurityAltID
        With Underlyings(Underlyings.Count - 1)
          .UnderlyingSecurityAltID.Add(New FIXSecurityAltID)
          .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count - 1).SecurityAltID = psValue
        End With
      Case Tags.UnderlyingSecurityAltIDSource
        With Underlyings(Underlyings.Count - 1)
          .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count - 1).SecurityAltIDSource = psValue
        End With
      Case 10035
        MDSource = psValue
      Case Tags.MarketSegmentID
        MarketSegmentID = psValue
      Case Tags.SecurityStatus
        SecurityStatus = psValue
      Case 28828
        FastMarketIndicator = psValue

      Case Else
        Return False
    End Select
    Return True
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim lxmlDoc As New XmlDocument
    Dim lxmlElem As XmlNode = lxmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    lxmlDoc.AppendChild(lxmlElem)

    ' Save Header info
    SaveBaseAttributes(lxmlElem)

    ' Save Attributes for this message
    XMLUtil.SaveAttribute(lxmlElem, "SecurityTradingStatus", SecurityTradingStatus)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityID", SecurityID)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityIDSource", SecurityIDSource)
    XMLUtil.SaveAttribute(lxmlElem, "HighPx", HighPx)
    XMLUtil.SaveAttribute(lxmlElem, "LowPx", LowPx)
    XMLUtil.SaveAttribute(lxmlElem, "HaltReason", HaltReason)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityTradingEvent", SecurityTradingEvent)
    Dim lxmlItemElem As XmlNode
    ' Each symbol becomes its own child element named Symbol, with the value in a Symbol
    ' attribute, in collection order.
    For Each lsSymbol As String In Symbols
      lxmlItemElem = lxmlDoc.CreateNode(XmlNodeType.Element, "Symbol", "")
      lxmlElem.AppendChild(lxmlItemElem)
      XMLUtil.SaveAttribute(lxmlItemElem, "Symbol", lsSymbol)
    Next
    XMLUtil.SaveAttribute(lxmlElem, "SecurityStatusReqID", SecurityStatusReqID)
    XMLUtil.SaveAttribute(lxmlElem, "CFICode", CFICode)
    ' Save Instrument List
    For Each lfixInstrumentLeg As FIXInstrumentLeg In InstrumentLegs
      lfixInstrumentLeg.AddMessageXML(lxmlElem)
    Next
    XMLUtil.SaveAttribute(lxmlElem, "TradingSessionID", TradingSessionID)
    XMLUtil.SaveAttribute(lxmlElem, "UnsolicitedIndicator", UnsolicitedIndicator)
    XMLUtil.SaveAttribute(lxmlElem, "LastPx", LastPx)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityType", SecurityType)
    XMLUtil.SaveAttribute(lxmlElem, "MaturityMonthYear", MaturityMonthYear)
    XMLUtil.SaveAttribute(lxmlElem, "MaturityDay", MaturityDay)
    XMLUtil.SaveAttribute(lxmlElem, "PutOrCall", PutOrCall)
    XMLUtil.SaveAttribute(lxmlElem, "StrikePrice", StrikePrice)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityExchange", SecurityExchange)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityDesc", SecurityDesc)
    XMLUtil.SaveAttribute(lxmlElem, "TransactTime", TransactTime)
    XMLUtil.SaveAttribute(lxmlElem, "TradeDate", TradeDate)
    XMLUtil.SaveAttribute(lxmlElem, "Text", Text)
    XMLUtil.SaveAttribute(lxmlElem, "MDSource", MDSource)
    XMLUtil.SaveAttribute(lxmlElem, "MarketSegmentID", MarketSegmentID)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityStatus", SecurityStatus)
    XMLUtil.SaveAttribute(lxmlElem, "FastMarketIndicator", FastMarketIndicator)

    For Each lfixInstrAttr As FIXInstAttrib In InstAttribs
      lfixInstrAttr.AddMessageXML(lxmlElem)
    Next
    For Each lfixUnderlying As FIXUnderlying In Underlyings
      lfixUnderlying.AddMessageXML(lxmlElem)
    Next


    Return lxmlElem.OuterXml
  End Function
End Class
