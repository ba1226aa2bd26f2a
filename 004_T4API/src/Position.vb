' Holds the latest position message for one account and market, works out unrealised profit and
' loss from live prices, and passes on events from the order list it owns. The owner feeds in
' server messages through the Process methods. Position figures are read straight from the stored
' message. UPL and UPLT are cached fields that CalculateUPL recomputes when a position message
' arrives, when market depth changes or when the market settles. While UPL is enabled and the net
' is nonzero, the position asks the market for best-only depth. Order events from the OrderList
' are re-raised with this Position as sender, and order submission and locking calls pass through
' to the OrderList and the Host.
Imports System.Windows.Forms
Imports T4.Configuration
Imports T4.Messages
Imports T4.Common

Public Class Position

#Region "Events"

    ' Position updates

    Public Event PositionUpdate(ByVal poPosition As Position)

    ''' <summary>
    ''' Each Raise helper wraps RaiseEvent in Try/Catch and traces any exception a subscriber
    ''' throws. A failing handler therefore stops inside the helper and does not reach the message
    ''' processing or market handler that triggered the event.
    ''' </summary>
    Private Sub RaisePositionUpdate()
        Try
            RaiseEvent PositionUpdate(Me)
        Catch ex As Exception
            Trace.WriteLine("Position::RaisePositionUpdate Error: " + ex.ToString, "Error")
        End Try
    End Sub

    ' Order updates

    Public Event OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    Private Sub RaiseOrderAdded(ByVal poOrders As OrderList.UpdateList)
        Try
            RaiseEvent OrderAdded(Me, poOrders)
        Catch ex As Exception
            Trace.WriteLine("Position::RaiseOrderAdded Error: " + ex.ToString, "Error")
        End Try
    End Sub

    Public Event OrderUpdate(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    Private Sub RaiseOrderUpdate(ByVal poOrders As OrderList.UpdateList)
        Try
            RaiseEvent OrderUpdate(Me, poOrders)
        Catch ex As Exception
            Trace.WriteLine("Position::RaiseOrderUpdate Error: " + ex.ToString, "Error")
        End Try
    End Sub

    Public Event OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    Private Sub RaiseOrderRemoved(ByVal poOrders As OrderList.UpdateList)
        Try
            RaiseEvent OrderRemoved(Me, poOrders)
        Catch ex As Exception
            Trace.WriteLine("Position::RaiseOrderRemoved Error: " + ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the list-based order events, the fill events carry a single order together with the
    ''' trade or trade leg that filled it.
    ''' </summary>
    Public Event OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)

    Private Sub RaiseOrderFill(ByVal poOrder As Order, ByVal poTrade As Order.Trade)
        Try
            RaiseEvent OrderFill(Me, poOrder, poTrade)
        Catch ex As Exception
            Trace.WriteLine("Position::RaiseOrderFill Error: " + ex.ToString, "Error")
        End Try
    End Sub

    Public Event OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)

    Private Sub RaiseOrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
        Try
            RaiseEvent OrderFillLeg(Me, poOrder, poTradeLeg)
        Catch ex As Exception
            Trace.WriteLine("Position::RaiseOrderFillLeg Error: " + ex.ToString, "Error")
        End Try
    End Sub

    Public Event OrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    Private Sub RaiseOrderPerformance(ByVal poOrders As OrderList.UpdateList)
        Try
            RaiseEvent OrderPerformance(Me, poOrders)
        Catch ex As Exception
            Trace.WriteLine("Position::RaiseOrderPerformance Error: " + ex.ToString, "Error")
        End Try
    End Sub

    Public Event PositionDayChange(ByVal poPosition As Position)

    Private Sub RaisePositionDayChange()
        Try
            RaiseEvent PositionDayChange(Me)
        Catch ex As Exception
            Trace.WriteLine("Position::RaisePositionDayChange Error: " + ex.ToString, "Error")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Declared WithEvents so that the market's subscription-check, depth and settlement events
    ''' reach the handlers at the end of the class.
    ''' </summary>
    Private WithEvents moMarket As Market

    ''' <summary>
    ''' Starts as a new message so the property getters have an object to read before the first
    ''' ProcessPosition call. Each later position message replaces it whole rather than being merged
    ''' into it.
    ''' </summary>
    Private moMessage As New MsgAccountPosition2

    Private moAccount As Account

    ''' <summary>
    ''' Declared WithEvents so that every order event this list raises is forwarded by the handlers
    ''' in the Event Handlers region.
    ''' </summary>
    Private WithEvents moOrders As OrderList

    Private moHost As Host

    ''' <summary>
    ''' UPL is priced from the best bid or offer, and UPLT from the last trade value. Only
    ''' CalculateUPL writes them, and PL, PLTrade and the USD properties read these cached values.
    ''' </summary>
    Private mdblUPL As Double
    Private mdblUPLT As Double

    ''' <summary>
    ''' The OrderList is created here and belongs to this position. It is built from the same
    ''' account, market and host, so its orders belong to this account and market.
    ''' </summary>
    Friend Sub New(ByVal poMarket As Market, ByVal poAccount As Account, ByVal poHost As Host)

        moAccount = poAccount

        moMarket = poMarket

        moHost = poHost

        moOrders = New OrderList(poAccount, poMarket, poHost)

    End Sub

    ''' <summary>
    ''' Stores the new message first, because CalculateUPL and Net both read moMessage. With UPL
    ''' enabled, depth is subscribed while a net position is held and unsubscribed when flat, so
    ''' prices stream only while they affect UPL. The CalculateUPL result is ignored here.
    ''' PositionUpdate is raised only once the account is complete; before that,
    ''' ProcessAccountComplete raises it.
    ''' </summary>
    Friend Sub ProcessPosition(ByVal poMessage As MsgAccountPosition2, ByVal pbAccountComplete As Boolean)

        moMessage = poMessage
        If moAccount.EnableUPL Then
            CalculateUPL()
            If Net <> 0 Then
                moMarket.DepthSubscribe(DepthBuffer.Smart, DepthLevels.BestOnly)
            Else
                moMarket.DepthUnsubscribe()
            End If
        End If
        If pbAccountComplete Then
            RaisePositionUpdate()
        End If

    End Sub

    ''' <summary>
    ''' Raises this position's update before the order list runs its own account-complete
    ''' processing, so position subscribers hear first.
    ''' </summary>
    Friend Sub ProcessAccountComplete()

        RaisePositionUpdate()

        moOrders.ProcessAccountComplete()

    End Sub

    ''' <summary>
    ''' The order list handles the day change before PositionDayChange is raised, so subscribers see
    ''' the orders as they are after the change.
    ''' </summary>
    Friend Sub ProcessDayChange(ByVal poMessage As MsgAccountDayChange)

        moOrders.ProcessDayChange(poMessage)

        RaisePositionDayChange()

    End Sub

    ''' <summary>
    ''' Returns whatever count or status the order list reports for the update, unchanged.
    ''' </summary>
    Friend Function ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateMulti, _
                                       ByVal pbAccountComplete As Boolean) As Long

        Return moOrders.ProcessOrderUpdate(poMessage, pbAccountComplete)

    End Function

    Friend Sub ProcessOrderPerformance(ByVal poMessage As MsgOrderPerformance3, _
                                       ByVal pbAccountComplete As Boolean)

        moOrders.ProcessOrderPerformance(poMessage, pbAccountComplete)

    End Sub

    Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)

        moOrders.ProcessOrderHistory(poMessage)

    End Sub

    ''' <summary>
    ''' Net is Buys minus Sells. Long example: Buys 5, Sells 2, bid value 102, average open 100
    ''' gives CalcValue(3 * 2). Short example: Buys 1, Sells 4, offer value 98, average open 100
    ''' gives CalcValue(-3 * -2), which is also positive. When flat, or when the needed price is
    ''' missing, that figure stays 0. The account's WideMarket is converted from USD into the market
    ''' currency before it is passed to GetBidValue or GetOfferValue.
    ''' </summary>
    Friend Function CalculateUPL() As Boolean
        ' Returns True if UPL/UPLT fields changed i.e. we need to raise the appropriate
        ' Position / Aggregation / DayPosition updates

        Dim blnChanged As Boolean

        Dim dblUPL As Double = 0
        Dim dblUPLT As Double = 0

        If moMessage.Buys > moMessage.Sells Then
            If moMarket.HasBidValue Then
                dblUPL = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.GetBidValue(FromUSD(moAccount.WideMarket)) - moMessage.AverageOpenTicks))
            End If
            If moMarket.HasTradeValue Then
                dblUPLT = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.TradeValue - moMessage.AverageOpenTicks))
            End If
        ElseIf moMessage.Buys < moMessage.Sells Then
            If moMarket.HasOfferValue Then
                dblUPL = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.GetOfferValue(FromUSD(moAccount.WideMarket)) - moMessage.AverageOpenTicks))
            End If
            If moMarket.HasTradeValue Then
                dblUPLT = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.TradeValue - moMessage.AverageOpenTicks))
            End If
        End If

        ' The cached fields change only when a result differs, and callers raise PositionUpdate
        ' only on a True return, which keeps repeated depth ticks at the same price from raising
        ' updates.
        If Not mdblUPL = dblUPL OrElse _
           Not mdblUPLT = dblUPLT Then
            mdblUPL = dblUPL
            mdblUPLT = dblUPLT
            blnChanged = True
        End If

        Return blnChanged

    End Function

    Public ReadOnly Property AccountID() As String
        Get
            Return moAccount.AccountID
        End Get
    End Property

    Public ReadOnly Property MarketID() As String
        Get
            Return moMarket.MarketID
        End Get
    End Property

    Public ReadOnly Property Buys() As Integer
        Get
            Return moMessage.Buys
        End Get
    End Property

    Public ReadOnly Property Sells() As Integer
        Get
            Return moMessage.Sells
        End Get
    End Property

    Public ReadOnly Property WorkingBuys() As Integer
        Get
            Return moMessage.WorkingBuys
        End Get
    End Property

    Public ReadOnly Property WorkingSells() As Integer
        Get
            Return moMessage.WorkingSells
        End Get
    End Property

    Public ReadOnly Property UPL() As Double
        Get
            Return mdblUPL
        End Get
    End Property

    Public ReadOnly Property RPL() As Double
        Get
            Return moMessage.RPL
        End Get
    End Property

    Public ReadOnly Property UPLTrade() As Double
        Get
            Return mdblUPLT
        End Get
    End Property

    Public ReadOnly Property OvernightUPL() As Double
        Get
            Return moMessage.OvernightUPL
        End Get
    End Property

    Public ReadOnly Property AverageOpenTicks() As Double
        Get
            Return moMessage.AverageOpenTicks
        End Get
    End Property

    Public ReadOnly Property TotalBuyFillTicks() As Double
        Get
            Return moMessage.TotalBuyFillTicks
        End Get
    End Property

    Public ReadOnly Property TotalSellFillTicks() As Double
        Get
            Return moMessage.TotalSellFillTicks
        End Get
    End Property

    Public ReadOnly Property Margin() As Double
        Get
            Return moMessage.Margin
        End Get
    End Property

    Public ReadOnly Property Net() As Integer
        Get
            Return moMessage.Buys - moMessage.Sells
        End Get
    End Property

    ''' <summary>
    ''' Compares the net if every working buy filled with the size of the net if every working sell
    ''' filled. Example: Net 2, WorkingBuys 1, WorkingSells 6 gives 3 against 4, so the result is
    ''' -4. With Net 2, WorkingBuys 5, WorkingSells 1, the result is 7. IIf returns Object, which is
    ''' converted back to Integer.
    ''' </summary>
    Public ReadOnly Property Worst() As Integer
        Get
            ' Buy and see what the worst case is buy/sell
            Return IIf(Net + moMessage.WorkingBuys > Math.Abs(Net - moMessage.WorkingSells), _
                       Net + moMessage.WorkingBuys, _
                       Net - moMessage.WorkingSells)
        End Get
    End Property

    ''' <summary>
    ''' PL adds realised profit to the bid/offer-based UPL, and PLTrade below uses the trade-based
    ''' UPLT. Both are only as current as the last CalculateUPL call.
    ''' </summary>
    Public ReadOnly Property PL() As Double
        Get
            Return moMessage.RPL + mdblUPL
        End Get
    End Property

    Public ReadOnly Property PLTrade() As Double
        Get
            Return moMessage.RPL + mdblUPLT
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Orders() As OrderList
        Get
            Return moOrders
        End Get
    End Property

    ''' <summary>
    ''' These give the cached UPL figures in USD, using the currency record for the market's
    ''' currency.
    ''' </summary>
    Friend ReadOnly Property UPLUSD() As Double
        Get
            Return ToUSD(mdblUPL)
        End Get
    End Property

    Friend ReadOnly Property UPLTUSD() As Double
        Get
            Return ToUSD(mdblUPLT)
        End Get
    End Property

    ''' <summary>
    ''' ToUSD and FromUSD look up the currency by moMarket.Currency on every call, so they follow
    ''' the market's current currency setting.
    ''' </summary>
    Private Function ToUSD(ByVal pdblValue As Double) As Double
        Return Host.CurrencyData.GetCurrency(moMarket.Currency).ToUSD(pdblValue)
    End Function

    Private Function FromUSD(ByVal pdblValue As Double) As Double
        Return Host.CurrencyData.GetCurrency(moMarket.Currency).FromUSD(pdblValue)
    End Function

    Public ReadOnly Property FeesAndCommissions() As Double
        Get
            Return moMessage.FeesAndCommissions
        End Get
    End Property

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>
    ''' Only the order list holds connection data to clear. The cached message and UPL values are
    ''' left as they are.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()

        moOrders.DeInitialiseConnectionData()
    End Sub

#Region "Event Handlers"

    ''' <summary>
    ''' Each handler forwards the OrderList event and drops the list argument, so subscribers
    ''' receive this Position as the sender instead.
    ''' </summary>
    Private Sub moOrders_OrderAdded(ByVal poList As OrderList, ByVal poOrders As OrderList.UpdateList) Handles moOrders.OrderAdded

        RaiseOrderAdded(poOrders)

    End Sub

    Private Sub moOrders_OrderRemoved(ByVal poList As OrderList, ByVal poOrders As OrderList.UpdateList) Handles moOrders.OrderRemoved

        RaiseOrderRemoved(poOrders)

    End Sub

    Private Sub moOrders_OrderUpdate(ByVal poList As OrderList, ByVal poOrders As OrderList.UpdateList) Handles moOrders.OrderUpdate

        RaiseOrderUpdate(poOrders)

    End Sub

    Private Sub moOrders_OrderFill(ByVal poList As OrderList, ByVal poOrder As Order, ByVal poTrade As Order.Trade) Handles moOrders.OrderFill

        RaiseOrderFill(poOrder, poTrade)

    End Sub

    Private Sub moOrders_OrderFillLeg(ByVal poList As OrderList, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg) Handles moOrders.OrderFillLeg

        RaiseOrderFillLeg(poOrder, poTradeLeg)

    End Sub

    Private Sub moOrders_OrderPerformance(ByVal poList As OrderList, ByVal poOrders As OrderList.UpdateList) Handles moOrders.OrderPerformance

        RaiseOrderPerformance(poOrders)

    End Sub

#End Region

#Region "Atomic order submission"

    ''' <summary>
    ''' Price overloads take Double limit and stop prices, and tick overloads take Integer tick
    ''' counts. Under VB overload resolution, Integer arguments bind to the tick versions, so pass
    ''' Doubles to submit by price.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal pdblLimitPrice As Double, _
                                   ByVal pdblStopPrice As Double, _
                                   ByVal penOpenClose As OpenClose, _
                                   ByVal psTag As String, _
                                   ByVal piTrailTicks As Integer, _
                                   ByVal penActivationType As ActivationType, _
                                   ByVal psActivationValue As String, _
                                   ByVal poUserRouting As OrderList.UserRouting, _
                                   ByVal poAccountRouting As OrderList.AccountRouting) As Order
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End Function
    ''' <summary>
    ''' Same as the full price overload, with Nothing passed for both user routing and account
    ''' routing.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal pdblLimitPrice As Double, _
                                   ByVal pdblStopPrice As Double, _
                                   ByVal penOpenClose As OpenClose, _
                                   ByVal psTag As String, _
                                   ByVal piTrailTicks As Integer, _
                                   ByVal penActivationType As ActivationType, _
                                   ByVal psActivationValue As String) As Order
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal pdblLimitPrice As Double, _
                                   ByVal pdblStopPrice As Double) As Order
        ' The shorter overloads pass OpenClose.Undefined, an empty tag, zero trail ticks, no
        ' activation and no routing.
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, OpenClose.Undefined, "", 0, Nothing, "", Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Passes a stop price of 0.0 together with the same defaults as the overload above.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal pdblLimitPrice As Double) As Order
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, 0.0, OpenClose.Undefined, "", 0, Nothing, "", Nothing, Nothing)
    End Function
    ''' <summary>
    ''' The tick overloads match the price overloads one for one and differ only in passing Integer
    ''' ticks to the order list.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal piLimitTicks As Integer, _
                                   ByVal piStopTicks As Integer, _
                                   ByVal penOpenClose As OpenClose, _
                                   ByVal psTag As String, _
                                   ByVal piTrailTicks As Integer, _
                                   ByVal penActivationType As ActivationType, _
                                   ByVal psActivationValue As String, _
                                   ByVal poUserRouting As OrderList.UserRouting, _
                                   ByVal poAccountRouting As OrderList.AccountRouting) As Order
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End Function
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal piLimitTicks As Integer, _
                                   ByVal piStopTicks As Integer, _
                                   ByVal penOpenClose As OpenClose, _
                                   ByVal psTag As String, _
                                   ByVal piTrailTicks As Integer, _
                                   ByVal penActivationType As ActivationType, _
                                   ByVal psActivationValue As String) As Order
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal piLimitTicks As Integer, _
                                   ByVal piStopTicks As Integer) As Order
        ' Same defaults as the short price overloads: OpenClose.Undefined, an empty tag, zero
        ' trail ticks, no activation and no routing.
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, OpenClose.Undefined, "", 0, Nothing, "", Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal piLimitTicks As Integer) As Order
        ' Passes zero stop ticks along with those defaults.
        Return moOrders.SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, 0, OpenClose.Undefined, "", 0, Nothing, "", Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Submission, revision and pull each return an object from the order list, through which the
    ''' batch of orders is built up.
    ''' </summary>
    Public Function SubmitOrders() As OrderList.Submission
        Return moOrders.SubmitOrders()
    End Function

    Public Function ReviseOrders() As OrderList.Revision
        Return moOrders.ReviseOrders()
    End Function

    Public Function PullOrders() As OrderList.Pull
        Return moOrders.PullOrders()
    End Function

    <Obsolete("This method is no longer supported.")> _
    Public Function RequestStatusOrders() As OrderList.StatusRequest
        Return moOrders.RequestStatusOrders()
    End Function

#End Region

#Region "Locking"

    ''' <summary>
    ''' Every member in this region passes straight through to the Host's lock, so locking here and
    ''' locking on the Host use the same lock.
    ''' </summary>
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public ReadOnly Property SyncRoot() As Object
        Get
            Return moHost.SyncRoot
        End Get
    End Property

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock()
        moHost.EnterLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock(ByVal psTag As String)
        moHost.EnterLock(psTag)
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock()
        moHost.ExitLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock(ByVal psTag As String)
        moHost.ExitLock(psTag)
    End Sub

#End Region

    ''' <summary>
    ''' When UPL is enabled and a net position is held, the requested buffer and levels are raised
    ''' to at least Smart and BestOnly through DepthSubscribeAtLeast. The combined subscription then
    ''' still includes the depth UPL needs, and a stronger request from elsewhere is kept.
    ''' </summary>
    Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription

        If moAccount.EnableUPL AndAlso _
           Not Net = 0 Then

            penDepthBuffer = moMarket.DepthSubscribeAtLeast(DepthBuffer.Smart, penDepthBuffer)
            penDepthLevels = moMarket.DepthSubscribeAtLeast(DepthLevels.BestOnly, penDepthLevels)

        End If

    End Sub

    ''' <summary>
    ''' Recalculates while a net position is held, or while a cached UPL is still nonzero after
    ''' going flat. In that second case CalculateUPL returns both values to 0 once, raises one
    ''' update, and later ticks are then ignored.
    ''' </summary>
    Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As Market) Handles moMarket.MarketDepthUpdate

        If moAccount.EnableUPL Then

            If Not Net = 0 OrElse _
               Not mdblUPL = 0 OrElse _
               Not mdblUPLT = 0 Then

                If CalculateUPL() Then
                    RaisePositionUpdate()
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Settlement can change the market values CalculateUPL reads, so it runs the same guarded
    ''' recalculation as a depth update and raises PositionUpdate only when UPL or UPLT changed.
    ''' </summary>
    Private Sub moMarket_MarketSettlement(ByVal poMarket As Market) Handles moMarket.MarketSettlement

        If moAccount.EnableUPL Then

            If Not Net = 0 OrElse _
               Not mdblUPL = 0 OrElse _
               Not mdblUPLT = 0 Then

                If CalculateUPL() Then
                    RaisePositionUpdate()
                End If

            End If

        End If

    End Sub

End Class
