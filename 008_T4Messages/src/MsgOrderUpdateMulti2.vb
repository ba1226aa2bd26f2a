''' <summary>
''' Sends a MsgOrderUpdateMulti in compact form: the header uses the short-string and boolean
''' helpers, and each listed message is re-wrapped in its compact counterpart before it is written.
''' Every entry is framed by its type, version and byte length, so ParseMessageBytes can rebuild it
''' through Message.GetMessageFromMessageType. ParseMessageBytes then unwraps the compact types,
''' leaving Update with the same kinds of messages the sender listed. Build and parse must agree on
''' both the header order and this per-entry framing.
''' </summary>
Public Class MsgOrderUpdateMulti2
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Must be set before BuildMessageBytes runs; ParseMessageBytes replaces it with a new list.
  ''' </summary>
  Public Update As MsgOrderUpdateMulti

  Public Sub New()
    MyBase.New(MessageType.OrderUpdateMulti2, MessageCategory.Order, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateMulti2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  Public Sub New(ByVal poUpdate As MsgOrderUpdateMulti)
    MyBase.New(MessageType.OrderUpdateMulti2, MessageCategory.Order, mciMessageVersion)
    Me.Update = poUpdate
  End Sub

  Protected Overrides Sub InitMessageData()

  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream()
    Dim moWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)
    ' Declared outside the Try so the Catch can report whether the failing entry was Nothing.
    Dim omsg As Message = Nothing
    Dim i As Integer

    WriteShortString(moWriter, Me.Update.MarketID)
    WriteShortString(moWriter, Me.Update.AccountID)
    WriteBoolean(moWriter, Me.Update.Historical)

    ' Now write out the updates, in message format
    Try
      ' The count is written at IntSize.Short and ParseMessageBytes reads it back at the same
      ' size.
      WriteInt(moWriter, Me.Update.Count, IntSize.Short)
      For i = 0 To Me.Update.Count - 1
        Dim moNewMsg As Message

        omsg = Me.Update(i)
        ' Only these five order update types have compact wrappers; any other message is written
        ' under its own type with its own bytes.
        Select Case omsg.MessageType
          Case MessageType.OrderUpdate
            moNewMsg = New MsgOrderUpdate2(CType(omsg, MsgOrderUpdate))
          Case MessageType.OrderUpdateFailed
            moNewMsg = New MsgOrderUpdateFailed2(CType(omsg, MsgOrderUpdateFailed))
          Case MessageType.OrderUpdateStatus
            moNewMsg = New MsgOrderUpdateStatus2(CType(omsg, MsgOrderUpdateStatus))
          Case MessageType.OrderUpdateTrade
            moNewMsg = New MsgOrderUpdateTrade2(CType(omsg, MsgOrderUpdateTrade))
          Case MessageType.OrderUpdateTradeLeg
            moNewMsg = New MsgOrderUpdateTradeLeg2(CType(omsg, MsgOrderUpdateTradeLeg))
          Case Else
            moNewMsg = omsg
        End Select
        moWriter.Write(CShort(moNewMsg.MessageType))
        moWriter.Write(moNewMsg.MessageVersion)
        moWriter.Write(moNewMsg.Bytes.Length)
        moWriter.Write(moNewMsg.Bytes)
      Next
    Catch ex As Exception
      ' Logs the count, the index reached and whether the entry was Nothing, then Throw rethrows
      ' the same exception with its original stack trace.
      Dim smsg As String = String.Format("MsgOrderUpdateMulti2::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", Me.Update.Count, i, (omsg Is Nothing), ex.ToString(), "Error")
      System.Diagnostics.Trace.WriteLine(smsg)
      Throw
    End Try

    Return moMemory.ToArray
  End Function
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream(pbData)
    Dim moReader As System.IO.BinaryReader = New System.IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)
    Dim iCount As Integer
    Dim i As Integer

    ' Starts from a new list so entries from an earlier parse never mix in.
    Me.Update = New MsgOrderUpdateMulti

    Me.Update.MarketID = ReadShortString(moReader)
    ' Upper-cased on read, as in MsgOrderUpdateMulti.
    Me.Update.AccountID = UCase(ReadShortString(moReader))
    Me.Update.Historical = ReadBoolean(moReader)

    iCount = ReadInt(moReader, IntSize.Short)
    For i = 0 To iCount - 1
      Dim iMsgType As Short
      Dim iMsgVersion As Short
      Dim iBytesLen As Integer
      Dim abData() As Byte
      Dim omsg As Message

      ' Each entry's frame is an Int16 type, an Int16 version and an Int32 length, so a 40-byte
      ' body takes 2 + 2 + 4 + 40 = 48 bytes of the stream.
      iMsgType = moReader.ReadInt16
      iMsgVersion = moReader.ReadInt16
      iBytesLen = moReader.ReadInt32
      abData = moReader.ReadBytes(iBytesLen)
      ' ReadBytes hands each entry its own array, so one entry's parser cannot run past its length
      ' into the next entry.
      omsg = Message.GetMessageFromMessageType(iMsgType, iMsgVersion, abData)
      ' Compact wrappers are unwrapped so the list again holds the plain messages; for example, an
      ' entry framed as OrderUpdate2 adds its inner MsgOrderUpdate.
      Select Case omsg.MessageType
        Case MessageType.OrderUpdate2
          Me.Update.Add(CType(omsg, MsgOrderUpdate2).Update)
        Case MessageType.OrderUpdateFailed2
          Me.Update.Add(CType(omsg, MsgOrderUpdateFailed2).Update)
        Case MessageType.OrderUpdateStatus2
          Me.Update.Add(CType(omsg, MsgOrderUpdateStatus2).Update)
        Case MessageType.OrderUpdateTrade2
          Me.Update.Add(CType(omsg, MsgOrderUpdateTrade2).Update)
        Case MessageType.OrderUpdateTradeLeg2
          Me.Update.Add(CType(omsg, MsgOrderUpdateTradeLeg2).Update)
        Case Else
          Me.Update.Add(omsg)
      End Select
    Next
  End Sub
  ''' <summary>
  ''' Delegates to the inner list's XML, so the output matches what MsgOrderUpdateMulti itself
  ''' produces.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Return Update.ToXML
  End Function


End Class
