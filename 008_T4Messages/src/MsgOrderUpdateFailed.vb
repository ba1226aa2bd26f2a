' Reports a failed order update using the shared base fields plus a client order tag and a
' sequence number. BuildMessageBytes writes the Int32-enum base layout followed by the two extra
' fields. ParseMessageBytes reads them back by message version and fills defaults for fields that
' lower versions lack.
Imports T4
Imports System.Xml

Public Class MsgOrderUpdateFailed
  Inherits MsgOrderUpdateBase
  Private Const mciMessageVersion As Short = 3 ' version 2 adding tag, version 3 adding "SequenceOrder"

  Public TagClOrdID As String
  Public SequenceOrder As Integer

  Public Sub New()
    MyBase.New(MessageType.OrderUpdateFailed, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateFailed, piMessageVersion, mciMessageVersion, pbData)
  End Sub
  ''' <summary>
  ''' SequenceOrder is not set here, so a new message keeps Integer's default 0, whereas parsing
  ''' version 1 or 2 data gives -1.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

    MyBase.BaseInitMessageData()
    Me.TagClOrdID = ""
  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream()
    Dim moWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    ' The base part uses BinaryWriter's own strings while the tag uses WriteShortString;
    ' ParseMessageBytes reads each with its matching reader.
    MyBase.BaseBuildMessageBytes(moWriter)
    WriteShortString(moWriter, Me.TagClOrdID)
    moWriter.Write(Me.SequenceOrder)

    Return moMemory.ToArray
  End Function
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream(pbData)

    Dim moReader As System.IO.BinaryReader = New System.IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)
    MyBase.BaseParseMessageBytes(moReader)
    If MessageVersion > 1 Then
      Me.TagClOrdID = ReadShortString(moReader)
    Else
      Me.TagClOrdID = ""
    End If

    ' Version 2 data carries the tag but no sequence number, so it parses with TagClOrdID read and
    ' SequenceOrder = -1. Version 1 data also gets an empty tag.
    If MessageVersion > 2 Then
      Me.SequenceOrder = moReader.ReadInt32()
    Else
      Me.SequenceOrder = -1
    End If
  End Sub
  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As XmlDocument
    Dim oNode As XmlNode

    oDoc = New XmlDocument

    ' The root element is named after the message type; the base attributes go on first, then this
    ' class's two fields.
    oNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    MyBase.BaseToXML(oNode)

    XMLUtil.SaveAttribute(oNode, "TagClOrdID", Me.TagClOrdID)
    XMLUtil.SaveAttribute(oNode, "SequenceOrder", Me.SequenceOrder)

    Return oNode.OuterXml
  End Function
End Class
