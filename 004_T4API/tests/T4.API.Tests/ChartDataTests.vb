Imports System.IO
Imports System.Threading
Imports T4
Imports T4.API
Imports T4.Messages

''' <summary>
''' Chart data comes over a second connection to the chart data server of the server list, which
''' the chart manager opens and logs in on the first request.
''' </summary>
Public Class ChartDataTests

    Private Shared ReadOnly mdtDay As Date = Date.Today.AddDays(-1)

    ''' <summary>
    ''' Logs in and makes contract C of exchange X and its market M1 known.
    ''' </summary>
    Private Shared Sub Start(ByVal poServer As LoopbackServer, ByRef poHost As Host)
        poHost = poServer.Login()
        Dim loContracts As ContractList = poHost.MarketData.Exchanges("X").Contracts
        Dim loDetails As New MsgContractDetailsMulti With {.ExchangeID = "X"}
        loDetails.Add(New MsgContractDetails2 With {.ExchangeID = "X", .ContractID = "C", .Description = "Contract C", .ContractType = ContractType.Future})
        poServer.Read(Of MsgContractRequest)()
        poServer.Send(loDetails, New MsgMarketDetails With {.MarketID = "M1", .ExchangeID = "X", .ContractID = "C", .Numerator = 25, .Denominator = 100, .TickValue = 12.5})
        For liWait As Integer = 1 To 100
            If poHost.MarketData.Markets("M1") IsNot Nothing AndAlso loContracts.Contains("C") Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Takes the chart connection that the first chart request opens and answers its login.
    ''' </summary>
    Private Shared Function LoginChart(ByVal poServer As LoopbackServer) As FramedClient
        Dim loChart As FramedClient = poServer.Accept()
        Assert.Equal("trader", loChart.Read(Of MsgLogin)().Username)
        loChart.Send(New MsgLoginResponse2 With {.UserID = "U1", .Result = LoginResult.Success, .UserName = "trader"})
        Return loChart
    End Function

    ''' <summary>
    ''' The answer to a batch request: M1's trades of the day written by the chart data writer in
    ''' the requested data type, or Failed when the request is not for M1.
    ''' </summary>
    Private Shared Function Answer(ByVal poRequest As MsgChartDataBatchRequest) As MsgChartDataBatch
        Dim loBatch As New MsgChartDataBatch With {.RequestID = poRequest.RequestID, .MarketID = poRequest.MarketID, .DataType = poRequest.DataType, .BatchData = New List(Of MsgChartDataBatch.MarketData)}
        If poRequest.MarketID <> "M1" Then
            loBatch.Status = ChartRequestStatus.Failed
            Return loBatch
        End If
        Dim loStream As New MemoryStream
        Dim loWriter As ChartDataWriter = ChartDataWriter.CreateChartDataWriter(loStream, mdtDay, "M1", ChartDataFormat.T4Bin, poRequest.DataType)
        loWriter.SaveTrade("M1", mdtDay.AddHours(10).Ticks, 5, 1000, 5, 25, 100, "0", 12.5, False, BuySell.Buy)
        loWriter.SaveTrade("M1", mdtDay.AddHours(10).AddSeconds(30).Ticks, 3, 1050, 8, 25, 100, "0", 12.5, False, BuySell.Sell)
        loWriter.SaveTrade("M1", mdtDay.AddHours(10).AddMinutes(1).Ticks, 2, 1025, 10, 25, 100, "0", 12.5, False, BuySell.Buy)
        loWriter.Dispose()
        loBatch.BatchData.Add(New MsgChartDataBatch.MarketData With {.MarketID = "M1", .TradeDate = mdtDay, .DataFormat = ChartDataFormat.T4Bin, .TTV = 10, .Data = "", .BinData = loStream.ToArray})
        loBatch.Status = ChartRequestStatus.Success
        Return loBatch
    End Function

    Private Shared Function Request(ByVal poChart As Func(Of FramedClient), ByVal poBegin As Func(Of IChartDataRequest.ChartDataCompleteEventHandler, IChartDataRequest)) As IChartDataRequest
        Dim loDone As New ManualResetEvent(False)
        Dim loRequest As IChartDataRequest = poBegin(Sub(poRequest) loDone.Set())
        Dim loChart As FramedClient = poChart()
        loChart.Send(Answer(loChart.Read(Of MsgChartDataBatchRequest)()))
        Assert.True(loDone.WaitOne(10000), "The chart data request did not complete")
        Return loRequest
    End Function

    <Fact>
    Public Sub MarketTicksAndBarsComeFromTheChartServer()
        Using loServer As New LoopbackServer
            Dim loHost As Host = Nothing
            Start(loServer, loHost)
            Try
                Dim loMarket As Market = loHost.MarketData.Markets("M1")
                Dim loChart As FramedClient = Nothing
                Dim loGetChart As Func(Of FramedClient) = Function()
                                                              If loChart Is Nothing Then loChart = LoginChart(loServer)
                                                              Return loChart
                                                          End Function

                Dim loTicks As IChartDataRequest = Request(loGetChart, Function(cb) loMarket.BeginRequestChartData(mdtDay, mdtDay, ChartDataType.Tick, cb))
                Assert.Equal(ChartDataRequestStatus.Complete, loTicks.Status)
                Dim loPrices As New List(Of Double)
                Do While loTicks.Data.Read
                    If loTicks.Data.Change = ChartDataChange.Trade Then loPrices.Add(loTicks.Data.TradePrice)
                Loop
                Assert.Equal(New Double() {10.0, 10.5, 10.25}, loPrices.ToArray)

                Dim loBars As IChartDataRequest = Request(loGetChart, Function(cb) loMarket.BeginRequestChartData(mdtDay, mdtDay, ChartDataType.Minute, cb))
                Dim loVolumes As New List(Of Integer)
                Do While loBars.Data.Read
                    If loBars.Data.Change = ChartDataChange.TradeBar Then loVolumes.Add(loBars.Data.BarVolume)
                Loop
                Assert.Equal(New Integer() {8, 2}, loVolumes.ToArray)

                ' A market the server has no data for completes as Failed.
                Dim loContract As Contract = loMarket.Contract
                Dim loNone As IChartDataRequest = Request(loGetChart, Function(cb) loContract.BeginRequestChartData(mdtDay, mdtDay, ChartDataType.Tick, cb))
                Assert.Equal(ChartDataRequestStatus.Failed, loNone.Status)
                Assert.Contains("Failed", loNone.StatusMessage)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ContractVolumesGiveTheActiveMarket()
        Using loServer As New LoopbackServer
            Dim loHost As Host = Nothing
            Start(loServer, loHost)
            Try
                Dim loContract As Contract = loHost.MarketData.Markets("M1").Contract
                Dim loDone As New CountdownEvent(2)
                Dim loVolumes As ChartDataMarketVolumeRequest = loContract.BeginRequestMarketTradeVolumeData(mdtDay, Sub(r) loDone.Signal())
                Dim loActive As ActiveMarketRequest = loContract.BeginRequestActiveMarket(mdtDay, Sub(r) loDone.Signal())

                Dim loChart As FramedClient = LoginChart(loServer)
                For liRequest As Integer = 1 To 2
                    Dim loRequest As MsgChartContractDataRequest = loChart.Read(Of MsgChartContractDataRequest)()
                    Dim loData As New MsgChartContractData With {.RequestID = loRequest.RequestID, .ExchangeID = "X", .ContractID = "C", .TradeDate = mdtDay, .Status = ChartRequestStatus.Success, .Markets = New ArrayList}
                    loData.Markets.Add(New MsgChartContractData.MarketData("M1", 30))
                    loData.Markets.Add(New MsgChartContractData.MarketData("M2", 50))
                    loChart.Send(loData)
                Next
                Assert.True(loDone.Wait(10000), "The volume requests did not complete")

                Assert.Equal(ChartDataRequestStatus.Complete, loVolumes.Status)
                Assert.Equal(80, loVolumes.Data.Sum(Function(m) m.TTV))
                Assert.Equal("M2", loActive.MarketID)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

End Class
