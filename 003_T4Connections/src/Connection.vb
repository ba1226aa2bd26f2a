Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports T4.Messages

''' <summary>
''' One connection to a server, over a plain socket or SSL. The framed kinds carry
''' T4.Messages.Message objects, each sent as Int16 type, Int16 version, Int32 length and the
''' message bytes (little-endian). The raw kinds carry the bytes as they come, as MsgRawData.
''' Connect works on its own thread and raises Connected or ConnectFailed; messages then arrive
''' on that thread through the Message event.
''' </summary>
Public Class Connection
    Implements IDisposable

#Region " Definitions "
    Public Enum BatchSetting
        None = 0
        ImmediateAndNoBatching = 1
    End Enum

    Public Event Connected(ByVal poConnection As Connection)
    ''' <summary>
    ''' pbRetry starts False. A handler that sets it to True makes the connection try again.
    ''' </summary>
    Public Event ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
    ''' <summary>
    ''' Raised when the line drops, but not after Dispose. A handler that sets pbRetry to True makes
    ''' the connection connect again.
    ''' </summary>
    Public Event Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
    Public Event Message(ByVal poConnection As Connection, ByVal poMessage As T4.Messages.Message)
    ''' <summary>
    ''' The SSL certificate check. pbValid comes in as the connection's own decision (no policy
    ''' errors), and a handler may change it.
    ''' </summary>
    Public Event Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean)
#End Region

#Region " Data Members "
    Private mbServer As Boolean
    Private mbSSL As Boolean
    Private mbRaw As Boolean
    Private msName As String = "Connection"
    Private menBatching As BatchSetting = BatchSetting.None
    Private mbReadyForMessages As Boolean = False
    Private msHostAddress As String = ""
    Private msHost As String = ""
    Private msSessionID As String = Guid.NewGuid.ToString.ToUpper
    Private miTimer As Integer = 0
    Private miMaxPendingHeartbeats As Integer = -1
    Private miPendingHeartbeats As Integer = 0
    Private miLastPingTime As Integer = 0
    ' Ticks added to the local clock to give the remote clock, taken from the peer's heartbeats.
    Private mlRemoteOffset As Long = 0
    Private moClient As TcpClient
    Private moStream As IO.Stream
    Private moThread As Thread
    Private moHeartbeatTimer As System.Threading.Timer
    Private moLog As ConnectionLog
    ' Messages received while ReadyForMessages is False, delivered once it is set.
    Private moHeld As New Queue
    Private ReadOnly moSendLock As New Object
    Private mbConnected As Boolean = False
    Private msDropReason As String = ""
    Private mbDisposed As Boolean = False
#End Region

#Region " Construction / Destruction "
    ''' <summary>
    ''' Makes a connection of the config's Type: SocketConnection, SocketConnectionRaw, SSLConnection
    ''' or SSLConnectionRaw, in any letter case. An unknown type gives Nothing.
    ''' </summary>
    Public Shared Function CreateConnection(ByVal poConfig As IDictionary, ByVal pbServer As Boolean) As Connection
        Select Case UCase(CStr(poConfig("Type")))
            Case UCase("SocketConnection")
                Return New Connection(poConfig, pbServer, False, False)
            Case UCase("SocketConnectionRaw")
                Return New Connection(poConfig, pbServer, False, True)
            Case UCase("SSLConnection")
                Return New Connection(poConfig, pbServer, True, False)
            Case UCase("SSLConnectionRaw")
                Return New Connection(poConfig, pbServer, True, True)
            Case Else
                Trace.WriteLine("Connection::CreateConnection Error: Type [" & CStr(poConfig("Type")) & "] not recognised", "Error")
                Return Nothing
        End Select
    End Function

    Protected Sub New(ByVal poConfig As IDictionary, ByVal pbServer As Boolean, ByVal pbSSL As Boolean, ByVal pbRaw As Boolean)
        mbServer = pbServer
        mbSSL = pbSSL
        mbRaw = pbRaw
        msHostAddress = CStr(poConfig("HostAddress"))
        ' Timer is the heartbeat interval in ms, and MaxPendingHeartbeats the number of unanswered
        ' heartbeats that drops the line (0 or -1: no limit).
        If CStr(poConfig("Timer")) <> "" Then miTimer = CInt(poConfig("Timer"))
        If CStr(poConfig("MaxPendingHeartbeats")) <> "" Then miMaxPendingHeartbeats = CInt(poConfig("MaxPendingHeartbeats"))

        ' A log is kept only when one of the Log keys or the ConnectionLog app setting asks for it.
        Dim lbLog As Boolean = System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        For Each lsKey As String In New String() {"LogOrders", "LogAccounts", "LogDepth", "LogMisc"}
            If CStr(poConfig(lsKey)) <> "" AndAlso CBool(poConfig(lsKey)) Then lbLog = True
        Next
        If lbLog Then
            Dim loServer As ConnectionSvrConfiguration.ConnectionServer = TryCast(poConfig, ConnectionSvrConfiguration.ConnectionServer)
            If loServer Is Nothing Then loServer = New ConnectionSvrConfiguration.ConnectionServer(poConfig)
            moLog = New ConnectionLog(loServer, msSessionID, msName, mbServer, 7)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mbDisposed Then Exit Sub
        mbDisposed = True

        CloseSocket()
        ' A handler may dispose the connection from its own thread, which must not wait for itself.
        If moThread IsNot Nothing AndAlso moThread IsNot Thread.CurrentThread Then moThread.Join(5000)

        Dim loLog As ConnectionLog = moLog
        moLog = Nothing
        If loLog IsNot Nothing Then loLog.Dispose()
    End Sub
#End Region

#Region " Connecting "
    Public Sub Connect()
        If mbDisposed OrElse (moThread IsNot Nothing AndAlso moThread.IsAlive) Then Exit Sub

        moThread = New Thread(AddressOf Run)
        moThread.Name = "Connection-" & msName
        moThread.IsBackground = True
        moThread.Start()
    End Sub

    Private Sub Run()
        Dim lbRetry As Boolean = True
        Dim lsReason As String

        Do While lbRetry AndAlso Not mbDisposed
            lbRetry = False
            lsReason = OpenSocket()
            If mbDisposed Then Exit Do

            If lsReason <> "" Then
                Trace.WriteLine(String.Format("Connection::Run [{0}] Connect failed: {1}", msHostAddress, lsReason), "Connection")
                RaiseEvent ConnectFailed(Me, lsReason, lbRetry)
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::Run [{0}] Connected {1}", msHostAddress, msSessionID), "Connection")
                RaiseEvent Connected(Me)
                lsReason = ReadMessages()
                CloseSocket()
                If mbDisposed Then Exit Do
                Trace.WriteLine(String.Format("Connection::Run [{0}] Disconnected: {1}", msHostAddress, lsReason), "Connection")
                RaiseEvent Disconnected(Me, lsReason, lbRetry)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Opens the socket to HostAddress ("host:port"; an SSL address without a port uses 443).
    ''' Returns "" when connected, else the reason.
    ''' </summary>
    Private Function OpenSocket() As String
        Try
            Dim liPort As Integer = 443
            Dim liPos As Integer = msHostAddress.LastIndexOf(":"c)
            msHost = msHostAddress
            If liPos >= 0 Then
                msHost = msHostAddress.Substring(0, liPos)
                liPort = CInt(msHostAddress.Substring(liPos + 1))
            ElseIf Not mbSSL Then
                Return "No port in host address [" & msHostAddress & "]"
            End If

            moClient = New TcpClient()
            moClient.NoDelay = True
            moClient.Connect(msHost, liPort)

            If mbSSL Then
                Dim loSSL As New SslStream(moClient.GetStream, False, AddressOf OnValidateCertificate)
                loSSL.AuthenticateAsClient(msHost)
                moStream = loSSL
            Else
                moStream = moClient.GetStream
            End If

            miPendingHeartbeats = 0
            msDropReason = ""
            mbConnected = True
            If Not mbRaw AndAlso miTimer > 0 Then moHeartbeatTimer = New System.Threading.Timer(AddressOf OnTimer, Nothing, miTimer, miTimer)
            Return ""
        Catch ex As Exception
            CloseSocket()
            Return ex.Message
        End Try
    End Function

    Private Function OnValidateCertificate(ByVal sender As Object, ByVal poCertificate As X509Certificate, ByVal poChain As X509Chain, ByVal penErrors As SslPolicyErrors) As Boolean
        Dim lbValid As Boolean = (penErrors = SslPolicyErrors.None)
        Dim lsRemoteName As String = ""

        If poCertificate IsNot Nothing Then lsRemoteName = poCertificate.Subject
        RaiseEvent Verify(lsRemoteName, msHost, lbValid)

        Return lbValid
    End Function

    Private Sub CloseSocket()
        mbConnected = False
        Try
            If moHeartbeatTimer IsNot Nothing Then moHeartbeatTimer.Dispose()
            moHeartbeatTimer = Nothing
            ' Shutdown ends a read blocked on the reading thread.
            If moClient IsNot Nothing AndAlso moClient.Client IsNot Nothing AndAlso moClient.Connected Then moClient.Client.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        Try
            If moStream IsNot Nothing Then moStream.Close()
            If moClient IsNot Nothing Then moClient.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Receiving "
    ''' <summary>
    ''' Reads until the line drops and returns the reason.
    ''' </summary>
    Private Function ReadMessages() As String
        Try
            If mbRaw Then
                Dim lbBuffer(65535) As Byte
                Do
                    Dim liRead As Integer = moStream.Read(lbBuffer, 0, lbBuffer.Length)
                    If liRead <= 0 Then Exit Do
                    Dim lbData(liRead - 1) As Byte
                    Array.Copy(lbBuffer, lbData, liRead)
                    Receive(New MsgRawData(lbData))
                Loop
            Else
                ' BinaryReader keeps reading until each field and payload is complete, so a frame
                ' split over several reads, or many frames in one read, come out whole.
                Dim loReader As New IO.BinaryReader(moStream)
                Do
                    Dim liType As Int16 = loReader.ReadInt16
                    Dim liVersion As Int16 = loReader.ReadInt16
                    Dim liLength As Integer = loReader.ReadInt32
                    If liLength < 0 Then Return "Invalid message length " & liLength
                    Dim lbData As Byte() = loReader.ReadBytes(liLength)
                    If lbData.Length < liLength Then Exit Do

                    Dim loMessage As T4.Messages.Message = T4.Messages.Message.GetMessageFromMessageType(liType, liVersion, lbData)
                    If loMessage IsNot Nothing Then Receive(loMessage)
                Loop
            End If
        Catch ex As IO.EndOfStreamException
        Catch ex As Exception
            If msDropReason = "" AndAlso Not mbDisposed Then Return ex.Message
        End Try

        If msDropReason <> "" Then Return msDropReason
        Return "Connection closed by the remote host"
    End Function

    Private Sub Receive(ByVal poMessage As T4.Messages.Message)
        Try
            ReceiveImp(poMessage)
        Catch ex As Exception
            Trace.WriteLine(String.Format("Connection::Receive [{0}] {1} Error: {2}", msHostAddress, poMessage.MessageType, ex.ToString), "Error")
        End Try
    End Sub

    Private Sub ReceiveImp(ByVal poMessage As T4.Messages.Message)
        ' A compressed message is delivered as the message it holds.
        If poMessage.MessageType = MessageType.Compressed Then poMessage = CType(poMessage, MsgCompressed).Message

        Dim loLog As ConnectionLog = moLog
        If loLog IsNot Nothing Then loLog.LogMessage(poMessage, LogMessageType.Receive, poMessage.Bytes)

        Select Case poMessage.MessageType
            Case MessageType.Heartbeat
                ' The peer's heartbeat gives its clock, half its last round trip later, and is
                ' answered with the same TimeStamp.
                Dim loBeat As MsgHeartbeat = CType(poMessage, MsgHeartbeat)
                mlRemoteOffset = loBeat.TimeStamp + loBeat.LastPingTime * 5000L - Now.Ticks
                Dim loReply As New MsgHeartbeatResponse
                loReply.TimeStamp = loBeat.TimeStamp
                SendMessage(loReply)
                Exit Sub
            Case MessageType.HeartbeatResponse
                miPendingHeartbeats = 0
                miLastPingTime = CInt(Math.Min(Integer.MaxValue, Math.Max(0, Now.Ticks - CType(poMessage, MsgHeartbeatResponse).TimeStamp) \ 10000))
        End Select

        SyncLock moHeld
            If Not mbReadyForMessages Then
                moHeld.Enqueue(poMessage)
                Exit Sub
            End If
        End SyncLock
        RaiseEvent Message(Me, poMessage)
    End Sub
#End Region

#Region " Sending "
    Public Function SendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
        Try
            If Not mbConnected Then Return False

            Dim lbData As Byte() = poMessage.Bytes
            If lbData Is Nothing Then lbData = New Byte() {}

            Dim loMem As New IO.MemoryStream
            Dim loWriter As New IO.BinaryWriter(loMem)
            If Not mbRaw Then
                loWriter.Write(CType(poMessage.MessageType, Int16))
                loWriter.Write(poMessage.MessageVersion)
                loWriter.Write(lbData.Length)
            End If
            loWriter.Write(lbData)
            loWriter.Flush()

            SyncLock moSendLock
                moStream.Write(loMem.GetBuffer, 0, CInt(loMem.Length))
                moStream.Flush()
            End SyncLock

            Dim loLog As ConnectionLog = moLog
            If loLog IsNot Nothing Then loLog.LogMessage(poMessage, LogMessageType.Send, lbData)
            Return True
        Catch ex As Exception
            Trace.WriteLine(String.Format("Connection::SendMessage [{0}] {1} Error: {2}", msHostAddress, poMessage.MessageType, ex.ToString), "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every Timer ms a heartbeat goes out. When MaxPendingHeartbeats of them are still unanswered
    ''' the line is dropped, and the reading thread raises Disconnected.
    ''' </summary>
    Private Sub OnTimer(ByVal poState As Object)
        Try
            If Not mbConnected Then Exit Sub

            If miMaxPendingHeartbeats > 0 AndAlso miPendingHeartbeats >= miMaxPendingHeartbeats Then
                msDropReason = String.Format("No reply to {0} heartbeats", miPendingHeartbeats)
                CloseSocket()
                Exit Sub
            End If

            Dim loBeat As New MsgHeartbeat
            loBeat.TimeStamp = Now.Ticks
            loBeat.LastPingTime = miLastPingTime
            Interlocked.Increment(miPendingHeartbeats)
            SendMessage(loBeat)
        Catch ex As Exception
            Trace.WriteLine("Connection::OnTimer Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region " Remote time "
    Public Function RemoteTime() As Date
        Return Now.AddTicks(mlRemoteOffset)
    End Function

    Public Function RemoteTime(ByVal pdTime As Date) As Date
        Return pdTime.AddTicks(mlRemoteOffset)
    End Function
#End Region

#Region " Properties "
    Public Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal value As String)
            msName = value
            Dim loLog As ConnectionLog = moLog
            If loLog IsNot Nothing Then loLog.Rename(value)
        End Set
    End Property

    Public Property Batching() As BatchSetting
        Get
            Return menBatching
        End Get
        Set(ByVal value As BatchSetting)
            menBatching = value
        End Set
    End Property

    ''' <summary>
    ''' True = deliver before login. Messages that arrive while it is False are held, and setting it
    ''' to True delivers them in order.
    ''' </summary>
    Public Property ReadyForMessages() As Boolean
        Get
            Return mbReadyForMessages
        End Get
        Set(ByVal value As Boolean)
            SyncLock moHeld
                mbReadyForMessages = value
                Do While value AndAlso moHeld.Count > 0
                    RaiseEvent Message(Me, CType(moHeld.Dequeue, T4.Messages.Message))
                Loop
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return mbConnected
        End Get
    End Property

    Public ReadOnly Property HostAddress() As String
        Get
            Return msHostAddress
        End Get
    End Property

    Public ReadOnly Property SessionID() As String
        Get
            Return msSessionID
        End Get
    End Property
#End Region
End Class
