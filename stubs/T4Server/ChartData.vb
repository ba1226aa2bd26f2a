' Stand-in for the remote T4 chart-data server: chart data written with the project's own 007
' ChartDataWriter from the trades the stand-in holds (the data file's and those since it started).

Partial Public Class Server

#Region " Chart data "
    ''' <summary>
    ''' Per market and trade date in the request, the trades (within the session times when given)
    ''' as CSV chart data of the requested type. A market or contract not known fails.
    ''' </summary>
    Friend Sub ChartDataBatch(ByVal poSession As Session, ByVal poRequest As MsgChartDataBatchRequest)
        Dim loReply As New MsgChartDataBatch
        loReply.RequestID = poRequest.RequestID
        loReply.ExchangeID = poRequest.ExchangeID
        loReply.ContractID = poRequest.ContractID
        loReply.MarketID = poRequest.MarketID
        loReply.TradeDateStart = poRequest.TradeDateStart
        loReply.TradeDateEnd = poRequest.TradeDateEnd
        loReply.SessionStartTime = poRequest.SessionStartTime
        loReply.SessionEndTime = poRequest.SessionEndTime
        loReply.DataType = poRequest.DataType
        loReply.RequestingApplication = poRequest.RequestingApplication

        Dim loMarkets As List(Of WorldMarket) = ChartMarkets(poRequest.ExchangeID, poRequest.ContractID, poRequest.MarketID)
        If loMarkets.Count = 0 Then
            loReply.Status = ChartRequestStatus.Failed
            poSession.Send(loReply)
            Exit Sub
        End If

        For Each loMarket As WorldMarket In loMarkets
            Dim ldDate As Date = poRequest.TradeDateStart.Date
            Do While ldDate <= poRequest.TradeDateEnd.Date
                Dim loTrades As New List(Of WorldTrade)
                For Each loTrade As WorldTrade In loMarket.Trades
                    If loMarket.TradeDateOf(loTrade.Time) <> ldDate Then Continue For
                    If poRequest.SessionStartTime.Ticks > 0 AndAlso loTrade.Time.TimeOfDay < poRequest.SessionStartTime.TimeOfDay Then Continue For
                    If poRequest.SessionEndTime.Ticks > 0 AndAlso loTrade.Time.TimeOfDay > poRequest.SessionEndTime.TimeOfDay Then Continue For
                    loTrades.Add(loTrade)
                Next
                If loTrades.Count > 0 Then loReply.BatchData.Add(ChartData(loMarket, ldDate, poRequest.DataType, loTrades))
                If loTrades.Count > 0 AndAlso loTrades(loTrades.Count - 1).Time > loReply.LastTradeTime Then loReply.LastTradeTime = loTrades(loTrades.Count - 1).Time
                ldDate = ldDate.AddDays(1)
            Loop
        Next
        loReply.Status = ChartRequestStatus.Success
        poSession.Send(loReply)
    End Sub

    Private Shared Function ChartData(ByVal poMarket As WorldMarket, ByVal pdTradeDate As Date, ByVal penType As ChartDataType, ByVal poTrades As List(Of WorldTrade)) As MsgChartDataBatch.MarketData
        Dim loStream As New IO.MemoryStream
        Dim loWriter As ChartDataWriter = ChartDataWriter.CreateChartDataWriter(loStream, pdTradeDate, poMarket.MarketID, ChartDataFormat.CSV, penType)
        For Each loTrade As WorldTrade In poTrades
            loWriter.SaveTrade(poMarket.MarketID, loTrade.Time.Ticks, loTrade.Volume, loTrade.Ticks, loTrade.TotalVolume, poMarket.Numerator, poMarket.Denominator, poMarket.PriceCode, poMarket.TickValue, False, loTrade.AtBidOrOffer)
        Next
        loWriter.Dispose()

        Dim loData As New MsgChartDataBatch.MarketData
        loData.MarketID = poMarket.MarketID
        loData.TradeDate = pdTradeDate
        loData.DataFormat = ChartDataFormat.CSV
        loData.TTV = poTrades(poTrades.Count - 1).TotalVolume
        loData.Data = Encoding.ASCII.GetString(loStream.ToArray)
        Return loData
    End Function

    ''' <summary>
    ''' Each market of the contract with its volume traded on the requested trade date.
    ''' </summary>
    Friend Sub ChartContractData(ByVal poSession As Session, ByVal poRequest As MsgChartContractDataRequest)
        Dim loReply As New MsgChartContractData
        loReply.RequestID = poRequest.RequestID
        loReply.ExchangeID = poRequest.ExchangeID
        loReply.ContractID = poRequest.ContractID
        loReply.TradeDate = poRequest.TradeDate
        Dim loMarkets As List(Of WorldMarket) = ChartMarkets(poRequest.ExchangeID, poRequest.ContractID, "")
        For Each loMarket As WorldMarket In loMarkets
            Dim liTTV As Integer = 0
            For Each loTrade As WorldTrade In loMarket.Trades
                If loMarket.TradeDateOf(loTrade.Time) = poRequest.TradeDate.Date Then liTTV = loTrade.TotalVolume
            Next
            If liTTV > 0 Then loReply.Markets.Add(New MsgChartContractData.MarketData(loMarket.MarketID, liTTV))
        Next
        loReply.Status = If(loMarkets.Count = 0, ChartRequestStatus.Failed, ChartRequestStatus.Success)
        poSession.Send(loReply)
    End Sub

    Private Function ChartMarkets(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String) As List(Of WorldMarket)
        Dim loMarkets As New List(Of WorldMarket)
        If psMarketID <> "" Then
            Dim loMarket As WorldMarket = World.GetMarket(psMarketID)
            If loMarket IsNot Nothing Then loMarkets.Add(loMarket)
        Else
            Dim loExchange As WorldExchange = World.GetExchange(psExchangeID)
            If loExchange IsNot Nothing Then
                For Each loContract As WorldContract In loExchange.Contracts
                    If loContract.ContractID = psContractID Then loMarkets.AddRange(loContract.Markets)
                Next
            End If
        End If
        Return loMarkets
    End Function
#End Region

End Class
