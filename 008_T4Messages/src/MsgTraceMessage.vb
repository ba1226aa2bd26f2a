' Carries one trace entry: an ID, a machine name, a trace file, a timestamp, a thread, the text
' and a category. BuildMessageBytes writes the six strings as length-prefixed UTF-8, with the time
' as an Int64 tick count between TraceFile and Thread. ParseMessageBytes reads that same sequence
' back. BuildMessageXML emits the same fields as attributes of one element, in a different order.
Imports System.IO
Imports System.Text

Public Class MsgTraceMessage
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  Public MessageID As String
  Public MachineName As String
  Public TraceFile As String
  Public Time As Date
  Public Thread As String
  Public Message As String
  Public Category As String

  Public Sub New()
    MyBase.New(MessageType.TraceMessage, MessageCategory.Misc, mciMessageVersion)
  End Sub 'New

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.TraceMessage, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub 'New

  ''' <summary>
  ''' Time is not reset here, so it keeps the Date default of tick 0 until set.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MessageID = ""
    MachineName = ""
    TraceFile = ""
    Thread = ""
    Message = ""
    Category = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBinaryWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    ' IfNull with an empty default is applied to each string because BinaryWriter.Write(String)
    ' rejects Nothing.
    oBinaryWriter.Write(IfNull(MessageID, ""))
    oBinaryWriter.Write(IfNull(MachineName, ""))
    oBinaryWriter.Write(IfNull(TraceFile, ""))
    ' Only the tick count is sent, so the Date's Kind is lost; New Date(ticks) on the reading side
    ' gives an Unspecified kind.
    oBinaryWriter.Write(Time.Ticks)
    oBinaryWriter.Write(IfNull(Thread, ""))
    oBinaryWriter.Write(IfNull(Message, ""))
    oBinaryWriter.Write(IfNull(Category, ""))

    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBinaryReader As New BinaryReader(oMemStream, Encoding.UTF8)

    ' ReadString returns an empty string rather than Nothing for an empty entry, so no IfNull is
    ' needed on this side.
    MessageID = oBinaryReader.ReadString
    MachineName = oBinaryReader.ReadString
    TraceFile = oBinaryReader.ReadString
    Time = New Date(oBinaryReader.ReadInt64)
    Thread = oBinaryReader.ReadString
    Message = oBinaryReader.ReadString
    Category = oBinaryReader.ReadString
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "MachineName", MachineName)
    XMLUtil.SaveAttribute(oNewNode, "TraceFile", TraceFile)
    ' Time.ToString uses the current culture, so the attribute text depends on machine settings.
    XMLUtil.SaveAttribute(oNewNode, "Time", Time.ToString)
    XMLUtil.SaveAttribute(oNewNode, "Thread", Thread)
    XMLUtil.SaveAttribute(oNewNode, "Message", Message)
    XMLUtil.SaveAttribute(oNewNode, "Category", Category)
    XMLUtil.SaveAttribute(oNewNode, "MessageID", MessageID)

    Return oNewNode.OuterXml
  End Function
End Class
