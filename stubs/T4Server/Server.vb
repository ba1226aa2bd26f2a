' Stand-in for the remote T4 trading server (the server list behind GetServers.aspx and the framed
' TCP server the T4 API logs in to). It is a trading server, not a licence server: it checks no
' application licence. Its world comes from T4World.xml; every reply is worked out from the request.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml

''' <summary>
''' Serves HTTP GET /Servers/GetServers.aspx and framed T4 messages, both on 127.0.0.1. Port 0
''' takes a free port; HttpPort and TcpPort report the ones in use. All state changes happen under
''' SyncRoot.
''' </summary>
Partial Public Class Server
    Implements IDisposable

#Region " Data Members "
    Public ReadOnly SyncRoot As New Object
    Public ReadOnly World As World
    Private moHttp As TcpListener
    Private moTcp As TcpListener
    Private ReadOnly moSessions As New List(Of Session)
    Private moTimer As Timer
    Private mbDisposed As Boolean = False
    Private ReadOnly mdStarted As Date = Now
    Private miNextOrderID As Integer = 0
    Private miNextTradeID As Integer = 0
    Private mlBytesIn As Long = 0
    Private mlBytesOut As Long = 0
    Private miMaxSessions As Integer = 0
    Private mlCpuTicks As Long = 0
    Private mdCpuTime As Date = Now
#End Region

#Region " Construction / Destruction "
    Public Sub New(ByVal psWorldFile As String, Optional ByVal piHttpPort As Integer = 0, Optional ByVal piTcpPort As Integer = 0)
        World = New World(psWorldFile)
        ' Orders in the data file rest on the book from the start.
        For Each loOrder As WorldOrder In World.Orders.Values
            loOrder.Market.Resting.Add(loOrder)
        Next

        moHttp = New TcpListener(IPAddress.Loopback, piHttpPort)
        ' The same port can be taken again at once after an earlier server on it has stopped.
        moHttp.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        moHttp.Start()
        moTcp = New TcpListener(IPAddress.Loopback, piTcpPort)
        moTcp.Start()
        StartThread("T4Server-Http", AddressOf AcceptHttp)
        StartThread("T4Server-Tcp", AddressOf AcceptTcp)
        moTimer = New Timer(AddressOf OnTimer, Nothing, 5000, 5000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mbDisposed Then Exit Sub
        mbDisposed = True
        moTimer.Dispose()
        Try
            moHttp.Stop()
            moTcp.Stop()
        Catch ex As Exception
        End Try
        For Each loSession As Session In Sessions()
            loSession.Close()
        Next
    End Sub

    Private Shared Sub StartThread(ByVal psName As String, ByVal poStart As ThreadStart)
        Dim loThread As New Thread(poStart)
        loThread.Name = psName
        loThread.IsBackground = True
        loThread.Start()
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property HttpPort() As Integer
        Get
            Return CType(moHttp.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property TcpPort() As Integer
        Get
            Return CType(moTcp.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' The base URL to give the T4 API (appSetting T4ServerURL).
    ''' </summary>
    Public ReadOnly Property URL() As String
        Get
            Return "http://127.0.0.1:" & HttpPort
        End Get
    End Property

    Friend Function Sessions() As List(Of Session)
        SyncLock moSessions
            Return New List(Of Session)(moSessions)
        End SyncLock
    End Function
#End Region

#Region " Server list (HTTP) "
    Private Sub AcceptHttp()
        Do While Not mbDisposed
            Try
                Dim loClient As TcpClient = moHttp.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(AddressOf ServeHttp, loClient)
            Catch ex As Exception
                If Not mbDisposed Then Trace.WriteLine("Server::AcceptHttp Error: " & ex.Message, "Error")
            End Try
        Loop
    End Sub

    Private Sub ServeHttp(ByVal poState As Object)
        Dim loClient As TcpClient = CType(poState, TcpClient)
        Try
            Using loStream As NetworkStream = loClient.GetStream()
                Dim loReader As New IO.StreamReader(loStream, Encoding.ASCII)
                Dim lsRequest As String = loReader.ReadLine()
                Do
                    Dim lsHeader As String = loReader.ReadLine()
                    If String.IsNullOrEmpty(lsHeader) Then Exit Do
                Loop

                Dim laParts As String() = If(lsRequest, "").Split(" "c)
                Dim liStatus As Integer = 200
                Dim lsBody As String
                If laParts.Length >= 2 AndAlso laParts(0) = "GET" AndAlso laParts(1).Split("?"c)(0).Equals("/Servers/GetServers.aspx", StringComparison.OrdinalIgnoreCase) Then
                    lsBody = GetServers(New Uri("http://127.0.0.1" & laParts(1)))
                Else
                    liStatus = 404
                    lsBody = "<html><head><title>Not found</title></head><body><p id=""apimsg"">No such page: " & System.Security.SecurityElement.Escape(If(laParts.Length >= 2, laParts(1), "")) & "</p></body></html>"
                End If

                Dim lbBody As Byte() = Encoding.UTF8.GetBytes(lsBody)
                Dim lbHead As Byte() = Encoding.ASCII.GetBytes(String.Format("HTTP/1.1 {0} {1}{2}Content-Type: {3}; charset=utf-8{2}Content-Length: {4}{2}Connection: close{2}{2}", liStatus, If(liStatus = 200, "OK", "Not Found"), vbCrLf, If(liStatus = 200, "text/xml", "text/html"), lbBody.Length))
                loStream.Write(lbHead, 0, lbHead.Length)
                loStream.Write(lbBody, 0, lbBody.Length)
            End Using
        Catch ex As Exception
            Trace.WriteLine("Server::ServeHttp Error: " & ex.Message, "Error")
        Finally
            loClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The server list for the firm in the query: this server as the trading and the chart-data
    ''' server, the version on offer and the firm's web address. An unknown firm gets a FailReason.
    ''' </summary>
    Friend Function GetServers(ByVal poURL As Uri) As String
        Dim loQuery As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each lsPair As String In poURL.Query.TrimStart("?"c).Split("&"c)
            Dim liPos As Integer = lsPair.IndexOf("="c)
            If liPos > 0 Then loQuery(lsPair.Substring(0, liPos)) = Uri.UnescapeDataString(lsPair.Substring(liPos + 1).Replace("+", " "))
        Next
        If Not loQuery.ContainsKey("firm") Then loQuery("firm") = ""
        Dim loDoc As New XmlDocument
        Dim loRoot As XmlElement = loDoc.CreateElement("T4API")
        loDoc.AppendChild(loRoot)

        Dim loFirm As WorldFirm
        SyncLock SyncRoot
            loFirm = World.GetFirm(loQuery("firm"))
        End SyncLock
        If loFirm Is Nothing Then
            loRoot.SetAttribute("FailReason", "Firm [" & loQuery("firm") & "] is not known to this server")
            Return loDoc.OuterXml
        End If

        loRoot.SetAttribute("URL", loFirm.URL)
        loRoot.SetAttribute("ServerDate", XmlConvert.ToString(Now, XmlDateTimeSerializationMode.Unspecified))
        For Each lsList As String In New String() {"Connections", "ChartDataConnections"}
            Dim loList As XmlElement = loDoc.CreateElement(lsList)
            Dim loServer As XmlElement = loDoc.CreateElement("Server")
            loServer.SetAttribute("Description", World.ServerName & If(lsList = "Connections", "", "-ChartData"))
            loServer.SetAttribute("Type", "SocketConnection")
            loServer.SetAttribute("HostAddress", "127.0.0.1:" & TcpPort)
            If World.HeartbeatMs > 0 Then
                loServer.SetAttribute("Timer", World.HeartbeatMs.ToString)
                loServer.SetAttribute("MaxPendingHeartbeats", World.MaxPendingHeartbeats.ToString)
            End If
            loList.AppendChild(loServer)
            loRoot.AppendChild(loList)
        Next
        Dim loVersion As XmlElement = loDoc.CreateElement("NewVersion")
        loVersion.SetAttribute("Version", World.NewVersion)
        loVersion.SetAttribute("URL", If(World.NewVersion = "", "", "/Download/T4API-" & World.NewVersion & ".zip"))
        loVersion.SetAttribute("UpgradeURL", "")
        loRoot.AppendChild(loVersion)
        Return loDoc.OuterXml
    End Function
#End Region

#Region " Sessions (TCP) "
    Private Sub AcceptTcp()
        Do While Not mbDisposed
            Try
                Dim loClient As TcpClient = moTcp.AcceptTcpClient()
                loClient.NoDelay = True
                Dim loSession As New Session(Me, loClient)
                SyncLock moSessions
                    moSessions.Add(loSession)
                    miMaxSessions = Math.Max(miMaxSessions, moSessions.Count)
                End SyncLock
                loSession.Start()
            Catch ex As Exception
                If Not mbDisposed Then Trace.WriteLine("Server::AcceptTcp Error: " & ex.Message, "Error")
            End Try
        Loop
    End Sub

    Friend Sub RemoveSession(ByVal poSession As Session)
        SyncLock moSessions
            moSessions.Remove(poSession)
        End SyncLock
    End Sub

    Friend Sub CountBytes(ByVal piIn As Integer, ByVal piOut As Integer)
        Interlocked.Add(mlBytesIn, piIn)
        Interlocked.Add(mlBytesOut, piOut)
    End Sub

    Friend Function NextOrderID() As String
        Return "T4S-" & Interlocked.Increment(miNextOrderID).ToString("000000")
    End Function

    Friend Function NextTradeID() As Integer
        Return Interlocked.Increment(miNextTradeID)
    End Function

    ''' <summary>
    ''' Sends to every session subscribed to the account, and to poOrigin (the requester) as well
    ''' when one of its users may use the account.
    ''' </summary>
    Friend Sub SendToAccount(ByVal poAccount As WorldAccount, ByVal poMessage As Message, ByVal poOrigin As Session)
        For Each loSession As Session In Sessions()
            If loSession.IsSubscribed(poAccount.AccountID) OrElse (loSession Is poOrigin AndAlso loSession.CanUseAccount(poAccount.AccountID)) Then loSession.Send(poMessage)
        Next
    End Sub

    ''' <summary>
    ''' A new rate for a currency, sent to every logged-in session.
    ''' </summary>
    Public Sub SetCurrencyRate(ByVal psCurrency As String, ByVal pdblRate As Double)
        SyncLock SyncRoot
            World.Currencies(psCurrency) = pdblRate
        End SyncLock
        For Each loSession As Session In Sessions()
            If loSession.LoggedIn Then loSession.Send(AccountCurrency(psCurrency, pdblRate))
        Next
    End Sub

    ''' <summary>
    ''' Sends to every session subscribed to the market's depth; with no message, the book at
    ''' each session's own depth levels.
    ''' </summary>
    Friend Sub SendToDepth(ByVal poMarket As WorldMarket, Optional ByVal poMessage As Message = Nothing)
        For Each loSession As Session In Sessions()
            If loSession.IsDepthSubscribed(poMarket.MarketID) Then
                loSession.Send(If(poMessage, MarketDepth(poMarket, loSession.DepthLevelsFor(poMarket.MarketID))))
            End If
        Next
    End Sub
#End Region

#Region " Trace (Monitor role) "
    ''' <summary>
    ''' Tells every trace subscriber about a message this server received.
    ''' </summary>
    Friend Sub TraceTraffic(ByVal poFrom As Session, ByVal poMessage As Message)
        Dim loSubscribers As List(Of Session) = Sessions().FindAll(Function(s) s.TraceSubscribed)
        If loSubscribers.Count = 0 Then Exit Sub
        Dim loTrace As New MsgTraceMessage
        loTrace.MessageID = Guid.NewGuid.ToString.ToUpper
        loTrace.MachineName = Environment.MachineName
        loTrace.TraceFile = World.ServerName
        loTrace.Time = Now
        loTrace.Thread = Thread.CurrentThread.Name
        loTrace.Category = "Traffic"
        loTrace.Message = String.Format("Received {0} ({1} bytes) from {2}", poMessage.MessageType, poMessage.Length, poFrom.Description)
        For Each loSession As Session In loSubscribers
            loSession.Send(loTrace)
        Next
    End Sub

    ''' <summary>
    ''' Every 5 seconds: a heartbeat to each logged-in session, the figures to trace subscribers,
    ''' and the trade date rolled in each market the clock has taken past its day change time.
    ''' </summary>
    Private Sub OnTimer(ByVal poState As Object)
        Try
            For Each loSession As Session In Sessions()
                If loSession.LoggedIn Then loSession.SendHeartbeat()
                If loSession.TraceSubscribed Then SendPerformance(loSession)
            Next
            CheckTradeDates()
        Catch ex As Exception
            Trace.WriteLine("Server::OnTimer Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The server's own figures: CPU and memory of this process, its sessions and the traffic on
    ''' its port since it started.
    ''' </summary>
    Friend Sub SendPerformance(ByVal poSession As Session)
        Dim ldSeconds As Double = Math.Max(1, (Now - mdStarted).TotalSeconds)
        Dim loProcess As Process = Process.GetCurrentProcess()

        Dim loPerf As New MsgTracePerformance
        loPerf.MachineName = Environment.MachineName
        loPerf.Group = World.ServerName
        loPerf.Connected = True
        loPerf.Time = Now
        loPerf.NumberOfCPUs = Environment.ProcessorCount
        loPerf.CPUUsage = CpuUsage()
        loPerf.MemoryUsage = CSng(loProcess.WorkingSet64 / 1048576.0)
        loPerf.SystemThreads = loProcess.Threads.Count
        loPerf.Connections = Sessions().Count
        loPerf.MaxConnections = miMaxSessions
        Dim loMulti As New MsgTracePerformanceMulti
        loMulti.Add(loPerf)
        poSession.Send(loMulti)

        Dim loPort As New MsgTracePortStatus
        loPort.PortName = "tcp/" & TcpPort
        loPort.PortDescription = "T4 messages on 127.0.0.1:" & TcpPort
        loPort.Time = Now
        loPort.PortStatus = PortStatus.OK
        loPort.InOctetsPerSecond = CLng(Interlocked.Read(mlBytesIn) / ldSeconds)
        loPort.OutOctetsPerSecond = CLng(Interlocked.Read(mlBytesOut) / ldSeconds)
        loPort.Group = World.ServerName
        poSession.Send(loPort)
    End Sub

    ''' <summary>
    ''' This process's CPU use in percent since the last call.
    ''' </summary>
    Friend Function CpuUsage() As Integer
        SyncLock moSessions
            Dim llTicks As Long = Process.GetCurrentProcess().TotalProcessorTime.Ticks
            Dim ldNow As Date = Now
            Dim ldblWall As Double = Math.Max(1, (ldNow - mdCpuTime).Ticks) * Environment.ProcessorCount
            Dim liUsage As Integer = CInt(Math.Min(100, 100.0 * (llTicks - mlCpuTicks) / ldblWall))
            mlCpuTicks = llTicks
            mdCpuTime = ldNow
            Return liUsage
        End SyncLock
    End Function
#End Region

End Class
