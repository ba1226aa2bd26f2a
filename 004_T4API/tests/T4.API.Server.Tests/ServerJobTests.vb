Imports System.Configuration
Imports System.Threading
Imports T4
Imports T4.API

''' <summary>
''' The stand-in T4 server (stubs/T4Server), started in-process with a fresh world on the port of
''' the appSetting T4ServerURL, and the steps the tests take against it.
''' </summary>
Public MustInherit Class StandInTests
    Implements IDisposable

    Protected Const mcsApp As String = "T4ServerTests"
    Protected Const mcsLicense As String = "0E1B7C9A-2F4D-4A6B-8C3E-5D7F9A1B3C5E"
    ''' <summary>
    ''' Market ID under which Positions and MarketList look up the ES market that most tests trade;
    ''' the expected balances, books and volumes below belong to it.
    ''' </summary>
    Protected Const mcsES As String = "XCME_Eq ES (H27)"
    ''' <summary>
    ''' A new server is made for each test instance; tests read its World and call RollTradeDate and
    ''' SetCurrencyRate on it to push changes that the clients must then see.
    ''' </summary>
    Protected ReadOnly moServer As T4Server.Server
    ''' <summary>
    ''' Holds every Host made through Login, or added by hand in a test, so that Dispose closes each
    ''' of them, including hosts whose login failed.
    ''' </summary>
    Protected ReadOnly moHosts As New List(Of Host)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts a server from the same world
    ''' file and sees none of the changes an earlier test made.
    ''' </summary>
    Public Sub New()
        ' Only the port of this URL is used here. A missing setting makes New Uri throw, so no
        ' test in the class can run.
        Dim loURL As New Uri(ConfigurationManager.AppSettings("T4ServerURL"))
        ' The world file is looked for in the test assembly's base directory, so it has to be
        ' copied to the output folder.
        moServer = New T4Server.Server(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "T4World.xml"), loURL.Port, 0)
    End Sub

    ''' <summary>
    ''' Disposes the hosts first and the server last.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each loHost As Host In moHosts
            loHost.Dispose()
        Next
        moServer.Dispose()
    End Sub

    ''' <summary>
    ''' Polls every 20 ms until the condition holds, or throws a TimeoutException naming psWhat
    ''' after 15 seconds, which fails the test. The condition is tested before each sleep, so one
    ''' that already holds returns at once. The conditions read values that event handlers set.
    ''' </summary>
    Protected Shared Sub WaitFor(ByVal poCondition As Func(Of Boolean), ByVal psWhat As String)
        Dim ldEnd As Date = Now.AddSeconds(15)
        Do Until poCondition()
            If Now > ldEnd Then Throw New TimeoutException("Timed out waiting for " & psWhat)
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Logs in and waits for LoginSuccess or LoginFailure; the result is Unknown for success.
    ''' </summary>
    Protected Function Login(ByVal psUser As String, ByVal psPassword As String, ByRef penFailure As LoginResult, Optional ByVal psNewPassword As String = "") As Host
        ' Both locals are captured by the handlers below; WaitFor polls lbDone.
        Dim lbDone As Boolean = False
        Dim lenFailure As LoginResult = LoginResult.Unknown
        ' The host is added to moHosts before waiting, so Dispose closes it even when the login
        ' fails or the wait times out.
        Dim loHost As New Host(APIServerType.Live, mcsApp, mcsLicense, "DemoFirm", psUser, psPassword, psNewPassword)
        moHosts.Add(loHost)
        ' A success leaves lenFailure as Unknown, which is how callers tell success from a
        ' refusal.
        AddHandler loHost.LoginSuccess, Sub() lbDone = True
        AddHandler loHost.LoginFailure, Sub(penReason As LoginResult)
                                            lenFailure = penReason
                                            lbDone = True
                                        End Sub
        ' On a timeout this throws, so penFailure is left unset.
        WaitFor(Function() lbDone, "login of " & psUser)
        penFailure = lenFailure
        Return loHost
    End Function

    ''' <summary>
    ''' Asserts that the login succeeded. Any failure reason other than Unknown fails the test at
    ''' this point.
    ''' </summary>
    Protected Function Login(ByVal psUser As String, ByVal psPassword As String) As Host
        Dim lenFailure As LoginResult
        Dim loHost As Host = Login(psUser, psPassword, lenFailure)
        Assert.Equal(LoginResult.Unknown, lenFailure)
        Return loHost
    End Function

    ''' <summary>
    ''' Waits for Complete before returning, so the callers' asserts read the balance, positions and
    ''' orders directly without waiting again.
    ''' </summary>
    Protected Shared Function Subscribe(ByVal poHost As Host, ByVal psAccountID As String) As Account
        Dim loAccount As Account = poHost.Accounts(psAccountID)
        loAccount.Subscribe()
        WaitFor(Function() loAccount.Complete, "account " & psAccountID)
        Return loAccount
    End Function

    ''' <summary>
    ''' The filter fills in as market data arrives, so the lookup is repeated until the market
    ''' appears. The defaults select ES on CME_Eq; other contracts, such as CL on NYMEX, pass both
    ''' the exchange and the contract.
    ''' </summary>
    Protected Shared Function GetMarket(ByVal poHost As Host, ByVal psMarketID As String, Optional ByVal psExchangeID As String = "CME_Eq", Optional ByVal psContractID As String = "ES") As Market
        Dim loFilter As MarketList = poHost.MarketData.CreateMarketFilter(psExchangeID, psContractID)
        WaitFor(Function() loFilter(psMarketID) IsNot Nothing, "market " & psMarketID)
        Return loFilter(psMarketID)
    End Function

End Class

''' <summary>
''' Each job of the T4 API run through New Host against the stand-in T4 server.
''' </summary>
Public Class ServerJobTests
    Inherits StandInTests

    <Fact>
    Public Sub LoginGivesUserAccountsAndExchanges_WrongPasswordAndUnknownFirmAreRefused()
        ' A capitalised user name here and lower case in the other tests both reach U1001.
        Dim loHost As Host = Login("Demo", "Demo1234")
        Assert.Equal("U1001", loHost.UserID)
        Assert.True(loHost.IsInRole("Monitor"))
        Assert.Equal(2, loHost.Accounts.Count)
        Assert.NotNull(loHost.MarketData.Exchanges("NYMEX"))
        Assert.Equal("Demo Brokerage", loHost.Brand.BrandName)

        Dim lenFailure As LoginResult
        ' Both refused logins still produce hosts in moHosts, which are disposed at the end.
        Login("demo", "wrong", lenFailure)
        Assert.Equal(LoginResult.Failed, lenFailure)
        Login("locked", "Locked123", lenFailure)
        Assert.Equal(LoginResult.LockedOut, lenFailure)

        ' An unknown firm throws from the Host constructor instead of raising LoginFailure, so it
        ' is checked with ThrowsAny, and this host never reaches moHosts.
        Dim loError As Exception = Assert.ThrowsAny(Of Exception)(Function() New Host(APIServerType.Live, mcsApp, mcsLicense, "NoSuchFirm", "demo", "Demo1234"))
        Assert.Contains("not known", loError.Message)
    End Sub

    <Fact>
    Public Sub AccountSubscribeGivesBalancePositionAndOrders()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loAccount As Account = Subscribe(loHost, "D1001")

        ' These are the world's figures for D1001: long 2 at 599500 ticks, which is 5995.00, with
        ' one resting buy order at 598000 ticks, which is 5980.00.
        Assert.Equal(100000.0, loAccount.Balance)
        Assert.Equal(24000.0, loAccount.Margin)
        Dim loPosition As Position = loAccount.Positions(mcsES)
        Assert.Equal(2, loPosition.Net)
        Assert.Equal(599500.0, loPosition.AverageOpenTicks)
        Assert.Equal(1, loPosition.Orders.Count)
        Assert.Equal(598000, loPosition.Orders(0).CurrentLimitTicks)
    End Sub

    <Fact>
    Public Sub AccountWarningLevelFollowsTheLossLimits()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loMarket As Market = GetMarket(loHost, mcsES)
        Dim loAccount As Account = Subscribe(loHost, "D1002")
        Assert.Equal(350.0, loAccount.LossLimit)

        ' Bought 5 at 6000.25 and sold 5 at 6000.00: a loss of 62.50, and 25.00 of fees.
        Dim loBuy As Order = loAccount.SubmitNewOrder(loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 5, 6000.25, 0.0)
        ' The buy is fully filled before the sell is sent. The loss is 5 lots × one 25-tick step ×
        ' 12.50 = 62.50. The fees are 10 fills × 2.50 = 25.00.
        WaitFor(Function() loBuy.TotalFillVolume = 5, "the buy")
        loAccount.SubmitNewOrder(loMarket, BuySell.Sell, PriceType.Limit, TimeType.Normal, 5, 6000.0, 0.0)
        ' Both values are exact in binary, so comparing Doubles with = is reliable here.
        WaitFor(Function() loAccount.RPL = -62.5 AndAlso loAccount.FeesAndCommissions = 25.0, "the loss")
        ' The day loss is 50% of the day limit of 125; with fees it is 25% of 350 and 18% of 1% of the balance.
        Assert.Equal(50, loAccount.WarningLossLimit)
        Assert.Equal(0, loAccount.WarningMargin)
    End Sub

    <Fact>
    Public Sub ExchangeContractsThenMarkets()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loContracts As ContractList = loHost.MarketData.Exchanges("CME_Eq").Contracts
        ' Contracts arrive after login, and then the markets of a contract arrive, so each level
        ' is waited for before the next is read.
        WaitFor(Function() loContracts("ES") IsNot Nothing, "contract ES")
        Dim loMarkets As MarketList = loContracts("ES").Markets
        WaitFor(Function() loMarkets.Count = 2, "the two live ES markets")

        Assert.NotNull(loMarkets(mcsES))
        ' A market ID outside the two live ones looks up as Nothing instead of throwing.
        Assert.Null(loMarkets("XCME_Eq ES (U26)"))
        ' The numerator of 25 is the smallest price step in ticks. ConvertTicks divides by 100, so
        ' 600025 ticks is 6000.25.
        Assert.Equal(25, loMarkets(mcsES).Numerator)
        Assert.Equal(6000.25, loMarkets(mcsES).ConvertTicks(600025))
    End Sub

    <Fact>
    Public Sub DepthSubscribeGivesTheBookThenTradesFromOrders()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loMarket As Market = GetMarket(loHost, mcsES)
        Dim loTrades As New List(Of Integer)
        ' Records only the tick price of each depth trade; the other arguments are ignored.
        AddHandler loMarket.MarketDepthTrade, Sub(poMarket As Market, piTicks As Integer, piVolume As Integer, piLastTotal As Integer, piTTV As Integer, pbSpread As Boolean, penAt As BuySell, pdTime As Date) loTrades.Add(piTicks)

        loMarket.DepthSubscribe(DepthBuffer.Smart, DepthLevels.All)
        ' LastDepth is Nothing until the first book arrives, so it is checked before Offers is
        ' read.
        WaitFor(Function() loMarket.LastDepth IsNot Nothing AndAlso loMarket.LastDepth.Offers.Count = 3, "the book")
        ' The best bid is 600000 (6000.00), and the best offer is 9 lots at 6000.25.
        Assert.Equal(600000, loMarket.LastDepth.Bids(0).Ticks)
        Assert.Equal(9, loMarket.LastDepth.Offers(0).Volume)

        ' A buy of 10 at 6000.50 takes the 9 at 6000.25 and 1 of the 18 at 6000.50.
        Dim loAccount As Account = Subscribe(loHost, "D1001")
        loAccount.SubmitNewOrder(loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 10, 6000.5, 0.0)
        ' The wait covers both trades and the new book: the 18 at 6000.50 drops to 17 and becomes
        ' the best offer once the 9 at 6000.25 are gone.
        WaitFor(Function() loTrades.Count = 2 AndAlso loMarket.LastDepth.Offers(0).Volume = 17, "two trades and the new book")
        ' One trade per price level is reported, and the lower price comes first.
        Assert.Equal(New Integer() {600025, 600050}, loTrades.ToArray)
        Assert.Equal(600050, loMarket.LastDepth.Offers(0).Ticks)
    End Sub

    ''' <summary>
    ''' Begins a chart data request and waits for its callback.
    ''' </summary>
    Private Shared Function ChartData(ByVal poBegin As Func(Of IChartDataRequest.ChartDataCompleteEventHandler, IChartDataRequest)) As IChartDataRequest
        ' poBegin gets the callback, starts the request and returns it. The callback only sets the
        ' flag, so a request that ends in a status other than Complete fails the Assert instead of
        ' the wait.
        Dim lbDone As Boolean = False
        Dim loRequest As IChartDataRequest = poBegin(Sub(r) lbDone = True)
        WaitFor(Function() lbDone, "the chart data")
        Assert.Equal(ChartDataRequestStatus.Complete, loRequest.Status)
        Return loRequest
    End Function

    <Fact>
    Public Sub ChartDataGivesTheRecordedTradesAsTicksAndBars()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loMarket As Market = GetMarket(loHost, mcsES)
        ' On the fresh book this fills as 9 at 6000.25 and 1 at 6000.50, as in the depth test.
        Dim loOrder As Order = Subscribe(loHost, "D1001").SubmitNewOrder(loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 10, 6000.5, 0.0)
        WaitFor(Function() loOrder.TotalFillVolume = 10, "the fills")

        ' Today's trades are the fills above; those of 11 Dec 2026 come from the data file.
        Dim loTicks As MarketChartData = ChartData(Function(cb) loMarket.BeginRequestChartData(Today, Today.AddDays(1), ChartDataType.Tick, cb)).Data
        Dim loTrades As New List(Of Double)
        ' Read moves to the next record and returns False at the end; only records whose Change is
        ' Trade are kept.
        Do While loTicks.Read()
            If loTicks.Change = ChartDataChange.Trade Then loTrades.Add(loTicks.TradePrice)
        Loop
        ' Ten lots give two trade prices, one for each price level.
        Assert.Equal(New Double() {6000.25, 6000.5}, loTrades.ToArray)

        Dim ldDay As New Date(2026, 12, 11)
        ' The same start and end day gives that single day's minute bars; only TradeBar records
        ' are counted.
        Dim loBars As MarketChartData = ChartData(Function(cb) loMarket.BeginRequestChartData(ldDay, ldDay, ChartDataType.Minute, cb)).Data
        Dim loVolumes As New List(Of Integer)
        Do While loBars.Read()
            If loBars.Change = ChartDataChange.TradeBar Then loVolumes.Add(loBars.BarVolume)
        Loop
        ' The bars hold 6 + 7 + 3 = 16 lots, which matches the ES volume of 16 that the contract
        ' volume test reads for the same day.
        Assert.Equal(New Integer() {6, 7, 3}, loVolumes.ToArray)

        ' A market that never traded completes with no data.
        Dim loCrude As Market = GetMarket(loHost, "XNYM CL (G27)", "NYMEX", "CL")
        Dim loNone As IChartDataRequest = ChartData(Function(cb) loCrude.BeginRequestChartData(ldDay, ldDay, ChartDataType.Tick, cb))
        Assert.False(loNone.Data.Read())
        ' A market with no trades processes no trade days.
        Assert.Equal(0, loNone.TradeDaysProcessed)
    End Sub

    <Fact>
    Public Sub ContractVolumesGiveEachMarketsVolumeAndTheActiveMarket()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loContracts As ContractList = loHost.MarketData.Exchanges("CME_Eq").Contracts
        WaitFor(Function() loContracts("ES") IsNot Nothing, "contract ES")
        Dim loContract As Contract = loContracts("ES")
        Dim ldDay As New Date(2026, 12, 11)
        ' Counts the completions of both requests. Interlocked.Increment keeps the count correct
        ' if the two callbacks run at the same time.
        Dim liDone As Integer = 0
        Dim loVolumes As ChartDataMarketVolumeRequest = loContract.BeginRequestMarketTradeVolumeData(ldDay, Sub(r) Interlocked.Increment(liDone))
        ' Both requests are started before the wait, so they run side by side.
        Dim loActive As ActiveMarketRequest = loContract.BeginRequestActiveMarket(ldDay, Sub(r) Interlocked.Increment(liDone))
        WaitFor(Function() liDone = 2, "the volume requests")

        Assert.Equal(ChartDataRequestStatus.Complete, loVolumes.Status)
        ' Each entry is the market ID and its total volume, in the order Data gives them.
        Assert.Equal({mcsES & "=16", "XCME_Eq ES (M27)=21"}, loVolumes.Data.Select(Function(m) m.MarketID & "=" & m.TTV).ToArray)
        ' The market reported as active is M27, which has the larger volume of the two above (21
        ' against 16).
        Assert.Equal("XCME_Eq ES (M27)", loActive.MarketID)
    End Sub

    <Fact>
    Public Sub OrdersSubmitFillReviseAndPull()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loMarket As Market = GetMarket(loHost, mcsES)
        Dim loAccount As Account = Subscribe(loHost, "D1001")
        Dim loFills As New List(Of Integer)
        ' Collects the volume of each fill event.
        AddHandler loAccount.OrderFill, Sub(poAccount As Account, poPosition As Position, poOrder As Order, poTrade As Order.Trade) loFills.Add(poTrade.Volume)

        ' Selling 3 against the bid of 12 at 6000.00 closes 2 bought at 5995.00 and opens a short of 1.
        Dim loSell As Order = loAccount.SubmitNewOrder(loMarket, BuySell.Sell, PriceType.Limit, TimeType.Normal, 3, 6000.0, 0.0)
        ' Selling 3 against a long of 2 moves Net from +2 to -1.
        WaitFor(Function() loSell.Status = OrderStatus.Finished AndAlso loAccount.Positions(mcsES).Net = -1, "the fill")
        ' The bid of 12 covers all 3 lots, so they arrive as a single fill of 3.
        Assert.Equal(New Integer() {3}, loFills.ToArray)
        Assert.Equal(3, loSell.TotalFillVolume)
        ' 2 closed lots × 500 ticks (6000.00 less 5995.00) ÷ 25 ticks per step × 12.50 per step =
        ' 500.00. The lot that opens the short adds nothing.
        Assert.Equal(2 * 500 / 25 * 12.5, loAccount.RPL)
        ' The fee is 2.50 per lot, for 3 lots.
        Assert.Equal(7.5, loAccount.Positions(mcsES).FeesAndCommissions)

        ' A resting buy, moved up a tick, then pulled.
        Dim loBuy As Order = loAccount.SubmitNewOrder(loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 2, 5990.0, 0.0)
        ' 5990.00 is below the bid of 6000.00, so the order rests and works.
        WaitFor(Function() loBuy.Status = OrderStatus.Working AndAlso loBuy.WorkingVolume = 2, "the working order")
        ' Keeps the volume at 2 and moves the limit one 25-tick step, from 599000 to 599025.
        Assert.True(loBuy.ReviseTicks(2, 599025))
        WaitFor(Function() loBuy.CurrentLimitTicks = 599025, "the revision")
        Assert.True(loBuy.Pull())
        WaitFor(Function() loBuy.Status = OrderStatus.Finished, "the pull")
        Assert.Equal(0, loBuy.WorkingVolume)

        ' Off the tick: rejected with the reason.
        Dim loBad As Order = loAccount.SubmitNewOrder(loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, 5990.1, 0.0)
        WaitFor(Function() loBad.Status = OrderStatus.Rejected, "the reject")
        Assert.Contains("not on a tick", loBad.StatusDetail)
    End Sub

    <Fact>
    Public Sub TradeDateRollDropsOrdersFinishedBeforeItAndKeepsWorkingOnes()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loMarket As Market = GetMarket(loHost, mcsES)
        Dim loAccount As Account = Subscribe(loHost, "D1001")
        ' Nothing until an OrderRemoved event arrives.
        Dim loRemoved As OrderList.UpdateList = Nothing
        AddHandler loAccount.OrderRemoved, Sub(poAccount As Account, poPosition As Position, poOrders As OrderList.UpdateList) loRemoved = poOrders

        ' A sell filled at once against the bid, and a buy left working below it.
        Dim loSell As Order = loAccount.SubmitNewOrder(loMarket, BuySell.Sell, PriceType.Limit, TimeType.Normal, 1, 6000.0, 0.0)
        ' Submitted without waiting for the sell; the wait below covers both orders.
        Dim loBuy As Order = loAccount.SubmitNewOrder(loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, 5990.0, 0.0)
        WaitFor(Function() loSell.Status = OrderStatus.Finished AndAlso loBuy.IsWorking, "the fill and the working order")
        Dim loOrders As OrderList = loAccount.Positions(mcsES).Orders
        ' The list holds these two orders and the resting order that D1001 starts with.
        Assert.Equal(3, loOrders.Count)

        ' Rolls ES to the day after the sell's trade date by calling the server object directly.
        moServer.RollTradeDate(mcsES, loSell.TradeDate.AddDays(1))
        WaitFor(Function() loRemoved IsNot Nothing, "the day change")
        Assert.Equal(1, loRemoved.Count)
        Assert.True(loRemoved.Contains(loSell.UniqueID))
        ' The filled sell is removed, while the new buy and the starting order stay, which leaves
        ' 2.
        Assert.Equal(2, loOrders.Count)
        Assert.True(loOrders.Contains(loBuy.UniqueID))
    End Sub

    <Fact>
    Public Sub ChangePasswordThenLoginWithTheNewOne()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim lenResult As LoginResult = LoginResult.Unknown
        Dim loUser As User = loHost.Users("demo")
        AddHandler loUser.PasswordChangeResponse, Sub(poUser As User, penResult As LoginResult) lenResult = penResult
        ' An empty return is required; the server's verdict arrives later through
        ' PasswordChangeResponse.
        Assert.Equal("", loUser.ChangePassword("Demo1234", "Newpass99"))
        WaitFor(Function() lenResult <> LoginResult.Unknown, "the password change")
        Assert.Equal(LoginResult.Success, lenResult)

        Dim lenFailure As LoginResult
        ' The change is kept in the server's world, so a new Host with the old password is
        ' refused.
        Login("demo", "Demo1234", lenFailure)
        Assert.Equal(LoginResult.Failed, lenFailure)
        Login("demo", "Newpass99")
    End Sub

    <Fact>
    Public Sub ExpiredPasswordIsRefusedUntilLoginGivesANewOne()
        Dim lenFailure As LoginResult
        Login("expired", "Expired1", lenFailure)
        Assert.Equal(LoginResult.PasswordExpired, lenFailure)
        ' Sending a new password along with the expired one succeeds, which Login reports as
        ' Unknown.
        Login("expired", "Expired1", lenFailure, "Renewed22")
        Assert.Equal(LoginResult.Unknown, lenFailure)
        Login("expired", "Renewed22")
    End Sub

    <Fact>
    Public Sub AdditionalUserLogsInOnTheSameConnection()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim lbDone As Boolean = False
        ' The success of an extra user is raised on Users, not on Host.LoginSuccess.
        AddHandler loHost.Users.LoginSuccess, Sub(poUser As User) lbDone = True
        ' LoginUser returns the User at once; UserID is read only after LoginSuccess.
        Dim loUser As User = loHost.Users.LoginUser("trader2", "Trader2pw")
        WaitFor(Function() lbDone, "the additional user")
        Assert.Equal("U1002", loUser.UserID)
        ' The second user's account D2001 is added to the Accounts of the same Host.
        Assert.NotNull(loHost.Accounts("D2001"))
    End Sub

    <Fact>
    Public Sub AdditionalUserWithAnExpiredPasswordLogsInAgainWithANewOne()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim lenResult As LoginResult = LoginResult.Unknown
        AddHandler loHost.Users.LoginSuccess, Sub(poUser As User) lenResult = LoginResult.Success
        AddHandler loHost.Users.LoginFailure, Sub(poUser As User, penReason As LoginResult) lenResult = penReason
        loHost.Users.LoginUser("expired", "Expired1")
        WaitFor(Function() lenResult <> LoginResult.Unknown, "the refusal")
        Assert.Equal(LoginResult.PasswordExpired, lenResult)

        ' The new password is cut to 20 characters, as every login cuts the password it sends.
        lenResult = LoginResult.Unknown
        ' 25 characters are sent, and the first 20 are kept. The later Login with all 25
        ' characters works because it is cut the same way.
        loHost.Users.LoginUser("expired", "Expired1", "Renewed22Renewed22Renewed")
        WaitFor(Function() lenResult <> LoginResult.Unknown, "the renewal")
        Assert.Equal(LoginResult.Success, lenResult)
        Login("expired", "Renewed22Renewed22Renewed")
    End Sub

    <Fact>
    Public Sub PerformanceMonitorGetsTheServersTrace()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loMessages As New List(Of String)
        Dim liConnections As Long = 0
        Dim loMonitor As PerformanceMonitor = loHost.PerformanceMonitor
        AddHandler loMonitor.TraceMessage, Sub(poMessage As PerformanceMonitor.TraceMessageData) loMessages.Add(poMessage.Message)
        ' Keeps Connections2 from the first entry of each performance report.
        AddHandler loMonitor.TracePerformance, Sub(poPerf As PerformanceMonitor.TracePerformanceData) liConnections = poPerf(0).Connections2
        loMonitor.SubscribeTrace()
        ' A nonzero count shows that the trace subscription is live before the account subscribe
        ' is sent, so its message is not missed.
        WaitFor(Function() liConnections > 0, "the performance figures")

        Subscribe(loHost, "D1002")
        WaitFor(Function() loMessages.Exists(Function(s) s.StartsWith("Received AccountSubscribe")), "the trace of the subscription")
    End Sub

    <Fact>
    Public Sub UserSettingsSavedAreSentBackAtTheNextLogin()
        Dim loHost As Host = Login("demo", "Demo1234")
        ' The world gives this user a Layout of Default.
        Assert.Equal("Default", loHost.UserSettings.DocumentElement.GetAttribute("Layout"))
        loHost.UserSettings.LoadXml("<Settings Layout=""Wide"" />")
        Assert.True(loHost.SaveUserSettings())
        ' Firms(0) is the firm the tests log into. The wait polls the server's copy until the
        ' saved text contains Wide.
        WaitFor(Function() moServer.World.Firms(0).GetUser("demo").Settings.Contains("Wide"), "the save")
        loHost.Dispose()

        ' A new Host receives the saved settings back at login.
        Assert.Equal("Wide", Login("demo", "Demo1234").UserSettings.DocumentElement.GetAttribute("Layout"))
    End Sub

    <Fact>
    Public Sub RemoteTimeFollowsTheServersHeartbeats()
        Dim loHost As Host = Login("demo", "Demo1234")
        ' Allows up to 2 seconds of difference from the server's World.Clock.
        WaitFor(Function() Math.Abs((loHost.RemoteTime - moServer.World.Clock).TotalSeconds) < 2, "the server's clock")
    End Sub

    <Fact>
    Public Sub CurrencyRatesArriveAtLoginAndAChangeRaisesRateChange()
        Dim loHost As Host = Login("demo", "Demo1234")
        Dim loEuro As Currency = loHost.CurrencyData.GetCurrency("EUR")
        Assert.Equal(1.0825, loEuro.Rate)
        Dim loChanged As Currency = Nothing
        AddHandler loHost.CurrencyData.RateChange, Sub(poCurrency As Currency) loChanged = poCurrency
        moServer.SetCurrencyRate("EUR", 1.1)
        WaitFor(Function() loChanged IsNot Nothing, "the rate change")
        ' The same Currency object is updated in place and passed to RateChange.
        Assert.Same(loEuro, loChanged)
        ' ToUSD multiplies by the rate: 100 × 1.1 = 110, compared to 6 decimal places.
        Assert.Equal(110.0, loEuro.ToUSD(100.0), 6)
    End Sub

    <Fact>
    Public Sub FirmNoticeAtLoginAndAccountNoticeAtSubscribe()
        Dim loNotices As New List(Of String)
        ' Built here instead of through Login, so that the handlers are attached before the login
        ' is waited for.
        Dim loHost As New Host(APIServerType.Live, mcsApp, mcsLicense, "DemoFirm", "demo", "Demo1234")
        moHosts.Add(loHost)
        AddHandler loHost.Notification, Sub(psText As String, pbImportant As Boolean, psExchangeID As String, psMarketID As String) loNotices.Add(psText)
        AddHandler loHost.Accounts.AccountNotify, Sub(poAccount As Account, psText As String, pbImportant As Boolean) loNotices.Add(poAccount.AccountID & ": " & psText)
        ' The firm's notice arrives with the login; the account's notice comes only after
        ' subscribing.
        WaitFor(Function() loNotices.Count = 1, "the firm's notice")
        Subscribe(loHost, "D1002")
        WaitFor(Function() loNotices.Count = 2, "the account's notice")
        ' The firm's notice comes first, and account notices are prefixed with the account ID.
        Assert.Equal({"Markets close at 12:15 CT on 24 December.", "D1002: Loss limits on this account are reviewed each Friday."}, loNotices.ToArray)
    End Sub

End Class
