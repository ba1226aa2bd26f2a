' Carries a port's status, its per-second traffic counters, its name, description and group, and a
' timestamp. BuildMessageBytes writes these in a fixed order unrelated to the declaration order:
' Group sits between the octet limit and the error counters, and PortDescription comes last.
' ParseMessageBytes reads that order back field by field. The status enum is sent as an Int32.
' BuildMessageXML emits all fifteen fields as attributes of one element.
Imports System.IO
Imports System.text

Public Class MsgTracePortStatus
  Inherits Message
  Private Const mciMessageVersion As Short = 7

  Public PortName As String
  Public PortDescription As String
  Public Time As Date
  Public PortStatus As PortStatus
  Public OutOctetsPerSecond As Int64
  Public InOctetsPerSecond As Int64
  Public OutUPacketsPerSecond As Int64
  Public InUPacketsPerSecond As Int64
  Public OutMPacketsPerSecond As Int64
  Public InMPacketsPerSecond As Int64
  Public OctetPerSecondLimit As Int64
  Public OutErrorsPerSecond As Int64
  Public InErrorsPerSecond As Int64
  Public OutQueueDropsPerSecond As Int64
  Public Group As String

  Public Sub New()
    MyBase.New(MessageType.TracePortStatus, MessageCategory.Misc, mciMessageVersion)
  End Sub 'New

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.TracePortStatus, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub 'New

  ''' <summary>
  ''' Only the strings are reset; Time, PortStatus and the counters are not touched here, so they
  ''' hold their type defaults until set.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    PortName = ""
    PortDescription = ""
    Group = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBinaryWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    oBinaryWriter.Write(IfNull(Me.PortName, ""))
    ' Apart from the three strings, the message has 8 bytes of ticks, 4 bytes of status and ten
    ' Int64 counters of 8 bytes each, 92 bytes in all.
    oBinaryWriter.Write(Me.Time.Ticks)
    ' Convert.ToInt32 writes the enum's underlying number as four bytes.
    oBinaryWriter.Write(Convert.ToInt32(Me.PortStatus))
    oBinaryWriter.Write(Me.OutOctetsPerSecond)
    oBinaryWriter.Write(Me.InOctetsPerSecond)
    oBinaryWriter.Write(Me.OctetPerSecondLimit)
    ' Group sits in the middle of the message, so the reader must read it after
    ' OctetPerSecondLimit and before OutErrorsPerSecond.
    oBinaryWriter.Write(IfNull(Me.Group, ""))
    oBinaryWriter.Write(Me.OutErrorsPerSecond)
    oBinaryWriter.Write(Me.InErrorsPerSecond)
    oBinaryWriter.Write(Me.OutUPacketsPerSecond)
    oBinaryWriter.Write(Me.InUPacketsPerSecond)
    oBinaryWriter.Write(Me.OutQueueDropsPerSecond)
    oBinaryWriter.Write(Me.OutMPacketsPerSecond)
    oBinaryWriter.Write(Me.InMPacketsPerSecond)
    ' PortDescription is written last, so it must also be read last.
    oBinaryWriter.Write(IfNull(Me.PortDescription, ""))

    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBinaryReader As New BinaryReader(oMemStream, Encoding.UTF8)

    Me.PortName = oBinaryReader.ReadString
    Me.Time = New Date(oBinaryReader.ReadInt64)
    ' CType accepts any Int32, including numbers that are not members of PortStatus; such a value
    ' shows up as its number in the XML.
    Me.PortStatus = CType(oBinaryReader.ReadInt32, PortStatus)
    Me.OutOctetsPerSecond = oBinaryReader.ReadInt64
    Me.InOctetsPerSecond = oBinaryReader.ReadInt64
    Me.OctetPerSecondLimit = oBinaryReader.ReadInt64
    Me.Group = oBinaryReader.ReadString
    Me.OutErrorsPerSecond = oBinaryReader.ReadInt64
    Me.InErrorsPerSecond = oBinaryReader.ReadInt64
    Me.OutUPacketsPerSecond = oBinaryReader.ReadInt64
    Me.InUPacketsPerSecond = oBinaryReader.ReadInt64
    Me.OutQueueDropsPerSecond = oBinaryReader.ReadInt64
    Me.OutMPacketsPerSecond = oBinaryReader.ReadInt64
    Me.InMPacketsPerSecond = oBinaryReader.ReadInt64
    Me.PortDescription = oBinaryReader.ReadString
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "PortName", PortName)
    XMLUtil.SaveAttribute(oNewNode, "PortDescription", PortDescription)
    XMLUtil.SaveAttribute(oNewNode, "Time", Time.ToString)
    XMLUtil.SaveAttribute(oNewNode, "PortStatus", PortStatus.ToString)
    XMLUtil.SaveAttribute(oNewNode, "OutOctetsPerSecond", OutOctetsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "InOctetsPerSecond", InOctetsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "OutUPacketsPerSecond", OutUPacketsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "InUPacketsPerSecond", InUPacketsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "OutMPacketsPerSecond", OutMPacketsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "InMPacketsPerSecond", InMPacketsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "OctetPerSecondLimit", OctetPerSecondLimit.ToString)
    XMLUtil.SaveAttribute(oNewNode, "Group", Group)
    XMLUtil.SaveAttribute(oNewNode, "OutErrorsPerSecond", OutErrorsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "InErrorsPerSecond", InErrorsPerSecond.ToString)
    XMLUtil.SaveAttribute(oNewNode, "OutQueueDropsPerSecond", OutQueueDropsPerSecond.ToString)

    Return oNewNode.OuterXml
  End Function
End Class
