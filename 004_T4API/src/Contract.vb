' Holds the contracts of one exchange as they arrive from server detail messages and lets callers
' load, sort and query them. ContractList receives each detail message, creates or updates the
' Contract stored under its contract ID, and raises list events. A multi-detail message marks the
' list complete. Each Contract keeps the latest detail message and adds that message's relations
' to its ContractRelationList. ContractLoader first waits for an ExchangeLoader, then for the
' exchange's contract list, and reports one contract through an event. Contract also queues
' chart-data requests on the thread pool and hands completed market-volume results to handlers as
' ContractChartData cursors.
Option Explicit On
Option Strict On

Imports T4.Messages

''' <summary>
''' Represents a Contract within an <see cref="Exchange">Exchange</see>
''' </summary>
''' <remarks>
''' Contract objects are obtained from a <see cref="ContractLoader">ContractLoader</see>.
''' </remarks>
Public Class Contract
    ''' <summary>
    ''' Raised at the end of ProcessContractDetails, after both the details and the relations are
    ''' updated, so handlers see a consistent contract. Exceptions thrown by handlers are caught and
    ''' traced so they do not propagate back into message processing.
    ''' </summary>
    Public Event ContractUpdate(ByVal poContract As Contract)
    Private Sub RaiseContractUpdate()
        Try
            RaiseEvent ContractUpdate(Me)
        Catch oEx As Exception
            Trace.WriteLine("Contract::RaiseContractUpdate Error: " & oEx.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Raised by ProcessMarketTradeVolumeData only when the request status is Complete; any other
    ''' status raises ChartDataRequestFailed instead.
    ''' </summary>
    Public Event ChartDataResponse(ByVal poContract As Contract, ByVal poContractData As ContractChartData)
    Private Sub RaiseChartDataResponse(ByVal poContractData As ContractChartData)
        Try
            RaiseEvent ChartDataResponse(Me, poContractData)
        Catch oEx As Exception
            Trace.WriteLine("Contract::RaiseChartDataResponse Error: " & oEx.ToString, "Error")
        End Try
    End Sub

    Public Event ChartDataRequestFailed(ByVal poContract As Contract, ByVal psRequestID As String)
    Private Sub RaiseChartDataRequestFailed(ByVal psRequestID As String)
        Try
            RaiseEvent ChartDataRequestFailed(Me, psRequestID)
        Catch oEx As Exception
            Trace.WriteLine("Contract::RaiseChartDataRequestFailed Error: " & oEx.ToString, "Error")
        End Try
    End Sub

#Region " Class Members "
    Private moList As ContractList
    ''' <summary>
    ''' Supplies the Host and the message-sending path for this contract and for the market lists it
    ''' builds lazily.
    ''' </summary>
    Private moData As MarketData
	''' <summary>
	''' Starts as a newly constructed details message, so the getters read its defaults instead of
	''' failing on Nothing before the first ProcessContractDetails call. Each later message replaces
	''' it whole rather than being merged into it.
	''' </summary>
	Private moDetails As New MsgContractDetails2
    ''' <summary>
    ''' Both market lists stay Nothing until the Markets or ExpiredMarkets property is first read.
    ''' </summary>
    Private moMarkets As MarketList
    Private moExpiredMarkets As MarketList
	Private moRelations As ContractRelationList
    Private moExchange As Exchange

    ''' <summary>
    ''' Works out the trade date from this contract's current day change time and its exceptions
    ''' string, measured against Host.RemoteTime rather than the local clock.
    ''' </summary>
    Public Function GetTradeDate() As Date
        Return MarketUtil.GetTradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, Host.RemoteTime)
    End Function
    ''' <summary>
    ''' Applies the same trade-date rule to a time the caller supplies, such as the time of a
    ''' historical trade.
    ''' </summary>
    Public Function GetTradeDate(ByVal pdTime As Date) As Date
        Return MarketUtil.GetTradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, pdTime)
    End Function
    Public ReadOnly Property DayChangeTime() As Date
        Get
            Return moDetails.DayChangeTime
        End Get
    End Property
	Public ReadOnly Property DayChangeTimeExceptions() As String
		Get
			Return moDetails.DayChangeTimeExceptions
		End Get
	End Property
    Public ReadOnly Property Currency() As String
        Get
            Return moDetails.Currency
        End Get
    End Property
	Public ReadOnly Property Category() As CategoryType
		Get
			Return moDetails.Category
		End Get
	End Property
    Public ReadOnly Property YieldYears() As Integer
        Get
            Return moDetails.YieldYears
        End Get
    End Property
    Public ReadOnly Property YieldParValue() As Double
        Get
            Return moDetails.YieldParValue
        End Get
    End Property
    Public ReadOnly Property YieldRate() As Double
        Get
            Return moDetails.YieldRate
        End Get
    End Property
    Public ReadOnly Property YieldValueDenominator() As Integer
        Get
            Return moDetails.YieldValueDenominator
        End Get
    End Property
    Public ReadOnly Property YieldRedemption() As Double
        Get
            Return moDetails.YieldRedemption
        End Get
    End Property
    Public ReadOnly Property YieldPaymentsPerYear() As Double
        Get
            Return moDetails.YieldPaymentsPerYear
        End Get
    End Property
    Public ReadOnly Property YieldBasis() As Integer
        Get
            Return moDetails.YieldBasis
        End Get
    End Property
#End Region

#Region " Public Members "
    ''' <summary>
    ''' Builds the relation list here with the host taken from poData, so Relations is never
    ''' Nothing, even before details arrive. poData must not be Nothing, because its Host is read
    ''' right away.
    ''' </summary>
    Friend Sub New(ByVal poList As ContractList, ByVal poData As MarketData, ByVal poExchange As Exchange)
        moList = poList
        moData = poData
		moExchange = poExchange

		moRelations = New ContractRelationList(moData.Host, Me)
    End Sub
    ''' <summary>
    ''' Replaces the stored details whole, but relations are only added to: an exchange and contract
    ''' pair kept from an earlier message stays even if this message leaves it out. The event is
    ''' raised last so that handlers see both parts updated. ContractList.ProcessContractDetails
    ''' raises its own list-level event after this returns.
    ''' </summary>
    Friend Sub ProcessContractDetails(ByVal poMessage As MsgContractDetails2)
        moDetails = poMessage

		moRelations.ProcessContractRelationDetails(poMessage)

        RaiseContractUpdate()
    End Sub
    Friend Sub SendMessage(ByVal poMessage As Message)
        moData.SendMessage(poMessage)
    End Sub
    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property
    Public ReadOnly Property ExchangeID() As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property
    Public ReadOnly Property ContractID() As String
        Get
            Return moDetails.ContractID
        End Get
    End Property
	Public ReadOnly Property ContractType() As ContractType
		Get
			Return moDetails.ContractType
		End Get
	End Property
    Public ReadOnly Property Description() As String
        Get
            Return moDetails.Description
        End Get
    End Property
    ''' <summary>
    ''' Built once on first read for this contract's exchange and contract IDs, with the flag False
    ''' for current markets, and refreshed once then. Later reads return the same list without
    ''' refreshing again. The IDs are taken from whatever details are held at that first read.
    ''' </summary>
    Public ReadOnly Property Markets() As MarketList
        Get
            If moMarkets Is Nothing Then
                moMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, 0, ContractType.Any, StrategyType.Any, False)
                moMarkets.Refresh()
            End If
            Return moMarkets
        End Get
    End Property
    ''' <summary>
    ''' Same lazy pattern as Markets, but the last argument is True so the list holds expired
    ''' markets; the two lists are separate objects.
    ''' </summary>
    Public ReadOnly Property ExpiredMarkets() As MarketList
        Get
            If moExpiredMarkets Is Nothing Then
                moExpiredMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, 0, ContractType.Any, StrategyType.Any, True)
                moExpiredMarkets.Refresh()
            End If
            Return moExpiredMarkets
        End Get
    End Property

	Public ReadOnly Property Relations() As ContractRelationList
		Get
			Return moRelations
		End Get
	End Property

    ''' <summary>
    ''' Exposed as the inverse of the detail message's Disabled flag.
    ''' </summary>
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return Not moDetails.Disabled
        End Get
    End Property

    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moExchange
        End Get
    End Property

    ''' <summary>
    ''' This member and the four lock methods below only forward to the Host, so locking through
    ''' them and through the Host uses the same lock.
    ''' </summary>
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public ReadOnly Property SyncRoot() As Object
        Get
            Return moData.Host.SyncRoot
        End Get
    End Property
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub EnterLock()
        moData.Host.EnterLock()
    End Sub
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub EnterLock(ByVal psTag As String)
        moData.Host.EnterLock(psTag)
    End Sub
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub ExitLock()
        moData.Host.ExitLock()
    End Sub
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub ExitLock(ByVal psTag As String)
        moData.Host.ExitLock(psTag)
    End Sub
#End Region

#Region "Chart Data Requests"

    ''' <summary>
    ''' Sends a request to the server to request the chart details to the chart data for the contract, for the specified range of dates / times.
    ''' </summary>
    ''' <remarks>Returns a <see cref="IChartDataRequest" /> object. This object has a status property 
    ''' that shows if the response has been received yet. Also a Complete event is raised when the historical
    ''' data is available via the IChartDataRequest object. The Complete event may be raised synchronously
    ''' if the thread pool is full, so ensure any handler for this long running event, takes this into 
    ''' consideration.</remarks>
    Public Function BeginRequestChartData(ByVal pdtStartDate As DateTime, ByVal pdtEndDate As DateTime, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest

        Dim request As ChartDataBatchRequest
        request = New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, poCallback)

        ' Queuing only schedules ProcessRequest, so the returned request is usually still pending
        ' and its callback runs on a pool thread, not on the caller's thread.
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf request.ProcessRequest)

        Return request

    End Function
    ''' <summary>
    ''' Overload that also passes start and end times through to the batch request; it queues and
    ''' returns the request the same way as the date-only form.
    ''' </summary>
    Public Function BeginRequestChartData(ByVal pdtStartDate As DateTime, ByVal pdtEndDate As DateTime, ByVal pdtStartTime As DateTime, ByVal pdtEndTime As DateTime, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest

        Dim request As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf request.ProcessRequest)

        Return request

    End Function

    ''' <summary>
    ''' Same queue-and-return pattern as the chart requests: the caller gets the request object at
    ''' once and the result arrives through poCallback.
    ''' </summary>
    Public Function BeginRequestActiveMarket(ByVal pdTradeDate As Date, ByVal poCallback As ActiveMarketRequest.ChartDataCompleteEventHandler) As ActiveMarketRequest
        Dim request As New ActiveMarketRequest(Me, pdTradeDate, poCallback)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf request.ProcessRequest)

        Return request
    End Function

    ''' <summary>
    ''' Queues a per-market trade volume request for one trade date. ProcessMarketTradeVolumeData
    ''' turns such a request into ChartDataResponse or ChartDataRequestFailed when it is called with
    ''' it.
    ''' </summary>
    Public Function BeginRequestMarketTradeVolumeData(ByVal pdTradeDate As Date, ByVal poCallback As ChartDataMarketVolumeRequest.ChartDataCompleteEventHandler) As ChartDataMarketVolumeRequest
        Dim request As New ChartDataMarketVolumeRequest(Me, pdTradeDate, poCallback)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf request.ProcessRequest)

        Return request
    End Function

    ''' <summary>
    ''' Any status other than Complete counts as failure and raises only the request ID. On success
    ''' handlers receive a new ContractChartData that wraps the request and reads its Data directly.
    ''' </summary>
    Friend Sub ProcessMarketTradeVolumeData(ByVal poRequest As ChartDataMarketVolumeRequest)

        If poRequest.Status <> ChartDataRequestStatus.Complete Then
            Tracing.WarnTrace("Contract.ProcessMarketTradeVolumeData(), Chart data request failed, RequestID: {0}, Status: {1}, Message: {2}", poRequest.RequestID, poRequest.Status, poRequest.StatusMessage)
            RaiseChartDataRequestFailed(poRequest.RequestID)

        Else
            Tracing.Trace("Contract.ProcessMarketTradeVolumeData(), Chart data request successful, RequestID: {0}", poRequest.RequestID)

            RaiseChartDataResponse(New ContractChartData(poRequest))
        End If


    End Sub

    ''' <summary>
    ''' Forward-only cursor over one market-volume result. It starts before the first market, so
    ''' callers must call NextMarket and get True before reading MarketID or TotalTradeVolume. It
    ''' cannot be reset; a second pass needs another instance.
    ''' </summary>
    Public Class ContractChartData

        Private moRequest As ChartDataMarketVolumeRequest
        Private mMarketEnumerator As IEnumerator

        Friend Sub New(ByVal poRequest As ChartDataMarketVolumeRequest)
            moRequest = poRequest

            ' The enumerator is taken once here, so every read of this object shares one position
            ' in the request's data.
            mMarketEnumerator = moRequest.Data.GetEnumerator()
        End Sub

        ''' <summary>
        ''' Returns False once the markets are used up, so a caller loops with While NextMarket()
        ''' and reads the per-market properties inside the loop.
        ''' </summary>
        Public Function NextMarket() As Boolean
            Return mMarketEnumerator.MoveNext()
        End Function
        Public ReadOnly Property RequestID() As String
            Get
                Return moRequest.RequestID
            End Get
        End Property
        Public ReadOnly Property TradeDate() As DateTime
            Get
                Return moRequest.TradeDate
            End Get
        End Property
        Public ReadOnly Property ExchangeID() As String
            Get
                Return moRequest.Contract.ExchangeID
            End Get
        End Property
        Public ReadOnly Property ContractID() As String
            Get
                Return moRequest.Contract.ContractID
            End Get
        End Property
        ''' <summary>
        ''' Any exception while reading Current or casting it, for example when the cursor is before
        ''' the first market or past the last, is turned into a Nothing result.
        ''' </summary>
        Public ReadOnly Property MarketID() As String
            Get
                Try
                    Return CType(mMarketEnumerator.Current, ChartDataMarketVolumeRequest.MarketTTV).MarketID
                Catch
                    Return Nothing
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Nothing converted to Integer is 0, so 0 is returned both when there is no current market
        ''' and when the market really traded zero volume.
        ''' </summary>
        Public ReadOnly Property TotalTradeVolume() As Integer
            Get
                Try
                    Return CType(mMarketEnumerator.Current, ChartDataMarketVolumeRequest.MarketTTV).TTV
                Catch
                    Return Nothing
                End Try
            End Get
        End Property
    End Class

#End Region

    ''' <summary>
    ''' Sorting and display both go by Description, which stays empty until details arrive.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Description
    End Function

End Class
''' <summary>
''' Class used to sort list of contracts
''' </summary>
Friend Class ContractComparer
    Implements IComparer
#Region " IComparer Interface "
    ''' <summary>
    ''' Orders contracts by Description with String.Compare. A Contract sorts ahead of any other
    ''' object, and identical references, including two Nothing values, compare equal. For example,
    ''' descriptions Corn and Wheat give a negative result, so Corn comes first. A Nothing compared
    ''' with a Contract fails the TypeOf check, so the Contract sorts first. Two distinct
    ''' non-contract objects throw.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        If x Is y Then
            Return 0
        ElseIf TypeOf x Is Contract AndAlso TypeOf y Is Contract Then
            Dim oC1 As Contract = DirectCast(x, Contract)
            Dim oC2 As Contract = DirectCast(y, Contract)
            Return String.Compare(oC1.Description, oC2.Description)
        ElseIf TypeOf x Is Contract Then
            Return -1
        ElseIf TypeOf y Is Contract Then
            Return 1
        Else
            Throw New Exception("ContractComparer::Compare Error - Neither object a contract.")
        End If
    End Function
#End Region
End Class
''' <summary>
''' Represents a list of <see cref="Contract">Contracts</see> for the specified <see cref="Exchange">Exchange</see>
''' </summary>
''' <remarks>
''' The ContractList is obtained via the ContractList property of the Exchange object. 
''' Individual Contracts can be accessed via this class.
''' </remarks>
Public Class ContractList
    Implements ICollection

    ''' <summary>
    ''' Raised once per detail message, after the contract itself has raised its own ContractUpdate.
    ''' </summary>
    Public Event ContractUpdate(ByVal poContractList As ContractList, ByVal poContract As Contract)
    Private Sub RaiseContractUpdate(ByVal poContract As Contract)
        Try
            RaiseEvent ContractUpdate(Me, poContract)
        Catch oEx As Exception
            Trace.WriteLine("ContractList::RaiseContractUpdate Error: " & oEx.ToString, "Error")
        End Try
    End Sub

    Public Event ContractListComplete(ByVal poContractList As ContractList)
    Private Sub RaiseContractListComplete()
        Try
            RaiseEvent ContractListComplete(Me)
        Catch oEx As Exception
            Trace.WriteLine("ContractList::RaiseContractListComplete Error: " & oEx.ToString, "Error")
        End Try
    End Sub

#Region " Class Members "
    Private moExchange As Exchange
    Private moData As MarketData
    ''' <summary>
    ''' Gives access both by position and by contract ID. ProcessContractDetails is the only code
    ''' here that adds to it, and nothing here removes entries.
    ''' </summary>
    Private moHA As New HashArrayList
    ''' <summary>
    ''' Set True only by ProcessContractDetailsMulti and never set back to False.
    ''' </summary>
    Private mbComplete As Boolean
#End Region

    Friend Sub New(ByVal poExchange As Exchange, ByVal poData As MarketData)
        moExchange = poExchange
        moData = poData
    End Sub

#Region " Public Members "
    Default Public ReadOnly Property Item(ByVal index As Integer) As Contract
        Get
            Return CType(moHA(index), Contract)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal ContractID As String) As Contract
        Get
            ' ProcessContractDetails treats a Nothing result from this lookup as an unknown ID and
            ' creates the contract then.
            Return CType(moHA(ContractID), Contract)
        End Get
    End Property
    Public Function Contains(ByVal ContractID As String) As Boolean
        Return moHA.Contains(ContractID)
    End Function
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHA.Count
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moHA.GetEnumerator
    End Function
    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property
    Public Function Clone() As Hashtable
        Return moHA.CloneHash
    End Function
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Sorts a copy made from CloneArray, so the stored order used by Item(index) and GetEnumerator
    ''' is left unchanged.
    ''' </summary>
    Public Function GetSortedList() As ArrayList

        Dim oSortedList As New ArrayList(CType(moHA.CloneArray, System.Collections.ICollection))

        oSortedList.Sort(New ContractComparer)

        Return oSortedList

    End Function

    ''' <summary>
    ''' Filters only when pbPermissionedOnly is True and the master user has an entry for this
    ''' exchange whose market data type is EMini. Then only contracts whose Description passes
    ''' IsEMiniContract are kept. For example, with that entry set to EMini and two contracts of
    ''' which one passes, the result holds one contract. If the user has no entry for the exchange,
    ''' or the type is not EMini, the full sorted list comes back.
    ''' </summary>
    Public Function GetSortedList(ByVal pbPermissionedOnly As Boolean) As ArrayList

        Dim oUserExchange As UserExchange
        oUserExchange = Host.MasterUser.Exchanges(Exchange.ExchangeID)

        ' only exchanges with EMini market data are restricted
        If pbPermissionedOnly AndAlso _
           oUserExchange IsNot Nothing AndAlso _
           oUserExchange.MarketDataType = MarketDataType.EMini Then

            Dim oNewList As New ArrayList

            Dim oContract As Contract

            ' Walks the stored collection itself rather than a copy, unlike GetSortedList.
            For Each oContract In moHA

                ' show only E-mini contracts
                If MarketUtil.IsEMiniContract(oContract.Description) Then

                    oNewList.Add(oContract)
                End If

            Next

            oNewList.Sort(New API.ContractComparer)

            Return oNewList

        Else

            Return GetSortedList()

        End If

    End Function

    ''' <summary>
    ''' Adds or updates one contract: it looks the contract up by the message's ContractID, and if
    ''' none is found it creates one and stores it under that ID, then applies the details. For a
    ''' newly created contract, its own ContractUpdate fires before any caller can hold the object,
    ''' so only this list-level event can reach subscribers for that first message.
    ''' </summary>
    Friend Sub ProcessContractDetails(ByVal poMessage As Message)

        Dim oMessage As MsgContractDetails2 = CType(poMessage, MsgContractDetails2)

        Dim oContract As Contract = Me(oMessage.ContractID)
        If oContract Is Nothing Then
            oContract = New Contract(Me, moData, moExchange)
            moHA.Add(oContract, oMessage.ContractID)
        End If

        oContract.ProcessContractDetails(oMessage)

        RaiseContractUpdate(oContract)
    End Sub
    ''' <summary>
    ''' Applies each contained message in order through ProcessContractDetails, so each one raises
    ''' its own ContractUpdate. After that the list is marked complete and ContractListComplete is
    ''' raised once. An empty message still marks the list complete.
    ''' </summary>
    Friend Sub ProcessContractDetailsMulti(ByVal poMessage As Message)

        Dim oMessage As MsgContractDetailsMulti = CType(poMessage, MsgContractDetailsMulti)

        Dim oMessageDetail As Message

        For Each oMessageDetail In CType(oMessage, MessageArray)
            ProcessContractDetails(oMessageDetail)
        Next

        mbComplete = True
        RaiseContractListComplete()

    End Sub
    Friend Sub SendMessage(ByVal poMessage As Message)
        moData.SendMessage(poMessage)
    End Sub
    ''' <summary>
    ''' Sends a contract request carrying only this list's exchange ID.
    ''' </summary>
    Friend Sub RequestContracts()
        Dim oMsg As New MsgContractRequest

        oMsg.ExchangeID = moExchange.ExchangeID

        SendMessage(New Message(oMsg))
    End Sub
#End Region

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return moData.Host.SyncRoot
        End Get
    End Property

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub EnterLock()
        moData.Host.EnterLock()
    End Sub
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub EnterLock(ByVal psTag As String)
        moData.Host.EnterLock(psTag)
    End Sub
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub ExitLock()
        moData.Host.ExitLock()
    End Sub
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub ExitLock(ByVal psTag As String)
        moData.Host.ExitLock(psTag)
    End Sub

#Region " Public Properties "

    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moExchange
        End Get
    End Property
    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property

#End Region

End Class
''' <summary>
''' Provides functionality to load a <see cref="Contract">Contract</see>
''' </summary>
Public Class ContractLoader
    Public Event ContractLoadComplete(ByVal poContractLoader As ContractLoader, ByVal poContract As Contract)
    Private Sub RaiseContractLoadComplete(ByVal poContract As Contract)
        Try
            RaiseEvent ContractLoadComplete(Me, poContract)
        Catch oEx As Exception
            Trace.WriteLine("ContractLoader::RaiseContractLoadComplete Error: " & oEx.ToString, "Error")
        End Try
    End Sub

#Region " Class Members "
    Private moHost As Host
    Private msExchangeID As String
    Private msContractID As String
    ''' <summary>
    ''' Assigning these WithEvents fields attaches the handlers below, so a new assignment is what
    ''' starts listening to a new loader or list.
    ''' </summary>
    Private WithEvents moExchangeLoader As ExchangeLoader
    Private WithEvents moContracts As ContractList
    Private moContract As Contract
    Private mbComplete As Boolean = False
    Private moTag As Object
    ''' <summary>
    ''' Set on the first LoadContract call and never cleared, which makes each loader single-use.
    ''' </summary>
    Private mbLoadRequested As Boolean = False
#End Region
#Region " Private Members "
    ''' <summary>
    ''' The list is stored in the WithEvents field before Complete is checked, so the completion
    ''' handler is attached whether the list is already complete or finishes later. If the list is
    ''' already complete, the contract is resolved at once. If the exchange is missing, the load
    ''' ends with Nothing and Contract stays Nothing.
    ''' </summary>
    Private Sub ExchangeLoaded()
        If moExchangeLoader.Exchange IsNot Nothing Then
            moContracts = moExchangeLoader.Exchange.Contracts
            If moContracts.Complete Then
                ContractsLoaded()
            End If
        Else
            Trace.WriteLine(String.Format("ContractLoader::ExchangeLoaded [{0}, {1}]: Exchange was not found in exchange list.", msExchangeID, msContractID), "Warning")
            mbComplete = True
            RaiseContractLoadComplete(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' mbComplete is set before the event is raised, so handlers that read Complete see True. The
    ''' event carries the contract found, or Nothing with a traced warning when the ID is not in the
    ''' list.
    ''' </summary>
    Private Sub ContractsLoaded()
        moContract = moContracts(msContractID)
        If moContract Is Nothing Then
            Trace.WriteLine(String.Format("ContractLoader::ContractsLoaded [{0}, {1}]: Contract was not found in contract list for exchange.", msExchangeID, msContractID), "Warning")
            mbComplete = True
            RaiseContractLoadComplete(Nothing)
        Else
            mbComplete = True
            RaiseContractLoadComplete(moContract)
        End If
    End Sub
    ''' <summary>
    ''' A Nothing exchange ends the load at once with Nothing; no warning is traced on this path.
    ''' </summary>
    Private Sub moExchangeLoader_ExchangeLoadComplete(ByVal poExchangeLoader As ExchangeLoader, ByVal poExchange As Exchange) Handles moExchangeLoader.ExchangeLoadComplete
        If poExchange Is Nothing Then
            mbComplete = True
            RaiseContractLoadComplete(Nothing)
        Else
            ExchangeLoaded()
        End If
    End Sub
    Private Sub moContracts_ContractListComplete(ByVal poContractList As ContractList) Handles moContracts.ContractListComplete
        ContractsLoaded()
    End Sub
#End Region
#Region " Public Members "
    Public Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub
    ''' <summary>
    ''' Stores the IDs and starts the exchange load; the result arrives only through
    ''' ContractLoadComplete. Any second call throws, even after the first load has finished, so
    ''' loading another contract needs a new ContractLoader.
    ''' </summary>
    Public Sub LoadContract(ByVal psExchangeID As String, ByVal psContractID As String)
        If Not mbLoadRequested Then
            mbLoadRequested = True
            msExchangeID = psExchangeID
            msContractID = psContractID

            moExchangeLoader = New ExchangeLoader(moHost)
            moExchangeLoader.LoadExchange(msExchangeID)
        Else
            Throw New Exception("Only one request can be made per instance")
        End If
    End Sub
    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property
    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property
    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property
    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property
    ''' <summary>
    ''' Caller-owned value; this class stores it and never reads it.
    ''' </summary>
    Public Property Tag() As Object
        Get
            Return moTag
        End Get
        Set(ByVal Value As Object)
            moTag = Value
        End Set
    End Property
#End Region
End Class
''' <summary>
''' Represents a contract relation - used for rolling expiries to historical contracts
''' </summary>
Public Class ContractRelation

    ''' <summary>
    ''' The wrapped message relation supplies every value, and nothing in this class changes them.
    ''' </summary>
    Private moRelation As MsgContractDetails2.Relation

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moRelation.ExchangeID
        End Get
    End Property
    Public ReadOnly Property ContractID() As String
        Get
            Return moRelation.ContractID
        End Get
    End Property
    Public ReadOnly Property StartDate() As Date
        Get
            Return moRelation.StartDate
        End Get
    End Property
    Public ReadOnly Property EndDate() As Date
        Get
            Return moRelation.EndDate
        End Get
    End Property
    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moRelation.ContractType
        End Get
    End Property
    Public ReadOnly Property Priority() As Integer
        Get
            Return moRelation.Priority
        End Get
    End Property
    Friend Sub New(ByVal poRelation As MsgContractDetails2.Relation)
        moRelation = poRelation

    End Sub
End Class
''' <summary>
''' contains a collection of Relations to indicate what historical contract this contract replaces.
''' </summary>
''' <remarks>
''' This is used to roll back expired intraday charts to the active contract on the relevant date.
''' </remarks>
Public Class ContractRelationList
    Implements ICollection

    Public Event ContractRelationListComplete(ByVal poList As ContractRelationList)
    Private Sub RaiseContractRelationListComplete()
        Try
            RaiseEvent ContractRelationListComplete(Me)
        Catch oEx As Exception
            Trace.WriteLine("ContractRelationList::RaiseContractRelationListComplete Error: " & oEx.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Stored under keys formed as ExchangeID, an underscore, then ContractID; for exchange X and
    ''' contract Y the key is X_Y.
    ''' </summary>
    Private moHost As Host
    Private moContract As Contract
    Private moHash As New Hashtable
    Private mbComplete As Boolean = False
    Private mbPending As Boolean = False

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property
    Public ReadOnly Property Contract() As Contract
        Get

            Return moContract
        End Get
    End Property
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return moHost.SyncRoot
        End Get
    End Property

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub EnterLock(Optional ByVal psTag As String = "")
        moHost.EnterLock(psTag)
    End Sub
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")>
    Public Sub ExitLock(Optional ByVal psTag As String = "")
        moHost.ExitLock(psTag)
    End Sub

    Friend Sub New(ByVal poHost As Host, ByVal poContract As Contract)
        moHost = poHost
        moContract = poContract
    End Sub
    ''' <summary>
    ''' Builds the same key as ProcessContractRelationDetails, so lookups find the entries it added.
    ''' A missing key gives Nothing, as a Hashtable lookup does.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ExchangeID As String, ByVal ContractID As String) As ContractRelation
        Get
            Return CType(moHash(ExchangeID + "_" + ContractID), ContractRelation)
        End Get
    End Property
    Public Function Contains(ByVal ExchangeID As String, ByVal ContractID As String) As Boolean
        Return moHash.Contains(ExchangeID + "_" + ContractID)
    End Function
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHash.Count()
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Yields ContractRelation values only, in the Hashtable's own order, which does not follow
        ' Priority or the dates.
        Return moHash.Values.GetEnumerator()
    End Function
    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property
    Public Function Clone() As Hashtable
        Return CType(moHash.Clone(), Hashtable)
    End Function
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ' Copies the Hashtable's DictionaryEntry items, not the bare ContractRelation values that
        ' GetEnumerator yields, so the target array must accept DictionaryEntry.
        moHash.CopyTo(array, index)
    End Sub
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return CType(moHash, ICollection).IsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' The first relation seen for an exchange and contract pair is kept: later messages cannot
    ''' replace its dates or priority, and no entry is ever removed. Every call marks the list
    ''' complete and raises the event, even when the message adds nothing new.
    ''' </summary>
    Friend Sub ProcessContractRelationDetails(ByVal poMessage As MsgContractDetails2)
        Dim relation As ContractRelation
        For Each oRelation As MsgContractDetails2.Relation In poMessage.Relations
            relation = New ContractRelation(oRelation)
            If Not Contains(relation.ExchangeID, relation.ContractID) Then
                moHash.Add(relation.ExchangeID & "_" & relation.ContractID, relation)
            End If
        Next

        mbPending = False
        mbComplete = True

        RaiseContractRelationListComplete()

    End Sub

End Class
