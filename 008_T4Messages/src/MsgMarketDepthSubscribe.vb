' Carries a request to subscribe to a market's depth, turning its fields into a versioned binary
' payload and into an XML element for display. BuildMessageBytes writes every field in a fixed
' order. ParseMessageBytes reads the fields back in that order, skips any field newer than the
' sender's MessageVersion and fills it with a default, so the two methods must change together.
' InitMessageData resets the fields to their default values.
Imports System
Imports System.IO
Imports System.Xml
Imports T4.Messages.XMLUtil
Imports System.Text

Public Class MsgMarketDepthSubscribe
  Inherits MsgMarketBase
  ''' <summary>
  ''' Current layout version; ParseMessageBytes has a gate for each step from 1 to 6, so a new
  ''' trailing field needs this raised and a matching MessageVersion &gt; 6 branch.
  ''' </summary>
  Private Const mciMessageVersion As Short = 6

  Public ExchangeID As String
  Public DepthBuffer As DepthBuffer
  Public DepthLevels As DepthLevels
  Public CreateMarket As Boolean
  Public EnableHistory As Boolean
  Public EnableTradeVolume As Boolean
  Public ContractID As String
  Public MCQuotes As Boolean
  Public DueToConnection As Boolean
  Public Group As String

#Region " New "
  ' Used by msg factory and BuildMessage
  Public Sub New()
    MyBase.New(MessageType.MarketDepthSubscribe, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDepthSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
#End Region

#Region " Init buffers "
  ' Init all variables
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    CreateMarket = False
    ' True here matches the value ParseMessageBytes assigns when a version 1 payload lacks these
    ' two flags.
    EnableHistory = True
    EnableTradeVolume = True
    ContractID = ""
    Group = ""
    MCQuotes = False
  End Sub
#End Region


#Region " Parse and build "
  ' Get message values into buffer for transmission
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemStream, System.Text.Encoding.UTF8)

    ' Write data to send
    loWriter.Write(IfNull(MarketID, ""))
    loWriter.Write(IfNull(ExchangeID, ""))
    ' Enums are written as four-byte integers and cast back on parse, so any value round-trips,
    ' whether or not it has a name.
    loWriter.Write(CInt(DepthBuffer))
    loWriter.Write(CInt(DepthLevels))
    loWriter.Write(CreateMarket)
    loWriter.Write(EnableHistory)
    loWriter.Write(EnableTradeVolume)
    loWriter.Write(IfNull(ContractID, ""))
    loWriter.Write(MCQuotes)
    ' DueToConnection and Group go through the shared helpers rather than BinaryWriter, so
    ' ParseMessageBytes must read them with the matching ReadBoolean and ReadShortString.
    WriteBoolean(loWriter, DueToConnection)
    WriteShortString(loWriter, Group)

    Return loMemStream.ToArray
  End Function

  ' Populate message buffers with parsed values
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMemStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loMemStream, System.Text.Encoding.UTF8)

    ' Read message data
    MarketID = loReader.ReadString
    ExchangeID = loReader.ReadString
    DepthBuffer = CType(loReader.ReadInt32, DepthBuffer)
    DepthLevels = CType(loReader.ReadInt32, DepthLevels)
    CreateMarket = loReader.ReadBoolean

    ' Each gate reads only the fields present in that version; for example a version 3 payload
    ' yields ContractID from the bytes, while MCQuotes becomes False, DueToConnection True and
    ' Group empty.
    If MessageVersion > 1 Then
      EnableHistory = loReader.ReadBoolean
      EnableTradeVolume = loReader.ReadBoolean
    Else
      EnableHistory = True
      EnableTradeVolume = True
    End If

    If MessageVersion > 2 Then
      ContractID = loReader.ReadString
    Else
      ContractID = ""
    End If

    If MessageVersion > 3 Then
      MCQuotes = loReader.ReadBoolean
    Else
      MCQuotes = False
    End If

    If MessageVersion > 4 Then
      DueToConnection = ReadBoolean(loReader)
    Else
      DueToConnection = True
    End If

    If MessageVersion > 5 Then
      Group = ReadShortString(loReader)
    Else
      Group = ""
    End If

  End Sub
#End Region


#Region " XML "
  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New XmlDocument
    Dim loNode As XmlNode

    loNode = loXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loXMLDoc.AppendChild(loNode)

    SaveAttribute(loNode, "MarketID", MarketID)
    SaveAttribute(loNode, "ExchangeID", ExchangeID)
    SaveAttribute(loNode, "DepthBuffer", DepthBuffer.ToString)
    SaveAttribute(loNode, "DepthLevels", DepthLevels.ToString)
    SaveAttribute(loNode, "CreateMarket", CreateMarket.ToString)
    SaveAttribute(loNode, "EnableHistory", EnableHistory.ToString)
    SaveAttribute(loNode, "EnableTradeVolume", EnableTradeVolume.ToString)
    SaveAttribute(loNode, "ContractID", ContractID)
    SaveAttribute(loNode, "MCQuotes", MCQuotes.ToString)
    SaveAttribute(loNode, "DueToConnection", DueToConnection.ToString)
    SaveAttribute(loNode, "Group", Group)


    Return loNode.OuterXml
  End Function
#End Region

End Class
