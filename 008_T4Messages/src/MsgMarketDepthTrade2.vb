Imports System
Imports System.IO
Imports System.Xml
Imports T4.Messages.XMLUtil

''' <summary>
''' Trade update for one market: the total traded volume and the last trade's price in ticks and
''' its volume.
''' </summary>
Public Class MsgMarketDepthTrade2
  Inherits MsgMarketBase
  ''' <summary>
  ''' Message version written with messages built by the parameterless constructor; the data
  ''' constructor also passes it to the base, along with the version that the received bytes carry.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ' message data fields
  Public Time As DateTime
  Public TotalTradedVolume As Integer
  Public LastTradeTicks As Integer
  Public LastTradeVolume As Integer
  Public DueToSpread As Boolean
  Public AtBidOrOffer As BuySell

#Region " New "
  ' Used by msg factory and BuildMessage
  Public Sub New()
    MyBase.New(MessageType.MarketDepthTrade2, MessageCategory.Depth, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds the message from received payload bytes, where piMessageVersion is the version those
  ''' bytes were written with.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDepthTrade2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
#End Region

#Region " Init buffers "
  ' Init all variables
  Protected Overrides Sub InitMessageData()
  End Sub
#End Region

#Region " XML "

  ''' <summary>
  ''' Wire layout in order: MarketID, Time as Int64 ticks, three Int32 trade fields, an Int64
  ''' placeholder, the DueToSpread flag, then one byte for the side.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemStream, System.Text.Encoding.UTF8)

    ' Write data to send
    WriteShortString(loWriter, IfNull(MarketID, ""))
    ' Only the tick count is stored, so the DateTime's Kind is lost and comes back as Unspecified
    ' when parsed.
    loWriter.Write(Time.Ticks)
    loWriter.Write(TotalTradedVolume)
    loWriter.Write(LastTradeTicks)
    loWriter.Write(LastTradeVolume)

    ' Levels - deprecated
    loWriter.Write(CLng(-2))
    WriteBoolean(loWriter, DueToSpread)
    ' Written as a single byte, so every BuySell value must fit in a byte.
    WriteInt(loWriter, CInt(AtBidOrOffer), IntSize.Byte)

    Return loMemStream.ToArray
  End Function

  ''' <summary>
  ''' Must read the same fields, in the same order and widths, that BuildMessageBytes writes. A
  ''' change to one side without the other misaligns every later field, and short input makes
  ''' BinaryReader throw EndOfStreamException.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMemStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loMemStream, System.Text.Encoding.UTF8)

    MarketID = ReadShortString(loReader)
    Time = New DateTime(loReader.ReadInt64)
    TotalTradedVolume = loReader.ReadInt32
    LastTradeTicks = loReader.ReadInt32
    LastTradeVolume = loReader.ReadInt32

    ' Levels - deprecated
    loReader.ReadInt64()
    DueToSpread = ReadBoolean(loReader)
    ' The byte is cast straight to BuySell, with no check that it is a defined member.
    AtBidOrOffer = CType(ReadInt(loReader, IntSize.Byte), BuySell)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New XmlDocument
    Dim loNode As XmlNode

    loNode = loXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loXMLDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "MarketID", MarketID, False)
    XMLUtil.SaveAttribute(loNode, "MarketIdent", MarketIdent)
    ' Unlike the binary form, Time appears here as text formatted for the current culture.
    XMLUtil.SaveAttribute(loNode, "Time", Time.ToString, False)
    XMLUtil.SaveAttribute(loNode, "TotalTradedVolume", TotalTradedVolume.ToString, False)
    XMLUtil.SaveAttribute(loNode, "LastTradeTicks", LastTradeTicks.ToString, False)
    XMLUtil.SaveAttribute(loNode, "LastTradeVolume", LastTradeVolume.ToString, False)
    XMLUtil.SaveAttribute(loNode, "DueToSpread", DueToSpread.ToString, False)
    XMLUtil.SaveAttribute(loNode, "AtBidOrOffer", AtBidOrOffer.ToString, False)

    ' Returns only the single element's markup, without an XML declaration.
    Return loNode.OuterXml
  End Function
#End Region

End Class
