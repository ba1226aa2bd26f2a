' Models a FIX security list request body. It can be built into ASCII FIX bytes, filled back from
' parsed tags, or written out as one XML element. BuildMessageBytes starts from the inherited
' header text and then appends only the fields chosen by its MessageVersion case. ParseTag and
' BuildMessageXML handle all eight fields whatever the version. InitMessageData gives every field
' an empty string before any of this.
Imports System.Text
Imports System.Xml

Public Class MsgFIXSecurityListRequest
  Inherits MsgFIXBase

  Public SecurityReqID As String
  Public SecurityRequestType As String
  Public Symbol As String
  Public Product As String
  Public SecurityType As String
  Public OptPayoutType As String
  Public SubscriptionRequestType As String
  Public TradeDate As String

  Public Sub New()
    MyBase.New(MessageType.FIXSecurityListRequest, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXSecurityListRequest, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets the base data first, then blanks each field to "", so a field whose tag never arrives
  ''' reads as an empty string rather than Nothing.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    SecurityReqID = ""
    SecurityRequestType = ""
    Symbol = ""
    Product = ""
    SecurityType = ""
    OptPayoutType = ""
    SubscriptionRequestType = ""
    TradeDate = ""
  End Sub

  ' Note: The FixMsg and all fields START WITH The 1st body field.  It does NOT include the message header! (which is seq no, sender, target)
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsbFixMsg As New StringBuilder
    lsbFixMsg.Append(BaseBuildMessage)  ' Inherited method to add common message header

    ' Only CME_GBOX and BSE write body fields, and any other MessageVersion yields just the
    ' inherited header text because there is no Case Else. Symbol and TradeDate go out for
    ' CME_GBOX only; Product, SecurityType, OptPayoutType and SubscriptionRequestType go out for
    ' BSE only. SecurityReqID and SecurityRequestType go out for both.
    Select Case MessageVersion
      Case FixMessageVersion.CME_GBOX
        AddTag(lsbFixMsg, Tags.SecurityReqID, SecurityReqID, False)           'Position 4 - Required
        AddTag(lsbFixMsg, Tags.SecurityRequestType, SecurityRequestType, False) 'Position 5 - Required
        AddTag(lsbFixMsg, Tags.Symbol, Symbol, False) 'Position 7 - Optional
        AddTag(lsbFixMsg, Tags.TradeDate, TradeDate, True) 'Position 8 - Optional
      Case FixMessageVersion.BSE
        AddTag(lsbFixMsg, Tags.SecurityReqID, SecurityReqID, False)  'Mandatory
        AddTag(lsbFixMsg, Tags.SecurityRequestType, SecurityRequestType, False) 'Optional
        AddTag(lsbFixMsg, Tags.Product, Product, True)  'Optional
        AddTag(lsbFixMsg, Tags.SecurityType, SecurityType, True)
        AddTag(lsbFixMsg, Tags.OptPayoutType, OptPayoutType, True)
        AddTag(lsbFixMsg, Tags.SubscriptionRequestType, SubscriptionRequestType, False)  'Mandatory
    End Select

    ' ASCII encoding turns any character outside 0-127 in a field value into '?', so values must
    ' be plain ASCII to come back unchanged.
    Return Encoding.ASCII.GetBytes(lsbFixMsg.ToString)
  End Function

  ''' <summary>
  ''' Returns True once a tag belonging to this message has been stored, and False for any other
  ''' tag. A repeated tag overwrites the earlier value, and no check is made against the version.
  ''' </summary>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Select Case piTag
      Case Tags.SecurityReqID
        SecurityReqID = psValue
      Case Tags.SecurityRequestType
        SecurityRequestType = psValue
      Case Tags.Symbol
        Symbol = psValue
      Case Tags.Product
        Product = psValue
      Case Tags.SecurityType
        SecurityType = psValue
      Case Tags.OptPayoutType
        OptPayoutType = psValue
      Case Tags.SubscriptionRequestType
        SubscriptionRequestType = psValue
      Case Tags.TradeDate
        TradeDate = psValue
      Case Else
        Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' Writes every field as an attribute of a single root element named from MessageType's text,
  ''' after the header attributes. This happens regardless of which version's fields were actually
  ''' sent on the wire.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lxmlDoc As New XmlDocument
    Dim lxmlElem As XmlNode = lxmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    lxmlDoc.AppendChild(lxmlElem)

    ' Save Header info
    SaveBaseAttributes(lxmlElem)

    ' Save Attributes for this message
    XMLUtil.SaveAttribute(lxmlElem, "SecurityReqID", SecurityReqID)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityRequestType", SecurityRequestType)
    XMLUtil.SaveAttribute(lxmlElem, "Symbol", Symbol)
    XMLUtil.SaveAttribute(lxmlElem, "Product", Product)
    XMLUtil.SaveAttribute(lxmlElem, "SecurityType", SecurityType)
    XMLUtil.SaveAttribute(lxmlElem, "OptPayoutType", OptPayoutType)
    XMLUtil.SaveAttribute(lxmlElem, "SubscriptionRequestType", SubscriptionRequestType)
    XMLUtil.SaveAttribute(lxmlElem, "TradeDate", TradeDate)
    Return lxmlElem.OuterXml
  End Function
End Class
