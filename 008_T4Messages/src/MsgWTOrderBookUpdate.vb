' Builds an order book update carrying fifteen text fields for volumes, ticks, status, submit
' time, identifiers, accounts, price type, a sound flag, maximum show and throttle threshold. Its
' byte layout begins with three empty positions, so each field sits at the same position it has in
' the order book item payload. Those positions run from TotalFillVolume at four to
' ThrottleThreshold at eighteen, with PlaySound at sixteen. The XML form lists the fifteen fields
' as attributes and has no counterpart for the empty leading positions.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Xml
Public Class MsgWTOrderBookUpdate
  Inherits WTMessage

#Region " Message Body Data Fields and their assigned initial values "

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
  ''' <summary>
  ''' PlaySound travels in position sixteen, the slot where the order book item payload sends its
  ''' literal "1".
  ''' </summary>
  Public PlaySound As String
  Public CurrentMaxShow As String
  Public ThrottleThreshold As String

#End Region

  Const mciMessageVersion As Short = 2

#Region " Class Constructors "

  Public Sub New()
    MyBase.New(MessageType.WTOrderBookUpdate, mciMessageVersion)
    InitMessageData()
  End Sub

  ''' <summary>
  ''' Every parameter is a String whatever its prefix suggests. Fourteen fields are assigned here,
  ''' and ThrottleThreshold is left as Nothing, which Append writes as an empty field.
  ''' </summary>
  Public Sub New(ByVal iTotalFillVolume As String,
                 ByVal iCurrentVolume As String,
                 ByVal dCurrentLimitTicks As String,
                 ByVal sStatus As String,
                 ByVal sSubmitTime As String,
                 ByVal sUniqueIDLookup As String,
                 ByVal sOrderType As String,
                 ByVal sAggregateTrade As String,
                 ByVal sAccountLookup As String,
                 ByVal dCurrentStopTicks As String,
                 ByVal sPriceTypeLookup As String,
                 ByVal sAccountIDLookup As String,
                 ByVal sPlaySound As String,
                 ByVal iCurrentMakShow As String)

    MyBase.New(MessageType.WTOrderBookUpdate, mciMessageVersion)
    TotalFillVolume = iTotalFillVolume
    CurrentVolume = iCurrentVolume
    CurrentLimitTicks = dCurrentLimitTicks
    Status = sStatus
    SubmitTime = sSubmitTime
    UniqueIDLookup = sUniqueIDLookup
    OrderType = sOrderType
    AggregateTrade = sAggregateTrade
    AccountLookup = sAccountLookup
    CurrentStopTicks = dCurrentStopTicks
    PriceTypeLookup = sPriceTypeLookup
    AccountIDLookup = sAccountIDLookup
    PlaySound = sPlaySound
    CurrentMaxShow = iCurrentMakShow
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.WTOrderBookUpdate, piMessageVersion, mciMessageVersion, pbData)
  End Sub

#End Region

#Region " Message Utility Functions "

  ''' <summary>
  ''' Unlike the order book item, the volume and tick fields default to empty strings here. Only
  ''' PlaySound and ThrottleThreshold start as "0".
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    TotalFillVolume = ""
    CurrentVolume = ""
    CurrentLimitTicks = ""
    Status = ""
    SubmitTime = ""
    UniqueIDLookup = ""
    OrderType = ""
    AggregateTrade = ""
    AccountLookup = ""
    CurrentStopTicks = ""
    PriceTypeLookup = ""
    AccountIDLookup = ""
    PlaySound = "0"
    CurrentMaxShow = ""
    ThrottleThreshold = "0"
  End Sub

  ''' <summary>
  ''' Eighteen positions are written with seventeen "©" separators, so a reader can split update and
  ''' item payloads the same way.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim s As StringBuilder = New StringBuilder()

    ' These three empty positions stand where the item payload has IDLookup, DescriptionLookup and
    ' BuySell, and they keep TotalFillVolume at position four.
    s.Append("")
    s.Append("©")
    s.Append("")
    s.Append("©")
    s.Append("")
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
    s.Append(PlaySound)
    s.Append("©")
    s.Append(CurrentMaxShow)
    s.Append("©")
    s.Append(ThrottleThreshold)
    s.Append(m_sTerminator)

    Return System.Text.Encoding.Unicode.GetBytes(s.ToString)
  End Function

  ''' <summary>
  ''' Only the fifteen real fields become attributes; the three empty leading byte positions have no
  ''' XML counterpart.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim objMsgDoc As XmlDocument = New XmlDocument()
    Dim objRootNode As XmlNode = objMsgDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

    objMsgDoc.AppendChild(objRootNode)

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
    XMLUtil.SaveAttribute(objRootNode, "PlaySound", PlaySound)
    XMLUtil.SaveAttribute(objRootNode, "CurrentMaxShow", CurrentMaxShow)
    XMLUtil.SaveAttribute(objRootNode, "ThrottleThreshold", ThrottleThreshold)

    Return objRootNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub

#End Region

End Class
