' Wraps a MessageArray under the TracePerformanceMulti type and leaves its state and serialization
' to the base class. Each override only builds a UTF-8 BinaryWriter or BinaryReader over a memory
' stream and passes it to the matching Base method. The byte layout is therefore whatever
' MessageArray defines.
Imports System.IO
Imports System.Text

Public Class MsgTracePerformanceMulti
  Inherits MessageArray

  Public Sub New()
    MyBase.New(MessageType.TracePerformanceMulti, MessageCategory.Misc)
  End Sub 'New

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.TracePerformanceMulti, MessageCategory.Misc, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBinaryWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    MyBase.BaseBuildMessageBytes(oBinaryWriter)

    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBinReader As New BinaryReader(oMemStream, Encoding.UTF8)

    MyBase.BaseParseMessageBytes(oBinReader)
  End Sub

End Class
