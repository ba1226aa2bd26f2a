' Reports that a depth subscription for a market was rejected, using a payload laid out as a depth
' level marker, the market, a time and a mode, followed by slots for priced levels and a total
' traded volume that are always written as zero. BuildMessageBytes writes the whole layout, while
' ParseMessageBytes reads only the first four values and leaves the zero padding unread.
' BuildMessageXML shows the market, time and mode.
Imports System
Imports System.IO
Imports System.Xml
Imports T4.Messages.XMLUtil


Public Class MsgMarketDepthSubscribeReject
  Inherits MsgMarketBase
  Private Const mciMessageVersion As Short = 1

  ' message data fields
  Public Time As DateTime
  Public Mode As MarketMode

#Region " New "
  ' Used by msg factory and BuildMessage
  Public Sub New()
    MyBase.New(MessageType.MarketDepthSubscribeReject, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDepthSubscribeReject, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
#End Region

#Region " Init buffers "
  ' Init all variables
  Protected Overrides Sub InitMessageData()
  End Sub
#End Region

#Region " Parse and build "
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemStream, System.Text.Encoding.UTF8)

    ' Write data to send
    loWriter.Write(1) ' Depth level
    loWriter.Write(IfNull(MarketID, ""))
    ' Time travels as raw ticks, so its DateTimeKind is not carried; parse rebuilds it from the
    ' ticks alone.
    loWriter.Write(Time.Ticks)
    loWriter.Write(CInt(Mode))

    ' Priced levels
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    loWriter.Write(0)
    ' Total traded volume
    loWriter.Write(0L)

    Return loMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMemStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loMemStream, System.Text.Encoding.UTF8)

    ' Depth level
    loReader.ReadInt32()
    MarketID = loReader.ReadString
    Time = New DateTime(loReader.ReadInt64)
    Mode = CType(loReader.ReadInt32, MarketMode)

    ' The priced levels and the total traded volume are always zero.
  End Sub


#End Region

#Region " XML "
  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New XmlDocument
    Dim loNode As XmlNode

    loNode = loXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loXMLDoc.AppendChild(loNode)

    SaveAttribute(loNode, "MarketID", MarketID)
    SaveAttribute(loNode, "MarketIdent", MarketIdent)
    SaveAttribute(loNode, "Time", Time.ToString)
    SaveAttribute(loNode, "Mode", Mode.ToString)

    Return loNode.OuterXml
  End Function
#End Region

End Class
