' Builds one order book entry from seventeen text fields describing the instrument, side, volumes,
' limit and stop ticks, status, submit time, order identifiers, accounts, price type, maximum show
' and throttle threshold. The byte form joins them with "©" in a fixed order, adds a literal "1"
' as an extra field, ends with the inherited terminator and encodes the result as UTF-16. The XML
' form writes the seventeen fields as attributes but omits the literal field. InitMessageData
' gives the numeric-looking fields "0" and the rest an empty string.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml

Public Class MsgWTOrderBookItem
  Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

  Public IDLookup As String
  Public DescriptionLookup As String
  Public BuySell As String
  Public TotalFillVolume As String
  Public CurrentVolume As String
  Public CurrentLimitTicks As String
  Public Status As String
  Public SubmitTime As String
  Public UniqueIDLookup As String
  Public OrderType As String
  Public AggregateTrade As String
  Public AccountLookup As String
  Public CurrentStopTicks As String
  Public PriceTypeLookup As String
  Public AccountIDLookup As String
  Public CurrentMaxShow As String
  ''' <summary>
  ''' ThrottleThreshold is assigned only in InitMessageData, because the sixteen-argument
  ''' constructor has no parameter for it.
  ''' </summary>
  Public ThrottleThreshold As String


#End Region

  Const mciMessageVersion As Short = 2

#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTOrderBookItem, mciMessageVersion)
    InitMessageData()
  End Sub

  ''' <summary>
  ''' Sixteen arguments are assigned to the matching fields. ThrottleThreshold is left as Nothing,
  ''' and StringBuilder.Append writes a Nothing string as an empty field.
  ''' </summary>
  Public Sub New(ByVal sIDLookup As String,
                 ByVal sDescriptionLookup As String,
                 ByVal sBuySell As String,
                 ByVal sTotalFillVolume As String,
                 ByVal sCurrentVolume As String,
                 ByVal sCurrentLimitTicks As String,
                 ByVal sStatus As String,
                 ByVal sSubmitTime As String,
                 ByVal sUniqueIDLookup As String,
                 ByVal sOrderType As String,
                 ByVal sAggregateTrade As String,
                 ByVal sAccountLookup As String,
                 ByVal sCurrentStopTicks As String,
                 ByVal sPriceTypeLookup As String,
                 ByVal sAccountIDLookup As String,
                 ByVal sCurrentMakShow As String)

    MyBase.New(MessageType.WTOrderBookItem, mciMessageVersion)
    IDLookup = sIDLookup
    DescriptionLookup = sDescriptionLookup
    BuySell = sBuySell
    TotalFillVolume = sTotalFillVolume
    CurrentVolume = sCurrentVolume
    CurrentLimitTicks = sCurrentLimitTicks
    Status = sStatus
    SubmitTime = sSubmitTime
    UniqueIDLookup = sUniqueIDLookup
    OrderType = sOrderType
    AggregateTrade = sAggregateTrade
    AccountLookup = sAccountLookup
    CurrentStopTicks = sCurrentStopTicks
    PriceTypeLookup = sPriceTypeLookup
    AccountIDLookup = sAccountIDLookup
    CurrentMaxShow = sCurrentMakShow
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTOrderBookItem, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  ''' <summary>
  ''' Volume, tick, max-show and throttle fields default to "0" rather than an empty string, so a
  ''' default entry still carries numeric text in those positions.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    IDLookup = ""
    DescriptionLookup = ""
    BuySell = ""
    TotalFillVolume = "0"
    CurrentVolume = "0"
    CurrentLimitTicks = "0"
    Status = ""
    SubmitTime = ""
    UniqueIDLookup = ""
    OrderType = ""
    AggregateTrade = ""
    AccountLookup = ""
    CurrentStopTicks = "0"
    PriceTypeLookup = ""
    AccountIDLookup = ""
    CurrentMaxShow = "0"
    ThrottleThreshold = "0"
  End Sub

  ''' <summary>
  ''' The payload has eighteen positions separated by seventeen "©" characters. Positions one to
  ''' fifteen are the fields from IDLookup through AccountIDLookup, position sixteen is the literal
  ''' "1", and positions seventeen and eighteen are CurrentMaxShow and ThrottleThreshold.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    s.Append(IDLookup)
    s.Append("©")
    s.Append(DescriptionLookup)
    s.Append("©")
    s.Append(BuySell)
    s.Append("©")
    s.Append(TotalFillVolume)
    s.Append("©")
    s.Append(CurrentVolume)
    s.Append("©")
    s.Append(CurrentLimitTicks)
    s.Append("©")
    s.Append(Status)
    s.Append("©")
    s.Append(SubmitTime)
    s.Append("©")
    s.Append(UniqueIDLookup)
    s.Append("©")
    s.Append(OrderType)
    s.Append("©")
    s.Append(AggregateTrade)
    s.Append("©")
    s.Append(AccountLookup)
    s.Append("©")
    s.Append(CurrentStopTicks)
    s.Append("©")
    s.Append(PriceTypeLookup)
    s.Append("©")
    s.Append(AccountIDLookup)
    s.Append("©")
    ' This value comes from no field, so every entry sends "1" in position sixteen regardless of
    ' its data.
    s.Append("1") 'Execution type
    s.Append("©")
    s.Append(CurrentMaxShow)
    s.Append("©")
    s.Append(ThrottleThreshold)
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  ''' <summary>
  ''' The attributes follow the field list; the literal position-sixteen value from the byte form
  ''' has no attribute here.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

    XMLUtil.SaveAttribute(objRootNode, "IDLookup", IDLookup)
    XMLUtil.SaveAttribute(objRootNode, "DescriptionLookup", DescriptionLookup)
    XMLUtil.SaveAttribute(objRootNode, "BuySell", BuySell)
    XMLUtil.SaveAttribute(objRootNode, "TotalFillVolume", TotalFillVolume)
    XMLUtil.SaveAttribute(objRootNode, "CurrentVolume", CurrentVolume)
    XMLUtil.SaveAttribute(objRootNode, "CurrentLimitTicks", CurrentLimitTicks)
    XMLUtil.SaveAttribute(objRootNode, "Status", Status)
    XMLUtil.SaveAttribute(objRootNode, "SubmitTime", SubmitTime)
    XMLUtil.SaveAttribute(objRootNode, "UniqueIDLookup", UniqueIDLookup)
    XMLUtil.SaveAttribute(objRootNode, "OrderType", OrderType)
    XMLUtil.SaveAttribute(objRootNode, "AggregateTrade", AggregateTrade)
    XMLUtil.SaveAttribute(objRootNode, "AccountLookup", AccountLookup)
    XMLUtil.SaveAttribute(objRootNode, "CurrentStopTicks", CurrentStopTicks)
    XMLUtil.SaveAttribute(objRootNode, "PriceTypeLookup", PriceTypeLookup)
    XMLUtil.SaveAttribute(objRootNode, "AccountIDLookup", AccountIDLookup)
    XMLUtil.SaveAttribute(objRootNode, "CurrentMaxShow", CurrentMaxShow)
    XMLUtil.SaveAttribute(objRootNode, "ThrottleThreshold", ThrottleThreshold)

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
