' Models a FIX security status request with six string fields. BuildMessageBytes appends the
' inherited header text and then a version-specific subset. CME_GBOX and BSE send the same three
' tags, HKEX sends all six, and any other version sends only the header. ParseTag stores any of
' the six tags regardless of version, and BuildMessageXML writes all of them as attributes.
Imports System.Text
Imports System.Xml

Public Class MsgFIXSecurityStatusRequest
  Inherits MsgFIXBase

  Public SecurityStatusReqID As String
  Public Symbol As String
  Public SubscriptionRequestType As String
  Public SecurityIDSource As String
  Public SecurityType As String
  Public TradingSessionID As String

  Public Sub New()
    MyBase.New(MessageType.FIXSecurityStatusRequest, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXSecurityStatusRequest, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Blanks every field after the base reset, so fields hold "" rather than Nothing when they are
  ''' built into bytes or written to XML.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    SecurityStatusReqID = ""
    Symbol = ""
    SubscriptionRequestType = ""
    SecurityIDSource = ""
    SecurityType = ""
    TradingSessionID = ""
  End Sub

  ' Note: The FixMsg and all fields START WITH The 1st body field.  It does NOT include the message header! (which is seq no, sender, target)
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsbFixMsg As New StringBuilder
    lsbFixMsg.Append(BaseBuildMessage)  ' Inherited method to add common message header

    ' CME_GBOX and BSE write the same three tags in the same order. SecurityIDSource, SecurityType
    ' and TradingSessionID go out only for HKEX.
    Select Case MessageVersion
      Case FixMessageVersion.CME_GBOX
        AddTag(lsbFixMsg, Tags.SecurityStatusReqID, SecurityStatusReqID, False)           'Position 4 - Required
        AddTag(lsbFixMsg, Tags.Symbol, Symbol, False) 'Position 5 - Optional
        AddTag(lsbFixMsg, Tags.SubscriptionRequestType, SubscriptionRequestType, False) 'Position 6 - Optional
      Case FixMessageVersion.BSE
        AddTag(lsbFixMsg, Tags.SecurityStatusReqID, SecurityStatusReqID, False)           'Position 4 - Required
        AddTag(lsbFixMsg, Tags.Symbol, Symbol, False) 'Position 5 - Optional
        AddTag(lsbFixMsg, Tags.SubscriptionRequestType, SubscriptionRequestType, False) 'Position 6 - Optional
      Case FixMessageVersion.HKEX
        AddTag(lsbFixMsg, Tags.SecurityStatusReqID, SecurityStatusReqID, False)           'Position 4 - Required
        AddTag(lsbFixMsg, Tags.Symbol, Symbol, False) 'Position 5 - Optional
        AddTag(lsbFixMsg, Tags.SecurityIDSource, SecurityIDSource, False) 'Position 6 - Optional
        AddTag(lsbFixMsg, Tags.SecurityType, SecurityType, False) 'Position 7 - Optional
        AddTag(lsbFixMsg, Tags.SubscriptionRequestType, SubscriptionRequestType, False) 'Position 8 - Optional
        AddTag(lsbFixMsg, Tags.TradingSessionID, TradingSessionID, False) 'Position 9 - Optional
    End Select

    ' Any non-ASCII character in a field becomes '?' under ASCII encoding.
    Return Encoding.ASCII.GetBytes(lsbFixMsg.ToString)
  End Function

  ''' <summary>
  ''' Returns True once one of the six tags is stored and False for any other tag. A repeated tag
  ''' keeps the last value received.
  ''' </summary>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Select Case piTag
      Case Tags.SecurityStatusReqID
        SecurityStatusReqID = psValue
      Case Tags.Symbol
        Symbol = psValue
      Case Tags.SubscriptionRequestType
        SubscriptionRequestType = psValue
      Case Tags.SecurityIDSource
        SecurityIDSource = psValue
      Case Tags.SecurityType
        SecurityType = psValue
      Case Tags.TradingSessionID
        TradingSessionID = psValue
      Case Else
        Return False
    End Select
    Return True
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim lxmlDoc As New XmlDocument
    ' The root element is named from MessageType's text. Header attributes come first, then all
    ' six fields, whichever version's layout was used on the wire.
    Dim lxmlElem As XmlNode = lxmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    lxmlDoc.AppendChild(lxmlElem)

    ' Save Header info
    SaveBaseAttributes(lxmlElem)

    ' Save Attributes for this message
    XMLUtil.SaveAttribute(lxmlElem, "SecurityStatusReqID", SecurityStatusReqID, False)
    XMLUtil.SaveAttribute(lxmlElem, "Symbol", Symbol, False)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityIDSource", SecurityIDSource, False)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityType", SecurityType, False)

    XMLUtil.SaveAttribute(lxmlElem, "SubscriptionRequestType", SubscriptionRequestType, False)
    XMLUtil.SaveAttribute(lxmlElem, "TradingSessionID", TradingSessionID, False)
    Return lxmlElem.OuterXml
  End Function
End Class
