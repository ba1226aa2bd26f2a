Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports T4.Connections
Imports T4.Messages

Public Class ConnectionTests

    ''' <summary>
    ''' Each test that writes logs gets its own new directory, so file counts and sizes are not
    ''' affected by earlier runs, and the directory is deleted at the end of the test.
    ''' </summary>
    Private Shared Function TempDir() As String
        Dim lsDir As String = Path.Combine(Path.GetTempPath(), "t4con_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lsDir)
        Return lsDir
    End Function

    ' One frame: Int16 type, Int16 version, Int32 length, payload.
    Private Shared Function Frame(ByVal poMsg As T4.Messages.Message) As Byte()
        ' Builds a frame the way Connection.SendMessage does: the BinaryWriter writes the 8-byte
        ' header in little-endian order, and the test can then split or join frames at any byte.
        Dim loMem As New MemoryStream
        Dim loWriter As New BinaryWriter(loMem)
        loWriter.Write(CShort(poMsg.MessageType))
        loWriter.Write(poMsg.MessageVersion)
        loWriter.Write(poMsg.Bytes.Length)
        loWriter.Write(poMsg.Bytes)
        Return loMem.ToArray
    End Function

    ''' <summary>
    ''' CallByName sets TimeStamp late-bound, so one helper serves both MsgHeartbeat and
    ''' MsgHeartbeatResponse and returns the same object for chaining.
    ''' </summary>
    Private Shared Function Beat(Of T As T4.Messages.Message)(ByVal poMsg As T, ByVal plStamp As Long) As T
        CallByName(poMsg, "TimeStamp", CallType.Let, plStamp)
        Return poMsg
    End Function

    Private Shared Function ReadFrame(ByVal poReader As BinaryReader) As T4.Messages.Message
        ' This mirrors the connection's framed reader on the peer side: the Int32 length is read
        ' first and then passed to ReadBytes for the payload.
        Dim liType As Short = poReader.ReadInt16
        Dim liVersion As Short = poReader.ReadInt16
        Return T4.Messages.Message.GetMessageFromMessageType(liType, liVersion, poReader.ReadBytes(poReader.ReadInt32))
    End Function

    ' Connects a connection built from a server-list entry to a listener of the test; returns the
    ' connection, the accepted peer and the queue that receives its events.
    Private Shared Function Open(ByVal psAttributes As String, ByVal poListener As TcpListener, ByRef poPeer As TcpClient, ByVal poEvents As BlockingCollection(Of Object)) As Connection
        Dim loDoc As New XmlDocument
        loDoc.LoadXml(String.Format("<Connections><Server Description=""Test"" HostAddress=""127.0.0.1:{0}"" {1} /></Connections>", CType(poListener.LocalEndpoint, IPEndPoint).Port, psAttributes))
        Dim loConfig As New ConnectionSvrConfiguration(loDoc.DocumentElement)
        Dim loCon As Connection = Connection.CreateConnection(loConfig(0), False)
        ' Handlers only push onto the blocking queue, so events raised on the connection's own
        ' thread are checked in order on the test thread.
        AddHandler loCon.Connected, Sub(c As Connection) poEvents.Add("Connected")
        AddHandler loCon.Disconnected, Sub(c As Connection, r As String, ByRef b As Boolean) poEvents.Add("Disconnected: " & r)
        AddHandler loCon.Message, Sub(c As Connection, m As T4.Messages.Message) poEvents.Add(m)
        loCon.Name = "Test"
        ' This is set before Connect so that no message is held in the connection's queue and each
        ' one reaches the Message handler at once.
        loCon.ReadyForMessages = True
        loCon.Connect()
        ' This blocks until the connection's thread has opened its socket. Connected is then
        ' awaited, because it is raised only after OpenSocket returns.
        poPeer = poListener.AcceptTcpClient()
        Assert.Equal("Connected", poEvents.Take())
        Return loCon
    End Function

    Private Shared Function NextEvent(ByVal poEvents As BlockingCollection(Of Object)) As Object
        Dim loItem As Object = Nothing
        ' TryTake has a 5-second limit, so a missing event fails the test instead of hanging it.
        Assert.True(poEvents.TryTake(loItem, 5000), "no event within 5 s")
        Return loItem
    End Function

    <Fact>
    Public Sub FramedMessagesBothWaysAndLogged()
        Dim lsLog As String = TempDir()
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim loEvents As New BlockingCollection(Of Object)
        Dim loPeer As TcpClient = Nothing
        ' LogMisc="True" turns the log on, and LogPath sends its file into the temporary
        ' directory.
        Dim loCon As Connection = Open("Type=""SocketConnection"" LogMisc=""True"" LogPath=""" & lsLog & """", loListener, loPeer, loEvents)
        Dim loStream As NetworkStream = loPeer.GetStream
        Dim loReader As New BinaryReader(loStream)

        ' Client to server: one frame with the 8-byte header.
        Assert.True(loCon.SendMessage(Beat(New MsgHeartbeatResponse, 42)))
        Assert.Equal(42L, CType(ReadFrame(loReader), MsgHeartbeatResponse).TimeStamp)

        ' Two frames in one write, then one frame split over two writes.
        Dim lbTwo As Byte() = Frame(Beat(New MsgHeartbeatResponse, 1)).Concat(Frame(Beat(New MsgHeartbeatResponse, 2))).ToArray
        loStream.Write(lbTwo, 0, lbTwo.Length)
        Dim lbSplit As Byte() = Frame(Beat(New MsgHeartbeatResponse, 3))
        ' The first 5 bytes end inside the length field. The sleep makes them arrive as a separate
        ' read, so the reader has to wait for the rest of the header.
        loStream.Write(lbSplit, 0, 5)
        Threading.Thread.Sleep(100)
        loStream.Write(lbSplit, 5, lbSplit.Length - 5)
        ' The stamps are expected in order 1, 2, 3, which shows that the two joined frames came
        ' out separately and the split frame came out whole.
        For liStamp As Long = 1 To 3
            Assert.Equal(liStamp, CType(NextEvent(loEvents), MsgHeartbeatResponse).TimeStamp)
        Next

        ' The peer's heartbeat is answered with its TimeStamp, and sets the remote clock.
        Dim lbBeat As Byte() = Frame(Beat(New MsgHeartbeat, Now.AddHours(1).Ticks))
        loStream.Write(lbBeat, 0, lbBeat.Length)
        Assert.Equal(MessageType.HeartbeatResponse, ReadFrame(loReader).MessageType)
        Assert.InRange(loCon.RemoteTime(), Now.AddMinutes(59), Now.AddMinutes(61))

        loCon.Dispose()
        loPeer.Close()
        loListener.Stop()
        ' Three received responses and the one sent were logged; the heartbeat was not.
        Dim lsFile As String = Directory.GetFiles(lsLog, "Test_Client_*.T4ConnectionLog").Single
        ' Each record is a 17-byte header (8 ticks, 1 direction, 2 type, 2 version, 4 length) plus
        ' the payload. The assertion expects five records with 12-byte payloads: 42 sent, 1 to 3
        ' received, and the reply to the heartbeat.
        Assert.Equal(5 * (17 + 12), New FileInfo(lsFile).Length)
        Directory.Delete(lsLog, True)
    End Sub

    <Fact>
    Public Sub DroppedLineRaisesDisconnected()
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim loEvents As New BlockingCollection(Of Object)
        Dim loPeer As TcpClient = Nothing

        ' The peer closes.
        Dim loCon As Connection = Open("Type=""SocketConnection""", loListener, loPeer, loEvents)
        ' When the peer closes, the reader gets an end of stream, and the reading thread raises
        ' Disconnected and then closes its own socket.
        loPeer.Close()
        Assert.StartsWith("Disconnected", CStr(NextEvent(loEvents)))
        Assert.False(loCon.IsConnected)
        loCon.Dispose()

        ' The peer stays but answers no heartbeat: two unanswered drop the line.
        loCon = Open("Type=""SocketConnection"" Timer=""100"" MaxPendingHeartbeats=""2""", loListener, loPeer, loEvents)
        Assert.Equal("Disconnected: No reply to 2 heartbeats", NextEvent(loEvents))
        ' Dispose runs after Disconnected has already been taken, and Run raises nothing after
        ' Dispose, so the shared queue holds no leftover event for the next step.
        loCon.Dispose()
        loPeer.Close()

        ' Nothing listens: ConnectFailed.
        Dim liPort As Integer = CType(loListener.LocalEndpoint, IPEndPoint).Port
        loListener.Stop()
        ' A plain Hashtable works as the config here as well. The port now refuses the connection,
        ' and the handler leaves the retry flag False, so Run stops after one attempt.
        loCon = Connection.CreateConnection(New Hashtable From {{"Type", "SocketConnection"}, {"HostAddress", "127.0.0.1:" & liPort}}, False)
        AddHandler loCon.ConnectFailed, Sub(c As Connection, r As String, ByRef b As Boolean) loEvents.Add("ConnectFailed")
        loCon.Connect()
        Assert.Equal("ConnectFailed", NextEvent(loEvents))
        loCon.Dispose()

        ' An unrecognised Type returns Nothing after a trace line, without throwing.
        Assert.Null(Connection.CreateConnection(New Hashtable From {{"Type", "NoSuchConnection"}}, False))
    End Sub

    <Fact>
    Public Sub RawConnectionCarriesPlainBytes()
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim loEvents As New BlockingCollection(Of Object)
        Dim loPeer As TcpClient = Nothing
        Dim loCon As Connection = Open("Type=""SocketConnectionRaw""", loListener, loPeer, loEvents)

        Assert.True(loCon.SendMessage(New MsgRawData("GET / HTTP/1.1")))
        Dim lbIn(13) As Byte
        Dim liRead As Integer = 0
        ' The loop is needed because one Read may return fewer than the 14 bytes. A raw send
        ' writes the bytes with no header, so exactly 14 are expected.
        Do While liRead < 14
            liRead += loPeer.GetStream.Read(lbIn, liRead, 14 - liRead)
        Loop
        Assert.Equal("GET / HTTP/1.1", Encoding.ASCII.GetString(lbIn))

        Dim lbOut As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK")
        loPeer.GetStream.Write(lbOut, 0, lbOut.Length)
        ' The peer's bytes come back as one MsgRawData, since this short write is expected to
        ' arrive in a single read.
        Assert.Equal("HTTP/1.1 200 OK", CType(NextEvent(loEvents), MsgRawData).Text)

        loCon.Dispose()
        loPeer.Close()
        loListener.Stop()
    End Sub

    <Fact>
    Public Sub SslConnectsOnlyWhenVerifyAccepts()
        ' The server certificate is loaded from the test output directory with an empty password.
        Dim loCert As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.pfx"), "")
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim loConfig As New Hashtable From {{"Type", "SSLConnection"}, {"HostAddress", "127.0.0.1:" & CType(loListener.LocalEndpoint, IPEndPoint).Port}}

        For Each lbAccept As Boolean In {False, True}
            Dim loEvents As New BlockingCollection(Of Object)
            Dim loCon As Connection = Connection.CreateConnection(loConfig, False)
            ' The handler records what Verify passed in and then overrides the decision, which is
            ' the only thing that differs between the two passes of the loop.
            AddHandler loCon.Verify, Sub(r As String, d As String, ByRef v As Boolean)
                                         loEvents.Add(r & " " & d & " " & v)
                                         v = lbAccept
                                     End Sub
            AddHandler loCon.Connected, Sub(c As Connection) loEvents.Add("Connected")
            AddHandler loCon.ConnectFailed, Sub(c As Connection, r As String, ByRef b As Boolean) loEvents.Add("ConnectFailed")
            AddHandler loCon.Message, Sub(c As Connection, m As T4.Messages.Message) loEvents.Add(m)
            loCon.ReadyForMessages = True
            loCon.Connect()

            Dim loSsl As New SslStream(loListener.AcceptTcpClient().GetStream())
            ' When the client rejects the certificate, the server-side handshake throws, and the
            ' test ignores that error so it can check the events instead.
            Try
                loSsl.AuthenticateAsServer(loCert)
                Dim lbFrame As Byte() = Frame(Beat(New MsgHeartbeatResponse, 7))
                loSsl.Write(lbFrame, 0, lbFrame.Length)
            Catch ex As Exception
            End Try

            ' The self-signed certificate fails the connection's own check.
            Assert.Equal("CN=*.tradeauth.example 127.0.0.1 False", NextEvent(loEvents))
            ' The check gives False for this certificate in both passes. So a connection here
            ' depends only on the handler accepting it, and only then does the frame sent with
            ' stamp 7 arrive.
            If lbAccept Then
                Assert.Equal("Connected", NextEvent(loEvents))
                Assert.Equal(7L, CType(NextEvent(loEvents), MsgHeartbeatResponse).TimeStamp)
            Else
                Assert.Equal("ConnectFailed", NextEvent(loEvents))
            End If
            loCon.Dispose()
            loSsl.Close()
        Next
        loListener.Stop()
    End Sub

    <Fact>
    Public Sub ConnectionLogWritesRenamesAndRollsOver()
        Dim lsDir As String = TempDir()
        ' The argument 1 is read as the maximum file size in millions of bytes, following the
        ' comment further down.
        Dim loLog As New ConnectionLog("First", lsDir, True, True, True, True, 1, 7)

        loLog.LogMessage(New MsgHeartbeat, LogMessageType.Send, New Byte(99) {})
        ' This single 1,100,000-byte record takes the file past the limit. The expected sizes
        ' count only the response records.
        loLog.LogMessage(New MsgHeartbeatResponse, LogMessageType.Receive, New Byte(1099999) {})
        loLog.Rename("Second")
        ' Past 1,000,000 bytes the next item opens a new file (named to the second).
        Threading.Thread.Sleep(1100)
        loLog.LogMessage(New MsgHeartbeatResponse, LogMessageType.Send, New Byte(9) {})
        loLog.Dispose()

        Dim lasFiles As String() = Directory.GetFiles(lsDir).OrderBy(Function(f) f).ToArray
        Assert.Equal(2, lasFiles.Length)
        ' Both files carry the new name, which shows that Rename affects the files opened after
        ' it.
        Assert.All(lasFiles, Sub(f) Assert.Matches("^Second_\d{8}_\d{6}\.T4ConnectionLog$", Path.GetFileName(f)))
        Assert.Equal(17 + 1100000, New FileInfo(lasFiles(0)).Length)
        Assert.Equal(17 + 10, New FileInfo(lasFiles(1)).Length)
        Directory.Delete(lsDir, True)
    End Sub

End Class
