' Stand-in for the remote T4 trading server: its world (firms, users, accounts, exchanges,
' contracts, markets, book levels, positions and working orders), read from T4World.xml.
Imports System.Xml

''' <summary>
''' Everything the stand-in server knows, loaded from its data file. Users, accounts, books,
''' positions and orders change as the server works; callers hold Server.SyncRoot.
''' </summary>
Public Class World

#Region " Data Members "
    Public ServerName As String = "T4Server"
    Public ServerVersion As String = "0.0.0"
    Public NewVersion As String = ""
    Public HeartbeatMs As Integer = 0
    Public MaxPendingHeartbeats As Integer = -1
    Public ClockOffsetSeconds As Double = 0
    ' Each currency's rate to USD, by currency code.
    Public ReadOnly Currencies As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Firms As New List(Of WorldFirm)
    Public ReadOnly Accounts As New Dictionary(Of String, WorldAccount)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Exchanges As New List(Of WorldExchange)
    Public ReadOnly Markets As New Dictionary(Of String, WorldMarket)
    Public ReadOnly Orders As New Dictionary(Of String, WorldOrder)(StringComparer.OrdinalIgnoreCase)
#End Region

#Region " Loading "
    Public Sub New(ByVal psFile As String)
        Dim loDoc As New XmlDocument
        loDoc.Load(psFile)
        Dim loRoot As XmlNode = loDoc.DocumentElement

        ServerName = XMLUtil.GetAttribute(loRoot, "ServerName", ServerName)
        ServerVersion = XMLUtil.GetAttribute(loRoot, "ServerVersion", ServerVersion)
        NewVersion = XMLUtil.GetAttribute(loRoot, "NewVersion", "")
        HeartbeatMs = CInt(XMLUtil.GetAttribute(loRoot, "HeartbeatMs", "0"))
        MaxPendingHeartbeats = CInt(XMLUtil.GetAttribute(loRoot, "MaxPendingHeartbeats", "-1"))
        ClockOffsetSeconds = Val(XMLUtil.GetAttribute(loRoot, "ClockOffsetSeconds", "0"))
        For Each loNode As XmlNode In loRoot.SelectNodes("Currency")
            Currencies(XMLUtil.GetAttribute(loNode, "Code", "")) = Val(XMLUtil.GetAttribute(loNode, "Rate", "1"))
        Next

        For Each loNode As XmlNode In loRoot.SelectNodes("Account")
            Dim loAccount As New WorldAccount
            loAccount.AccountID = UCase(XMLUtil.GetAttribute(loNode, "ID", ""))
            loAccount.Number = XMLUtil.GetAttribute(loNode, "Number", loAccount.AccountID)
            loAccount.Name = XMLUtil.GetAttribute(loNode, "Name", loAccount.Number)
            loAccount.Balance = Val(XMLUtil.GetAttribute(loNode, "Balance", "0"))
            loAccount.CommissionPerLot = Val(XMLUtil.GetAttribute(loNode, "CommissionPerLot", "0"))
            loAccount.MaxPosition = CInt(XMLUtil.GetAttribute(loNode, "MaxPosition", "0"))
            loAccount.MaxClipSize = CInt(XMLUtil.GetAttribute(loNode, "MaxClipSize", "0"))
            loAccount.LossLimit = Val(XMLUtil.GetAttribute(loNode, "LossLimit", "0"))
            loAccount.DayLossLimit = Val(XMLUtil.GetAttribute(loNode, "DayLossLimit", "0"))
            loAccount.LossLimitPC = CInt(XMLUtil.GetAttribute(loNode, "LossLimitPC", "0"))
            loAccount.Enabled = CBool(XMLUtil.GetAttribute(loNode, "Enabled", "true"))
            loAccount.Notice = XMLUtil.GetAttribute(loNode, "Notice", "")
            Accounts.Add(loAccount.AccountID, loAccount)
        Next

        For Each loNode As XmlNode In loRoot.SelectNodes("Firm")
            Dim loFirm As New WorldFirm
            loFirm.Name = XMLUtil.GetAttribute(loNode, "Name", "")
            loFirm.Brand = XMLUtil.GetAttribute(loNode, "Brand", loFirm.Name)
            loFirm.URL = XMLUtil.GetAttribute(loNode, "URL", "")
            loFirm.PwdComplexity = CBool(XMLUtil.GetAttribute(loNode, "PwdComplexity", "false"))
            loFirm.PwdExpireDays = CInt(XMLUtil.GetAttribute(loNode, "PwdExpireDays", "0"))
            loFirm.PwdHistoryDays = CInt(XMLUtil.GetAttribute(loNode, "PwdHistoryDays", "0"))
            loFirm.Notice = XMLUtil.GetAttribute(loNode, "Notice", "")
            For Each loUserNode As XmlNode In loNode.SelectNodes("User")
                Dim loUser As New WorldUser
                loUser.Firm = loFirm
                loUser.UserID = XMLUtil.GetAttribute(loUserNode, "ID", "")
                loUser.Name = XMLUtil.GetAttribute(loUserNode, "Name", "")
                loUser.Password = XMLUtil.GetAttribute(loUserNode, "Password", "")
                loUser.Roles = XMLUtil.GetAttribute(loUserNode, "Roles", "")
                loUser.Locked = CBool(XMLUtil.GetAttribute(loUserNode, "Locked", "false"))
                loUser.PasswordChanged = XmlConvert.ToDateTime(XMLUtil.GetAttribute(loUserNode, "PasswordChanged", "0001-01-01"), XmlDateTimeSerializationMode.Unspecified)
                loUser.MarketData = CType([Enum].Parse(GetType(MarketDataType), XMLUtil.GetAttribute(loUserNode, "MarketData", "Depth")), MarketDataType)
                loUser.Settings = loUserNode.InnerXml.Trim
                For Each lsAccount As String In XMLUtil.GetAttribute(loUserNode, "Accounts", "").Split(","c)
                    If lsAccount.Trim <> "" Then loUser.Accounts.Add(Accounts(lsAccount.Trim))
                Next
                loFirm.Users.Add(loUser)
            Next
            Firms.Add(loFirm)
        Next

        For Each loNode As XmlNode In loRoot.SelectNodes("Exchange")
            Dim loExchange As New WorldExchange
            loExchange.ExchangeID = XMLUtil.GetAttribute(loNode, "ID", "")
            loExchange.Description = XMLUtil.GetAttribute(loNode, "Description", loExchange.ExchangeID)
            loExchange.ContractType = CType([Enum].Parse(GetType(ContractType), XMLUtil.GetAttribute(loNode, "ContractType", "Future")), ContractType)
            For Each loContractNode As XmlNode In loNode.SelectNodes("Contract")
                Dim loContract As New WorldContract
                loContract.Exchange = loExchange
                loContract.ContractID = XMLUtil.GetAttribute(loContractNode, "ID", "")
                loContract.Description = XMLUtil.GetAttribute(loContractNode, "Description", loContract.ContractID)
                loContract.Currency = XMLUtil.GetAttribute(loContractNode, "Currency", "USD")
                loContract.DayChangeTime = Date.Parse("1900-01-01 " & XMLUtil.GetAttribute(loContractNode, "DayChangeTime", "17:00"))
                For Each loMarketNode As XmlNode In loContractNode.SelectNodes("Market")
                    Dim loMarket As New WorldMarket
                    loMarket.Contract = loContract
                    loMarket.MarketID = XMLUtil.GetAttribute(loMarketNode, "ID", "")
                    loMarket.Description = XMLUtil.GetAttribute(loMarketNode, "Description", loMarket.MarketID)
                    loMarket.ExpiryDate = CInt(XMLUtil.GetAttribute(loMarketNode, "Expiry", "0"))
                    loMarket.LastTradingDate = XmlConvert.ToDateTime(XMLUtil.GetAttribute(loMarketNode, "LastTradingDate", "2099-12-31"), XmlDateTimeSerializationMode.Unspecified)
                    loMarket.Numerator = CInt(XMLUtil.GetAttribute(loMarketNode, "Numerator", "1"))
                    loMarket.Denominator = CInt(XMLUtil.GetAttribute(loMarketNode, "Denominator", "1"))
                    loMarket.PriceCode = XMLUtil.GetAttribute(loMarketNode, "PriceCode", "")
                    loMarket.TickValue = Val(XMLUtil.GetAttribute(loMarketNode, "TickValue", "1"))
                    loMarket.MarginPerLot = Val(XMLUtil.GetAttribute(loMarketNode, "Margin", "0"))
                    loMarket.Mode = CType([Enum].Parse(GetType(MarketMode), XMLUtil.GetAttribute(loMarketNode, "Mode", "Open")), MarketMode)
                    loMarket.TradeDate = loMarket.TradeDateOf(Now)
                    For Each loLevel As XmlNode In loMarketNode.SelectNodes("Bid|Offer")
                        Dim loLine As New BookLine
                        loLine.Ticks = CInt(XMLUtil.GetAttribute(loLevel, "Ticks", "0"))
                        loLine.Volume = CInt(XMLUtil.GetAttribute(loLevel, "Volume", "0"))
                        If loLevel.Name = "Bid" Then loMarket.Bids.Add(loLine) Else loMarket.Offers.Add(loLine)
                    Next
                    ' Earlier trades, for chart data; their total volume runs per trade date.
                    Dim liTotal As Integer = 0
                    Dim ldTradeDate As Date = Date.MinValue
                    For Each loTradeNode As XmlNode In loMarketNode.SelectNodes("Trade")
                        Dim loTrade As New WorldTrade
                        loTrade.Time = XmlConvert.ToDateTime(XMLUtil.GetAttribute(loTradeNode, "Time", ""), XmlDateTimeSerializationMode.Unspecified)
                        loTrade.Ticks = CInt(XMLUtil.GetAttribute(loTradeNode, "Ticks", "0"))
                        loTrade.Volume = CInt(XMLUtil.GetAttribute(loTradeNode, "Volume", "0"))
                        loTrade.AtBidOrOffer = CType([Enum].Parse(GetType(BuySell), XMLUtil.GetAttribute(loTradeNode, "AtBidOrOffer", "Undefined")), BuySell)
                        If loMarket.TradeDateOf(loTrade.Time) <> ldTradeDate Then liTotal = 0
                        ldTradeDate = loMarket.TradeDateOf(loTrade.Time)
                        liTotal += loTrade.Volume
                        loTrade.TotalVolume = liTotal
                        loMarket.Trades.Add(loTrade)
                    Next
                    Dim loLast As XmlNode = loMarketNode.SelectSingleNode("Last")
                    If loLast IsNot Nothing Then
                        loMarket.LastTicks = CInt(XMLUtil.GetAttribute(loLast, "Ticks", "0"))
                        loMarket.LastVolume = CInt(XMLUtil.GetAttribute(loLast, "Volume", "0"))
                        loMarket.TotalVolume = CInt(XMLUtil.GetAttribute(loLast, "TotalVolume", "0"))
                    End If
                    loContract.Markets.Add(loMarket)
                    Markets.Add(loMarket.MarketID, loMarket)
                Next
                loExchange.Contracts.Add(loContract)
            Next
            Exchanges.Add(loExchange)
        Next

        ' Orders working from earlier days.
        For Each loNode As XmlNode In loRoot.SelectNodes("Order")
            Dim loOrder As New WorldOrder
            loOrder.UniqueID = UCase(XMLUtil.GetAttribute(loNode, "UniqueID", Guid.NewGuid.ToString))
            loOrder.ExchangeOrderID = XMLUtil.GetAttribute(loNode, "ExchangeOrderID", loOrder.UniqueID)
            loOrder.Account = Accounts(XMLUtil.GetAttribute(loNode, "Account", ""))
            loOrder.Market = Markets(XMLUtil.GetAttribute(loNode, "Market", ""))
            loOrder.BuySell = CType([Enum].Parse(GetType(BuySell), XMLUtil.GetAttribute(loNode, "BuySell", "Buy")), BuySell)
            loOrder.PriceType = PriceType.Limit
            loOrder.TimeType = TimeType.GoodTillCancelled
            loOrder.OpenClose = OpenClose.Undefined
            loOrder.Volume = CInt(XMLUtil.GetAttribute(loNode, "Volume", "1"))
            loOrder.LimitTicks = CInt(XMLUtil.GetAttribute(loNode, "LimitTicks", "0"))
            loOrder.Status = OrderStatus.Working
            loOrder.Change = OrderChange.SubmissionSuccess
            loOrder.Triggered = True
            loOrder.SubmitTime = Today.AddDays(-1)
            loOrder.Time = loOrder.SubmitTime
            loOrder.TradeDate = loOrder.SubmitTime.Date
            loOrder.Sequence = 1
            loOrder.History.Add(OrderHistoryItem(loOrder))
            loOrder.Account.Orders.Add(loOrder)
            Orders.Add(loOrder.UniqueID, loOrder)
        Next

        ' Positions held from earlier days: open lots at their average price.
        For Each loNode As XmlNode In loRoot.SelectNodes("Position")
            Dim loPosition As WorldPosition = Accounts(XMLUtil.GetAttribute(loNode, "Account", "")).GetPosition(Markets(XMLUtil.GetAttribute(loNode, "Market", "")))
            Dim liNet As Integer = CInt(XMLUtil.GetAttribute(loNode, "Net", "0"))
            loPosition.AddFill(Math.Sign(liNet), Math.Abs(liNet), CInt(XMLUtil.GetAttribute(loNode, "AverageTicks", "0")))
        Next
    End Sub

#End Region

#Region " Lookups "
    ''' <summary>
    ''' The server's clock, ClockOffsetSeconds ahead of this machine's; it stamps the heartbeats.
    ''' </summary>
    Public Function Clock() As Date
        Return Now.AddSeconds(ClockOffsetSeconds)
    End Function

    Public Function GetFirm(ByVal psName As String) As WorldFirm
        For Each loFirm As WorldFirm In Firms
            If String.Equals(loFirm.Name, psName, StringComparison.OrdinalIgnoreCase) Then Return loFirm
        Next
        Return Nothing
    End Function

    Public Function GetExchange(ByVal psExchangeID As String) As WorldExchange
        For Each loExchange As WorldExchange In Exchanges
            If loExchange.ExchangeID = psExchangeID Then Return loExchange
        Next
        Return Nothing
    End Function

    Public Function GetMarket(ByVal psMarketID As String) As WorldMarket
        Dim loMarket As WorldMarket = Nothing
        If psMarketID IsNot Nothing Then Markets.TryGetValue(psMarketID, loMarket)
        Return loMarket
    End Function
#End Region

End Class

Public Class WorldFirm
    Public Name As String
    Public Brand As String
    Public URL As String
    Public PwdComplexity As Boolean
    Public PwdExpireDays As Integer
    Public PwdHistoryDays As Integer
    ' A notice to the firm's users, sent at each login; "" for none.
    Public Notice As String
    Public ReadOnly Users As New List(Of WorldUser)

    Public Function GetUser(ByVal psName As String) As WorldUser
        For Each loUser As WorldUser In Users
            If String.Equals(loUser.Name, psName, StringComparison.OrdinalIgnoreCase) Then Return loUser
        Next
        Return Nothing
    End Function
End Class

Public Class WorldUser
    Public Firm As WorldFirm
    Public UserID As String
    Public Name As String
    Public Password As String
    Public Roles As String
    Public Locked As Boolean
    Public MarketData As MarketDataType
    ''' <summary>
    ''' The user's saved settings XML, sent back at each login.
    ''' </summary>
    Public Settings As String = ""
    Public PasswordChanged As Date = Date.MinValue
    Public ReadOnly UsedPasswords As New List(Of String)
    Public ReadOnly Accounts As New List(Of WorldAccount)

    ''' <summary>
    ''' Roles go on the wire wrapped in pipes, "|Trading|Monitor|".
    ''' </summary>
    Public ReadOnly Property RolesText() As String
        Get
            If Roles = "" Then Return ""
            Return "|" & Roles.Trim("|"c) & "|"
        End Get
    End Property

    Public Function CanUse(ByVal psAccountID As String) As Boolean
        For Each loAccount As WorldAccount In Accounts
            If String.Equals(loAccount.AccountID, psAccountID, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
End Class

Public Class WorldAccount
    Public AccountID As String
    Public Number As String
    Public Name As String
    Public Balance As Double
    Public CommissionPerLot As Double
    Public MaxPosition As Integer
    Public MaxClipSize As Integer
    Public LossLimit As Double
    Public DayLossLimit As Double
    Public LossLimitPC As Integer
    Public Enabled As Boolean = True
    ' A notice to the account's holders, sent at each subscribe; "" for none.
    Public Notice As String
    Public FeesAndCommissions As Double
    Public ReadOnly Positions As New List(Of WorldPosition)
    Public ReadOnly Orders As New List(Of WorldOrder)

    Public Function GetPosition(ByVal poMarket As WorldMarket) As WorldPosition
        For Each loPosition As WorldPosition In Positions
            If loPosition.Market Is poMarket Then Return loPosition
        Next
        Dim loNew As New WorldPosition(Me, poMarket)
        Positions.Add(loNew)
        Return loNew
    End Function

    Public ReadOnly Property RPL() As Double
        Get
            Dim ldblRPL As Double = 0
            For Each loPosition As WorldPosition In Positions
                ldblRPL += loPosition.RPL
            Next
            Return ldblRPL
        End Get
    End Property

    ''' <summary>
    ''' Margin is the market's margin per lot on each open lot.
    ''' </summary>
    Public ReadOnly Property Margin() As Double
        Get
            Dim ldblMargin As Double = 0
            For Each loPosition As WorldPosition In Positions
                ldblMargin += loPosition.Margin
            Next
            Return ldblMargin
        End Get
    End Property
End Class

Public Class WorldExchange
    Public ExchangeID As String
    Public Description As String
    Public ContractType As ContractType
    Public ReadOnly Contracts As New List(Of WorldContract)
End Class

Public Class WorldContract
    Public Exchange As WorldExchange
    Public ContractID As String
    Public Description As String
    Public Currency As String
    Public DayChangeTime As Date
    Public ReadOnly Markets As New List(Of WorldMarket)
End Class

''' <summary>
''' One price level of the book that no client order stands behind: liquidity from the data file.
''' </summary>
Public Class BookLine
    Public Ticks As Integer
    Public Volume As Integer
End Class

Public Class WorldMarket
    Public Contract As WorldContract
    Public MarketID As String
    Public Description As String
    Public ExpiryDate As Integer
    Public LastTradingDate As Date
    Public Numerator As Integer
    Public Denominator As Integer
    Public PriceCode As String
    Public TickValue As Double
    Public MarginPerLot As Double
    Public Mode As MarketMode
    ' The trade date the market is in; Server.RollTradeDate moves it on.
    Public TradeDate As Date
    ' Book levels from the data file, best first, and the client orders resting on the book.
    Public ReadOnly Bids As New List(Of BookLine)
    Public ReadOnly Offers As New List(Of BookLine)
    Public ReadOnly Resting As New List(Of WorldOrder)
    Public LastTicks As Integer
    Public LastVolume As Integer
    Public TotalVolume As Integer
    Public LastAtBidOrOffer As BuySell = BuySell.Undefined
    Public ReadOnly Trades As New List(Of WorldTrade)

    ''' <summary>
    ''' A trade at or after the contract's day change time belongs to the next day.
    ''' </summary>
    Public Function TradeDateOf(ByVal pdTime As Date) As Date
        If pdTime.TimeOfDay >= Contract.DayChangeTime.TimeOfDay Then Return pdTime.Date.AddDays(1)
        Return pdTime.Date
    End Function

    Public ReadOnly Property Expired() As Boolean
        Get
            Return LastTradingDate < Today
        End Get
    End Property

    ''' <summary>
    ''' The book of one side by price, best first: the data file's levels plus resting client orders.
    ''' </summary>
    Public Function GetDepth(ByVal penSide As BuySell) As SortedDictionary(Of Integer, Integer)
        Dim loDepth As SortedDictionary(Of Integer, Integer)
        If penSide = BuySell.Buy Then
            loDepth = New SortedDictionary(Of Integer, Integer)(Comparer(Of Integer).Create(Function(a, b) b.CompareTo(a)))
        Else
            loDepth = New SortedDictionary(Of Integer, Integer)
        End If
        For Each loLine As BookLine In If(penSide = BuySell.Buy, Bids, Offers)
            If loLine.Volume > 0 Then AddDepth(loDepth, loLine.Ticks, loLine.Volume)
        Next
        For Each loOrder As WorldOrder In Resting
            If loOrder.BuySell = penSide AndAlso loOrder.IsResting Then AddDepth(loDepth, loOrder.LimitTicks, loOrder.WorkingVolume)
        Next
        Return loDepth
    End Function

    Private Shared Sub AddDepth(ByVal poDepth As SortedDictionary(Of Integer, Integer), ByVal piTicks As Integer, ByVal piVolume As Integer)
        Dim liVolume As Integer = 0
        poDepth.TryGetValue(piTicks, liVolume)
        poDepth(piTicks) = liVolume + piVolume
    End Sub
End Class

''' <summary>
''' One trade in a market, kept for chart data.
''' </summary>
Public Class WorldTrade
    Public Time As Date
    Public Ticks As Integer
    Public Volume As Integer
    Public TotalVolume As Integer
    Public AtBidOrOffer As BuySell
End Class

''' <summary>
''' An account's holding in one market. Fills go into FIFO open lots, and closing volume books
''' realised P&amp;L at the market's tick value.
''' </summary>
Public Class WorldPosition
    Public ReadOnly Account As WorldAccount
    Public ReadOnly Market As WorldMarket
    Public Buys As Integer
    Public Sells As Integer
    Public TotalBuyFillTicks As Double
    Public TotalSellFillTicks As Double
    Public RPL As Double
    Public FeesAndCommissions As Double
    ' Open lots, oldest first: (side, volume, ticks).
    Private ReadOnly moLots As New List(Of Integer())

    Public Sub New(ByVal poAccount As WorldAccount, ByVal poMarket As WorldMarket)
        Account = poAccount
        Market = poMarket
    End Sub

    Public ReadOnly Property Net() As Integer
        Get
            Return Buys - Sells
        End Get
    End Property

    Public ReadOnly Property AverageOpenTicks() As Double
        Get
            Dim llVolume As Long = 0, ldblTicks As Double = 0
            For Each laLot As Integer() In moLots
                llVolume += laLot(1)
                ldblTicks += CDbl(laLot(1)) * laLot(2)
            Next
            If llVolume = 0 Then Return 0
            Return ldblTicks / llVolume
        End Get
    End Property

    Public ReadOnly Property Margin() As Double
        Get
            Return Math.Abs(Net) * Market.MarginPerLot
        End Get
    End Property

    ''' <summary>
    ''' Books a fill of piVolume at piTicks on side piSide (1 buy, -1 sell).
    ''' </summary>
    Public Sub AddFill(ByVal piSide As Integer, ByVal piVolume As Integer, ByVal piTicks As Integer)
        If piSide > 0 Then
            Buys += piVolume
            TotalBuyFillTicks += CDbl(piVolume) * piTicks
        Else
            Sells += piVolume
            TotalSellFillTicks += CDbl(piVolume) * piTicks
        End If

        Dim liLeft As Integer = piVolume
        Do While liLeft > 0 AndAlso moLots.Count > 0 AndAlso moLots(0)(0) <> piSide
            Dim laLot As Integer() = moLots(0)
            Dim liClose As Integer = Math.Min(liLeft, laLot(1))
            ' A sell closing a long gains (sell - buy); a buy closing a short gains (sell - buy) too.
            Dim liGain As Integer = If(piSide < 0, piTicks - laLot(2), laLot(2) - piTicks)
            RPL += CDbl(liGain) * liClose / Market.Numerator * Market.TickValue
            laLot(1) -= liClose
            liLeft -= liClose
            If laLot(1) = 0 Then moLots.RemoveAt(0)
        Loop
        If liLeft > 0 Then moLots.Add(New Integer() {piSide, liLeft, piTicks})
    End Sub
End Class

''' <summary>
''' A client order as the server holds it.
''' </summary>
Public Class WorldOrder
    Public UniqueID As String
    Public ExchangeOrderID As String
    Public Account As WorldAccount
    Public Market As WorldMarket
    Public UserID As String = ""
    Public UserName As String = ""
    Public BuySell As BuySell
    Public PriceType As PriceType
    Public TimeType As TimeType
    Public OpenClose As OpenClose
    Public Volume As Integer
    Public LimitTicks As Integer
    Public StopTicks As Integer
    Public MaxShow As Integer
    Public TrailTicks As Integer
    Public ActivationType As ActivationType
    Public ActivationValue As String = ""
    Public OrderLink As OrderLink
    Public OrdersLinked As String = ""
    Public Tag As String = ""
    Public FillVolume As Integer
    Public Status As OrderStatus
    Public Change As OrderChange
    Public StatusDetail As String = ""
    Public SubmitTime As Date
    Public Time As Date
    Public TradeDate As Date
    Public Sequence As Integer
    ' A stop order waits off the book until a trade reaches its stop price.
    Public Triggered As Boolean
    ' Fills: (volume, ticks, residual volume, time ticks, trade number).
    Public ReadOnly Trades As New List(Of Long())
    Public ReadOnly History As New List(Of Message)

    Public ReadOnly Property WorkingVolume() As Integer
        Get
            If Status <> OrderStatus.Working Then Return 0
            Return Volume - FillVolume
        End Get
    End Property

    Public ReadOnly Property IsResting() As Boolean
        Get
            Return Status = OrderStatus.Working AndAlso Triggered AndAlso PriceType <> PriceType.Market AndAlso PriceType <> PriceType.StopMarket AndAlso WorkingVolume > 0
        End Get
    End Property
End Class
