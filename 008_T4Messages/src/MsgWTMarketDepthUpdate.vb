' Builds a market depth snapshot made of twelve text fields, covering identifiers, trade ticks and
' volumes, high and low ticks, net change, bid and offer depth, and market month. The byte form
' writes the fields in a fixed order, separated by "©" and ending with the inherited terminator,
' then encodes the result as UTF-16. The XML form writes the same twelve values as attributes of
' one element. Every field is a String, so numeric values arrive already formatted and are passed
' through untouched.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTMarketDepthUpdate
Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

  Public IDLookup As String
  Public DescriptionLookup As String
  Public LastTradeTicks As String
  Public LastTradeVolume As String
  Public Mode As String
  Public TotalTradedVolume As String
  Public HighTicks As String
  Public LowTicks As String
  Public NetChange As String
  Public BidDepth As String
  Public OfferDepth As String
  Public MarketMonth As String

#End Region

  Const mciMessageVersion As Short = 2

#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTMarketDepthUpdate, mciMessageVersion)
    InitMessageData()
  End Sub

  ''' <summary>
  ''' Arguments map one-to-one onto fields in declaration order. Callers must supply already
  ''' formatted text, because nothing is converted or validated here.
  ''' </summary>
  Public Sub New(ByVal sIDLookup As String,
                 ByVal sDescriptionLookup As String,
                 ByVal sLastTradeTicks As String,
                 ByVal sLastTradeVolume As String,
                 ByVal sMode As String,
                 ByVal sTotalTradedVolume As String,
                 ByVal sHighTicks As String,
                 ByVal sLowTicks As String,
                 ByVal sNetChange As String,
                 ByVal sBidDepth As String,
                 ByVal sOfferDepth As String,
                 ByVal sMarketMonth As String)

    MyBase.New(MessageType.WTMarketDepthUpdate, mciMessageVersion)
    IDLookup = sIDLookup
    DescriptionLookup = sDescriptionLookup
    LastTradeTicks = sLastTradeTicks
    LastTradeVolume = sLastTradeVolume
    Mode = sMode
    TotalTradedVolume = sTotalTradedVolume
    HighTicks = sHighTicks
    LowTicks = sLowTicks
    NetChange = sNetChange
    BidDepth = sBidDepth
    OfferDepth = sOfferDepth
    MarketMonth = sMarketMonth
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTMarketDepthUpdate, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  ''' <summary>
  ''' Every field starts as an empty string, so a default message still writes all twelve positions:
  ''' eleven "©" separators with nothing between them.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    IDLookup = ""
    DescriptionLookup = ""
    LastTradeTicks = ""
    LastTradeVolume = ""
    Mode = ""
    TotalTradedVolume = ""
    HighTicks = ""
    LowTicks = ""
    NetChange = ""
    BidDepth = ""
    OfferDepth = ""
    MarketMonth = ""
  End Sub

  ''' <summary>
  ''' The field order here is the wire layout, so reordering or inserting a field shifts every later
  ''' position for whoever splits the text on "©". For example, an IDLookup of "X" with all other
  ''' fields empty gives "X" followed by eleven "©" and the terminator.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(IDLookup)
    s.Append("©")
    s.Append(DescriptionLookup)
    s.Append("©")
    s.Append(LastTradeTicks)
    s.Append("©")
    s.Append(LastTradeVolume)
    s.Append("©")
    s.Append(Mode)
    s.Append("©")
    s.Append(TotalTradedVolume)
    s.Append("©")
    s.Append(HighTicks)
    s.Append("©")
    s.Append(LowTicks)
    s.Append("©")
    s.Append(NetChange)
    s.Append("©")
    s.Append(BidDepth)
    s.Append("©")
    s.Append(OfferDepth)
    s.Append("©")
    s.Append(MarketMonth)
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  ''' <summary>
  ''' Attribute names match the field names. XML attributes carry their own names, so their order
  ''' does not matter the way the byte order does.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    XMLUtil.SaveAttribute(objRootNode, "IDLookup", IDLookup)
    XMLUtil.SaveAttribute(objRootNode, "DescriptionLookup", DescriptionLookup)
    XMLUtil.SaveAttribute(objRootNode, "LastTradeTicks", LastTradeTicks)
    XMLUtil.SaveAttribute(objRootNode, "LastTradeVolume", LastTradeVolume)
    XMLUtil.SaveAttribute(objRootNode, "Mode", Mode)
    XMLUtil.SaveAttribute(objRootNode, "TotalTradedVolume", TotalTradedVolume)
    XMLUtil.SaveAttribute(objRootNode, "HighTicks", HighTicks)
    XMLUtil.SaveAttribute(objRootNode, "LowTicks", LowTicks)
    XMLUtil.SaveAttribute(objRootNode, "NetChange", NetChange)
    XMLUtil.SaveAttribute(objRootNode, "BidDepth", BidDepth)
    XMLUtil.SaveAttribute(objRootNode, "OfferDepth", OfferDepth)
    XMLUtil.SaveAttribute(objRootNode, "MarketMonth", MarketMonth)

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
