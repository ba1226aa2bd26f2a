' Carries a start time and an end time and writes them as two Int64 tick counts, sixteen bytes in
' all. ParseMessageBytes reads them back in the same order. BuildMessageXML writes both times as
' culture-formatted attributes of one element. Nothing checks that StartTime comes before EndTime.
Imports System.IO
Imports System.Text

Public Class MsgTraceSubscribe
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public StartTime As Date
  Public EndTime As Date

  Public Sub New()
    MyBase.New(MessageType.TraceSubscribe, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.TraceSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub 'New

  ''' <summary>
  ''' Nothing is reset here, so both times keep the Date default of tick 0 until set; such a message
  ''' encodes as sixteen zero bytes.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBinaryWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    oBinaryWriter.Write(Me.StartTime.Ticks)
    oBinaryWriter.Write(Me.EndTime.Ticks)

    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBinaryReader As New BinaryReader(oMemStream, Encoding.UTF8)

    ' New Date(ticks) restores the instant but not the Kind, which comes back as Unspecified.
    Me.StartTime = New Date(oBinaryReader.ReadInt64)
    Me.EndTime = New Date(oBinaryReader.ReadInt64)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "StartTime", StartTime.ToString)
    XMLUtil.SaveAttribute(oNewNode, "EndTime", EndTime.ToString)

    Return oNewNode.OuterXml
  End Function

End Class
