Imports System.IO

Partial Public Class ConnectionLog

#Region " Writing "
    ''' <summary>
    ''' Writes one item as a record: Int64 time (UTC ticks, taken when it was queued), Byte
    ''' Send/Receive, Int16 message type, Int16 message version, Int32 length, then the data bytes.
    ''' The first item opens a file, and once the file has passed the maximum size the next item
    ''' opens a new one. A maximum of 0 never rolls over.
    ''' </summary>
    '*
    Private Sub WriteItem(ByVal poItem As LogItem)
        Try
            If moFileStream Is Nothing OrElse (mlMaxFileSize > 0 AndAlso mlFileSize >= mlMaxFileSize) Then NewStream()
            If moFileStream Is Nothing Then Exit Sub

            Dim lbData As Byte() = poItem.Data
            If lbData Is Nothing Then lbData = New Byte() {}

            Dim loMem As New MemoryStream
            Dim loWriter As New BinaryWriter(loMem)
            loWriter.Write(poItem.Time.Ticks)
            loWriter.Write(CByte(poItem.Type))
            loWriter.Write(CType(poItem.Message.MessageType, Int16))
            loWriter.Write(poItem.Message.MessageVersion)
            loWriter.Write(lbData.Length)
            loWriter.Write(lbData)
            loWriter.Flush()

            moFileStream.Write(loMem.GetBuffer, 0, CInt(loMem.Length))
            moFileStream.Flush()
            mlFileSize += loMem.Length
        Catch ex As Exception
            Trace.WriteLine("ConnectionLog::WriteItem Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

End Class
