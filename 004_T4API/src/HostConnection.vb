' Wraps one Connection from the T4.Connections library, chosen from a server configuration, and
' keeps it alive while its owner wants it connected. Start sets the should-be-connected flag and
' calls SetupConnection, which tears down any old connection, builds a new one and calls Connect.
' The Connected handler then either sends heartbeats or logs the master user in, depending on the
' mode. Login and heartbeat responses are handled here and update the login flag and heartbeat
' counters, while other messages are re-raised as Message. Connect failures and disconnects call
' SetupConnection again, so reconnection continues until Stop or Dispose clears the flag, and
' SyncRoot serialises setup and teardown.
Imports T4.Connections
Imports T4.Definitions
Imports T4.Messages

Friend Class HostConnection
	Implements IDisposable

   Friend Event Connected(ByVal poCon As HostConnection)
   Friend Event Disconnected(ByVal poCon As HostConnection, ByVal psReason As String)
   Friend Event Message(ByVal poCon As HostConnection, ByVal poMessage As Message)
   Friend Event LoginResponse(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse2)

   ''' <summary>
   ''' Raised when a heartbeat response arrives after at least five heartbeats have been sent.
   ''' </summary>
   Friend Event HeartbeatingComplete(ByVal poCon As HostConnection)

   ''' <summary>
   ''' In Heartbeat mode the connection measures round trips; in any other mode it logs in the
   ''' master user after connecting.
   ''' </summary>
   Private menMode As DriverMode
   Private WithEvents moConnection As Connection
   Private moSvrConfig As ConnectionSvrConfiguration
   Private msSpecificServer As String
   ''' <summary>
   ''' Holds the description of the last server picked, so that SetupNormalConnection can prefer a
   ''' different server on the next pick.
   ''' </summary>
   Private msDescription As String
   Private mbDisconnecting As Boolean = False
   Private moHost As Host
   Private mbLoggedIn As Boolean = False
   ''' <summary>
   ''' Heartbeat counters; miHeartbeatTime sums the round-trip times in ticks over all responses
   ''' received.
   ''' </summary>
   Private miHeartbeatSent As Integer = 0
   Private miHeartbeatReceived As Integer = 0
   Private miHeartbeatTime As Long = 0

   ''' <summary>
   ''' Gate for reconnection: SetupConnection and the Disconnected handler only build a new
   ''' connection while this is True.
   ''' </summary>
   Private mbShouldBeConnected As Boolean = False

   ''' <summary>
   ''' Counts consecutive failed connects and is reset on success; it drives the back-off in
   ''' moConnection_ConnectFailed.
   ''' </summary>
   Private mlConnectFailedCount As Long = 0

   Private ReadOnly SyncRoot As New Object()
   Private mbIsDisposed As Boolean = False

   Friend ReadOnly Property Mode() As DriverMode
      Get
         Return menMode
      End Get
   End Property

   Friend ReadOnly Property Description() As String
      Get
         Return msDescription
      End Get
   End Property

   Friend ReadOnly Property IsConnected() As Boolean
      Get
         If moConnection Is Nothing Then
            Return False
         Else
            Return moConnection.IsConnected
         End If
      End Get
   End Property

   Friend ReadOnly Property IsLoggedIn() As Boolean
      Get
         If moConnection Is Nothing Then
            Return False
         Else
            Return mbLoggedIn
         End If
      End Get
   End Property

   Friend ReadOnly Property HostAddress() As String
      Get
         If moConnection Is Nothing Then
            Return ""
         Else
            Return moConnection.HostAddress
         End If
      End Get
   End Property

   ''' <summary>
   ''' Includes heartbeats still in flight, e.g. 5 sent and 3 answered gives 2.
   ''' </summary>
   Friend ReadOnly Property HeartbeatsDropped() As Integer
      Get
         Return miHeartbeatSent - miHeartbeatReceived
      End Get
   End Property

   Friend ReadOnly Property HeartbeatSpeed() As Long
      Get
        ' Average round trip in ticks; Max(1, ...) avoids dividing by zero, so this is 0 before
        ' any response. For example, 30000 ticks over 3 responses gives 10000.
        Return System.Convert.ToInt64(miHeartbeatTime / Math.Max(1, miHeartbeatReceived))
      End Get
   End Property

   ''' <summary>
   ''' Falls back to the local clock when there is no connection.
   ''' </summary>
   Friend Function RemoteTime() As Date
      If moConnection Is Nothing Then
         Return Now()
      Else
         Return moConnection.RemoteTime
      End If
   End Function

   Friend Function RemoteTime(ByVal pdTime As Date) As Date
      If moConnection Is Nothing Then
         Return Now()
      Else
         Return moConnection.RemoteTime(pdTime)
      End If
   End Function

   ''' <summary>
   ''' Only stores its arguments; nothing connects until Start is called.
   ''' </summary>
   Friend Sub New(ByVal poHost As Host, ByVal penMode As DriverMode, ByVal poSvr As ConnectionSvrConfiguration, Optional ByVal psSpecificServer As String = "")

      moHost = poHost
      menMode = penMode
      moSvrConfig = poSvr
      msSpecificServer = psSpecificServer
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      If Not mbIsDisposed Then
         mbIsDisposed = True

         ' The flag is cleared before Disconnect, so any later SetupConnection call only tears
         ' down and does not reconnect.
         mbShouldBeConnected = False
         Disconnect()
      End If
   End Sub

   Private Sub SetupConnection(Optional ByVal pbAdmin As Boolean = False, Optional ByVal penLoginResult As LoginResult = LoginResult.Logout)

      If mbIsDisposed Then
         Tracing.ErrorTrace("HostConnection.SetUpConnection(), Object has been disposed.")
      Else

         Try
            Threading.Monitor.Enter(SyncRoot)

            ' The old connection is always torn down first, even when no reconnect follows;
            ' penLoginResult goes to the server if it was logged in.
            Disconnect(penLoginResult)

            If mbShouldBeConnected Then
               ' A specific server is honoured only in ExecuteOnly and QuoteOnly modes; every
               ' other mode picks at random.
               If ((menMode = DriverMode.ExecuteOnly OrElse menMode = DriverMode.QuoteOnly) AndAlso msSpecificServer <> "") Then
                  SetupSpecificConnection()
               Else
                  SetupNormalConnection()
               End If

               If Not moConnection Is Nothing Then
                  moConnection.Name = String.Format("{0}-{1}", moHost.AppName, menMode)
                  moConnection.Batching = Connection.BatchSetting.ImmediateAndNoBatching
                  moConnection.ReadyForMessages = True
                  mbDisconnecting = False
                  If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::SetupConnection Connection Created: {0}, {1}, {2}", moConnection.Name, moConnection.SessionID, moConnection.HostAddress), "API")

                  ' The outcome arrives later through the Connected or ConnectFailed handlers.
                  moConnection.Connect()
               Else
                  Trace.WriteLine("HostConnection::SetupConnection No Connection Created", "Error")
                  ' Thrown while the lock is held; the Finally block still releases it.
                  Throw New Exception("No connection could be created")
               End If
            End If
         Finally
            Threading.Monitor.Exit(SyncRoot)
         End Try
      End If
   End Sub

   Private Sub SetupSpecificConnection()
      Dim loSvr As ConnectionSvrConfiguration.ConnectionServer

      ' Names are compared case-insensitively, and the first match wins.
      For Each loSvr In moSvrConfig
         If UCase(loSvr.Description) = UCase(msSpecificServer) Then
            moConnection = Connection.CreateConnection(loSvr, False)
            Exit For
         End If
      Next loSvr

      ' When no configured server matches, the string is used directly as the host address of an
      ' SSL connection.
      If moConnection Is Nothing Then
         Dim loConfig As New Hashtable()
         loConfig.Add("Type", "SSLConnection")
         loConfig.Add("HostAddress", msSpecificServer)
         moConnection = Connection.CreateConnection(loConfig, False)
      End If
   End Sub

   Private Sub SetupNormalConnection()
      Randomize()

      Dim loSvr As ConnectionSvrConfiguration.ConnectionServer
      Dim liAttempt As Integer

      ' Tries up to three random picks, skipping the server used last time, so a reconnect tends
      ' to move to another server. With two servers, all three picks land on the previous one with
      ' probability 1/8.
      For liAttempt = 1 To 3
         ' Int(Rnd() * Count) yields an index from 0 to Count - 1.
         loSvr = moSvrConfig(System.Convert.ToInt32(Int(Rnd() * moSvrConfig.Count)))
         If loSvr.Description <> msDescription Then
            moConnection = Connection.CreateConnection(loSvr, False)
            msDescription = loSvr.Description
            Exit For
         End If
      Next

      ' After three misses, any server is accepted, including the previous one.
      If moConnection Is Nothing Then
        loSvr = moSvrConfig(System.Convert.ToInt32(Int(Rnd() * moSvrConfig.Count)))
        msDescription = loSvr.Description
        moConnection = Connection.CreateConnection(loSvr, False)
      End If
   End Sub

   Private Sub moConnection_Connected(ByVal poConnection As Connections.Connection) Handles moConnection.Connected
      If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_Connected [{0}] {1}", moConnection.HostAddress, menMode), "API")

      mlConnectFailedCount = 0

      ' Listeners hear of the connection before the heartbeat or login is sent.
      RaiseEvent Connected(Me)

      Select Case menMode
         Case DriverMode.Heartbeat
            SendHeartbeat()
         Case Else
            LoginMaster()
      End Select

   End Sub

   Private Sub moConnection_ConnectFailed(ByVal poConnection As Connections.Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
      Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}", moConnection.HostAddress, menMode), "Error")

      mlConnectFailedCount = mlConnectFailedCount + 1
      ' Back-off: failures 1 to 5 retry at once, 6 to 60 sleep 1 second, and 61 or more sleep 5
      ' seconds. The sleep blocks the thread that raised the event.
      If mlConnectFailedCount > 60 Then
         If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 5s", moConnection.HostAddress, menMode, mlConnectFailedCount), "API")
         Threading.Thread.Sleep(5000)
      ElseIf mlConnectFailedCount > 5 Then
         If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 1s", moConnection.HostAddress, menMode, mlConnectFailedCount), "API")
         Threading.Thread.Sleep(1000)
      End If

      ' Picks a server afresh, and only connects again while mbShouldBeConnected is set.
      SetupConnection()
   End Sub

   Private Sub moConnection_Disconnected(ByVal poConnection As Connections.Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected
      Trace.WriteLine(String.Format("HostConnection::moConnection_Disconnected [{0}] {1}", poConnection.HostAddress, menMode), "Error")

      mbLoggedIn = False

      ' A disconnect after Stop or Dispose is neither reported nor retried.
      If mbShouldBeConnected AndAlso Not mbIsDisposed Then
         RaiseEvent Disconnected(Me, psReason)
         SetupConnection()
      End If
   End Sub

   Private Sub moConnection_Message(ByVal poConnection As Connections.Connection, ByVal poMessage As Messages.Message) Handles moConnection.Message
      Select Case poMessage.MessageType
         Case MessageType.LoginResponse2
            ProcessLoginResponse(poMessage)
         Case MessageType.HeartbeatResponse
            ProcessHeartbeatResponse(poMessage)
         Case Else
            RaiseEvent Message(Me, poMessage)
      End Select
   End Sub

   Private Sub moConnection_Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean) Handles moConnection.Verify
      ' Appending a comma makes StartsWith match the whole CN value, so a subject that merely
      ' begins with the pattern is not accepted. pbValid is only ever set True here, so otherwise
      ' the value passed in stands.
      If (psRemoteName & ",").StartsWith("CN=*.tradeauth.example,") Then pbValid = True
      If (psRemoteName & ",").StartsWith("CN=*.sim.tradeauth.example,") Then pbValid = True
      If psRemoteName Like "*.tradeauth.example" Then pbValid = True
      ' Accepts a certificate whose CN equals the requested domain when that domain lies under the
      ' fixed domain.
      If psDomainName Like "*.tradeauth.example" AndAlso (psRemoteName & ",").StartsWith("CN=" & psDomainName & ",") Then pbValid = True
   End Sub

   Friend Function SendMessage(ByVal poMessage As Message) As Boolean
      If moConnection Is Nothing Then
         Trace.WriteLine(String.Format("HostConnection::SendMessage {0} No Connection to send message: {1}", menMode, poMessage.MessageType.ToString), "Error")
         Return False
      ElseIf mbLoggedIn OrElse poMessage.MessageType = MessageType.Login OrElse poMessage.MessageType = MessageType.Heartbeat Then
         Return moConnection.SendMessage(poMessage)
      Else
         Trace.WriteLine(String.Format("HostConnection::SendMessage [{0}] {1} Not logged in so cannot send message: {2}", moConnection.HostAddress, menMode, poMessage.MessageType.ToString), "Error")
         Return False
      End If
   End Function

   Friend Sub Disconnect(Optional ByVal penLoginResult As LoginResult = LoginResult.Logout)

      ' Set outside the lock.
      mbDisconnecting = True

      SyncLock SyncRoot

         If Not moConnection Is Nothing Then

            Try
               ' Tells the server the session is ending by sending a login response with an empty
               ' user and the given result, but only when connected and logged in. Errors are
               ' ignored so that teardown always completes.
               If moConnection.IsConnected AndAlso mbLoggedIn Then
                  Dim loMsg As New MsgLoginResponse2
                  loMsg.UserID = ""
                  loMsg.Result = penLoginResult
                  SendMessage(loMsg)
               End If
            Catch ex As Exception

            End Try

            mbLoggedIn = False

            Try
               moConnection.Dispose()
            Catch ex As Exception

            End Try

            ' Clearing the field makes IsConnected, IsLoggedIn and HostAddress report no
            ' connection.
            moConnection = Nothing
         End If

      End SyncLock

   End Sub

   Friend Sub Start()
      If mbIsDisposed Then
         Tracing.ErrorTrace("HostConnection.Start(), Object has been disposed.")
      Else
         ' The flag must be set before SetupConnection, which otherwise only disconnects.
         mbShouldBeConnected = True
         SetupConnection()
      End If
   End Sub

   Friend Sub [Stop]()
      ' Cleared first so the Disconnected handler does not reconnect.
      mbShouldBeConnected = False
      Disconnect()
   End Sub

   Friend Sub FailAndRetry()
      ' Sends Failed instead of Logout, then reconnects only if Start has been
      ' called.
      SetupConnection(False, LoginResult.Failed)
   End Sub

   Private Sub LoginMaster()
      Dim loMsgLoginMaster As MsgLogin

      loMsgLoginMaster = moHost.MasterUser.GetLoginMaster

      If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::LoginMaster [{0}] {1} User: {2}\{3}", moConnection.HostAddress, menMode, loMsgLoginMaster.Firm, loMsgLoginMaster.Username), "API")

      SendMessage(loMsgLoginMaster)
   End Sub

   Private Sub ProcessLoginResponse(ByVal poMessage As Message)
      Dim loMsgLoginResponse As MsgLoginResponse2

      loMsgLoginResponse = CType(poMessage, MsgLoginResponse2)

      ' Only responses for the master user change the login state; responses for other users are
      ' passed on as ordinary messages.
      If loMsgLoginResponse.UserName = moHost.MasterUser.Username Then
         If loMsgLoginResponse.Result = LoginResult.Success Then
            mbLoggedIn = True
      Else
            mbLoggedIn = False
      End If

         ' Raised before any disconnect, so listeners see the result while the connection still
         ' exists.
         RaiseEvent LoginResponse(Me, loMsgLoginResponse)

         ' A failed login drops the connection; mbShouldBeConnected is left as it is.
         If Not mbLoggedIn Then
            Disconnect()
      End If
      Else
         RaiseEvent Message(Me, poMessage)
    End If
   End Sub

   Private Sub SendHeartbeat()
      Dim loMsg As New MsgHeartbeat
      ' The timestamp comes back in the response and is used to measure the round trip.
      loMsg.TimeStamp = Now.Ticks
      ' Only heartbeats that were actually sent are counted.
      If SendMessage(loMsg) Then
         miHeartbeatSent = miHeartbeatSent + 1
      End If
   End Sub

   Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)
      Dim loMsg As MsgHeartbeatResponse

      loMsg = CType(poMessage, MsgHeartbeatResponse)
      ' Max(0, ...) discards negative times, for example when the local clock has moved back.
      miHeartbeatTime = miHeartbeatTime + System.Math.Max(0, Now.Ticks - loMsg.TimeStamp)
      miHeartbeatReceived = miHeartbeatReceived + 1

      ' Each response triggers the next heartbeat until five have been sent; the response that
      ' arrives after the fifth raises HeartbeatingComplete.
      If miHeartbeatSent < 5 Then
         SendHeartbeat()
      Else
         RaiseEvent HeartbeatingComplete(Me)
      End If

   End Sub

End Class
