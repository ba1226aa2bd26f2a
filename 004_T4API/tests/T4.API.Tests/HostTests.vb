Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml
Imports T4
Imports T4.API
Imports T4.Messages

Public Class HashArrayListTests

    <Fact>
    Public Sub KeepsInsertionOrderAndFindsByKey()
        Dim loList As New HashArrayList
        loList.Add("a", "A")
        loList.Add("b", "B")
        loList.Add("c", "C")
        loList.Add("b2", "B")
        Assert.Equal(3, loList.Count)
        Assert.Equal("b2", loList(1))
        Assert.Equal("c", loList("C"))
        Assert.Null(loList("X"))

        loList.Remove(0)
        Assert.False(loList.Contains("A"))
        Assert.Null(loList("A"))
        Assert.Equal(New Object() {"b2", "c"}, loList.CloneArray.ToArray)
        Assert.Equal(2, loList.CloneHash.Count)
    End Sub

End Class

Public Class APIConfigurationTests

    Private Const mcsServers As String = "<T4API URL='http://firm.example' ServerDate='2026-12-14T08:30:00'>" &
        "<Connections><Server Description='One' Type='SocketConnection' HostAddress='127.0.0.1:1' Timer='1000' />" &
        "<Server Description='Two' Type='SocketConnection' HostAddress='127.0.0.1:2' /></Connections>" &
        "<ChartDataConnections><Server Description='Chart' Type='SocketConnection' HostAddress='127.0.0.1:3' /></ChartDataConnections>" &
        "<NewVersion Version='2.1.0' URL='http://firm.example/new' /></T4API>"

    <Fact>
    Public Sub ReadsTheServerList()
        Dim loDoc As New XmlDocument
        loDoc.LoadXml(mcsServers)
        Dim loConfig As New APIConfiguration(loDoc.DocumentElement)

        Assert.Equal(2, loConfig.Connections.Count)
        Assert.Equal("Two", loConfig.Connections(1).Description)
        Assert.Equal("1000", loConfig.Connections(0)("Timer"))
        Assert.Equal("127.0.0.1:3", loConfig.ChartDataConnections(0)("HostAddress"))
        Assert.Equal("2.1.0", loConfig.NewVerion("Version"))
        Assert.Equal("", loConfig.NewVerion("MinVersion"))
        Assert.Equal("http://firm.example", loConfig.URL)
        Assert.Equal(New Date(2026, 12, 14, 8, 30, 0), loConfig.ServerDate)

        loDoc.LoadXml("<T4API />")
        Assert.Equal(0, New APIConfiguration(loDoc.DocumentElement).ChartDataConnections.Count)
    End Sub

End Class

''' <summary>
''' One framed TCP connection (Int16 type, Int16 version, Int32 length, payload) on which a test
''' reads the client's messages and writes replies.
''' </summary>
Friend Class FramedClient
    Private ReadOnly moClient As TcpClient

    Public Sub New(ByVal poClient As TcpClient)
        moClient = poClient
        moClient.ReceiveTimeout = 10000
    End Sub

    ''' <summary>
    ''' The next message of type T from the client, skipping others (heartbeats, settings).
    ''' </summary>
    Public Function Read(Of T As Message)() As T
        Dim loReader As New BinaryReader(moClient.GetStream)
        Do
            Dim liType As Short = loReader.ReadInt16
            Dim liVersion As Short = loReader.ReadInt16
            Dim loMessage As Message = Message.GetMessageFromMessageType(liType, liVersion, loReader.ReadBytes(loReader.ReadInt32))
            If TypeOf loMessage Is T Then Return DirectCast(loMessage, T)
        Loop
    End Function

    Public Sub Send(ByVal ParamArray poMessages() As Message)
        Dim loWriter As New BinaryWriter(moClient.GetStream)
        For Each loMessage As Message In poMessages
            loWriter.Write(CShort(loMessage.MessageType))
            loWriter.Write(loMessage.MessageVersion)
            loWriter.Write(loMessage.Bytes.Length)
            loWriter.Write(loMessage.Bytes)
        Next
        loWriter.Flush()
    End Sub

    Public Sub Close()
        moClient.Close()
    End Sub
End Class

''' <summary>
''' The server end of one test: the server list over HTTP on the port that T4.API.Tests.dll.config
''' names (appSetting T4ServerURL), naming one TCP port for trading and chart data. The first
''' connection to it is the trading one (Read, Send); Accept takes the next one.
''' </summary>
Friend Class LoopbackServer
    Implements IDisposable

    Private ReadOnly moTrading As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly moWeb As New HttpListener
    Private ReadOnly moClients As New List(Of FramedClient)
    Public Query As String = ""

    Public Sub New()
        moTrading.Start()
        moWeb.Prefixes.Add("http://127.0.0.1:48404/Servers/")
        moWeb.Start()
        moWeb.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Private Sub OnRequest(ByVal poResult As IAsyncResult)
        Try
            Dim loContext As HttpListenerContext = moWeb.EndGetContext(poResult)
            Query = loContext.Request.Url.Query
            Dim lyBody() As Byte = Text.Encoding.UTF8.GetBytes(String.Format(
                "<T4API><Connections><Server Type='SocketConnection' HostAddress='127.0.0.1:{0}' /></Connections>" &
                "<ChartDataConnections><Server Type='SocketConnection' HostAddress='127.0.0.1:{0}' /></ChartDataConnections></T4API>",
                CType(moTrading.LocalEndpoint, IPEndPoint).Port))
            loContext.Response.OutputStream.Write(lyBody, 0, lyBody.Length)
            loContext.Response.Close()
        Catch
        End Try
    End Sub

    Public Function Accept() As FramedClient
        Dim loAccept As Task(Of TcpClient) = moTrading.AcceptTcpClientAsync()
        Assert.True(loAccept.Wait(10000), "The client did not connect")
        Dim loClient As New FramedClient(loAccept.Result)
        moClients.Add(loClient)
        Return loClient
    End Function

    Private ReadOnly Property Main() As FramedClient
        Get
            If moClients.Count = 0 Then Accept()
            Return moClients(0)
        End Get
    End Property

    Public Function Read(Of T As Message)() As T
        Return Main.Read(Of T)()
    End Function

    Public Sub Send(ByVal ParamArray poMessages() As Message)
        Main.Send(poMessages)
    End Sub

    ''' <summary>
    ''' Starts a host for firm "Firm", user "trader" and returns once it raised LoginSuccess.
    ''' </summary>
    Public Function Login() As Host
        Dim loHost As New Host(APIServerType.Simulator, "TestApp", Guid.NewGuid.ToString, "Firm", "trader", "secret")
        Dim loSuccess As New ManualResetEvent(False)
        AddHandler loHost.LoginSuccess, Sub() loSuccess.Set()
        AnswerLogin()
        Assert.True(loSuccess.WaitOne(10000), "No LoginSuccess")
        Return loHost
    End Function

    ''' <summary>
    ''' Answers the login of user "trader" with the roles Trading and Monitor, the exchange X and
    ''' the account A1, and the settings request that completes it.
    ''' </summary>
    Public Sub AnswerLogin()
        Assert.Equal("trader", Read(Of MsgLogin)().Username)
        Dim loResponse As New MsgLoginResponse2 With {.UserID = "U1", .Result = LoginResult.Success, .Roles = "|Trading|Monitor|", .UserName = "trader"}
        loResponse.Exchanges.Add(New MsgLoginResponse2.Exchange With {.ExchangeID = "X", .Description = "Exchange X", .ContractType = ContractType.Future, .MarketDataType = MarketDataType.Depth})
        loResponse.Accounts.Add(New MsgLoginResponse2.Account With {.AccountID = "A1", .AccountNumber = "ACC1"})
        Send(loResponse)
        Read(Of MsgUserSettings)()
        Send(New MsgUserSettings With {.UserID = "U1", .Settings = ""})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each loClient As FramedClient In moClients
            loClient.Close()
        Next
        moWeb.Close()
        moTrading.Stop()
    End Sub

End Class

Public Class HostTests

    <Fact>
    Public Sub LogsInOnTheServerFromTheServerListAndTakesItsRoles()
        Using loServer As New LoopbackServer
            Dim loHost As Host = loServer.Login()
            Try
                Assert.Contains("firm=Firm&user=trader&app=TestApp&sys=2", loServer.Query)
                Assert.True(loHost.IsInRole("trading"))
                Assert.False(loHost.IsInRole("Trad"))
                Assert.Equal("ACC1", loHost.Accounts("A1").AccountNumber)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AccountWarningLevelsFollowTheLimits()
        Using loServer As New LoopbackServer
            Dim loHost As Host = loServer.Login()
            Try
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loComplete As New ManualResetEvent(False)
                AddHandler loAccount.AccountComplete, Sub(poAccount) loComplete.Set()
                loAccount.Subscribe(True)
                loServer.Read(Of MsgAccountSubscribe)()

                Dim loComplete2 As New MsgAccountComplete
                loComplete2.Add("A1")
                loServer.Send(New MsgAccountDetails With {.AccountID = "A1", .Account = "ACC1", .LossLimit = 2000, .DayLossLimit = 4000, .LossLimitPC = 20},
                              New MsgAccountUpdate2 With {.AccountID = "A1", .Status = AccountStatus.OK, .Balance = 10000, .RPL = -500, .Margin = 3000},
                              loComplete2)
                Assert.True(loComplete.WaitOne(10000), "No AccountComplete")

                ' A 500 loss: 5% of the balance, 25% of both loss limits (12.5% of the day limit is
                ' less), and margin 3000 of 9500 equity is 32%.
                Assert.Equal(5, loAccount.WarningPL)
                Assert.Equal(25, loAccount.WarningLossLimit)
                Assert.Equal(32, loAccount.WarningMargin)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DayChangeDropsFinishedOrdersOfEarlierTradeDates()
        Using loServer As New LoopbackServer
            Dim loHost As Host = loServer.Login()
            Try
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loComplete As New ManualResetEvent(False)
                Dim loRemoved As New ManualResetEvent(False)
                AddHandler loAccount.AccountComplete, Sub(poAccount) loComplete.Set()
                AddHandler loAccount.OrderRemoved, Sub(poAccount, poPosition, poOrders) loRemoved.Set()
                loAccount.Subscribe(False)
                loServer.Read(Of MsgAccountSubscribe)()

                Dim ldToday As Date = Date.Today
                Dim loOrders As New MsgOrderUpdateMulti With {.AccountID = "A1", .MarketID = "M1", .Historical = True}
                loOrders.Add(New MsgOrderUpdate With {.UniqueID = "OLD-FILLED", .AccountID = "A1", .MarketID = "M1", .Status = OrderStatus.Finished, .TradeDate = ldToday.AddDays(-1)})
                loOrders.Add(New MsgOrderUpdate With {.UniqueID = "OLD-WORKING", .AccountID = "A1", .MarketID = "M1", .Status = OrderStatus.Working, .TradeDate = ldToday.AddDays(-1)})
                loOrders.Add(New MsgOrderUpdate With {.UniqueID = "TODAY-FILLED", .AccountID = "A1", .MarketID = "M1", .Status = OrderStatus.Finished, .TradeDate = ldToday})
                Dim loDone As New MsgAccountComplete
                loDone.Add("A1")
                loServer.Send(New MsgMarketDetails With {.MarketID = "M1", .ExchangeID = "X", .ContractID = "C", .Numerator = 1, .Denominator = 100},
                              New MsgAccountDetails With {.AccountID = "A1", .Account = "ACC1"},
                              New MsgAccountUpdate2 With {.AccountID = "A1", .Status = AccountStatus.OK, .Balance = 10000},
                              loOrders, loDone)
                Assert.True(loComplete.WaitOne(10000), "No AccountComplete")
                Dim loList As OrderList = loAccount.Positions("M1").Orders
                Assert.Equal(3, loList.Count)

                loServer.Send(New MsgAccountDayChange With {.AccountID = "A1", .MarketID = "M1", .TradeDate = ldToday})
                Assert.True(loRemoved.WaitOne(10000), "No OrderRemoved")
                Assert.Equal(2, loList.Count)
                Assert.False(loList.Contains("OLD-FILLED"))
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

End Class
