Option Strict On

Imports System.Threading
Imports T4.Messages

''' <summary>
''' Chart data of a contract or one market over a range of trade dates, optionally within session
''' times. ProcessRequest (run on a pool thread) sends the batch request through the chart manager,
''' waits for the matching response and raises ChartDataComplete, which the callback given to the
''' constructor handles.
''' </summary>
Public Class ChartDataBatchRequest
    Implements IChartDataRequest

    ''' <summary>
    ''' Raised once at the end of each ProcessRequest call, on the thread that ran it, whatever the
    ''' outcome; listeners read Status to tell success from failure.
    ''' </summary>
    Public Event ChartDataComplete(ByVal poRequest As IChartDataRequest) Implements IChartDataRequest.ChartDataComplete

    ''' <summary>
    ''' 120000 ms is 120 seconds. ChartDataMarketVolumeRequest also uses this wait limit, and the
    ''' timeout messages divide it by 1000.
    ''' </summary>
    Friend Const gciTimeoutMs As Integer = 120000

    Private ReadOnly moData As MarketData
    Private ReadOnly msExchangeID As String
    Private ReadOnly msContractID As String
    Private ReadOnly msMarketID As String
    Private ReadOnly menDataType As ChartDataType
    Private ReadOnly moTradeDates As DateRange
    Private ReadOnly mdtStartTime As Date
    Private ReadOnly mdtEndTime As Date

    ''' <summary>
    ''' Assigned under the moDone lock, so OnResponse cannot compare a response ID before the sent
    ''' request's ID is known. It stays Nothing when the request could not be sent.
    ''' </summary>
    Private moServerRequest As ServerBatchRequest
    Private moResponse As MsgChartDataBatch
    ''' <summary>
    ''' Set by OnResponse once the matching response arrives. It also serves as the lock shared by
    ''' ProcessRequest and OnResponse.
    ''' </summary>
    Private ReadOnly moDone As New ManualResetEvent(False)
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.Pending
    Private msStatusMessage As String = ""
    Private moChartData As MarketChartData
    ''' <summary>
    ''' Stays Empty unless a successful response holds at least one item.
    ''' </summary>
    Private moTradeDatesProcessed As DateRange = DateRange.Empty
    Private miTradeDaysProcessed As Integer
    ''' <summary>
    ''' Elapsed milliseconds of the whole ProcessRequest call, including the wait for the response.
    ''' </summary>
    Private mdTotalProcessTime As Decimal

#Region " Constructors "

    Public Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        ' Nothing for the two Date parameters gives their default value, so these overloads send
        ' no session start or end time. Contract overloads pass "" as the market ID.
        Me.New(poContract.Host.MarketData, poContract.ExchangeID, poContract.ContractID, "", penDataType, pdtStartDate, pdtEndDate, Nothing, Nothing, poCallback)
    End Sub

    Public Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract.Host.MarketData, poContract.ExchangeID, poContract.ContractID, "", penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)
    End Sub

    Public Sub New(ByVal poMarket As Market, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        ' Market overloads send the market's own ID along with its exchange and contract.
        Me.New(poMarket.Host.MarketData, poMarket.ExchangeID, poMarket.ContractID, poMarket.MarketID, penDataType, pdtStartDate, pdtEndDate, Nothing, Nothing, poCallback)
    End Sub

    Public Sub New(ByVal poMarket As Market, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poMarket.Host.MarketData, poMarket.ExchangeID, poMarket.ContractID, poMarket.MarketID, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)
    End Sub

    Private Sub New(ByVal poData As MarketData, ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        moData = poData
        msExchangeID = psExchangeID
        msContractID = psContractID
        msMarketID = psMarketID
        menDataType = penDataType
        ' Time of day is dropped from both ends, so the range holds whole trade dates.
        moTradeDates = New DateRange(pdtStartDate.Date, pdtEndDate.Date)
        mdtStartTime = pdtStartTime
        mdtEndTime = pdtEndTime
        ' With no callback the request can still be observed by handling ChartDataComplete
        ' directly.
        If poCallback IsNot Nothing Then AddHandler ChartDataComplete, poCallback
    End Sub

#End Region

    Public Sub ProcessRequest(ByVal poState As Object)
        Dim loTimer As New PerformanceTimer(True)
        menStatus = ChartDataRequestStatus.Processinng
        ' The handler is attached before the request is sent, so a response that arrives quickly
        ' is not missed.
        AddHandler moData.ChartDataBatchResponse, AddressOf OnResponse
        Try
            ' OnResponse takes the same lock. A response arriving while the request is being sent
            ' waits until moServerRequest is set, instead of being dropped by the ID check.
            SyncLock moDone
                Dim lsRequestID As String = moData.RequestChartDataBatch(msExchangeID, msContractID, msMarketID, menDataType, moTradeDates.StartDate, moTradeDates.EndDate, mdtStartTime, mdtEndTime)
                ' An empty request ID means the request was not sent, so moServerRequest stays
                ' Nothing.
                If lsRequestID <> "" Then moServerRequest = New ServerBatchRequest(lsRequestID, moTradeDates)
            End SyncLock

            If moServerRequest Is Nothing Then
                SetFailed("The chart data request could not be sent.")
            ElseIf Not moDone.WaitOne(gciTimeoutMs) Then
                SetFailed("No chart data response within " & (gciTimeoutMs \ 1000) & " seconds.")
            ElseIf moResponse.Status <> ChartRequestStatus.Success Then
                SetFailed("The chart data request failed: " & moResponse.Status.ToString)
            Else
                ' Counts the distinct trade dates in the response. For example, items dated d3,
                ' d1, d3 give 2 days processed and the processed range d1 to d3.
                Dim loTradeDates As New List(Of Date)
                For Each loItem As MsgChartDataBatch.MarketData In moResponse.BatchData
                    If Not loTradeDates.Contains(loItem.TradeDate) Then loTradeDates.Add(loItem.TradeDate)
                Next
                miTradeDaysProcessed = loTradeDates.Count
                If loTradeDates.Count > 0 Then
                    loTradeDates.Sort()
                    moTradeDatesProcessed = New DateRange(loTradeDates(0), loTradeDates(loTradeDates.Count - 1))
                End If
                ' All batch items go into one MarketChartData of the requested type.
                moChartData = New MarketChartData(moResponse.BatchData, menDataType)
                menStatus = ChartDataRequestStatus.Complete
            End If
        Catch ex As Exception
            Trace.WriteLine("ChartDataBatchRequest::ProcessRequest Error: " & ex.ToString, "Error")
            SetFailed(ex.Message)
        Finally
            ' Runs on every path, so the request stops receiving responses from the shared
            ' MarketData after this call.
            RemoveHandler moData.ChartDataBatchResponse, AddressOf OnResponse
            mdTotalProcessTime = loTimer.StopMilliseconds
        End Try

        ' Raised outside the Try, after the handler is removed and the time recorded, so listeners
        ' see the final Status, Data and TotalProcessTime.
        RaiseEvent ChartDataComplete(Me)
    End Sub

    Private Sub OnResponse(ByVal poMsg As MsgChartDataBatch)
        SyncLock moDone
            ' Every batch response reaches every listening request; each request keeps only the
            ' response whose ID matches its own.
            If moServerRequest Is Nothing OrElse poMsg.RequestID <> moServerRequest.RequestID Then Return
            moResponse = poMsg
            moDone.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Status becomes Failed, and StatusMessage holds the reason callers can show.
    ''' </summary>
    Private Sub SetFailed(ByVal psMessage As String)
        msStatusMessage = psMessage
        menStatus = ChartDataRequestStatus.Failed
    End Sub

#Region " IChartDataRequest "

    Public ReadOnly Property Status() As ChartDataRequestStatus Implements IChartDataRequest.Status
        Get
            Return menStatus
        End Get
    End Property

    Public ReadOnly Property RequestedDataType() As ChartDataType Implements IChartDataRequest.RequestedDataType
        Get
            Return menDataType
        End Get
    End Property

    ''' <summary>
    ''' The ID the request was sent with; "" until it is sent.
    ''' </summary>
    Public ReadOnly Property RequestID() As String Implements IChartDataRequest.RequestID
        Get
            ' Also "" when the request could not be sent.
            If moServerRequest Is Nothing Then Return ""
            Return moServerRequest.RequestID
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String Implements IChartDataRequest.StatusMessage
        Get
            Return msStatusMessage
        End Get
    End Property

    Public ReadOnly Property TradeDatesRequested() As DateRange Implements IChartDataRequest.TradeDatesRequested
        Get
            Return moTradeDates
        End Get
    End Property

    ''' <summary>
    ''' Empty unless the request completed with data.
    ''' </summary>
    Public ReadOnly Property TradeDatesProcessed() As DateRange Implements IChartDataRequest.TradeDatesProcessed
        Get
            Return moTradeDatesProcessed
        End Get
    End Property

    Public ReadOnly Property RequestedStartTime() As Date Implements IChartDataRequest.RequestedStartTime
        Get
            Return mdtStartTime
        End Get
    End Property

    Public ReadOnly Property RequestedEndTime() As Date Implements IChartDataRequest.RequestedEndTime
        Get
            Return mdtEndTime
        End Get
    End Property

    ''' <summary>
    ''' Nothing unless Status is Complete.
    ''' </summary>
    Public ReadOnly Property Data() As MarketChartData Implements IChartDataRequest.Data
        Get
            Return moChartData
        End Get
    End Property

    Public ReadOnly Property TradeDaysProcessed() As Integer Implements IChartDataRequest.TradeDaysProcessed
        Get
            Return miTradeDaysProcessed
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime() As Decimal Implements IChartDataRequest.TotalProcessTime
        Get
            Return mdTotalProcessTime
        End Get
    End Property

    Public Function GetMarket(ByVal psMarketID As String) As Market Implements IChartDataRequest.GetMarket
        ' Looks the market up by ID in the MarketData the request was sent through.
        Return moData.Markets(psMarketID)
    End Function

#End Region

End Class

''' <summary>
''' The total traded volume of every market of a contract on one trade date. ProcessRequest (run on
''' a pool thread) sends the contract data request, waits for the matching response, hands the
''' result to the contract and calls the callback.
''' </summary>
Public Class ChartDataMarketVolumeRequest

    ''' <summary>
    ''' The callback runs once on the thread that ran ProcessRequest, after OnComplete.
    ''' </summary>
    Public Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As ChartDataMarketVolumeRequest)

    ''' <summary>
    ''' One market's total traded volume.
    ''' </summary>
    Public Class MarketTTV
        Public ReadOnly MarketID As String
        ''' <summary>
        ''' The market's total traded volume, as the server reported it.
        ''' </summary>
        Public ReadOnly TTV As Integer

        Friend Sub New(ByVal psMarketID As String, ByVal piTTV As Integer)
            MarketID = psMarketID
            TTV = piTTV
        End Sub
    End Class

    Private ReadOnly moContract As Contract
    Private ReadOnly mdTradeDate As Date
    Private ReadOnly moCallback As ChartDataCompleteEventHandler
    ''' <summary>
    ''' "" until the request is sent, and it stays "" if sending fails.
    ''' </summary>
    Private msRequestID As String = ""
    Private moResponse As MsgChartContractData
    Private ReadOnly moDone As New ManualResetEvent(False)
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.Pending
    Private msStatusMessage As String = ""
    ''' <summary>
    ''' Filled only when the response succeeds.
    ''' </summary>
    Private ReadOnly moMarkets As New List(Of MarketTTV)

    Public Sub New(ByVal poContract As Contract, ByVal pdTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
        moContract = poContract
        ' Time of day is dropped, so only the date is sent.
        mdTradeDate = pdTradeDate.Date
        moCallback = poCallback
    End Sub

    Public Sub ProcessRequest(ByVal poState As Object)
        Dim loData As MarketData = moContract.Host.MarketData
        menStatus = ChartDataRequestStatus.Processinng
        AddHandler loData.ContractDataResponse, AddressOf OnResponse
        Try
            ' OnResponse takes the same lock, so a response arriving during the send waits until
            ' msRequestID holds the new ID.
            SyncLock moDone
                msRequestID = loData.RequestMarketTradeVolumeData(moContract.ExchangeID, moContract.ContractID, mdTradeDate)
            End SyncLock

            If msRequestID = "" Then
                SetFailed("The chart data request could not be sent.")
            ElseIf Not moDone.WaitOne(ChartDataBatchRequest.gciTimeoutMs) Then
                SetFailed("No chart data response within " & (ChartDataBatchRequest.gciTimeoutMs \ 1000) & " seconds.")
            ElseIf moResponse.Status <> ChartRequestStatus.Success Then
                SetFailed("The chart data request failed: " & moResponse.Status.ToString)
            Else
                ' A successful response without markets still completes, with Data empty.
                If moResponse.Markets IsNot Nothing Then
                    For Each loItem As MsgChartContractData.MarketData In moResponse.Markets
                        moMarkets.Add(New MarketTTV(loItem.MarketID, loItem.TTV))
                    Next
                End If
                menStatus = ChartDataRequestStatus.Complete
            End If
        Catch ex As Exception
            Trace.WriteLine("ChartDataMarketVolumeRequest::ProcessRequest Error: " & ex.ToString, "Error")
            SetFailed(ex.Message)
        Finally
            RemoveHandler loData.ContractDataResponse, AddressOf OnResponse
        End Try

        ' Runs on every outcome, before the callback, so a subclass's result is ready when the
        ' callback reads it.
        OnComplete()
        If moCallback IsNot Nothing Then moCallback(Me)
    End Sub

    ''' <summary>
    ''' Hands the finished request to the contract, which raises its chart data events.
    ''' </summary>
    Protected Overridable Sub OnComplete()
        ' Subclasses override this to work on the result instead.
        moContract.ProcessMarketTradeVolumeData(Me)
    End Sub

    Private Sub OnResponse(ByVal poMsg As MsgChartContractData)
        SyncLock moDone
            ' Responses to other requests that reach this shared handler are ignored.
            If msRequestID = "" OrElse poMsg.RequestID <> msRequestID Then Return
            moResponse = poMsg
            moDone.Set()
        End SyncLock
    End Sub

    Private Sub SetFailed(ByVal psMessage As String)
        msStatusMessage = psMessage
        menStatus = ChartDataRequestStatus.Failed
    End Sub

    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    Public ReadOnly Property TradeDate() As Date
        Get
            Return mdTradeDate
        End Get
    End Property

    Public ReadOnly Property RequestID() As String
        Get
            Return msRequestID
        End Get
    End Property

    Public ReadOnly Property Status() As ChartDataRequestStatus
        Get
            Return menStatus
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String
        Get
            Return msStatusMessage
        End Get
    End Property

    ''' <summary>
    ''' The markets in the order the server sent them.
    ''' </summary>
    Public ReadOnly Property Data() As IEnumerable(Of MarketTTV)
        Get
            Return moMarkets
        End Get
    End Property

End Class

''' <summary>
''' The active market of a contract on one trade date: the market with the highest total traded
''' volume, taken from the same contract data request as ChartDataMarketVolumeRequest. MarketID is
''' "" when no market traded.
''' </summary>
Public Class ActiveMarketRequest
    Inherits ChartDataMarketVolumeRequest

    ''' <summary>
    ''' Stays "" when no market has a volume above zero.
    ''' </summary>
    Private msMarketID As String = ""

    Public Sub New(ByVal poContract As Contract, ByVal pdTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
        MyBase.New(poContract, pdTradeDate, poCallback)
    End Sub

    ''' <summary>
    ''' Replaces the base step, so the contract is not handed this request. Instead it keeps the
    ''' market with the largest volume. Starting from 0 with a strict comparison, only positive
    ''' volumes count, and a tie keeps the earlier market: volumes 0, 50, 50 pick the second market.
    ''' </summary>
    Protected Overrides Sub OnComplete()
        Dim liTTV As Integer = 0
        For Each loMarket As MarketTTV In Data
            If loMarket.TTV > liTTV Then
                liTTV = loMarket.TTV
                msMarketID = loMarket.MarketID
            End If
        Next
    End Sub

    Public ReadOnly Property MarketID() As String
        Get
            Return msMarketID
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            If msMarketID = "" Then Return Nothing
            ' Looked up by ID in the contract host's market data.
            Return Contract.Host.MarketData.Markets(msMarketID)
        End Get
    End Property

End Class
