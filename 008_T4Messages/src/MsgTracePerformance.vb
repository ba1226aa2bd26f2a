' Carries a snapshot of one machine's load and network counters. It covers CPU, memory, thread and
' NIC figures, connection counts, UDP and IP packet counters, ping time and status, a group name
' and a connected flag. BuildMessageBytes writes these in a fixed order that differs from the
' declaration order, and ParseMessageBytes must read that same order field by field. Any change to
' one of these methods needs the same change in the other. BuildMessageXML writes every field as
' an attribute of one element named after MessageType.
Imports System.IO
Imports System.Text

Public Class MsgTracePerformance
  Inherits Message
  Private Const mciMessageVersion As Short = 5

  Public MachineName As String
  Public Group As String
  Public Connected As Boolean
  Public Time As Date
  Public NumberOfCPUs As Integer
  Public CPUUsage As Single
  Public CPUFreqUsage As Single
  Public MemoryUsage As Single
  Public AvailableMemory As Single
  Public SystemThreads As Single
  Public NICBandwidth As Single
  Public NICUsage As Single
  Public Connections As Int64
  Public MaxConnections As Int64
  Public UDPDatagramsReceived As Int64
  Public UDPDatagramsSent As Int64
  Public UDPDatagramsErrors As Int64
  Public UDPListeners As Integer
  Public IPReceivedPackets As Int64
  Public IPReceivedDiscards As Int64
  Public IPSentPackets As Int64
  Public IPSentDiscards As Int64
  Public Ping As Int64
  Public PingStatus As String

  Public Sub New()
    MyBase.New(MessageType.TracePerformance, MessageCategory.Misc, mciMessageVersion)
  End Sub 'New

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.TracePerformance, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub 'New

  ''' <summary>
  ''' Only the three strings are reset here; the numeric fields, Connected and Time are not touched
  ''' and keep their type defaults of zero, False and tick 0.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MachineName = ""
    Group = ""
    PingStatus = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBinaryWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    oBinaryWriter.Write(IfNull(Me.MachineName, ""))
    ' Time is sent as an Int64 tick count, so its Kind is not preserved.
    oBinaryWriter.Write(Me.Time.Ticks)
    ' After the machine name come 8 bytes of ticks, a 4-byte CPU count and six 4-byte Singles, 36
    ' bytes in all. The 4-byte zero slot follows, so Group starts 40 bytes after the end of the
    ' name.
    oBinaryWriter.Write(Me.NumberOfCPUs)
    oBinaryWriter.Write(Me.CPUUsage)
    oBinaryWriter.Write(Me.MemoryUsage)
    oBinaryWriter.Write(Me.AvailableMemory)
    oBinaryWriter.Write(Me.SystemThreads)
    oBinaryWriter.Write(Me.NICBandwidth)
    oBinaryWriter.Write(Me.NICUsage)
    ' The literal 0 is an Integer, so this writes a four-byte Int32 zero that the reader skips
    ' with ReadInt32; giving the literal another type would shift every later field.
    oBinaryWriter.Write(0)
    oBinaryWriter.Write(IfNull(Me.Group, ""))
    oBinaryWriter.Write(Me.Ping)
    ' CPUFreqUsage is written here, after Ping, even though it is declared next to CPUUsage.
    oBinaryWriter.Write(Me.CPUFreqUsage)
    ' Connected and PingStatus use WriteBoolean and WriteShortString instead of the writer's own
    ' methods, so the reader must use ReadBoolean and ReadShortString for exactly these two
    ' fields.
    WriteBoolean(oBinaryWriter, Me.Connected)
    WriteShortString(oBinaryWriter, PingStatus)
    ' Ten counters end the message: nine Int64 values of eight bytes each and UDPListeners as a
    ' four-byte Int32, 76 bytes in all.
    oBinaryWriter.Write(Me.Connections)
    oBinaryWriter.Write(Me.MaxConnections)
    oBinaryWriter.Write(Me.UDPDatagramsReceived)
    oBinaryWriter.Write(Me.UDPDatagramsSent)
    oBinaryWriter.Write(Me.UDPDatagramsErrors)
    oBinaryWriter.Write(Me.UDPListeners)
    oBinaryWriter.Write(Me.IPReceivedPackets)
    oBinaryWriter.Write(Me.IPReceivedDiscards)
    oBinaryWriter.Write(Me.IPSentPackets)
    oBinaryWriter.Write(Me.IPSentDiscards)

    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBinaryReader As New BinaryReader(oMemStream, Encoding.UTF8)

    ' Each read mirrors a write in BuildMessageBytes; reading one field with the wrong width
    ' misaligns every field after it.
    Me.MachineName = oBinaryReader.ReadString
    Me.Time = New Date(oBinaryReader.ReadInt64)
    Me.NumberOfCPUs = oBinaryReader.ReadInt32
    Me.CPUUsage = oBinaryReader.ReadSingle
    Me.MemoryUsage = oBinaryReader.ReadSingle
    Me.AvailableMemory = oBinaryReader.ReadSingle
    Me.SystemThreads = oBinaryReader.ReadSingle
    Me.NICBandwidth = oBinaryReader.ReadSingle
    Me.NICUsage = oBinaryReader.ReadSingle
    ' The Int32 zero slot.
    oBinaryReader.ReadInt32()
    Me.Group = oBinaryReader.ReadString
    Me.Ping = oBinaryReader.ReadInt64
    Me.CPUFreqUsage = oBinaryReader.ReadSingle
    Me.Connected = ReadBoolean(oBinaryReader)
    Me.PingStatus = ReadShortString(oBinaryReader)
    Me.Connections = oBinaryReader.ReadInt64
    Me.MaxConnections = oBinaryReader.ReadInt64
    Me.UDPDatagramsReceived = oBinaryReader.ReadInt64
    Me.UDPDatagramsSent = oBinaryReader.ReadInt64
    Me.UDPDatagramsErrors = oBinaryReader.ReadInt64
    ' UDPListeners is the only Int32 among the trailing counters and must be read as four bytes.
    Me.UDPListeners = oBinaryReader.ReadInt32
    Me.IPReceivedPackets = oBinaryReader.ReadInt64
    Me.IPReceivedDiscards = oBinaryReader.ReadInt64
    Me.IPSentPackets = oBinaryReader.ReadInt64
    Me.IPSentDiscards = oBinaryReader.ReadInt64
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "MachineName", MachineName)
    XMLUtil.SaveAttribute(oNewNode, "Group", Group)
    ' Connected and the connection, UDP and IP counters are passed to SaveAttribute without
    ' ToString, unlike the other numbers, so their text form is left to XMLUtil.
    XMLUtil.SaveAttribute(oNewNode, "Connected", Connected)
    ' Time.ToString and the Single ToString calls use the current culture, so date formats and
    ' decimal separators follow machine settings.
    XMLUtil.SaveAttribute(oNewNode, "Time", Time.ToString)
    XMLUtil.SaveAttribute(oNewNode, "NumberOfCPUs", NumberOfCPUs.ToString)
    XMLUtil.SaveAttribute(oNewNode, "CPUUsage", CPUUsage.ToString)
    XMLUtil.SaveAttribute(oNewNode, "CPUFreqUsage", CPUFreqUsage.ToString)
    XMLUtil.SaveAttribute(oNewNode, "MemoryUsage", MemoryUsage.ToString)
    XMLUtil.SaveAttribute(oNewNode, "AvailableMemory", AvailableMemory.ToString)
    XMLUtil.SaveAttribute(oNewNode, "SystemThreads", SystemThreads.ToString)
    XMLUtil.SaveAttribute(oNewNode, "NICBandwidth", NICBandwidth.ToString)
    XMLUtil.SaveAttribute(oNewNode, "NICUsage", NICUsage.ToString)
    XMLUtil.SaveAttribute(oNewNode, "Ping", Ping.ToString)
    XMLUtil.SaveAttribute(oNewNode, "PingStatus", PingStatus)
    XMLUtil.SaveAttribute(oNewNode, "Connections", Connections)
    XMLUtil.SaveAttribute(oNewNode, "MaxConnections", MaxConnections)
    XMLUtil.SaveAttribute(oNewNode, "UDPDatagramsReceived", UDPDatagramsReceived)
    XMLUtil.SaveAttribute(oNewNode, "UDPDatagramsSent", UDPDatagramsSent)
    XMLUtil.SaveAttribute(oNewNode, "UDPDatagramsErrors", UDPDatagramsErrors)
    XMLUtil.SaveAttribute(oNewNode, "UDPListeners", UDPListeners)
    XMLUtil.SaveAttribute(oNewNode, "IPReceivedPackets", IPReceivedPackets)
    XMLUtil.SaveAttribute(oNewNode, "IPReceivedDiscards", IPReceivedDiscards)
    XMLUtil.SaveAttribute(oNewNode, "IPSentPackets", IPSentPackets)
    XMLUtil.SaveAttribute(oNewNode, "IPSentDiscards", IPSentDiscards)

    Return oNewNode.OuterXml
  End Function
End Class
