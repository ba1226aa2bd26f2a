''' <summary>
''' Wraps a MsgOrderUpdateFailed so it travels with the compact base layout in place of the
''' Int32-enum one. Wrapper and inner message are both at version 3 and carry the same two trailing
''' fields. BuildMessageBytes always writes both of them, while ParseMessageBytes builds a new
''' MsgOrderUpdateFailed and reads them only for versions that have them.
''' </summary>
Public Class MsgOrderUpdateFailed2
  Inherits Message
  Private Const mciMessageVersion As Short = 3

  ''' <summary>
  ''' Must be set, by the third constructor or by ParseMessageBytes, before BuildMessageBytes or
  ''' BuildMessageXML runs.
  ''' </summary>
  Public Update As MsgOrderUpdateFailed

  Public Sub New()
    MyBase.New(MessageType.OrderUpdateFailed2, MessageCategory.Order, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateFailed2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  Public Sub New(ByVal poUpdate As MsgOrderUpdateFailed)
    MyBase.New(MessageType.OrderUpdateFailed2, MessageCategory.Order, mciMessageVersion)
    Me.Update = poUpdate
  End Sub

  Protected Overrides Sub InitMessageData()

  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream()
    Dim moWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    ' Uses the Shared compact writer because this wrapper derives from Message, not from
    ' MsgOrderUpdateBase.
    MsgOrderUpdateBase.BaseBuildMessageBytes2(moWriter, Me.Update)
    WriteShortString(moWriter, Me.Update.TagClOrdID)
    moWriter.Write(Me.Update.SequenceOrder)

    Return moMemory.ToArray
  End Function
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream(pbData)

    Dim moReader As System.IO.BinaryReader = New System.IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)
    Me.Update = New MsgOrderUpdateFailed
    MsgOrderUpdateBase.BaseParseMessageBytes2(moReader, Me.Update)

    ' Gated on the wrapper's own MessageVersion, with the same defaults MsgOrderUpdateFailed uses:
    ' an empty tag below version 2 and SequenceOrder -1 below version 3.
    If MessageVersion > 1 Then
      Me.Update.TagClOrdID = ReadShortString(moReader)
    Else
      Me.Update.TagClOrdID = ""
    End If

    If MessageVersion > 2 Then
      Me.Update.SequenceOrder = moReader.ReadInt32()
    Else
      Me.Update.SequenceOrder = -1
    End If
  End Sub
  Protected Overrides Function BuildMessageXML() As String
    Return Update.ToXML
  End Function


End Class
