' Stand-in for the remote T4 trading server: the messages that describe its world, built from
' the world's current state with the project's own 008 message classes.

''' <summary>
''' One function per reply message, each filled from the world as it stands.
''' </summary>
Friend Module Builders

    ' Order types this server takes: Market, Limit, StopMarket, StopLimit, ImmediateAndCancel,
    ' CompleteVolume and GoodTillCancelled.
    Friend Const gciOrderTypes As Integer = OrderType.Market Or OrderType.Limit Or OrderType.StopMarket Or OrderType.StopLimit Or OrderType.ImmediateAndCancel Or OrderType.CompleteVolume Or OrderType.GoodTillCancelled

    Friend Function MarketDetails(ByVal poMarket As WorldMarket) As MsgMarketDetails
        Dim loMsg As New MsgMarketDetails
        loMsg.MarketID = poMarket.MarketID
        loMsg.ExchangeID = poMarket.Contract.Exchange.ExchangeID
        loMsg.ContractID = poMarket.Contract.ContractID
        loMsg.ContractType = poMarket.Contract.Exchange.ContractType
        loMsg.StrategyType = StrategyType.None
        loMsg.Description = poMarket.Description
        loMsg.ExpiryDate = poMarket.ExpiryDate
        loMsg.LastTradingDate = poMarket.LastTradingDate
        loMsg.Group = poMarket.Contract.ContractID
        loMsg.MarketRef = poMarket.MarketID
        loMsg.Numerator = poMarket.Numerator
        loMsg.Denominator = poMarket.Denominator
        loMsg.PriceCode = poMarket.PriceCode
        loMsg.TickValue = poMarket.TickValue
        loMsg.RTSNumerator = poMarket.Numerator
        loMsg.RTSDenominator = poMarket.Denominator
        loMsg.RTSPriceCode = poMarket.PriceCode
        loMsg.RTSTickValue = poMarket.TickValue
        loMsg.RealDecimals = CInt(Math.Ceiling(Math.Log10(Math.Max(1, poMarket.Denominator))))
        loMsg.DisplayDecimals = loMsg.RealDecimals
        loMsg.VolumeIncrement = 1
        loMsg.StrategyRatio = 1
        loMsg.OrderTypes = gciOrderTypes
        loMsg.Disabled = poMarket.Mode = MarketMode.Closed
        loMsg.LastUpdateTime = Now
        Return loMsg
    End Function

    Friend Function AccountDetails(ByVal poAccount As WorldAccount) As MsgAccountDetails
        Dim loMsg As New MsgAccountDetails
        loMsg.AccountID = poAccount.AccountID
        loMsg.Account = poAccount.Number
        loMsg.AccountName = poAccount.Name
        loMsg.DisplayName = poAccount.Name
        loMsg.Enabled = If(poAccount.Enabled, AccountEnabled.Enabled, AccountEnabled.Disabled)
        loMsg.MaxPosition = poAccount.MaxPosition
        loMsg.MaxClipSize = poAccount.MaxClipSize
        loMsg.LossLimit = poAccount.LossLimit
        loMsg.DayLossLimit = poAccount.DayLossLimit
        loMsg.LossLimitPC = poAccount.LossLimitPC
        loMsg.Commission = poAccount.CommissionPerLot
        loMsg.Mode = AccountMode.ByAccount
        loMsg.OrderRouting = True
        Return loMsg
    End Function

    ''' <summary>
    ''' Balance is the start-of-day cash; realised P&amp;L, margin and fees follow the fills.
    ''' </summary>
    Friend Function AccountUpdate(ByVal poAccount As WorldAccount) As MsgAccountUpdate2
        Dim loMsg As New MsgAccountUpdate2
        loMsg.AccountID = poAccount.AccountID
        loMsg.Status = If(poAccount.Enabled, AccountStatus.OK, AccountStatus.Disabled)
        loMsg.Balance = poAccount.Balance
        loMsg.RPL = poAccount.RPL
        loMsg.Margin = poAccount.Margin
        loMsg.FeesAndCommissions = poAccount.FeesAndCommissions
        Return loMsg
    End Function

    Friend Function AccountPosition(ByVal poPosition As WorldPosition) As MsgAccountPosition2
        Dim loMsg As New MsgAccountPosition2
        loMsg.AccountID = poPosition.Account.AccountID
        loMsg.MarketID = poPosition.Market.MarketID
        loMsg.Buys = poPosition.Buys
        loMsg.Sells = poPosition.Sells
        Dim liWorkingBuys As Integer = 0, liWorkingSells As Integer = 0
        For Each loOrder As WorldOrder In poPosition.Account.Orders
            If loOrder.Market Is poPosition.Market Then
                If loOrder.BuySell = BuySell.Buy Then liWorkingBuys += loOrder.WorkingVolume Else liWorkingSells += loOrder.WorkingVolume
            End If
        Next
        loMsg.WorkingBuys = liWorkingBuys
        loMsg.WorkingSells = liWorkingSells
        loMsg.AverageOpenTicks = poPosition.AverageOpenTicks
        loMsg.TotalBuyFillTicks = poPosition.TotalBuyFillTicks
        loMsg.TotalSellFillTicks = poPosition.TotalSellFillTicks
        loMsg.RPL = poPosition.RPL
        loMsg.Margin = poPosition.Margin
        loMsg.FeesAndCommissions = poPosition.FeesAndCommissions
        loMsg.CurrencyRate = 1
        loMsg.TradeDate = Today
        Return loMsg
    End Function

    Friend Function AccountCurrency(ByVal psCurrency As String, ByVal pdblRate As Double) As MsgAccountCurrency
        Dim loMsg As New MsgAccountCurrency
        loMsg.Currency = psCurrency
        loMsg.Rate = pdblRate
        Return loMsg
    End Function

    ''' <summary>
    ''' The full state of an order, with every fill so far.
    ''' </summary>
    Friend Function OrderUpdate(ByVal poOrder As WorldOrder) As MsgOrderUpdate
        Dim loMsg As New MsgOrderUpdate
        loMsg.UniqueID = poOrder.UniqueID
        loMsg.AccountID = poOrder.Account.AccountID
        loMsg.AccountNumber = poOrder.Account.Number
        loMsg.MarketID = poOrder.Market.MarketID
        loMsg.ExchangeID = poOrder.Market.Contract.Exchange.ExchangeID
        loMsg.ExchangeOrderID = poOrder.ExchangeOrderID
        loMsg.Time = poOrder.Time
        loMsg.ExchangeTime = poOrder.Time
        loMsg.SubmitTime = poOrder.SubmitTime
        loMsg.TradeDate = poOrder.TradeDate
        loMsg.Change = poOrder.Change
        loMsg.Status = poOrder.Status
        loMsg.StatusDetail = poOrder.StatusDetail
        loMsg.ResponsePending = ResponsePending.None
        loMsg.UserID = poOrder.UserID
        loMsg.UserName = poOrder.UserName
        loMsg.BuySell = poOrder.BuySell
        loMsg.PriceType = poOrder.PriceType
        loMsg.TimeType = poOrder.TimeType
        loMsg.OpenClose = poOrder.OpenClose
        loMsg.CurrentVolume = poOrder.Volume
        loMsg.NewVolume = poOrder.Volume
        loMsg.CurrentLimitTicks = poOrder.LimitTicks
        loMsg.NewLimitTicks = poOrder.LimitTicks
        loMsg.CurrentStopTicks = poOrder.StopTicks
        loMsg.NewStopTicks = poOrder.StopTicks
        loMsg.CurrentMaxShow = poOrder.MaxShow
        loMsg.NewMaxShow = poOrder.MaxShow
        loMsg.TrailTicks = poOrder.TrailTicks
        loMsg.ActivationType = poOrder.ActivationType
        loMsg.ActivationValue = poOrder.ActivationValue
        loMsg.OrderLink = poOrder.OrderLink
        loMsg.OrdersLinked = poOrder.OrdersLinked
        loMsg.Tag = poOrder.Tag
        loMsg.TotalFillVolume = poOrder.FillVolume
        loMsg.ExchangeTotalFillVolume = poOrder.FillVolume
        loMsg.WorkingVolume = poOrder.WorkingVolume
        loMsg.SequenceOrder = poOrder.Sequence
        For Each laTrade As Long() In poOrder.Trades
            loMsg.Trades.Add(poOrder.Sequence, CInt(laTrade(0)), CInt(laTrade(1)), CInt(laTrade(2)), New Date(laTrade(3)), "T" & laTrade(4), New Date(laTrade(3)), "", "", poOrder.TradeDate)
        Next
        Return loMsg
    End Function

    ''' <summary>
    ''' One line of an order's history, taken after each change.
    ''' </summary>
    Friend Function OrderHistoryItem(ByVal poOrder As WorldOrder) As MsgOrderHistoryItem2
        Dim loMsg As New MsgOrderHistoryItem2
        loMsg.UniqueID = poOrder.UniqueID
        loMsg.AccountID = poOrder.Account.AccountID
        loMsg.MarketID = poOrder.Market.MarketID
        loMsg.Time = poOrder.Time
        loMsg.ExchangeTime = poOrder.Time
        loMsg.Change = poOrder.Change
        loMsg.Status = poOrder.Status
        loMsg.StatusDetail = poOrder.StatusDetail
        loMsg.ResponsePending = ResponsePending.None
        loMsg.ExchangeOrderID = poOrder.ExchangeOrderID
        loMsg.TradeDate = poOrder.TradeDate
        loMsg.ExchangeID = poOrder.Market.Contract.Exchange.ExchangeID
        loMsg.UserID = poOrder.UserID
        loMsg.Username = poOrder.UserName
        loMsg.BuySell = poOrder.BuySell
        loMsg.PriceType = poOrder.PriceType
        loMsg.TimeType = poOrder.TimeType
        loMsg.CurrentVolume = poOrder.Volume
        loMsg.CurrentLimitTicks = poOrder.LimitTicks
        loMsg.CurrentStopTicks = poOrder.StopTicks
        loMsg.NewVolume = poOrder.Volume
        loMsg.NewLimitTicks = poOrder.LimitTicks
        loMsg.NewStopTicks = poOrder.StopTicks
        loMsg.OpenClose = poOrder.OpenClose
        loMsg.AccountNumber = poOrder.Account.Number
        Return loMsg
    End Function

    Friend Function OrderFailed(ByVal poOrder As WorldOrder, ByVal penChange As OrderChange, ByVal psReason As String) As MsgOrderUpdateFailed
        Dim loMsg As New MsgOrderUpdateFailed
        loMsg.UniqueID = poOrder.UniqueID
        loMsg.AccountID = poOrder.Account.AccountID
        loMsg.MarketID = poOrder.Market.MarketID
        loMsg.Time = Now
        loMsg.ExchangeTime = loMsg.Time
        loMsg.Change = penChange
        loMsg.Status = poOrder.Status
        loMsg.ResponsePending = ResponsePending.None
        loMsg.StatusDetail = psReason
        loMsg.SequenceOrder = poOrder.Sequence
        Return loMsg
    End Function

    Friend Function OrderTrade(ByVal poOrder As WorldOrder, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal piTradeID As Integer) As MsgOrderUpdateTrade
        Dim loMsg As New MsgOrderUpdateTrade
        loMsg.UniqueID = poOrder.UniqueID
        loMsg.AccountID = poOrder.Account.AccountID
        loMsg.MarketID = poOrder.Market.MarketID
        loMsg.Time = poOrder.Time
        loMsg.ExchangeTime = poOrder.Time
        loMsg.Change = poOrder.Change
        loMsg.Status = poOrder.Status
        loMsg.ResponsePending = ResponsePending.None
        loMsg.Volume = piVolume
        loMsg.Ticks = piTicks
        loMsg.ResidualVolume = poOrder.Volume - poOrder.FillVolume
        loMsg.TotalFillVolume = poOrder.FillVolume
        loMsg.WorkingVolume = poOrder.WorkingVolume
        loMsg.ExchangeTradeID = "T" & piTradeID
        loMsg.TradeDate = poOrder.TradeDate
        loMsg.SequenceOrder = poOrder.Sequence
        Return loMsg
    End Function

End Module
