' Stand-in for the remote T4 trading server: orders, the plain matching rule, and the positions,
' balances and market data that follow from fills.

''' <summary>
''' Orders match against the other side of the book: its levels from the data file first, then
''' resting client orders in time order, at the resting price. A buy fills while the best offer
''' is at or below its limit (a market order takes any price); a sell the same way against bids.
''' Callers hold SyncRoot.
''' </summary>
Partial Public Class Server

#Region " Submission "
    Friend Sub Submit(ByVal poSession As Session, ByVal poMessage As MsgOrderSubmission2)
        Dim loAccount As WorldAccount = Nothing
        World.Accounts.TryGetValue(If(poMessage.AccountID, ""), loAccount)
        Dim loMarket As WorldMarket = World.GetMarket(poMessage.MarketID)

        For liIndex As Integer = 0 To poMessage.Count - 1
            Dim loItem As MsgOrderSubmission2.Order = poMessage(liIndex)
            If loAccount Is Nothing OrElse loMarket Is Nothing OrElse Not poSession.CanUseAccount(loAccount.AccountID) Then
                ' Nothing to book the order on: only the sender hears of it.
                Dim loFailed As New MsgOrderUpdateFailed
                loFailed.UniqueID = UCase(loItem.UniqueID)
                loFailed.AccountID = poMessage.AccountID
                loFailed.MarketID = poMessage.MarketID
                loFailed.Time = Now
                loFailed.Change = OrderChange.SubmissionRejected
                loFailed.Status = OrderStatus.Rejected
                loFailed.StatusDetail = If(loMarket Is Nothing, "Market [" & poMessage.MarketID & "] not known", "Account [" & poMessage.AccountID & "] not accessible")
                Dim loMulti As New MsgOrderUpdateMulti
                loMulti.AccountID = poMessage.AccountID
                loMulti.MarketID = poMessage.MarketID
                loMulti.Add(loFailed)
                poSession.Send(loMulti)
                Continue For
            End If

            Dim loOrder As New WorldOrder
            loOrder.UniqueID = UCase(loItem.UniqueID)
            loOrder.ExchangeOrderID = NextOrderID()
            loOrder.Account = loAccount
            loOrder.Market = loMarket
            Dim loUser As WorldUser = poSession.AccountUser(loAccount.AccountID)
            loOrder.UserID = If(poMessage.UserID <> "", poMessage.UserID, loUser.UserID)
            loOrder.UserName = If(poMessage.UserID <> "", poMessage.UserName, loUser.Name)
            loOrder.BuySell = loItem.BuySell
            loOrder.PriceType = loItem.PriceType
            loOrder.TimeType = loItem.TimeType
            loOrder.OpenClose = loItem.OpenClose
            loOrder.Volume = loItem.Volume
            loOrder.LimitTicks = loItem.LimitTicks
            loOrder.StopTicks = loItem.StopTicks
            loOrder.MaxShow = loItem.MaxShow
            loOrder.TrailTicks = loItem.TrailTicks
            loOrder.ActivationType = loItem.ActivationType
            loOrder.ActivationValue = If(loItem.ActivationValue, "")
            loOrder.Tag = If(loItem.Tag, "")
            loOrder.OrderLink = poMessage.OrderLink
            loOrder.OrdersLinked = If(poMessage.OrdersLinked, "")
            loOrder.SubmitTime = Now
            loOrder.Time = loOrder.SubmitTime
            loOrder.TradeDate = loMarket.TradeDateOf(loOrder.SubmitTime)
            loOrder.Sequence = 1
            loOrder.Triggered = loOrder.PriceType <> PriceType.StopMarket AndAlso loOrder.PriceType <> PriceType.StopLimit

            Dim lsReason As String = CheckOrder(loOrder, loOrder.Volume, loOrder.LimitTicks, loOrder.StopTicks)
            If lsReason = "" AndAlso World.Orders.ContainsKey(loOrder.UniqueID) Then lsReason = "Order [" & loOrder.UniqueID & "] already submitted"
            If lsReason = "" AndAlso loOrder.TimeType = TimeType.CompleteVolume AndAlso loOrder.Triggered AndAlso FillableVolume(loOrder) < loOrder.Volume Then lsReason = "Complete volume of " & loOrder.Volume & " not available"

            If lsReason <> "" Then
                loOrder.Status = OrderStatus.Rejected
                loOrder.Change = OrderChange.SubmissionRejected
                loOrder.StatusDetail = lsReason
                If Not World.Orders.ContainsKey(loOrder.UniqueID) Then Book(loOrder)
                SendOrder(loOrder, OrderFailed(loOrder, OrderChange.SubmissionRejected, lsReason), poSession)
                Continue For
            End If

            loOrder.Status = OrderStatus.Working
            loOrder.Change = OrderChange.SubmissionSuccess
            Book(loOrder)
            SendOrder(loOrder, OrderUpdate(loOrder), poSession)
            If loOrder.Triggered Then Work(loOrder, poSession) Else CheckStops(loMarket, poSession)
            SendPosition(loOrder.Account.GetPosition(loMarket), poSession)
        Next
    End Sub

    Private Sub Book(ByVal poOrder As WorldOrder)
        World.Orders(poOrder.UniqueID) = poOrder
        poOrder.Account.Orders.Add(poOrder)
        If poOrder.Status = OrderStatus.Working Then poOrder.Market.Resting.Add(poOrder)
        poOrder.History.Add(OrderHistoryItem(poOrder))
    End Sub

    ''' <summary>
    ''' The account's and market's rules for an order of this volume and these prices; "" when it
    ''' passes, else the reason.
    ''' </summary>
    Private Function CheckOrder(ByVal poOrder As WorldOrder, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer) As String
        Dim loMarket As WorldMarket = poOrder.Market
        If Not poOrder.Account.Enabled Then Return "Account [" & poOrder.Account.Number & "] is disabled"
        If loMarket.Expired OrElse loMarket.Mode <> MarketMode.Open Then Return "Market [" & loMarket.MarketID & "] is not open"
        If poOrder.BuySell <> BuySell.Buy AndAlso poOrder.BuySell <> BuySell.Sell Then Return "Order must buy or sell"
        If piVolume <= poOrder.FillVolume Then Return "Volume must be above the filled volume of " & poOrder.FillVolume
        If poOrder.Account.MaxClipSize > 0 AndAlso piVolume > poOrder.Account.MaxClipSize Then Return "Volume " & piVolume & " exceeds the account's clip size of " & poOrder.Account.MaxClipSize

        Dim liType As Integer
        Select Case poOrder.PriceType
            Case PriceType.Market : liType = OrderType.Market
            Case PriceType.Limit : liType = OrderType.Limit
            Case PriceType.StopMarket : liType = OrderType.StopMarket
            Case PriceType.StopLimit : liType = OrderType.StopLimit
            Case Else : liType = 0
        End Select
        Select Case poOrder.TimeType
            Case TimeType.ImmediateAndCancel : liType = liType Or OrderType.ImmediateAndCancel
            Case TimeType.CompleteVolume : liType = liType Or OrderType.CompleteVolume
            Case TimeType.GoodTillCancelled : liType = liType Or OrderType.GoodTillCancelled
            Case TimeType.Normal
            Case Else : liType = 0
        End Select
        If liType = 0 OrElse (liType And gciOrderTypes) <> liType Then Return "Order type " & poOrder.PriceType.ToString & "/" & poOrder.TimeType.ToString & " not taken by this market"

        If (poOrder.PriceType = PriceType.Limit OrElse poOrder.PriceType = PriceType.StopLimit) AndAlso piLimitTicks Mod loMarket.Numerator <> 0 Then Return "Limit price " & piLimitTicks & " is not on a tick of " & loMarket.Numerator
        If (poOrder.PriceType = PriceType.StopMarket OrElse poOrder.PriceType = PriceType.StopLimit) AndAlso piStopTicks Mod loMarket.Numerator <> 0 Then Return "Stop price " & piStopTicks & " is not on a tick of " & loMarket.Numerator

        ' The position if this order and every other working order on its side filled.
        If poOrder.Account.MaxPosition > 0 Then
            Dim liExposure As Integer = poOrder.Account.GetPosition(loMarket).Net * poOrder.BuySell
            For Each loOther As WorldOrder In poOrder.Account.Orders
                If loOther IsNot poOrder AndAlso loOther.Market Is loMarket AndAlso loOther.BuySell = poOrder.BuySell Then liExposure += loOther.WorkingVolume
            Next
            liExposure += piVolume - poOrder.FillVolume
            If liExposure > poOrder.Account.MaxPosition Then Return "Position of " & liExposure & " would exceed the account's limit of " & poOrder.Account.MaxPosition
        End If
        Return ""
    End Function
#End Region

#Region " Revision and pull "
    Friend Sub Revise(ByVal poSession As Session, ByVal poMessage As MsgOrderRevision2)
        For liIndex As Integer = 0 To poMessage.Count - 1
            Dim loItem As MsgOrderRevision2.Order = poMessage(liIndex)
            Dim loOrder As WorldOrder = FindOrder(poSession, loItem.UniqueID)
            If loOrder Is Nothing Then Continue For

            Dim lsReason As String = ""
            If loOrder.Status <> OrderStatus.Working Then
                lsReason = "Order is " & loOrder.Status.ToString & ", not working"
            Else
                lsReason = CheckOrder(loOrder, loItem.Volume, loItem.LimitTicks, loItem.StopTicks)
            End If
            If lsReason <> "" Then
                SendOrder(loOrder, OrderFailed(loOrder, OrderChange.RevisionRejected, lsReason), poSession)
                Continue For
            End If

            loOrder.Volume = loItem.Volume
            loOrder.LimitTicks = loItem.LimitTicks
            loOrder.StopTicks = loItem.StopTicks
            loOrder.MaxShow = loItem.MaxShow
            loOrder.Change = OrderChange.RevisionSuccess
            loOrder.StatusDetail = ""
            Changed(loOrder)
            SendOrder(loOrder, OrderUpdate(loOrder), poSession)
            ' A new price may cross the book, or a new stop be reached already.
            If Not loOrder.Triggered Then CheckStops(loOrder.Market, poSession)
            If loOrder.Triggered Then Work(loOrder, poSession)
            SendPosition(loOrder.Account.GetPosition(loOrder.Market), poSession)
            SendToDepth(loOrder.Market)
        Next
    End Sub

    Friend Sub Pull(ByVal poSession As Session, ByVal poMessage As MsgOrderPull2)
        For liIndex As Integer = 0 To poMessage.Count - 1
            Dim loOrder As WorldOrder = FindOrder(poSession, poMessage(liIndex).UniqueID)
            If loOrder Is Nothing Then Continue For
            If loOrder.Status <> OrderStatus.Working Then
                SendOrder(loOrder, OrderFailed(loOrder, OrderChange.PullRejected, "Order is " & loOrder.Status.ToString & ", not working"), poSession)
            Else
                Cancel(loOrder, OrderChange.PullSuccess, "", poSession)
                SendPosition(loOrder.Account.GetPosition(loOrder.Market), poSession)
                SendToDepth(loOrder.Market)
            End If
        Next
    End Sub

    Private Function FindOrder(ByVal poSession As Session, ByVal psUniqueID As String) As WorldOrder
        Dim loOrder As WorldOrder = Nothing
        If Not World.Orders.TryGetValue(If(psUniqueID, ""), loOrder) OrElse Not poSession.CanUseAccount(loOrder.Account.AccountID) Then
            Trace.WriteLine("Server::FindOrder Order [" & psUniqueID & "] not known to this session", "Warning")
            Return Nothing
        End If
        Return loOrder
    End Function

    ''' <summary>
    ''' Ends an order's working life: what is filled stays, the rest is gone.
    ''' </summary>
    Private Sub Cancel(ByVal poOrder As WorldOrder, ByVal penChange As OrderChange, ByVal psDetail As String, ByVal poOrigin As Session)
        poOrder.Volume = poOrder.FillVolume
        poOrder.Status = OrderStatus.Finished
        poOrder.Change = penChange
        poOrder.StatusDetail = psDetail
        poOrder.Market.Resting.Remove(poOrder)
        Changed(poOrder)
        SendOrder(poOrder, OrderUpdate(poOrder), poOrigin)
    End Sub

    Private Shared Sub Changed(ByVal poOrder As WorldOrder)
        poOrder.Time = Now
        poOrder.Sequence += 1
        poOrder.History.Add(OrderHistoryItem(poOrder))
    End Sub
#End Region

#Region " Matching "
    ''' <summary>
    ''' The best opposite price for the order, or Nothing when that side is empty: the level's
    ''' ticks and the data-file line or resting order standing first at it.
    ''' </summary>
    Private Function BestOpposite(ByVal poOrder As WorldOrder, ByRef piTicks As Integer) As Object
        Dim loMarket As WorldMarket = poOrder.Market
        Dim loBest As Object = Nothing
        Dim liSide As Integer = poOrder.BuySell
        For Each loLine As BookLine In If(liSide = BuySell.Buy, loMarket.Offers, loMarket.Bids)
            If loLine.Volume > 0 AndAlso (loBest Is Nothing OrElse Better(loLine.Ticks, piTicks, liSide)) Then
                loBest = loLine
                piTicks = loLine.Ticks
            End If
        Next
        For Each loOther As WorldOrder In loMarket.Resting
            If loOther IsNot poOrder AndAlso loOther.IsResting AndAlso loOther.BuySell = -liSide AndAlso (loBest Is Nothing OrElse Better(loOther.LimitTicks, piTicks, liSide)) Then
                loBest = loOther
                piTicks = loOther.LimitTicks
            End If
        Next
        Return loBest
    End Function

    ''' <summary>
    ''' True when piTicks is a better price than piThan for an order on side piSide to trade at.
    ''' </summary>
    Private Shared Function Better(ByVal piTicks As Integer, ByVal piThan As Integer, ByVal piSide As Integer) As Boolean
        Return If(piSide = BuySell.Buy, piTicks < piThan, piTicks > piThan)
    End Function

    Private Shared Function Crosses(ByVal poOrder As WorldOrder, ByVal piTicks As Integer) As Boolean
        If poOrder.PriceType = PriceType.Market OrElse poOrder.PriceType = PriceType.StopMarket Then Return True
        Return If(poOrder.BuySell = BuySell.Buy, poOrder.LimitTicks >= piTicks, poOrder.LimitTicks <= piTicks)
    End Function

    ''' <summary>
    ''' The volume the order could fill now, for complete-volume orders.
    ''' </summary>
    Private Function FillableVolume(ByVal poOrder As WorldOrder) As Integer
        Dim liVolume As Integer = 0
        For Each loLevel As KeyValuePair(Of Integer, Integer) In poOrder.Market.GetDepth(CType(-poOrder.BuySell, BuySell))
            If Crosses(poOrder, loLevel.Key) Then liVolume += loLevel.Value
        Next
        Return liVolume
    End Function

    ''' <summary>
    ''' Fills the order against the book while it crosses. A market or immediate order's unfilled
    ''' rest is cancelled; a limit order's rest stays on the book. Then the market's stops are
    ''' checked against the new last trade.
    ''' </summary>
    Private Sub Work(ByVal poOrder As WorldOrder, ByVal poOrigin As Session)
        Dim lbTraded As Boolean = False
        Do While poOrder.WorkingVolume > 0
            Dim liTicks As Integer
            Dim loBest As Object = BestOpposite(poOrder, liTicks)
            If loBest Is Nothing OrElse Not Crosses(poOrder, liTicks) Then Exit Do

            Dim loResting As WorldOrder = TryCast(loBest, WorldOrder)
            Dim liVolume As Integer
            If loResting Is Nothing Then
                Dim loLine As BookLine = CType(loBest, BookLine)
                liVolume = Math.Min(poOrder.WorkingVolume, loLine.Volume)
                loLine.Volume -= liVolume
            Else
                liVolume = Math.Min(poOrder.WorkingVolume, loResting.WorkingVolume)
                Fill(loResting, liVolume, liTicks, Nothing)
            End If
            Fill(poOrder, liVolume, liTicks, poOrigin)
            Traded(poOrder.Market, liTicks, liVolume, If(poOrder.BuySell = BuySell.Buy, BuySell.Sell, BuySell.Buy))
            lbTraded = True
        Loop

        If poOrder.WorkingVolume > 0 AndAlso (poOrder.PriceType = PriceType.Market OrElse poOrder.PriceType = PriceType.StopMarket OrElse poOrder.TimeType = TimeType.ImmediateAndCancel) Then
            Cancel(poOrder, OrderChange.PullSuccess, "Unfilled volume cancelled", poOrigin)
        End If
        If lbTraded Then
            SendToDepth(poOrder.Market)
            CheckStops(poOrder.Market, poOrigin)
        ElseIf poOrder.IsResting Then
            SendToDepth(poOrder.Market)
        End If
    End Sub

    ''' <summary>
    ''' A buy stop triggers once the last trade is at or above its stop, a sell stop at or below.
    ''' </summary>
    Private Sub CheckStops(ByVal poMarket As WorldMarket, ByVal poOrigin As Session)
        If poMarket.LastTicks = 0 Then Exit Sub
        For Each loOrder As WorldOrder In poMarket.Resting.ToArray
            If loOrder.Status = OrderStatus.Working AndAlso Not loOrder.Triggered AndAlso _
               If(loOrder.BuySell = BuySell.Buy, poMarket.LastTicks >= loOrder.StopTicks, poMarket.LastTicks <= loOrder.StopTicks) Then
                loOrder.Triggered = True
                loOrder.StatusDetail = "Triggered at " & poMarket.LastTicks
                Changed(loOrder)
                SendOrder(loOrder, OrderUpdate(loOrder), poOrigin)
                Work(loOrder, poOrigin)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Books one fill on the order and its position, tells the account, and pulls the rest of
    ''' its one-cancels-other group once it is filled.
    ''' </summary>
    Private Sub Fill(ByVal poOrder As WorldOrder, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal poOrigin As Session)
        Dim liTradeID As Integer = NextTradeID()
        poOrder.FillVolume += piVolume
        If poOrder.FillVolume >= poOrder.Volume Then
            poOrder.Status = OrderStatus.Finished
            poOrder.Change = OrderChange.TradeCompleted
            poOrder.Market.Resting.Remove(poOrder)
        Else
            poOrder.Change = OrderChange.Trade
        End If
        Changed(poOrder)
        poOrder.Trades.Add(New Long() {piVolume, piTicks, poOrder.Volume - poOrder.FillVolume, poOrder.Time.Ticks, liTradeID})

        Dim loPosition As WorldPosition = poOrder.Account.GetPosition(poOrder.Market)
        loPosition.AddFill(poOrder.BuySell, piVolume, piTicks)
        loPosition.FeesAndCommissions += piVolume * poOrder.Account.CommissionPerLot
        poOrder.Account.FeesAndCommissions += piVolume * poOrder.Account.CommissionPerLot

        SendOrder(poOrder, OrderTrade(poOrder, piVolume, piTicks, liTradeID), poOrigin)
        SendPosition(loPosition, poOrigin)

        If poOrder.Status = OrderStatus.Finished AndAlso poOrder.OrderLink = OrderLink.OCO AndAlso poOrder.OrdersLinked <> "" Then
            For Each loOther As WorldOrder In poOrder.Account.Orders.ToArray
                If loOther IsNot poOrder AndAlso loOther.Status = OrderStatus.Working AndAlso loOther.OrdersLinked = poOrder.OrdersLinked Then
                    Cancel(loOther, OrderChange.PullSuccess, "Linked order " & poOrder.UniqueID & " filled", poOrigin)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records a trade in the market and sends it to depth subscribers.
    ''' </summary>
    Private Sub Traded(ByVal poMarket As WorldMarket, ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal penAtBidOrOffer As BuySell)
        poMarket.LastTicks = piTicks
        poMarket.LastVolume = piVolume
        poMarket.TotalVolume += piVolume
        poMarket.LastAtBidOrOffer = penAtBidOrOffer
        Dim loRecord As New WorldTrade
        loRecord.Time = Now
        loRecord.Ticks = piTicks
        loRecord.Volume = piVolume
        loRecord.TotalVolume = poMarket.TotalVolume
        loRecord.AtBidOrOffer = penAtBidOrOffer
        poMarket.Trades.Add(loRecord)

        Dim loTrade As New MsgMarketDepthTrade2
        loTrade.MarketID = poMarket.MarketID
        loTrade.Time = Now
        loTrade.TotalTradedVolume = poMarket.TotalVolume
        loTrade.LastTradeTicks = piTicks
        loTrade.LastTradeVolume = piVolume
        loTrade.AtBidOrOffer = penAtBidOrOffer
        SendToDepth(poMarket, loTrade)
    End Sub
#End Region

#Region " Trade date "
    ''' <summary>
    ''' Rolls each market whose trade date the clock has passed.
    ''' </summary>
    Private Sub CheckTradeDates()
        SyncLock SyncRoot
            For Each loMarket As WorldMarket In World.Markets.Values
                Dim ldTradeDate As Date = loMarket.TradeDateOf(Now)
                If ldTradeDate > loMarket.TradeDate Then RollTradeDate(loMarket.MarketID, ldTradeDate)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starts trade date pdTradeDate in the market. Each account with orders or a position there
    ''' drops the orders no longer working from earlier trade dates, keeps the working ones, and its
    ''' subscribers get MsgAccountDayChange to do the same.
    ''' </summary>
    Public Sub RollTradeDate(ByVal psMarketID As String, ByVal pdTradeDate As Date)
        SyncLock SyncRoot
            Dim loMarket As WorldMarket = World.GetMarket(psMarketID)
            If loMarket Is Nothing Then
                Trace.WriteLine("Server::RollTradeDate Market [" & psMarketID & "] not known", "Warning")
                Exit Sub
            End If
            loMarket.TradeDate = pdTradeDate
            For Each loAccount As WorldAccount In World.Accounts.Values
                Dim lbHeld As Boolean = loAccount.Positions.Exists(Function(p) p.Market Is loMarket)
                For Each loOrder As WorldOrder In loAccount.Orders.ToArray
                    If loOrder.Market IsNot loMarket Then Continue For
                    lbHeld = True
                    If loOrder.Status <> OrderStatus.Working AndAlso loOrder.TradeDate < pdTradeDate Then
                        loAccount.Orders.Remove(loOrder)
                        World.Orders.Remove(loOrder.UniqueID)
                    End If
                Next
                If Not lbHeld Then Continue For

                Dim loDayChange As New MsgAccountDayChange
                loDayChange.AccountID = loAccount.AccountID
                loDayChange.MarketID = loMarket.MarketID
                loDayChange.TradeDate = pdTradeDate
                SendToAccount(loAccount, loDayChange, Nothing)
            Next
        End SyncLock
    End Sub
#End Region

#Region " Replies "
    Private Sub SendOrder(ByVal poOrder As WorldOrder, ByVal poUpdate As Message, ByVal poOrigin As Session)
        Dim loMulti As New MsgOrderUpdateMulti
        loMulti.AccountID = poOrder.Account.AccountID
        loMulti.MarketID = poOrder.Market.MarketID
        loMulti.Add(poUpdate)
        SendToAccount(poOrder.Account, loMulti, poOrigin)
    End Sub

    Private Sub SendPosition(ByVal poPosition As WorldPosition, ByVal poOrigin As Session)
        SendToAccount(poPosition.Account, MarketDetails(poPosition.Market), poOrigin)
        SendToAccount(poPosition.Account, AccountPosition(poPosition), poOrigin)
        SendToAccount(poPosition.Account, AccountUpdate(poPosition.Account), poOrigin)
    End Sub

    ''' <summary>
    ''' The market's book as it stands, up to penLevels levels a side, with its last trade.
    ''' </summary>
    Friend Function MarketDepth(ByVal poMarket As WorldMarket, ByVal penLevels As DepthLevels) As MsgMarketDepth2
        Dim loMsg As New MsgMarketDepth2(0, poMarket.Numerator, penLevels)
        loMsg.MarketID = poMarket.MarketID
        loMsg.Time = Now
        loMsg.SetChangeLevel(penLevels)
        loMsg.SetChangeBuffer(DepthBuffer.Smart)
        loMsg.GetMode().Mode = If(poMarket.Expired, MarketMode.Expired, poMarket.Mode)

        For Each loLevel As KeyValuePair(Of Integer, Integer) In poMarket.GetDepth(BuySell.Buy)
            loMsg.GetDepth().Bids.Add(New MsgMarketDepth2.DepthLine(loLevel.Key, loLevel.Value))
        Next
        For Each loLevel As KeyValuePair(Of Integer, Integer) In poMarket.GetDepth(BuySell.Sell)
            loMsg.GetDepth().Offers.Add(New MsgMarketDepth2.DepthLine(loLevel.Key, loLevel.Value))
        Next

        Dim loTrade As MsgMarketDepth2.TradeData = loMsg.GetTrade()
        loTrade.TotalTradedVolume = poMarket.TotalVolume
        loTrade.LastTradeTicks = poMarket.LastTicks
        loTrade.LastTradeVolume = poMarket.LastVolume
        loTrade.LastTradeTotalVolume = poMarket.LastVolume
        loTrade.LastTradeSpdTicks = poMarket.LastTicks
        loTrade.LastTradeSpdVolume = poMarket.LastVolume
        loTrade.LastTradeSpdTotalVolume = poMarket.LastVolume
        loTrade.AtBidOrOffer = poMarket.LastAtBidOrOffer
        Return loMsg
    End Function
#End Region

End Class
