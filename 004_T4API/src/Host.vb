Imports System.Threading
Imports System.Text
Imports System.Xml
Imports T4.ExceptionExtensions
Imports T4.Messages

''' <summary>
''' Owns one login session: it fetches the server configuration, creates the master user and the
''' data containers, and opens the main connection. Every inbound connection event is funnelled
''' through OnReceiveQueue, either inline under SyncRoot or in batches from a receive-queue thread.
''' Outbound traffic goes through SendMessage or the delayed-send queue. Dispose joins the queue
''' threads and drops the connections.
''' </summary>
Public Class Host
   Implements IDisposable

   ''' <summary>
   ''' Raised only through RaiseLoginSuccess, which the master user's LoginSuccess handler calls.
   ''' </summary>
   Public Event LoginSuccess()
   ''' <summary>
   ''' Wraps RaiseEvent so an exception thrown by a subscriber is only traced; it never propagates
   ''' back into the master user's event handler that calls this.
   ''' </summary>
   Private Sub RaiseLoginSuccess()
      Try
         RaiseEvent LoginSuccess()
      Catch ex As Exception
         Trace.WriteLine("Host::RaiseLoginSuccess Error: " & ex.ToString(), "Error")
      End Try
   End Sub

   ''' <summary>
   ''' Raised for three cases: a master user login failure, an unexpected disconnect in
   ''' ProcessDisconnected, and IncorrectVersion when the server demands a newer client.
   ''' </summary>
   Public Event LoginFailure(ByVal penReason As LoginResult)
   ''' <summary>
   ''' Same guard as RaiseLoginSuccess: a throwing subscriber is only traced, so the receive-queue
   ''' or timer thread that calls this keeps running.
   ''' </summary>
   Private Sub RaiseLoginFailure(ByVal penReason As LoginResult)
      Try
         RaiseEvent LoginFailure(penReason)
      Catch ex As Exception
         Trace.WriteLine("Host::RaiseLoginFailure Error: " & ex.ToString(), "Error")
      End Try
   End Sub

   ''' <summary>
   ''' Raised from ProcessNotification, once for each Notification message that reaches the receive
   ''' dispatcher.
   ''' </summary>
   Public Event Notification(ByVal psText As String, ByVal pbImportant As Boolean, ByVal psExchangeID As String, ByVal psMarketID As String)
   ''' <summary>
   ''' Guards the raise so a subscriber exception is traced and the rest of the current receive
   ''' batch is still dispatched.
   ''' </summary>
   Private Sub RaiseNotification(ByVal psText As String, ByVal pbImportant As Boolean, ByVal psExchangeID As String, ByVal psMarketID As String)
      Try
         RaiseEvent Notification(psText, pbImportant, psExchangeID, psMarketID)
      Catch ex As Exception
         Trace.WriteLine("Host::RaiseNotification Error: " & ex.ToString(), "Error")
      End Try
   End Sub

   ''' <summary>
   ''' Created in the constructor by UserList.CreateMasterUser. Username, UserID, Roles, ServerName,
   ''' UserSettings and the password helpers all read through it, and its login events are forwarded
   ''' as this class's events.
   ''' </summary>
   Private WithEvents moMasterUser As User

   ''' <summary>
   ''' Empty unless the firm is ADMIN and the app name carried a Name|Server pair; SetupConnections
   ''' hands a non-empty value to the main connection.
   ''' </summary>
   Private msSpecificServer As String

   ''' <summary>
   ''' The connection SetupConnections builds. SendMessage routes nearly every message through it,
   ''' and Disconnect stops, disposes and clears it.
   ''' </summary>
   Private WithEvents moConMain As HostConnection
   ''' <summary>
   ''' Shares the Connected, Disconnected, LoginResponse and Message handlers with the main
   ''' connection. SendMessage falls back to it for depth subscriptions when the main connection
   ''' does not carry quotes.
   ''' </summary>
   Private WithEvents moConQuote As HostConnection
   ''' <summary>
   ''' Set from the caller's firm cut to 30 characters; the ADMIN test on the app name and the login
   ''' message both use this trimmed value.
   ''' </summary>
   Private msFirm As String
   ''' <summary>
   ''' The app name cut to 30 characters, or the Name part of an ADMIN Name|Server value.
   ''' </summary>
   Private msAppName As String
   ''' <summary>
   ''' Holds the license in normalised GUID text, so equal GUIDs written in different formats
   ''' produce the same value in the login message.
   ''' </summary>
   Private msAppLicense As String

   Private moAccountList As AccountList
   Private moMarketData As MarketData
   Private moPerformance As Performance
   ''' <summary>
   ''' Loaded by GetServerConfig from the server's T4API node. The constructor fails if it cannot be
   ''' set, so later code reads it without a null test.
   ''' </summary>
   Private moConfig As APIConfiguration
   Private moBrand As New Brand
   Private moPerformanceMonitor As PerformanceMonitor

   ''' <summary>
   ''' One or more base URLs joined by '|'. GetServerFile tries them in order, so the first entry is
   ''' the primary and later ones are backups.
   ''' </summary>
   Private msServerURL As String
   ''' <summary>
   ''' The chosen server type; Server reports it, and the server-config query sends it as a number.
   ''' </summary>
   Private menServer As APIServerType

   ''' <summary>
   ''' Exists only while a required upgrade is pending. It is a one-shot timer that raises
   ''' LoginFailure after the constructor has returned, since an event raised inside New could not
   ''' reach handlers the caller attaches afterwards.
   ''' </summary>
   Private WithEvents moNewVersionRequired As Timers.Timer

   Private msConnectionDesc As String = ""
   ''' <summary>
   ''' Sent in MsgConnectionSettings on every master login response and by SetConnectionSettings;
   ''' High bandwidth also drives depth subscriptions for open positions.
   ''' </summary>
   Private menBandwidth As BandwidthType = BandwidthType.Normal
   Private mbCompressed As Boolean = False

   ''' <summary>
   ''' Receives login, password-change, user-account and user-settings messages from the dispatcher.
   ''' </summary>
   Private moUserList As UserList

   ''' <summary>
   ''' Assigned once in the constructor and filled from AccountCurrency messages on the receive
   ''' path.
   ''' </summary>
   Public ReadOnly CurrencyData As CurrencyList

   Private mbFirstConnect As Boolean = True

   ''' <summary>
   ''' Nothing when the UseReceiveQueue appSetting is exactly '0'; connection events are then
   ''' dispatched inline on the raising thread under EnterLock. Otherwise events are queued and
   ''' handed to OnReceiveQueue in batches on the queue's own thread.
   ''' </summary>
   Private moReceiveQueue As EventQueue
   Private mbPwdComplexity As Boolean
   ''' <summary>
   ''' Counts batches abandoned because a message was more than 30 seconds old. The sixth and every
   ''' later such batch produces a synthetic APIMessageBacklog login response instead of a simple
   ''' retry.
   ''' </summary>
   Private mlAPIMessageBacklogFailedCount As Int64 = 0
   ''' <summary>
   ''' Server version packed by GetVersion, e.g. '3.2.15' becomes 30000200015.
   ''' </summary>
   Private mlServerVersion As Int64 = 0
   ''' <summary>
   ''' Messages given to DelaySendMessage are sent later from this queue's thread via
   ''' OnDelaySendQueue.
   ''' </summary>
   Private moDelayedSendQueue As EventQueue
   Private mblnIncludeTestEnvironments As Boolean = False

   ''' <summary>
   ''' Login, no special options
   ''' </summary>
   ''' <param name="penServer"></param>
   ''' <param name="psAppName"></param>
   ''' <param name="psAppLicense"></param>
   ''' <returns></returns>
   Public Shared Function Login(ByVal penServer As APIServerType, psAppName As String, psAppLicense As String) As Host
      ' Delegates with pbSubscribeToAccounts set to False.
      Return Login(penServer, psAppName, psAppLicense, False)
   End Function

   ''' <summary>
   ''' Logon using dialog with a specific server
   ''' </summary>
   ''' <param name="penServer"></param>
   ''' <param name="psAppName"></param>
   ''' <param name="psAppLicense"></param>
   ''' <param name="pbSubscribeToAccounts"></param>
   ''' <returns></returns>
   Public Shared Function Login(ByVal penServer As APIServerType, psAppName As String, psAppLicense As String, ByVal pbSubscribeToAccounts As Boolean) As Host
      Try
         FingerPrint.CalcFingerPrint(True)
         Dim loLogin As New frmLogin
         ' frmLogin.Display performs the login and returns the Host it built, or Nothing; the form
         ' is disposed before that result is returned.
         Dim loHost As Host = loLogin.Display(penServer, psAppName, psAppLicense, pbSubscribeToAccounts, False)
         loLogin.Dispose()
         loLogin = Nothing
         Return loHost
      Catch ex As Exception
         Trace.WriteLine("Host::Login Error: " & ex.ToString(), "Error")
         MsgBox(ResourceManager.GetResourceString(GetType(Host), "Error occurred while logging in") & ": " & ex.ToString(), MsgBoxStyle.Critical, ResourceManager.GetResourceString(GetType(Host), "Login Error"))
         ' Any exception is traced and shown to the user, and the caller gets Nothing rather than
         ' an exception, so callers must test the result.
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Logon to dialog
   ''' </summary>
   ''' <param name="psAppName"></param>
   ''' <param name="psAppLicense"></param>
   ''' <param name="pbSubscribeToAccounts"></param>
   ''' <param name="pbIncludeTestEnvironments">Whether we should prompt for a test/mirror servers, or just default to Live</param>
   ''' <returns></returns>
   Public Shared Function Login(ByVal psAppName As String, psAppLicense As String, ByVal pbSubscribeToAccounts As Boolean, ByVal pbIncludeTestEnvironments As Boolean) As Host
      Try
         FingerPrint.CalcFingerPrint(True)
         Dim loLogin As New frmLogin
         ' Live is passed as the starting server type, and pbIncludeTestEnvironments is forwarded
         ' to the dialog unchanged.
         Dim loHost As Host = loLogin.Display(APIServerType.Live, psAppName, psAppLicense, pbSubscribeToAccounts, pbIncludeTestEnvironments)
         loLogin.Dispose()
         loLogin = Nothing
         Return loHost
      Catch ex As Exception
         Trace.WriteLine("Host::Login Error: " & ex.ToString(), "Error")
         MsgBox(ResourceManager.GetResourceString(GetType(Host), "Error occurred while logging in") & ": " & ex.ToString(), MsgBoxStyle.Critical, ResourceManager.GetResourceString(GetType(Host), "Login Error"))
         Return Nothing
      End Try
   End Function

   Public Sub New(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal psFirm As String, ByVal psUsername As String, ByVal psPassword As String)
      ' Delegates with an empty psNewPassword.
      Me.New(penServer, psAppName, psAppLicense, psFirm, psUsername, psPassword, "")
   End Sub

   ''' <summary>
   ''' Order matters here. Native dependencies are checked, the server list is chosen, and firm,
   ''' license and app name are normalised. The server config is then fetched before anything reads
   ''' moConfig. Only after that are the queues, data containers and master user created, and the
   ''' instance either connects or waits for the version timer. Any exception disposes the partly
   ''' built instance and is rethrown, so a caller never receives a half-initialised Host.
   ''' </summary>
   Public Sub New(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal psFirm As String, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String)
      Try
         CheckInstall()

         menServer = penServer
         Select Case menServer
            Case APIServerType.Simulator
               msServerURL = "https://server.sim.tradehost.example"
            Case APIServerType.Test
               msServerURL = "https://server-test.tradehost.example"
            Case APIServerType.Mirror
               msServerURL = "https://server-mirror.tradehost.example"
            ' Live and any unlisted value fall here and get a primary and a backup base URL.
            Case Else
               msServerURL = "https://server.tradehost.example|https://www.tradehost.example"
         End Select
         ' The appSetting "T4ServerURL" points the server list at another host, e.g. this machine.
         Dim lsServerURL As String = Configuration.ConfigurationManager.AppSettings("T4ServerURL")
         ' An override replaces the whole list and may itself contain several '|'-separated
         ' entries.
         If Not String.IsNullOrEmpty(lsServerURL) Then msServerURL = lsServerURL
         Trace.WriteLine("Host::New Using ServerURL: " & msServerURL, "API")

         ' Limit length
         msFirm = Left(psFirm, 30)
         ' New Guid throws for text that is not a GUID, which makes the constructor dispose and
         ' rethrow. The result is the lowercase hyphenated form, whatever format the caller used.
         msAppLicense = New Guid(psAppLicense).ToString()

         ' Check for special option to specifiy a server in the AppName
         ' e.g. Admin with different server
         ' IMPORTANT: Only allow admin to do this. We don't want someone stealing an APP and pointing it at another server
         '            We don't want servers publishing live app names!
         Dim saAppName() As String = Split(psAppName, "|")
         ' GetUpperBound(0) > 0 means the name contained at least one '|'. Example: firm 'Admin'
         ' with app 'Desk|host7' gives app name 'Desk' and server 'host7', and any third part is
         ' ignored. For other firms the '|' stays in the name, which is cut to 30 characters.
         If UCase(msFirm) = "ADMIN" AndAlso saAppName.GetUpperBound(0) > 0 Then
            ' Name|Server syntax
            msAppName = Left(saAppName(0), 30)
            msSpecificServer = saAppName(1)
         Else
            ' Limit length
            msAppName = Left(psAppName, 30)
            msSpecificServer = ""
         End If


         ' Must run before NewVersionRequired and SetupConnections, which both read moConfig; it
         ' throws when no usable configuration arrives.
         GetServerConfig(psUsername)

         Dim lsUseRecvQueue As String = Configuration.ConfigurationManager.AppSettings("UseReceiveQueue")
         ' Only the exact text '0' disables the queue; a missing setting reads as Nothing and
         ' keeps it.
         If lsUseRecvQueue = "0" Then
            ' No queue
         Else
            moReceiveQueue = New EventQueueLockFreeThread("APIHostReceive", AddressOf OnReceiveQueue)
         End If
         ' Created whatever UseReceiveQueue says, so DelaySendMessage works in both modes.
         moDelayedSendQueue = New EventQueueLockFreeThread("APIHostDelayedSend", AddressOf OnDelaySendQueue)

         moPerformance = New Performance

         CurrencyData = New CurrencyList

         ' Each data container is given this Host. The master user is created through the user
         ' list, so UserList must exist first.
         moMarketData = New MarketData(Me)

         moAccountList = New AccountList(Me, Nothing)
         moUserList = New UserList(Me)
         moMasterUser = moUserList.CreateMasterUser(psUsername, psPassword, psNewPassword)

         ' When the server's minimum version is above this assembly's version, no connection is
         ' opened and the timer reports IncorrectVersion after one second.
         If NewVersionRequired Then
            moNewVersionRequired = New Timers.Timer
            moNewVersionRequired.Interval = 1000
            ' AutoReset False makes Elapsed fire only once.
            moNewVersionRequired.AutoReset = False
            moNewVersionRequired.Start()
         Else
            SetupConnections()
         End If

      Catch ex As Exception
         Dispose()
         ' Throw without an argument keeps the original stack trace.
         Throw
      End Try

   End Sub

   Public Property IncludeTestEnvironments() As Boolean
      Get
         Return mblnIncludeTestEnvironments
      End Get
      Set(value As Boolean)
         mblnIncludeTestEnvironments = value
      End Set
   End Property

   ''' <summary>
   ''' Exercises each native dependency once, so a missing or wrong-architecture library fails here
   ''' with a message naming it.
   ''' </summary>
   Private Sub CheckInstall()
      ' Test and throw exception if zlib1.dll is not present (compress.dll)
      Try
         Dim lyHello As Byte() = Encoding.ASCII.GetBytes("Hello World")
         ' Attempt compression of array
         ZipUtil.CompressBytes(lyHello, 1000)
      Catch ex As Exception
         Throw New Exception("Host::CheckInstall Error: zlib1.dll not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
      End Try
      Try
         ' Check SQLite can be found
         Dim lcData As New Data.SQLite.SQLiteConnection
         ' An in-memory database exercises the native library without touching any file.
         lcData.ConnectionString = "Data Source=:memory:;New=True;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3"
         ' Will raise exception if can't find dll
         lcData.Open()
         lcData.Close()
         lcData.Dispose()
      Catch ex As Exception
         Throw New Exception("Host::CheckInstall Error: System.Data.SQLite.40.DLL not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
      End Try
      ' Only needed to generate for the first time
      FingerPrint.CalcFingerPrint(False)
   End Sub

   ''' <summary>
   ''' The delayed-send queue is joined first, so its thread has finished before the connections it
   ''' sends through are disconnected. Market data is disposed next, connections are stopped, and
   ''' the receive queue is joined. Accounts and performance data are released last. Every exception
   ''' is swallowed, so Dispose does not throw to its caller, including the constructor's failure
   ''' path.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose

      Try

         If moDelayedSendQueue IsNot Nothing Then
            moDelayedSendQueue.JoinAndDispose()
            moDelayedSendQueue = Nothing
         End If
         MarketData.Dispose()
         Disconnect()
         If moReceiveQueue IsNot Nothing Then
            moReceiveQueue.JoinAndDispose()
         End If
         If moAccountList IsNot Nothing Then
            moAccountList.Dispose()
            moAccountList = Nothing
         End If
         If moPerformance IsNot Nothing Then
            moPerformance.Dispose()
            moPerformance = Nothing
         End If

      Catch ex As Exception

      End Try

   End Sub

   ''' <summary>
   ''' Firm, app name and license come from the constructor's normalised values. Machine identity is
   ''' added by GetClientIPAndMacAddress, which traces rather than throws on WMI or fingerprint
   ''' errors.
   ''' </summary>
   Friend Function GenerateLoginMessage() As MsgLogin
      Dim loMsg As New MsgLogin
      loMsg.Firm = msFirm
      loMsg.AppName = msAppName
      loMsg.AppLicense = msAppLicense
      loMsg.Culture = ResourceManager.CurrentCulture
      loMsg.OSPlatform = Environment.OSVersion.Platform.ToString()
      loMsg.OSVersion = Environment.OSVersion.Version.ToString()
      loMsg.Version = GetAssemblyVersion()

      GetClientIPAndMacAddress(loMsg)

      Return loMsg
   End Function

   Private Function GetAssemblyVersion() As String
      Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
      For Each loAttr As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
         If TypeOf (loAttr) Is System.Reflection.AssemblyFileVersionAttribute Then
            Dim loVersion As System.Reflection.AssemblyFileVersionAttribute = loAttr
            Return loVersion.Version
         End If
      Next

      Return ""
   End Function

   ''' <summary>
   ''' Runs on a timer pool thread. Thread.Name can be set only once per thread, so a reused thread
   ''' that already has a name throws, and that exception is ignored. The timer is stopped, disposed
   ''' and cleared before the failure is raised.
   ''' </summary>
   Private Sub moNewVersionRequired_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moNewVersionRequired.Elapsed
      Try
         System.Threading.Thread.CurrentThread.Name = "Host-NewVersionRequired"
      Catch

      End Try
      moNewVersionRequired.Stop()
      moNewVersionRequired.Dispose()
      moNewVersionRequired = Nothing
      RaiseLoginFailure(LoginResult.IncorrectVersion)
   End Sub

   ''' <summary>
   ''' Both fields start empty and fall back to '&lt;unknown&gt;', and WMI and fingerprint errors
   ''' are traced, not thrown. MACAddress carries the FingerPrint value rather than an adapter's
   ''' hardware address.
   ''' </summary>
   Private Sub GetClientIPAndMacAddress(ByVal poMessage As MsgLogin)

      ' Use WMI class to get IP address
      poMessage.MACAddress = ""
      poMessage.ClientIP = ""
      Try
         Dim loMgtClass As System.Management.ManagementClass = New System.Management.ManagementClass("Win32_NetworkAdapterConfiguration")
         Dim loMgtClassInstances As System.Management.ManagementObjectCollection = loMgtClass.GetInstances()
         For Each loMgtOjbect As System.Management.ManagementObject In loMgtClassInstances
            ' Adapters that are not IP-enabled or have no default gateway are skipped; the first
            ' adapter that has a gateway decides the result.
            If CBool(loMgtOjbect("ipEnabled")) = True Then
               Dim asTemp() As String = DirectCast(loMgtOjbect("DefaultIPGateway"), String())
               If asTemp IsNot Nothing AndAlso asTemp.Length > 0 Then
                  ' Get the first one only.
                  Dim asIPAddrs As String() = CType(loMgtOjbect("IPAddress"), String())
                  ' Only the first address of that adapter is used; with no addresses the loop
                  ' still stops and ClientIP ends as '<unknown>'.
                  If asIPAddrs.Length > 0 Then
                     poMessage.ClientIP = asIPAddrs(0)
                  Else
                     ' We don't need to update this data every time. Bail.
                     Exit For
                  End If
                  Exit For
               End If
            End If
         Next

      Catch ex As Exception
         Trace.WriteLine("Host::GetClientIPAndMacAddress ManagementClass Error: " & ex.ToString(), "API")
      End Try

      ' Get the MAC address
      ' A different approach. Using the FingerPrint class.
      ' See that class for details.
      Try
         poMessage.MACAddress = FingerPrint.FingerPrint()
      Catch ex As Exception
         Trace.WriteLine("Host::GetClientIPAndMacAddress FingerPrint Error: " & ex.ToString(), "API")
      End Try

      poMessage.VirtualMachine = FingerPrint.IsVirtualMachine
      If String.IsNullOrEmpty(poMessage.ClientIP) Then
         poMessage.ClientIP = "<unknown>"
      End If

      If String.IsNullOrEmpty(poMessage.MACAddress) Then
         poMessage.MACAddress = "<unknown>"
      End If
   End Sub

   ''' <summary>
   ''' Disconnect runs first, so calling this again replaces the connection rather than leaving an
   ''' old one running. Only the main connection is built, in ExecuteAndQuote mode, with the
   ''' admin-chosen server or an empty string.
   ''' </summary>
   Private Sub SetupConnections()
      Disconnect()
      'Main in Model
      If msSpecificServer <> "" Then
         moConMain = New HostConnection(Me, DriverMode.ExecuteAndQuote, moConfig.Connections, msSpecificServer)
         moConMain.Start()
      Else
         moConMain = New HostConnection(Me, DriverMode.ExecuteAndQuote, moConfig.Connections, "")
         moConMain.Start()
      End If
   End Sub

   Private Sub OnConnected(ByVal poCon As HostConnection) Handles moConMain.Connected, moConQuote.Connected
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("Host::OnConnected Connected", "API")
   End Sub

   ''' <summary>
   ''' Can be raised on a connection's own thread. The connection and reason are packed into a
   ''' MsgDisconnecting, so ProcessDisconnected runs on the same path, and in the same order, as
   ''' ordinary inbound messages.
   ''' </summary>
   Private Sub OnDisconnected(ByVal poCon As HostConnection, ByVal psReason As String) Handles moConMain.Disconnected, moConQuote.Disconnected
      Trace.WriteLine("Host::OnDisconnected Disconnected: " & psReason, "Error")
      ' Raise disconnect on main thread and ignore
      Dim loMsg As New MsgDisconnecting
      loMsg.TagData1 = poCon
      loMsg.TagData2 = psReason
      If moReceiveQueue Is Nothing Then
         OnReceiveQueue(New Messages.Message() {loMsg})
      Else
         moReceiveQueue.Enqueue(loMsg)
      End If
   End Sub

   ''' <summary>
   ''' Raises UnexpectedDisconnect, then clears connection-bound state by the mode of the connection
   ''' that dropped. ExecuteAndQuote clears accounts, market data and the performance monitor,
   ''' ExecuteOnly clears accounts, and QuoteOnly clears market data. Monitor locks are re-entrant,
   ''' so this EnterLock does not block when OnReceiveQueue already holds the lock inline.
   ''' </summary>
   Private Sub ProcessDisconnected(ByVal poMessage As Message)
      Try
         EnterLock("Host::ProcessDisconnected")
         RaiseLoginFailure(LoginResult.UnexpectedDisconnect)
         ' TagData1 was set to the dropped connection in OnDisconnected.
         With DirectCast(poMessage.TagData1, HostConnection)
            Select Case .Mode
               Case DriverMode.ExecuteAndQuote
                  moAccountList.DeInitialiseConnectionData()
                  moMarketData.DeInitialiseConnectionData()
                  If moPerformanceMonitor IsNot Nothing Then
                     moPerformanceMonitor.DeInitialiseConnectionData()
                  End If
               Case DriverMode.ExecuteOnly
                  moAccountList.DeInitialiseConnectionData()
               Case DriverMode.QuoteOnly
                  moMarketData.DeInitialiseConnectionData()
            End Select
         End With
      Finally
         ExitLock("Host::ProcessDisconnected")
      End Try

   End Sub

   ''' <summary>
   ''' Tags the response with its connection so ProcessMasterLoginResponse knows which connection to
   ''' configure, then routes it like any other inbound message.
   ''' </summary>
   Private Sub OnLoginResponse(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse2) Handles moConMain.LoginResponse, moConQuote.LoginResponse
      poMessage.TagData1 = poCon
      If moReceiveQueue Is Nothing Then
         OnReceiveQueue(New Messages.Message() {poMessage})
      Else
         moReceiveQueue.Enqueue(poMessage)
      End If
   End Sub


   ''' <summary>
   ''' Handles the master user's login response on one connection. It sends bandwidth and
   ''' compression first and records the packed server version. It then initialises market data for
   ''' the connection's mode and replays the messages bundled in the response. Finally the user and
   ''' account lists initialise for modes that execute. OnReceiveQueue also calls this with a
   ''' locally built response carrying APIMessageBacklog.
   ''' </summary>
   Private Sub ProcessMasterLoginResponse(ByVal poMessage As Message)
      ' All live user logged in - set up connection
      With DirectCast(poMessage.TagData1, HostConnection)
         ' Set bandwidth etc.
         Dim loConSet As New MsgConnectionSettings
         loConSet.Bandwidth = menBandwidth
         loConSet.Compressed = mbCompressed
         .SendMessage(loConSet)

         Dim loResponse As MsgLoginResponse2 = CType(poMessage, MsgLoginResponse2)
         mlServerVersion = GetVersion(loResponse.ServerVersion)
         ' Market data is initialised before the bundled messages below are replayed through
         ' OnReceiveQueue, so they reach an initialised container; that nested call runs inside
         ' the current batch.
         moMarketData.InitialiseConnectionData(.Mode)

         ' Send messages
         OnReceiveQueue(loResponse.Messages)

         Select Case .Mode
            Case DriverMode.ExecuteAndQuote
               ' Initialise data
               moUserList.ProcessLoginResponse(poMessage)
               moAccountList.InitialiseConnectionData()

               moUserList.InitialiseConnectionData()
               If moPerformanceMonitor IsNot Nothing Then
                  moPerformanceMonitor.InitialiseConnectionData()
               End If

            Case DriverMode.ExecuteOnly
               ' Initialise data
               moUserList.ProcessLoginResponse(poMessage)
               moAccountList.InitialiseConnectionData()

               moUserList.InitialiseConnectionData()

            ' Quote-only connections need nothing beyond the market data initialisation above.
            Case DriverMode.QuoteOnly
         End Select
      End With
   End Sub

   ''' <summary>
   ''' Every branch of the Select enqueues alike, so all message types share one queue in arrival
   ''' order. Without a queue, each message is dispatched at once as a one-element batch.
   ''' </summary>
   Private Sub OnMessage(ByVal poCon As HostConnection, ByVal poMessage As Message) Handles moConMain.Message, moConQuote.Message
      poMessage.TagData1 = poCon
      If moReceiveQueue Is Nothing Then
         OnReceiveQueue(New Messages.Message() {poMessage})
      Else
         Dim meType As MessageType = poMessage.MessageType
         ' Send back to main thread
         Select Case meType
            Case MessageType.MarketDepth2, MessageType.MarketDepthTrade2, MessageType.MarketHighLow, MessageType.MarketHighLow2, MessageType.MarketSettlement, MessageType.MarketSettlement2, MessageType.MarketTradeVolume, MessageType.MarketSnapshot, _
               MessageType.MarketTradeHistory, MessageType.MarketPriceLimits, MessageType.MarketRFQ, MessageType.MarketDepthSubscribeReject, MessageType.MarketIdent
               moReceiveQueue.Enqueue(poMessage)
            Case MessageType.Notification
               moReceiveQueue.Enqueue(poMessage)
            Case MessageType.TraceMessage, MessageType.TracePerformanceMulti, MessageType.TracePortStatus
               moReceiveQueue.Enqueue(poMessage)
            Case Else
               moReceiveQueue.Enqueue(poMessage)
         End Select

      End If
   End Sub

   ''' <summary>
   ''' Central dispatcher for inbound messages, called with batches from the receive queue or with
   ''' one message inline. A message's age decides what happens first. Over 30000 ms the rest of the
   ''' batch is abandoned and a reconnect is requested, over 1000 ms a warning is traced, and over
   ''' 10 ms or 1 ms it is traced only at info or verbose level. Each message is then routed by type
   ''' to accounts, market data, users, currencies or the performance monitor.
   ''' </summary>
   Private Sub OnReceiveQueue(ByVal poMsgs As ICollection)
      Dim loTiming As New PerformanceTimer(True)
      Dim lnIndex As Integer = 0
      Dim lnLockTime As Decimal = 0
      Try
         ' The lock is taken here only on the inline path. Queued batches are dispatched without
         ' it, and methods such as ProcessDisconnected lock for themselves.
         If moReceiveQueue Is Nothing Then
            Dim loLockTime As New PerformanceTimer(True)
            EnterLock("Host::OnMessage")
            lnLockTime = loLockTime.ElapsedMilliseconds
            Tracing.Trace("Host::OnReceiveQueue(), Lock acquisition time: {0} ms", lnLockTime)
         End If

         For Each loMessage As Messages.Message In poMsgs
            lnIndex = lnIndex + 1
            ' Get time difference
            Dim lnTimeMsec As Double = loMessage.TagAge()
            ' Example: a message 45000 ms old at index 3 of 10 is traced and counted. Up to the
            ' fifth such event both connections are failed and retried, and from the sixth a
            ' backlog login response is processed. In both cases messages 3 to 10 are not
            ' dispatched.
            If lnTimeMsec > 30000 Then
               Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.", loMessage.MessageType, lnTimeMsec, lnIndex), "Error")
               mlAPIMessageBacklogFailedCount += 1
               If mlAPIMessageBacklogFailedCount > 5 Then
                  ' reconnect
                  Dim loMsg As New MsgLoginResponse2
                  loMsg.Result = LoginResult.APIMessageBacklog
                  ' The synthetic response carries the master user's identity and the stale
                  ' message's connection, so ProcessMasterLoginResponse treats it as a response on
                  ' that connection.
                  loMsg.UserID = Me.UserID
                  loMsg.UserName = Username
                  loMsg.TagData1 = loMessage.TagData1
                  ProcessMasterLoginResponse(loMsg)
               Else
                  ' request reconnection
                  If moConMain IsNot Nothing Then moConMain.FailAndRetry()
                  If moConQuote IsNot Nothing Then moConQuote.FailAndRetry()
               End If
               Exit For
            ElseIf lnTimeMsec > 1000 Then
               Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", loMessage.MessageType, lnTimeMsec, lnIndex, poMsgs.Count), "Warning")
            ElseIf lnTimeMsec > 10 Then
               If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", loMessage.MessageType, lnTimeMsec, lnIndex, poMsgs.Count), "API")
            ElseIf lnTimeMsec > 1 Then
               If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", loMessage.MessageType, lnTimeMsec, lnIndex, poMsgs.Count), "API")
            End If
            Select Case loMessage.MessageType
               Case MessageType.Disconnecting
                  ProcessDisconnected(loMessage)
               Case MessageType.LoginResponse2
                  ' An empty master UserID means the master has not logged in yet, so the first
                  ' response is taken as the master's; responses for other user IDs go to the user
                  ' list.
                  If CType(loMessage, MsgLoginResponse2).UserID = UserID OrElse UserID = "" Then
                     ProcessMasterLoginResponse(loMessage)
                  Else
                     moUserList.ProcessLoginResponse(loMessage)
                  End If
               Case MessageType.ChangePasswordResponse
                  moUserList.ProcessChangePasswordResponse(loMessage)
               Case MessageType.Notification
                  ProcessNotification(loMessage)
               Case MessageType.AccountDetails, MessageType.AccountDetails2, MessageType.AccountUpdate2, MessageType.AccountPosition2, MessageType.AccountDayChange, MessageType.AccountNotify, MessageType.AccountComplete, MessageType.AccountSnapshot
                  moAccountList.Message(loMessage)
                  moPerformance.IncrementAccountUpdates()
               Case MessageType.OrderUpdateMulti, MessageType.OrderUpdateMulti2, MessageType.OrderHistory2, MessageType.OrderPerformance3
                  moAccountList.Message(loMessage)
                  moPerformance.IncrementOrderUpdates()
               ' MarketIdent is queued in OnMessage but not listed here; it still reaches market
               ' data through Case Else.
               Case MessageType.MarketDepth2, MessageType.MarketDepthTrade2, MessageType.MarketHighLow, MessageType.MarketHighLow2, MessageType.MarketSettlement, MessageType.MarketSettlement2, MessageType.MarketTradeVolume, MessageType.MarketSnapshot, _
                  MessageType.MarketTradeHistory, MessageType.MarketPriceLimits, MessageType.MarketRFQ, MessageType.MarketDepthSubscribeReject
                  moMarketData.Message(loMessage)
                  moPerformance.IncrementMarketUpdates()
               Case MessageType.UserAccounts
                  moUserList.ProcessUserAccounts(loMessage)
               Case MessageType.UserSettings
                  moUserList.ProcessUserSettings(loMessage)
               Case MessageType.TraceMessage, MessageType.TracePerformanceMulti, MessageType.TracePortStatus
                  If moPerformanceMonitor IsNot Nothing Then
                     moPerformanceMonitor.ProcessTrace(loMessage)
                  End If

               Case MessageType.AccountCurrency
                  CurrencyData.ProcessAccountCurrency(DirectCast(loMessage, MsgAccountCurrency))
               Case Else
                  ' Unknown - send to market data
                  moMarketData.Message(loMessage)
            End Select
         Next
      Catch ex As Exception
         ' An exception ends the rest of the batch and is only traced; Finally still releases the
         ' inline lock.
         Trace.WriteLine(String.Format("Host::OnReceiveQueue Error: {0}", ex.ToString()), "Error")
      Finally
         If moReceiveQueue Is Nothing Then ExitLock("Host::OnMessage")
      End Try
      ' Batch duration is traced as a warning over 1000 ms, at info level over 1 ms, and otherwise
      ' only when verbose.
      If loTiming.StopMilliseconds() > 1000 Then
         Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTiming.ElapsedMilliseconds, lnIndex), "Warning")
      ElseIf loTiming.ElapsedMilliseconds > 1 Then
         If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTiming.ElapsedMilliseconds, lnIndex), "Timing")
      ElseIf goSwitchTrace.TraceVerbose Then
         Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTiming.ElapsedMilliseconds, lnIndex), "Timing")
      End If
   End Sub

   ''' <summary>
   ''' Market depth subscriptions go to the main connection when its mode carries quotes
   ''' (ExecuteAndQuote or All), otherwise to the quote connection; everything else uses the main
   ''' connection. Returns False with a trace when the chosen connection is Nothing, otherwise the
   ''' connection's own result.
   ''' </summary>
   Friend Function SendMessage(ByVal poMessage As Messages.Message, Optional ByVal pbCompressed As Boolean = False) As Boolean
      Dim loCon As HostConnection
      Select Case poMessage.MessageType
         Case MessageType.MarketDepthSubscribe
            If moConMain IsNot Nothing AndAlso (moConMain.Mode = DriverMode.ExecuteAndQuote OrElse moConMain.Mode = DriverMode.All) Then
               loCon = moConMain
            Else
               loCon = moConQuote
            End If
         Case Else
            loCon = moConMain
      End Select
      If loCon Is Nothing Then
         Trace.WriteLine(String.Format("Host::SendMessage No Connection to send message: {0}", poMessage.MessageType.ToString()), "Error")
         Return False
      End If

      Return loCon.SendMessage(poMessage)
   End Function

   Friend Sub DelaySendMessage(ByVal poMessage As Messages.Message)
      ' After Dispose the queue is Nothing and the message is dropped without notice.
      If moDelayedSendQueue IsNot Nothing Then moDelayedSendQueue.Enqueue(poMessage)
   End Sub

   ''' <summary>
   ''' Runs on the delayed-send queue's thread; SendMessage's False result for a missing connection
   ''' is not acted on here.
   ''' </summary>
   Private Sub OnDelaySendQueue(ByVal poMsgs As ICollection)
      For Each loMessage As Messages.Message In poMsgs
         SendMessage(loMessage)
      Next
   End Sub

   ''' <summary>
   ''' Stop and Dispose are guarded separately, so a failing Stop still lets Dispose run and the
   ''' field is still cleared. Calling this twice does no harm because cleared fields are skipped.
   ''' </summary>
   Friend Sub Disconnect()

      If moConMain IsNot Nothing Then
         Try
            moConMain.Stop()
         Catch ex As Exception

         End Try
         Try
            moConMain.Dispose()
         Catch ex As Exception

         End Try
         moConMain = Nothing
      End If
      If moConQuote IsNot Nothing Then
         Try
            moConQuote.Stop()
         Catch ex As Exception

         End Try
         Try
            moConQuote.Dispose()
         Catch ex As Exception

         End Try
         moConQuote = Nothing
      End If
   End Sub

   Public ReadOnly Property Accounts() As AccountList
      Get
         Return moAccountList
      End Get
   End Property

   Public ReadOnly Property Users() As UserList
      Get
         Return moUserList
      End Get
   End Property

   Public ReadOnly Property MarketData() As MarketData
      Get
         Return moMarketData
      End Get
   End Property

   Public ReadOnly Property Firm() As String
      Get
         Return msFirm
      End Get
   End Property

   Public ReadOnly Property AppName() As String
      Get
         Return msAppName
      End Get
   End Property

   Public ReadOnly Property Username() As String
      Get
         Return moMasterUser.Username
      End Get
   End Property

   Public ReadOnly Property UserID() As String
      Get
         Return moMasterUser.UserID
      End Get
   End Property

   Friend ReadOnly Property Performance() As Performance
      Get
         Return moPerformance
      End Get
   End Property

   Friend ReadOnly Property Config() As APIConfiguration
      Get
         Return moConfig
      End Get
   End Property

   ''' <summary>
   ''' Each existing connection must report connected; a connection field that is Nothing is not
   ''' counted.
   ''' </summary>
   Public ReadOnly Property IsConnected() As Boolean
      Get
         Dim lbConnected As Boolean = True
         If moConMain IsNot Nothing Then
            lbConnected = lbConnected And moConMain.IsConnected
         End If
         If moConQuote IsNot Nothing Then
            lbConnected = lbConnected And moConQuote.IsConnected
         End If
         Return lbConnected
      End Get
   End Property

   ''' <summary>
   ''' Created lazily on first read, and only once the master user holds the 'Monitor' role; before
   ''' login IsInRole is False and this returns Nothing. Once it exists, trace messages and
   ''' connection setup and teardown reach it.
   ''' </summary>
   Public ReadOnly Property PerformanceMonitor() As PerformanceMonitor
      Get
         If moPerformanceMonitor Is Nothing AndAlso IsInRole("Monitor") Then
            moPerformanceMonitor = New PerformanceMonitor(Me)
         End If
         Return moPerformanceMonitor
      End Get
   End Property

   Public Property UserSettings() As System.Xml.XmlDocument
      Get
         Return moMasterUser.UserSettings
      End Get
      Set(ByVal value As System.Xml.XmlDocument)
         moMasterUser.UserSettings = value
      End Set
   End Property

   Public ReadOnly Property Brand() As Brand
      Get
         Return moBrand
      End Get
   End Property

   Public ReadOnly Property Roles() As String()
      Get
         Return moMasterUser.Roles
      End Get
   End Property

   Public ReadOnly Property Server() As APIServerType
      Get
         Return menServer
      End Get
   End Property

   Public ReadOnly Property Version() As String
      Get
         Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
         Dim lsVersion As String = "0.0.0.0"
         For Each loAttr As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
            If TypeOf (loAttr) Is System.Reflection.AssemblyFileVersionAttribute Then
               Dim loVersion As System.Reflection.AssemblyFileVersionAttribute = loAttr
               lsVersion = loVersion.Version
               Exit For
            End If
         Next
         Return lsVersion
      End Get
   End Property

   Public ReadOnly Property NewVersion() As String
      Get
         Return Config.NewVerion("Version")
      End Get
   End Property

   ''' <summary>
   ''' A value starting with '/' is treated as a path and prefixed with Config.URL, e.g. '/download'
   ''' becomes Config.URL followed by '/download'. Any exception, such as a missing value, yields an
   ''' empty string.
   ''' </summary>
   Public ReadOnly Property NewVersionURL() As String
      Get
         Try
            Dim lsURL As String = Config.NewVerion("URL")
            If lsURL.StartsWith("/") Then
               lsURL = Config.URL & lsURL
            End If
            Return lsURL
         Catch
            Return ""
         End Try
      End Get
   End Property


   ''' <summary>
   ''' Same resolution as NewVersionURL, using the UpgradeURL entry.
   ''' </summary>
   Friend ReadOnly Property NewVersionUpgradeURL() As String
      Get
         Try
            Dim lsURL As String = Config.NewVerion("UpgradeURL")
            If lsURL.StartsWith("/") Then
               lsURL = Config.URL & lsURL
            End If
            Return lsURL
         Catch
            Return ""
         End Try
      End Get
   End Property

   Public ReadOnly Property NewVersionAvailable() As Boolean
      Get
         ' No class support for versions :(
         Try
            Dim lsMinVersion As String = Config.NewVerion("Version")
            Dim laMinVersion As String() = Split(lsMinVersion, ".")
            Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim lsVersion As String = "0.0.0.0"
            For Each loAttr As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
               If TypeOf (loAttr) Is System.Reflection.AssemblyFileVersionAttribute Then
                  Dim loVersion As System.Reflection.AssemblyFileVersionAttribute = loAttr
                  lsVersion = loVersion.Version
                  Exit For
               End If
            Next
            Dim laVersion() As String = Split(lsVersion, ".")
            Dim lnMajor As Integer = Convert.ToInt32(laVersion(0))
            Dim lnMinor As Integer = Convert.ToInt32(laVersion(1))
            Dim lnBuild As Integer = Convert.ToInt32(laVersion(2))
            If Convert.ToInt32(laMinVersion(0)) > lnMajor Then
               Return True
            End If
            If Convert.ToInt32(laMinVersion(0)) = lnMajor AndAlso Convert.ToInt32(laMinVersion(1)) > lnMinor Then
               Return True
            End If
            If Convert.ToInt32(laMinVersion(0)) = lnMajor AndAlso Convert.ToInt32(laMinVersion(1)) = lnMinor AndAlso Convert.ToInt32(laMinVersion(2)) > lnBuild Then
               Return True
            End If
            Return False
         Catch
            Return False
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Same comparison as NewVersionAvailable but against the MinVersion entry; the constructor uses
   ''' it to skip connecting and raise IncorrectVersion instead.
   ''' </summary>
   Public ReadOnly Property NewVersionRequired() As Boolean
      Get
         ' No class support for versions :(
         Try
            Dim lsMinVersion As String = Config.NewVerion("MinVersion")
            Dim laMinVersion As String() = Split(lsMinVersion, ".")
            Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim lsVersion As String = "0.0.0.0"
            For Each loAttr As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
               If TypeOf (loAttr) Is System.Reflection.AssemblyFileVersionAttribute Then
                  Dim loVersion As System.Reflection.AssemblyFileVersionAttribute = loAttr
                  lsVersion = loVersion.Version
                  Exit For
               End If
            Next
            Dim laVersion() As String = Split(lsVersion, ".")
            Dim lnMajor As Integer = Convert.ToInt32(laVersion(0))
            Dim lnMinor As Integer = Convert.ToInt32(laVersion(1))
            Dim lnBuild As Integer = Convert.ToInt32(laVersion(2))
            If Convert.ToInt32(laMinVersion(0)) > lnMajor Then
               Return True
            End If
            If Convert.ToInt32(laMinVersion(0)) = lnMajor AndAlso Convert.ToInt32(laMinVersion(1)) > lnMinor Then
               Return True
            End If
            If Convert.ToInt32(laMinVersion(0)) = lnMajor AndAlso Convert.ToInt32(laMinVersion(1)) = lnMinor AndAlso Convert.ToInt32(laMinVersion(2)) > lnBuild Then
               Return True
            End If
            Return False
         Catch
            Return False
         End Try
      End Get
   End Property


   Public ReadOnly Property FirmURL() As String
      Get
         Return Config.URL
      End Get
   End Property

   ''' <summary>
   ''' Without a main connection the local clock is returned, so callers always get a time.
   ''' </summary>
   Public Function RemoteTime() As Date
      If moConMain Is Nothing Then
         Return Now
      Else
         Return moConMain.RemoteTime()
      End If
   End Function

   Public Function RemoteTime(ByVal pdTime As Date) As Date
      If moConMain Is Nothing Then
         Return Now
      Else
         Return moConMain.RemoteTime(pdTime)
      End If
   End Function

   Public ReadOnly Property Bandwidth() As BandwidthType
      Get
         Return menBandwidth
      End Get
   End Property

   Public ReadOnly Property Compressed() As Boolean
      Get
         Return mbCompressed
      End Get
   End Property

   Friend ReadOnly Property MasterUser() As User
      Get
         Return moMasterUser
      End Get
   End Property

   Public ReadOnly Property ServerName() As String
      Get
         Return moMasterUser.ServerName
      End Get
   End Property

   Public Function CheckPasswordComplexity(ByVal psUsername As String, ByVal psNewPassword As String) As String
      Return moMasterUser.CheckPasswordComplexity(psUsername, psNewPassword)
   End Function
   Public Function GetPasswordComplexityDescription() As System.Xml.XmlDocument
      Return moMasterUser.GetPasswordComplexityDescription()
   End Function
   Friend Function GetPasswordComplexityDescriptionDisplay() As String
      Return moMasterUser.GetPasswordComplexityDescriptionDisplay()
   End Function

   Private Sub ProcessNotification(ByVal poMessage As Message)
      Dim loMsg As MsgNotification = DirectCast(poMessage, MsgNotification)
      If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::ProcessNotification Text: {0}, Important: {1}, ExchangeID: {2}, MarketID: {3}", loMsg.Text, loMsg.Important, loMsg.ExchangeID, loMsg.MarketID), "API")
      RaiseNotification(loMsg.Text, loMsg.Important, loMsg.ExchangeID, loMsg.MarketID)
   End Sub

   ''' <summary>
   ''' Works under the host lock. It stores the settings, then for every position with a non-zero
   ''' net it subscribes smart normal-depth data when bandwidth is High and unsubscribes otherwise;
   ''' positions with zero net are untouched. Example: net -2 with Normal bandwidth unsubscribes
   ''' depth for that market. The settings then go to each existing connection. Returns True;
   ''' exceptions propagate after the lock is released.
   ''' </summary>
   Public Function SetConnectionSettings(ByVal penBandwidth As BandwidthType, ByVal pbCompressed As Boolean) As Boolean
      Try
         EnterLock("Host::SetConnectionSettings")
         ' Save
         menBandwidth = penBandwidth
         mbCompressed = pbCompressed
         ' If changed? then send updates on each position...?
         For Each loAcc As Account In moAccountList
            For Each loPos As Position In loAcc.Positions
               ' Subscribe L2 if Net
               ' DOM view in T4UT auto subscribes on same condition.
               '------------------------------------------------------------------
               If Not loPos.Net = 0 Then
                  If menBandwidth = BandwidthType.High Then
                     loPos.Market.DepthSubscribe(DepthBuffer.Smart, DepthLevels.Normal)
                  Else
                     loPos.Market.DepthUnsubscribe()
                  End If
               End If
               '------------------------------------------------------------------

            Next
         Next
         ' Send to main connection
         Dim loMsg As New MsgConnectionSettings
         loMsg.Bandwidth = menBandwidth
         loMsg.Compressed = mbCompressed
         If moConMain IsNot Nothing Then moConMain.SendMessage(loMsg)
         If moConQuote IsNot Nothing Then moConQuote.SendMessage(loMsg)
         Return True
      Finally
         ExitLock("Host::SetConnectionSettings")
      End Try
   End Function

   Public Function SaveUserSettings() As Boolean
      Return moMasterUser.SaveUserSettings()
   End Function

   ''' <summary>
   ''' False until the master user has a UserID, so role checks before login never pass.
   ''' </summary>
   Public Function IsInRole(ByVal psRole As String) As Boolean
      If moMasterUser.UserID = "" Then
         Return False
      Else
         Return moMasterUser.IsInRole(psRole)
      End If
   End Function

   ''' <summary>
   ''' Fetches the configuration through the server list and keeps it in moConfig. The query carries
   ''' the URL-escaped firm and app name, each cut to 30 characters, the user name cut to 20, and
   ''' the numeric server type. A T4API root without FailReason becomes the configuration. A
   ''' FailReason or an HTML error page becomes an exception with that text, and a missing
   ''' configuration also throws. Every failure is traced and rethrown, so the constructor disposes
   ''' and fails.
   ''' </summary>
   Private Sub GetServerConfig(ByVal psUsername As String)
      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Host::GetServerConfig", "API")
      End If

      Try
         ' Find a server
         Dim loXML As XmlDocument = GetServerFile(String.Format("GetServers.aspx?firm={0}&user={1}&app={2}&sys={3}", Uri.EscapeDataString(Left(msFirm, 30)), Uri.EscapeDataString(Left(psUsername, 20)), Uri.EscapeDataString(Left(msAppName, 30)), CInt(menServer)))

         If loXML IsNot Nothing Then
            Dim loHandler As System.Configuration.IConfigurationSectionHandler = New APIConfigurationSectionHandler
            ' Only top-level element nodes are examined; the XML declaration and comments are
            ' skipped by the NodeType test.
            For Each loNode As XmlNode In loXML.ChildNodes
               If loNode.NodeType = XmlNodeType.Element Then
                  Select Case loNode.Name
                     Case "T4API"
                        Dim lsFail As String = XMLUtil.GetAttribute(loNode, "FailReason", "")
                        If String.IsNullOrEmpty(lsFail) Then
                           moConfig = CType(loHandler.Create(Nothing, Nothing, loNode), APIConfiguration)
                        Else
                           Trace.WriteLine("Host::GetServerConfig Config file request failed: " & lsFail, "Error")
                           Throw New Exception(lsFail)
                        End If

                        ' If a web page error is returned - extract the message and show
                     Case "html"
                        ' Might contain our custom message
                        Dim loApi As XmlNode = loXML.SelectSingleNode("//p[@id='apimsg']")
                        ' Otherwise default to this
                        If loApi Is Nothing Then loApi = loXML.SelectSingleNode("//title")
                        ' An HTML page with neither element falls through, and the missing
                        ' configuration is reported after the loop.
                        If loApi IsNot Nothing Then
                           Dim lsText As String = loApi.InnerText.Trim
                           Trace.WriteLine("Host::GetServerConfig HTML: " & lsText, "Error")
                           Throw New Exception(lsText)
                        End If
                  End Select
               End If
            Next
            If moConfig IsNot Nothing Then
               If goSwitchTrace.TraceInfo Then
                  Trace.WriteLine("Host::GetServerConfig NewVersionAvailable: " & NewVersionAvailable & ", NewVersionRequired: " & NewVersionRequired, "API")
               End If
            Else
               Trace.WriteLine("Host::GetServerConfig No T4API node", "Error")
               Throw New Exception("Unable to process server configuration")
            End If

         Else
            Trace.WriteLine("Host::GetServerConfig Config file not found", "Error")
            Throw New Exception("Unable to connect to server")
         End If

      Catch ex As Exception
         Trace.WriteLine("Host::GetServerConfig Error: " & ex.ToString(), "Error")
         Throw
      End Try
   End Sub

   Private Function GetServerFile(ByVal psFilename As String) As XmlDocument
      Dim loConfigXML As XmlDocument = Nothing

      Dim loFiles As New List(Of ServerFile)
      Dim lsServerFile As String = ""
      ' Handle multiple files separated by a | character to support backups
      Dim saFiles() As String = Split(msServerURL, "|")
      ' Build file list to try as well
      For Each lsURL As String In saFiles
         If Right(lsURL, 1) = "\" OrElse Right(lsURL, 1) = "/" Then
            lsURL = Left(lsURL, Len(lsURL) - 1)
         End If
         loFiles.Add(New ServerFile(String.Format("{0}/Servers/{1}", lsURL, psFilename), True))
      Next

      For Each loFile As ServerFile In loFiles
         lsServerFile = GetServerConfigFile(loFile.Filename, loFile.Important)
         If lsServerFile <> "" Then
            Try
               Dim lnEnd As Integer = lsServerFile.IndexOf("</T4API>")
               ' Content after the closing tag is cut off before parsing. Example: 120 characters
               ' with the tag at index 100 keep the first 108 and trace the 12-character tail. A
               ' response that ends with the tag is left alone.
               If lnEnd > 0 AndAlso lnEnd + "</T4API>".Length < lsServerFile.Length Then
                  Dim lsNew As String = lsServerFile.Substring(0, lnEnd + "</T4API>".Length)
                  Trace.WriteLine("Host::GetServerFile Removing content after closing </T4API> tag: " & lsServerFile.Substring(lnEnd + "</T4API>".Length), "Warning")
                  lsServerFile = lsNew
               End If
               Dim loXML As New XmlDocument
               loXML.LoadXml(lsServerFile)
               loConfigXML = loXML
               Exit For
            Catch ex As Exception
               ' A parse failure is traced with the text received, and the next source is tried.
               Trace.WriteLine(String.Format("Host::GetServerFile [{0}], XML: [{1}], Error: {2}", loFile.Filename, lsServerFile, ex.ToString()), "Error")
            End Try
         End If
      Next

      Return loConfigXML
   End Function

   ''' <summary>
   ''' Pairs a candidate URL with whether its failure is traced at Error or only at API level;
   ''' GetServerFile marks every entry important.
   ''' </summary>
   Private Class ServerFile

      Public ReadOnly Filename As String
      Public ReadOnly Important As Boolean

      Public Sub New(ByVal psFilename As String, ByVal pbImportant As Boolean)
         Filename = psFilename
         Important = pbImportant
      End Sub

   End Class

   ''' <summary>
   ''' Downloads one URL with a 10-second timeout and returns the trimmed body, or an empty string
   ''' on any failure, which GetServerFile takes as a cue to try the next source. The stream and
   ''' response are closed in Finally even when the request fails.
   ''' </summary>
   Private Function GetServerConfigFile(ByVal psURL As String, ByVal pbImportant As Boolean) As String
      Dim lsText As String = ""

      Dim loRes As System.Net.WebResponse = Nothing
      Dim loStream As System.IO.Stream = Nothing

      Try
         ' Ensure we don't get a cached one
         If psURL.Contains("?") Then
            ' A URL that already has a query gets '&dt=...', otherwise '?dt=...'; the tick count
            ' moves on between calls, so repeated requests carry different URLs.
            psURL &= "&"
         Else
            psURL &= "?"
         End If
         psURL &= String.Format("dt={0}", Now.Ticks)
         If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::GetServerConfigFile [{0}]", psURL), "API")
         Dim loRequest As System.Net.WebRequest = Net.WebRequest.Create(psURL)
         loRequest.Timeout = 10000
         loRes = loRequest.GetResponse
         loStream = loRes.GetResponseStream
         Dim loRead As New System.IO.StreamReader(loStream)
         lsText = loRead.ReadToEnd.Trim

      Catch ex As Exception
         If pbImportant Then
            Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString(), "Error")
         Else
            Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString(), "API")
         End If
      Finally
         If loStream IsNot Nothing Then
            Try
               loStream.Close()
            Catch ex As Exception
            End Try
         End If
         If loRes IsNot Nothing Then
            Try
               loRes.Close()
            Catch ex As Exception

            End Try
         End If
      End Try

      Return lsText
   End Function

   ' Use to manage lock
   Private moLockOwner As Threading.Thread
   ''' <summary>
   ''' Owner thread and tag feed only the deadlock diagnostics EnterLock traces; they take no part
   ''' in locking.
   ''' </summary>
   Private msLockOwnerTag As String
   ''' <summary>
   ''' Public so other classes can lock on the same Monitor object that EnterLock and ExitLock use.
   ''' </summary>
   Public ReadOnly SyncRoot As New Object
   Public Sub EnterLock()
      EnterLock("")
   End Sub
   ''' <summary>
   ''' Waits in one-second TryEnter slices and never gives up, and each failed slice traces the
   ''' current owner thread. The timer starts after the first failed slice, so the reported wait
   ''' adds 1000 ms. Once that timer passes 5000 ms, about six seconds in, the trace becomes an
   ''' error that also names the owner's tag. The owner may be Nothing when read, which the Try
   ''' turns into '&lt;error&gt;'.
   ''' </summary>
   Public Sub EnterLock(ByVal psTag As String)
      Dim loTimer As PerformanceTimer = Nothing
      Do Until Monitor.TryEnter(SyncRoot, 1000)
         ' Got a dead lock?
         If loTimer Is Nothing Then loTimer = New PerformanceTimer(True)
         Dim loOwner As System.Threading.Thread = moLockOwner
         Dim lsOwner As String
         Try
            lsOwner = String.Format("[{0}, {1}]", loOwner.GetHashCode.ToString(), loOwner.Name)
         Catch ex As Exception
            lsOwner = "<error>"
         End Try
         If CInt(loTimer.StopMilliseconds()) > 5000 Then
            ' Error!
            Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{6}Lock owner: {4} {7}{6}My stack: {5}", System.Threading.Thread.CurrentThread.GetHashCode.ToString(), System.Threading.Thread.CurrentThread.Name, psTag, CInt(loTimer.StopMilliseconds()) + 1000, lsOwner, "", Environment.NewLine, msLockOwnerTag), "Error")
         Else
            ' Warning
            Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{5}Lock owner: {4}", System.Threading.Thread.CurrentThread.GetHashCode.ToString(), System.Threading.Thread.CurrentThread.Name, psTag, CInt(loTimer.StopMilliseconds()) + 1000, lsOwner, Environment.NewLine), "Warning")
         End If
      Loop
      ' Owner details are recorded only after the lock is held.
      moLockOwner = System.Threading.Thread.CurrentThread
      msLockOwnerTag = psTag
   End Sub
   Public Sub ExitLock()
      ExitLock("")
   End Sub
   ''' <summary>
   ''' Clears the owner details, then releases; Monitor.Exit throws SynchronizationLockException
   ''' when the calling thread does not hold SyncRoot.
   ''' </summary>
   Public Sub ExitLock(ByVal psTag As String)
      moLockOwner = Nothing
      msLockOwnerTag = ""
      Monitor.Exit(SyncRoot)
   End Sub

   ''' <summary>
   ''' Forwards the master user's success; mbFirstConnect is cleared only after subscribers have
   ''' run.
   ''' </summary>
   Private Sub moMasterUser_LoginSuccess(ByVal poUser As User) Handles moMasterUser.LoginSuccess
      RaiseLoginSuccess()
      mbFirstConnect = False
   End Sub

   Private Sub moMasterUser_LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult) Handles moMasterUser.LoginFailure
      RaiseLoginFailure(penReason)
   End Sub

   ''' <summary>
   ''' Shows the change-password dialog for the master user and returns its result; an exception is
   ''' reported in a message box instead of being thrown.
   ''' </summary>
   Public Function ChangePassword() As Boolean
      Try
         Dim loOurUser As User = MasterUser
         If loOurUser IsNot Nothing Then
            Dim loChangePassword As New frmChangePassword
            Dim lbSuccess As Boolean = loChangePassword.Display(Me, MasterUser)
            loChangePassword.Dispose()
            loChangePassword = Nothing
            Return lbSuccess
         End If
      Catch ex As Exception
         MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Error occurred while changing password") & ": " & ex.ToString(), MsgBoxStyle.Critical, ResourceManager.GetResourceString(Me.GetType(), "Password Change Error"))
      End Try
   End Function

   ''' <summary>
   ''' Packs the first three parts, each padded to five digits, into one number so versions compare
   ''' numerically. Example: '3.2.15' becomes '000030000200015', that is 30000200015. Fewer than
   ''' three parts give 0, any fourth part is ignored, and the ordering holds while each part stays
   ''' within 99999.
   ''' </summary>
   Private Function GetVersion(ByVal psVersion As String) As Int64
      Dim sArray() As String = psVersion.Split(New Char() {"."c})
      If sArray.Length < 3 Then
         Return 0
      Else
         Return Convert.ToInt64(Format(Convert.ToInt32(sArray(0)), "00000") & Format(Convert.ToInt32(sArray(1)), "00000") & Format(Convert.ToInt32(sArray(2)), "00000"))
      End If
   End Function

End Class
