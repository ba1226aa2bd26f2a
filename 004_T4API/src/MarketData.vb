' MarketData sits between the host connection and the market, exchange and filter lists. Message
' dispatches each incoming market message by type, mostly to the main market list and the exchange
' list. It re-raises the market list's events to its own subscribers through wrappers that trace
' and swallow handler exceptions. AddFilter stores filter lists by ID so that ProcessDetailsMulti
' can hand multi-market detail results back to the filter that asked for them. Chart and
' trade-volume requests go out through a chart manager, and the replies come back as friend events
' matched by request ID.
Option Strict On
Option Explicit On

Imports T4.Definitions
Imports T4.Messages
Imports T4.Connection
Imports T4.Utilities

Public Class MarketData
    Implements IDisposable

#Region "Events"

    Public Event MarketDetails(ByVal poMarket As Market)

    ''' <summary>
    ''' Every Raise wrapper follows this pattern. RaiseEvent calls handlers synchronously, so an
    ''' exception in a subscriber's handler would reach the message dispatch that triggered it.
    ''' Catching and tracing it here keeps dispatch going. Handlers after the failing one for that
    ''' same event are still skipped.
    ''' </summary>
    Private Sub RaiseMarketDetails(ByVal poMarket As Market)
        Try
            RaiseEvent MarketDetails(poMarket)
        Catch loEx As Exception
            System.Diagnostics.Trace.WriteLine("MarketData::RaiseMarketDetails Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    Public Event MarketDepthUpdate(ByVal poMarket As Market)

    Private Sub RaiseMarketDepthUpdate(ByVal poMarket As Market)
        Try
            RaiseEvent MarketDepthUpdate(poMarket)
        Catch loEx As Exception
            System.Diagnostics.Trace.WriteLine("MarketData::RaiseMarketDepthUpdate Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    Public Event MarketSettlement(ByVal poMarket As Market)

    Private Sub RaiseMarketSettlement(ByVal poMarket As Market)
        Try
            RaiseEvent MarketSettlement(poMarket)
        Catch loEx As Exception
            System.Diagnostics.Trace.WriteLine("MarketData::RaiseMarketSettlement Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    Public Event MarketHighLow(ByVal poMarket As Market)

    Private Sub RaiseMarketHighLow(ByVal poMarket As Market)
        Try
            RaiseEvent MarketHighLow(poMarket)
        Catch loEx As Exception
            System.Diagnostics.Trace.WriteLine("MarketData::RaiseMarketHighLow Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other market events, this one does not come from the market list. ProcessRFQ
    ''' raises it directly after looking up the market.
    ''' </summary>
    Public Event MarketRFQ(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String)

    Private Sub RaiseMarketRFQ(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String)
        Try
            RaiseEvent MarketRFQ(poMarket, penBuySell, piVolume, psID)
        Catch loEx As Exception
            System.Diagnostics.Trace.WriteLine("MarketData::RaiseMarketRFQ Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    Public Event MarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)

    Private Sub RaiseMarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)
        Try
            RaiseEvent MarketTradeVolume(poMarket, poChanges)
        Catch loEx As Exception
            System.Diagnostics.Trace.WriteLine("MarketData::RaiseMarketTradeVolume Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    Public Event MarketTradeHistory(ByVal poMarket As Market)

    Private Sub RaiseMarketTradeHistory(ByVal poMarket As Market)
        Try
            RaiseEvent MarketTradeHistory(poMarket)
        Catch loEx As Exception
            System.Diagnostics.Trace.WriteLine("MarketData::RaiseMarketTradeHistory Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' These two events are raised only from moChartManager_ProcessChartData. Callers match them to
    ''' their request by the RequestID returned from RequestChartDataBatch or
    ''' RequestMarketTradeVolumeData.
    ''' </summary>
    Friend Event ChartDataBatchResponse(ByVal poMsg As MsgChartDataBatch)
    Friend Event ContractDataResponse(ByVal poMsg As MsgChartContractData)

#End Region

    Private moHost As Host
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this main list. Filter lists created
    ''' later are not declared this way, so their events are not forwarded here.
    ''' </summary>
    Private WithEvents moMarkets As MarketList
    ''' <summary>
    ''' This field initialiser runs before the constructor body, so the exchange list is built while
    ''' moHost is still Nothing.
    ''' </summary>
    Private moExchanges As New ExchangeList(Me)
    ''' <summary>
    ''' Maps a filter ID string to its MarketList. Hashtable returns Nothing for an unknown key, and
    ''' ProcessDetailsMulti relies on that instead of checking ContainsKey.
    ''' </summary>
    Private moFilters As New Hashtable

    Private WithEvents moChartManager As ChartManager

#Region " Initialisation "

    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
        ' The main list receives all routed market messages. Filter lists are separate MarketList
        ' instances built by CreateMarketFilter and CreateExpiredMarketFilter.
        moMarkets = New MarketList(Me, True)

        moChartManager = New ChartManager(moHost)
    End Sub

    ''' <summary>
    ''' Only the chart manager is released here. Clearing the field makes a second Dispose call do
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If moChartManager IsNot Nothing Then
            moChartManager.Disconnect()
            moChartManager = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Markets are loaded only in ExecuteAndQuote and QuoteOnly modes. ExecuteOnly leaves the
    ''' market list uninitialised.
    ''' </summary>
    Friend Sub InitialiseConnectionData(ByVal penMode As DriverMode)

        ' There is no Case Else, so any mode other than the three listed also leaves the market
        ' list uninitialised.
        Select Case penMode
            Case DriverMode.ExecuteAndQuote
                moMarkets.InitialiseConnectionData()

            Case DriverMode.ExecuteOnly
                '' Don't need markets in this mode

            Case DriverMode.QuoteOnly
                moMarkets.InitialiseConnectionData()

        End Select

    End Sub

    ''' <summary>
    ''' This runs for every mode, including ExecuteOnly, where the market list was never
    ''' initialised.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()

        moMarkets.DeInitialiseConnectionData()

    End Sub

#End Region

#Region " Public Methods & Properties "

    Friend Function SendMessage(ByVal poMessage As Message) As Boolean
        Return moHost.SendMessage(poMessage, False)
    End Function

    Public ReadOnly Property Markets() As MarketList
        Get
            Return moMarkets
        End Get
    End Property

    Public ReadOnly Property Exchanges() As ExchangeList
        Get
            Return moExchanges
        End Get
    End Property

    Friend Function RemoteTime() As Date
        Return moHost.RemoteTime()
    End Function

    Friend ReadOnly Property ChartManager() As ChartManager
        Get
            Return moChartManager
        End Get
    End Property

#End Region

#Region " Message Handling "

    ''' <summary>
    ''' The host calls this for each market-related message. MarketDetailsMulti and MarketRFQ are
    ''' handled locally because they need filter lookup or an event of this class. Exchange and
    ''' contract detail messages go to the exchange list. Unknown types are traced rather than
    ''' thrown.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As Message)

        Select Case poMessage.MessageType
            Case MessageType.MarketDetails
                moMarkets.ProcessDetails(poMessage, False)
            Case MessageType.MarketIdent
                moMarkets.ProcessIdent(poMessage)
            Case MessageType.MarketDetailsMulti
                ProcessDetailsMulti(poMessage)
            Case MessageType.MarketDepthSubscribeReject
                ' A depth subscription reject is wrapped into a MsgMarketDepth2. The market list
                ' can then handle it through the same ProcessDepth2 path as a normal depth update.
                moMarkets.ProcessDepth2(New MsgMarketDepth2(CType(poMessage, MsgMarketDepthSubscribeReject)))
            Case MessageType.MarketDepth2
                moMarkets.ProcessDepth2(poMessage)
            Case MessageType.MarketDepthTrade2
                moMarkets.ProcessDepthTrade(poMessage)
            Case MessageType.MarketSettlement
                moMarkets.ProcessSettlement(poMessage)
            Case MessageType.MarketSettlement2
                moMarkets.ProcessSettlement2(poMessage)
            Case MessageType.MarketSnapshot
                moMarkets.ProcessSnapshot(poMessage)
            Case MessageType.MarketHighLow
                moMarkets.ProcessHighLow(poMessage)
            Case MessageType.MarketHighLow2
                moMarkets.ProcessHighLow2(poMessage)
            Case MessageType.MarketPriceLimits
                moMarkets.ProcessPriceLimits(poMessage)
            Case MessageType.MarketRFQ
                ProcessRFQ(poMessage)
            Case MessageType.MarketTradeVolume
                moMarkets.ProcessTradeVolume(poMessage)
            Case MessageType.MarketTradeHistory
                moMarkets.ProcessTradeHistory(poMessage)
            Case MessageType.ExchangeDetails2
                moExchanges.Message(poMessage)
            Case MessageType.ContractDetails2, MessageType.ContractDetailsMulti
                moExchanges.Message(poMessage)

            Case Else
                System.Diagnostics.Trace.WriteLine("MarketData::Message Unexpected MessageType: " & poMessage.MessageType.ToString, "Error")
        End Select

    End Sub

    ''' <summary>
    ''' Looks up the filter that issued the request by the message's FilterID. If one is registered,
    ''' its IncludeExpired flag decides whether expired markets are kept; otherwise the flag stays
    ''' False. Example: a message whose FilterID was never passed to AddFilter is still processed by
    ''' the main list with False, but the result list is then dropped.
    ''' </summary>
    Private Sub ProcessDetailsMulti(ByVal poMessage As Message)
        Dim lbIncludeExpired As Boolean = False
        Dim loMsg As MsgMarketDetailsMulti = CType(poMessage, MsgMarketDetailsMulti)
        ' CType of Nothing gives Nothing, so an unknown FilterID does not throw here.
        Dim loFilterList As MarketList = CType(moFilters(loMsg.FilterID), MarketList)

        If loFilterList IsNot Nothing Then
            lbIncludeExpired = loFilterList.IncludeExpired
        End If

        Dim loResultList As ArrayList
        loResultList = moMarkets.ProcessDetailsMulti(poMessage, lbIncludeExpired)

        If loFilterList IsNot Nothing Then
            loFilterList.ProcessFilterResult(loResultList)
            ' The completion event is raised on the main list with the filter as its argument, so
            ' subscribers of the main list learn which filter finished.
            moMarkets.RaiseMarketListComplete(loFilterList)
        End If

    End Sub

    ''' <summary>
    ''' The last constructor argument is False here and True in CreateExpiredMarketFilter; that is
    ''' the only difference between the two families. Refresh runs before the list is returned.
    ''' </summary>
    Public Function CreateMarketFilter(ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer, ByVal penContractType As ContractType, ByVal penStrategyType As StrategyType) As MarketList
        Dim loFilterList As New MarketList(Me, psExchangeID, psContractID, piExpiryDate, penContractType, penStrategyType, False)
        loFilterList.Refresh()
        Return loFilterList
    End Function

    ''' <summary>
    ''' The shorter overloads pass an expiry date of 0 and Any for both the contract type and the
    ''' strategy type.
    ''' </summary>
    Public Function CreateMarketFilter(ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer) As MarketList
        Return CreateMarketFilter(psExchangeID, psContractID, piExpiryDate, ContractType.Any, StrategyType.Any)
    End Function

    Public Function CreateMarketFilter(ByVal psExchangeID As String, ByVal psContractID As String) As MarketList
        Return CreateMarketFilter(psExchangeID, psContractID, 0, ContractType.Any, StrategyType.Any)
    End Function

    ''' <summary>
    ''' Same as CreateMarketFilter, but the filter list is built with True as its final constructor
    ''' argument.
    ''' </summary>
    Public Function CreateExpiredMarketFilter(ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer, ByVal penContractType As ContractType, ByVal penStrategyType As StrategyType) As MarketList
        Dim loFilterList As New MarketList(Me, psExchangeID, psContractID, piExpiryDate, penContractType, penStrategyType, True)
        loFilterList.Refresh()
        Return loFilterList
    End Function

    Public Function CreateExpiredMarketFilter(ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer) As MarketList
        Return CreateExpiredMarketFilter(psExchangeID, psContractID, piExpiryDate, ContractType.Any, StrategyType.Any)
    End Function

    ''' <summary>
    ''' The shortest overload passes an expiry date of 0 and Any for both types, as the
    ''' CreateMarketFilter overloads do.
    ''' </summary>
    Public Function CreateExpiredMarketFilter(ByVal psExchangeID As String, ByVal psContractID As String) As MarketList
        Return CreateExpiredMarketFilter(psExchangeID, psContractID, 0, ContractType.Any, StrategyType.Any)
    End Function

    ''' <summary>
    ''' Hashtable.Add throws ArgumentException on a duplicate filter ID. Nothing in this class ever
    ''' removes an entry, so registered filters stay reachable for the life of the object.
    ''' </summary>
    Friend Sub AddFilter(ByVal poFilter As MarketList, ByVal psFilterID As String)
        moFilters.Add(psFilterID, poFilter)
    End Sub

    ''' <summary>
    ''' These handlers forward main-list events unchanged through the trace-wrapped Raise methods,
    ''' so subscribers attach to MarketData rather than to the list.
    ''' </summary>
    Private Sub moMarkets_MarketDepthUpdate(ByVal poMarket As Market) Handles moMarkets.MarketDepthUpdate
        RaiseMarketDepthUpdate(poMarket)
    End Sub

    Private Sub moMarkets_MarketDetails(ByVal poMarket As Market) Handles moMarkets.MarketDetails
        RaiseMarketDetails(poMarket)
    End Sub

    Private Sub moMarkets_MarketHighLow(ByVal poMarket As Market) Handles moMarkets.MarketHighLow
        RaiseMarketHighLow(poMarket)
    End Sub

    Private Sub moMarkets_MarketSettlement(ByVal poMarket As Market) Handles moMarkets.MarketSettlement
        RaiseMarketSettlement(poMarket)
    End Sub

    Private Sub moMarkets_MarketTradeHistory(ByVal poMarket As Market) Handles moMarkets.MarketTradeHistory
        RaiseMarketTradeHistory(poMarket)
    End Sub

    Private Sub moMarkets_MarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume) Handles moMarkets.MarketTradeVolume
        RaiseMarketTradeVolume(poMarket, poChanges)
    End Sub

    ''' <summary>
    ''' Only the main market list is searched. An RFQ for a market it does not hold is traced and no
    ''' event is raised.
    ''' </summary>
    Private Sub ProcessRFQ(ByVal poMessage As Message)

        Dim loMsg As MsgMarketRFQ = CType(poMessage, MsgMarketRFQ)

        Dim loMarket As Market = moMarkets.Item(loMsg.MarketID)

        If loMarket IsNot Nothing Then
            RaiseMarketRFQ(loMarket, loMsg.BuySell, loMsg.Volume, loMsg.RFQID)

        Else
            System.Diagnostics.Trace.WriteLine("MarketData::ProcessRFQ Market not found: " & loMsg.MarketID, "Error")
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Both counters go through the host's performance object. Decrement discards any exception,
    ''' while Increment lets exceptions reach its caller.
    ''' </summary>
    Friend Sub IncrementMarketCount()
        moHost.Performance.IncrementMarketCount()
    End Sub

    Friend Sub DecrementMarketCount()
        Try
            moHost.Performance.DecrementMarketCount()
        Catch ex As Exception
        End Try
    End Sub

#Region " Interface Helpers "

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>
    ''' These obsolete members hold no state of their own; each one forwards straight to the host.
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
    ''' A fresh GUID string becomes the RequestID. It is returned only if the chart manager accepts
    ''' the request, so an empty string tells the caller nothing was sent. The
    ''' ChartDataBatchResponse carrying that same RequestID is the reply.
    ''' </summary>
    Public Function RequestChartDataBatch( _
        ByVal psExchangeID As String, _
        ByVal psContractID As String, _
        ByVal psMarketID As String, _
        ByVal penDataType As ChartDataType, _
        ByVal pdtStartDate As Date, _
        ByVal pdtEndDate As Date, _
        ByVal pdtSessStartTime As Date, _
        ByVal pdtSessEndTime As Date) As String

        Dim loRequest As New MsgChartDataBatchRequest
        With loRequest
            .RequestID = Guid.NewGuid.ToString
            .ExchangeID = psExchangeID
            .ContractID = psContractID
            .MarketID = psMarketID
            .DataType = penDataType

            .TradeDateStart = pdtStartDate
            .TradeDateEnd = pdtEndDate
            .SessionStartTime = pdtSessStartTime
            .SessionEndTime = pdtSessEndTime

            .RequestingApplication = ChartDataRequestApplication.API
        End With

        ' Dates are traced as MM/dd/yyyy and session times as HH:mm. Only the date part of the
        ' start and end dates, and the time part of the session values, appear in the trace.
        Tracing.InfoTrace("MarketData.RequestChartDataBatch(), RequestID: {0}, ExchangeID: {1}, ContractID: {2}, MarketID: {3}, DataType: {4}, StartDate: {5:MM/dd/yyyy}, EndDate: {6:MM/dd/yyyy}, Session: {7:HH:mm} to {8:HH:mm}", _
            loRequest.RequestID, psExchangeID, psContractID, psMarketID, penDataType, pdtStartDate, pdtEndDate, pdtSessStartTime, pdtSessEndTime)

        ' The Me.ChartManager property returns moChartManager. After Dispose it is Nothing, so a
        ' request made then fails with a null reference.
        If Me.ChartManager.RequestChartData(loRequest) Then
            Return loRequest.RequestID
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Responses are told apart by their runtime type. A response of any other
    ''' MsgChartDataResponseBase subtype is ignored without a trace.
    ''' </summary>
    Private Sub moChartManager_ProcessChartData(ByVal poMessage As MsgChartDataResponseBase) Handles moChartManager.ProcessChartData

        If TypeOf poMessage Is MsgChartDataBatch Then
            Dim loMsg As MsgChartDataBatch = CType(poMessage, MsgChartDataBatch)

            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}", _
                loMsg.RequestID, loMsg.Status)

            RaiseEvent ChartDataBatchResponse(loMsg)

        ElseIf TypeOf poMessage Is MsgChartContractData Then
            Dim loMsg As MsgChartContractData = CType(poMessage, MsgChartContractData)

            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}", _
                loMsg.RequestID, loMsg.Status)

            RaiseEvent ContractDataResponse(loMsg)

        End If

    End Sub

    ''' <summary>
    ''' Follows the same request-ID pattern as RequestChartDataBatch. The reply arrives as
    ''' ContractDataResponse, and an empty string return means the chart manager refused the
    ''' request.
    ''' </summary>
    Public Function RequestMarketTradeVolumeData(ByVal psExchangeID As String, ByVal psContractID As String, ByVal pdtTradeDate As Date) As String

        Dim loRequest As New MsgChartContractDataRequest
        With loRequest
            .RequestID = Guid.NewGuid.ToString
            .ExchangeID = psExchangeID
            .ContractID = psContractID
            .TradeDate = pdtTradeDate
        End With

        Tracing.InfoTrace("MarketData.RequestMarketTradeVolumeData(), ExchangeID: {0}, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}, RequestID: {3}", _
            psExchangeID, psContractID, pdtTradeDate, loRequest.RequestID)

        If Me.ChartManager.RequestChartData(loRequest) Then
            Return loRequest.RequestID
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Shared by all three picker methods. The search mode the user left in one picker becomes the
    ''' starting mode of the next, whichever picker it is.
    ''' </summary>
    Private mblnSearchByDescription As Boolean

    ''' <summary>
    ''' A new picker form is created on every call. If anything throws, the caller's default is
    ''' returned unchanged and the remembered search mode is not updated. poDefault is passed ByRef
    ''' but never reassigned here.
    ''' </summary>
    Public Function ContractPicker(ByRef poDefault As Contract) As Contract

        Try
            Dim loPicker As New frmContractPicker
            loPicker.SearchByDescription = mblnSearchByDescription
            ContractPicker = loPicker.DisplayContract(moHost, poDefault, Nothing)
            mblnSearchByDescription = loPicker.SearchByDescription
        Catch ex As Exception
            ContractPicker = poDefault
        End Try

    End Function

    ''' <summary>
    ''' Works like ContractPicker, but the form's DisplayMarket is used and it returns a single
    ''' Market.
    ''' </summary>
    Public Function MarketPicker(ByRef poDefault As Market) As Market

        Try
            Dim loPicker As New frmContractPicker
            loPicker.SearchByDescription = mblnSearchByDescription
            MarketPicker = loPicker.DisplayMarket(moHost, poDefault)
            mblnSearchByDescription = loPicker.SearchByDescription
        Catch ex As Exception
            MarketPicker = poDefault
        End Try

    End Function

    ''' <summary>
    ''' On any exception the caller's default list is returned as the result, so the caller cannot
    ''' tell a failure from the user keeping the default selection.
    ''' </summary>
    Public Function MarketPickerMulti(ByRef poDefault As ArrayList, ByRef poFindMarket As Market) As ArrayList

        Try
            Dim loPicker As New frmContractPicker
            loPicker.SearchByDescription = mblnSearchByDescription
            MarketPickerMulti = loPicker.DisplayMarketMulti(moHost, poDefault, poFindMarket)
            mblnSearchByDescription = loPicker.SearchByDescription
        Catch ex As Exception
            MarketPickerMulti = poDefault
        End Try

    End Function

End Class
