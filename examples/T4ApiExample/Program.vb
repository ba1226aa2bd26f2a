' Example of the T4 API (004): logs in, subscribes an account and one market, writes the balance,
' the position, the depth and one order's life (submit, revise, fill or pull) to the console and requests
' one day of chart data. The server list URL (T4ServerURL), the app name and licence and the market
' come from app.config; the API's trace lines go to the T4TraceListener's files (app.config).
' Arguments: [firm user password]; without them the login dialog asks.
Imports System.Configuration
Imports System.Threading

Module Program

#Region " Data Members "
   ''' <summary>
   ''' WithEvents lets the Handles clauses in the API events region attach to whichever object is
   ''' assigned here.
   ''' </summary>
   Private WithEvents moHost As Host
   Private WithEvents moAccount As Account
   Private WithEvents moMarket As Market
   Private moOrder As Order
   ''' <summary>
   ''' Stays Unknown until a login event sets it; WaitFor polls it from Main.
   ''' </summary>
   Private menLogin As LoginResult = LoginResult.Unknown
#End Region

   <STAThread()>
   Function Main(ByVal psArgs As String()) As Integer
      Dim lsAppName As String = ConfigurationManager.AppSettings("AppName")
      Dim lsAppLicense As String = ConfigurationManager.AppSettings("AppLicense")
      Try
         ' --- Log in
         If psArgs.Length >= 3 Then
            ' This constructor logs in with the given credentials, and the outcome comes back only
            ' through the LoginSuccess and LoginFailure events.
            moHost = New Host(APIServerType.Simulator, lsAppName, lsAppLicense, psArgs(0), psArgs(1), psArgs(2))
            ' On a timeout menLogin is still Unknown, so the message then reads "Login failed:
            ' Unknown".
            If Not WaitFor(Function() menLogin <> LoginResult.Unknown, 30) OrElse menLogin <> LoginResult.Success Then
               Console.WriteLine("Login failed: " & menLogin.ToString)
               Return 1
            End If
         Else
            ' Shows the login dialog, and Nothing means the user closed it.
            moHost = Host.Login(APIServerType.Simulator, lsAppName, lsAppLicense, False)
            If moHost Is Nothing Then
               Console.WriteLine("Login cancelled")
               Return 1
            End If
         End If
         Console.WriteLine("Logged in as " & moHost.Firm & "\" & moHost.Username & " on " & moHost.ServerName)

         ' --- Account: balance and positions
         moAccount = moHost.Accounts(0)
         moAccount.Subscribe()
         ' An incomplete account is reported but the program goes on, so the balance printed next
         ' may be partial.
         If Not WaitFor(Function() moAccount.Complete, 15) Then Console.WriteLine("Account " & moAccount.AccountNumber & " did not complete")
         Console.WriteLine(String.Format("Account {0}: balance {1:N2}, P&L {2:N2}, margin {3:N2}", moAccount.AccountNumber, moAccount.Balance, moAccount.PL, moAccount.Margin))

         ' --- Market: find it, subscribe to its depth
         Dim loMarkets As MarketList = moHost.MarketData.CreateMarketFilter(ConfigurationManager.AppSettings("ExchangeID"), ConfigurationManager.AppSettings("ContractID"))
         If Not WaitFor(Function() loMarkets.Complete, 15) OrElse loMarkets.Count = 0 Then
            Console.WriteLine("No markets found")
            Return 1
         End If
         ' The configured MarketID is tried first, and the next line falls back to the first
         ' market the filter found.
         moMarket = loMarkets(ConfigurationManager.AppSettings("MarketID"))
         If moMarket Is Nothing Then moMarket = loMarkets(0)
         Console.WriteLine("Market " & moMarket.MarketID & ": " & moMarket.Description)
         WritePosition(moAccount.Positions(moMarket))
         ' Smart buffering at Normal levels; the MarketCheckSubscription handler keeps this level
         ' when others re-check.
         moMarket.DepthSubscribe(DepthBuffer.Smart, DepthLevels.Normal)
         If Not WaitFor(Function() moMarket.LastDepth.Bids.Count > 0, 15) Then
            Console.WriteLine("No bids in the depth; no order sent")
            Return 1
         End If

         ' --- One order: a buy one tick below the best bid, revised to the best offer (where it
         '     fills), pulled if it still works
         Dim loDepth As Market.Depth = moMarket.LastDepth
         ' One tick below the best bid is the bid minus the market's Numerator, so a bid at 4500
         ' with Numerator 25 gives a limit of 4475.
         Dim liTicks As Integer = loDepth.Bids(0).Ticks - moMarket.Numerator
         moOrder = moAccount.SubmitNewOrder(moMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, liTicks)
         ' The status is only read after the pending response clears or 10 seconds pass, and a
         ' timeout is not told apart from a reply.
         WaitFor(Function() moOrder.ResponsePending = ResponsePending.None, 10)
         If moOrder.Status = OrderStatus.Working Then
            ' The offer comes from the snapshot taken before the order went in, not a fresh depth;
            ' with no offers the order moves one more tick down, to two below the bid.
            moOrder.ReviseTicks(1, If(loDepth.Offers.Count > 0, loDepth.Offers(0).Ticks, liTicks - moMarket.Numerator))
            WaitFor(Function() moOrder.ResponsePending = ResponsePending.None, 10)
         End If
         ' Checked again after the revise, so an order that filled is left alone and only one
         ' still working is pulled.
         If moOrder.Status = OrderStatus.Working Then
            moOrder.Pull()
            WaitFor(Function() moOrder.Status = OrderStatus.Finished, 10)
         End If

         ' --- One day of chart data: the order's trade date
         Dim ldTradeDate As Date = If(moOrder.TradeDate > Date.MinValue, moOrder.TradeDate.Date, Today)
         ' The same date for start and end asks for that single day's minute bars.
         Dim loChart As IChartDataRequest = moMarket.BeginRequestChartData(ldTradeDate, ldTradeDate, ChartDataType.Minute, Nothing)
         ' A request that is neither Complete nor Failed after 30 seconds falls through to the
         ' else branch, which prints its current status.
         WaitFor(Function() loChart.Status = ChartDataRequestStatus.Complete OrElse loChart.Status = ChartDataRequestStatus.Failed, 30)
         If loChart.Status = ChartDataRequestStatus.Complete Then
            Dim liBars As Integer = 0
            Dim lsLastBar As String = ""
            ' Read moves through the records one at a time; only TradeBar records are counted, and
            ' lsLastBar is overwritten each time, so only the last bar is shown.
            Do While loChart.Data.Read()
               If loChart.Data.Change = ChartDataChange.TradeBar Then
                  liBars += 1
                  With loChart.Data
                     lsLastBar = String.Format(", last {0:HH:mm} open {1} high {2} low {3} close {4} volume {5}", .BarStartTime, moMarket.ConvertTicksDisplay(.OpenTicks), moMarket.ConvertTicksDisplay(.HighTicks), moMarket.ConvertTicksDisplay(.LowTicks), moMarket.ConvertTicksDisplay(.CloseTicks), .BarVolume)
                  End With
               End If
            Loop
            Console.WriteLine(String.Format("Chart: {0} minute bars for {1:d}{2}", liBars, ldTradeDate, lsLastBar))
         Else
            Console.WriteLine("Chart: " & loChart.Status.ToString & " " & loChart.StatusMessage)
         End If
         Return 0
      Catch ex As Exception
         Console.WriteLine("Error: " & ex.ToString)
         Trace.WriteLine("Program::Main Error: " & ex.ToString, "Error")
         Return 1
      Finally
         ' Finally runs on every Return above, the early failures included, so the host is always
         ' disposed.
         If moHost IsNot Nothing Then moHost.Dispose()
         ' Closing Trace flushes and closes the listeners from app.config before the process ends.
         Trace.Close()
      End Try
   End Function

   ' Waits until the condition holds, at most piSeconds; returns whether it held.
   Private Function WaitFor(ByVal poCondition As Func(Of Boolean), ByVal piSeconds As Integer) As Boolean
      ' The deadline is taken once from the wall clock, so a 15-second wait makes about 300 checks
      ' at 50 ms each.
      Dim ldEnd As Date = Now.AddSeconds(piSeconds)
      ' The condition is tested before any sleep, so one already true returns True at once; the
      ' polling blocks the calling thread, and the events update the state it reads.
      Do Until poCondition()
         If Now > ldEnd Then Return False
         Thread.Sleep(50)
      Loop
      Return True
   End Function

   Private Sub WritePosition(ByVal poPosition As Position)
      If poPosition Is Nothing Then
         Console.WriteLine("Position: none")
      Else
         ' CInt rounds the average to whole ticks (halves go to the even number) before the
         ' conversion to a price.
         Console.WriteLine(String.Format("Position: net {0} (buys {1}, sells {2}), average {3:0.##}, P&L {4:N2}", poPosition.Net, poPosition.Buys, poPosition.Sells, moMarket.ConvertTicks(CInt(poPosition.AverageOpenTicks)), poPosition.PL))
      End If
   End Sub

#Region " API events "
   Private Sub moHost_LoginSuccess() Handles moHost.LoginSuccess
      menLogin = LoginResult.Success
   End Sub

   Private Sub moHost_LoginFailure(ByVal penReason As LoginResult) Handles moHost.LoginFailure
      ' Any failure reason replaces Unknown, which ends the wait in Main and marks the login as
      ' failed.
      menLogin = penReason
   End Sub

   Private Sub moAccount_AccountUpdate(ByVal poAccount As Account) Handles moAccount.AccountUpdate
      Console.WriteLine(String.Format("Balance: {0:N2}", poAccount.Balance))
   End Sub

   Private Sub moAccount_PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position) Handles moAccount.PositionUpdate
      ' Positions in other markets, and any that arrive before a market is chosen, are not
      ' printed.
      If moMarket IsNot Nothing AndAlso poPosition.Market Is moMarket Then WritePosition(poPosition)
   End Sub

   ''' <summary>
   ''' One handler serves both added and updated orders.
   ''' </summary>
   Private Sub moAccount_OrderUpdate(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moAccount.OrderAdded, moAccount.OrderUpdate
      For Each loOrder As Order In poOrders
         ' Until SubmitNewOrder returns, moOrder is Nothing, so updates that arrive in that window
         ' are printed for every order.
         If loOrder Is moOrder OrElse moOrder Is Nothing Then
            Console.WriteLine(String.Format("Order {0}: {1} {2} {3} @ {4}, {5}, pending {6}", loOrder.UniqueID, loOrder.Change, loOrder.BuySell, loOrder.CurrentVolume, loOrder.Market.ConvertTicksDisplay(loOrder.CurrentLimitTicks), loOrder.Status, loOrder.ResponsePending))
         End If
      Next
   End Sub

   Private Sub moAccount_OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade) Handles moAccount.OrderFill
      Console.WriteLine(String.Format("Fill: {0} {1} @ {2}", poOrder.BuySell, poTrade.Volume, moMarket.ConvertTicksDisplay(poTrade.Ticks)))
   End Sub

   ' Other subscribers (the account's positions) re-check the depth; keep the levels shown here.
   Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
      ' The ByRef arguments carry back the combined level, so this program's Smart/Normal request
      ' is kept alongside whatever was asked for before.
      penDepthBuffer = poMarket.DepthSubscribeAtLeast(DepthBuffer.Smart, penDepthBuffer)
      penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Normal, penDepthLevels)
   End Sub

   Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As Market) Handles moMarket.MarketDepthUpdate
      Dim loDepth As Market.Depth = poMarket.LastDepth
      Dim loText As New StringBuilder("Depth:")
      ' Rows run to the longer side, and a missing level shows "-"; with 3 bids and 2 offers the
      ' third row ends " / -".
      For liLevel As Integer = 0 To Math.Max(loDepth.Bids.Count, loDepth.Offers.Count) - 1
         loText.Append(If(liLevel < loDepth.Bids.Count, String.Format("  {0}@{1}", loDepth.Bids(liLevel).Volume, poMarket.ConvertTicksDisplay(loDepth.Bids(liLevel).Ticks)), "  -"))
         loText.Append(If(liLevel < loDepth.Offers.Count, String.Format(" / {0}@{1}", loDepth.Offers(liLevel).Volume, poMarket.ConvertTicksDisplay(loDepth.Offers(liLevel).Ticks)), " / -"))
      Next
      Console.WriteLine(loText.ToString & "  last " & poMarket.ConvertTicksDisplay(loDepth.LastTradeTicks))
   End Sub
#End Region

End Module
