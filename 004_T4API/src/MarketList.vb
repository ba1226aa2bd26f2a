' Holds a set of Market objects keyed by MarketID, routes incoming market messages to the right
' Market, and re-raises each Market's events as list-level events, so a subscriber attaches once
' to the list instead of to every market. A list is either a master list (first constructor) or a
' filter list (second constructor) that registers itself with MarketData under a new filter ID.
' For a filter list, Refresh sends a filter request and marks the list pending.
' ProcessFilterResult or ProcessDetailsMulti then fills the list and raises MarketListComplete,
' while moData_MarketDetails keeps adding newly announced markets that match the criteria. Lookups
' use three shared structures: the MarketID dictionary, a MarketIdent table filled by
' ProcessIdent, and a sorted snapshot rebuilt lazily after each Add.
Option Strict Off
Option Explicit On

Imports System.Collections

Public Class MarketList

    Implements ICollection

#Region "Events"

    Public Event FilterMarketDetails(ByVal poMarketList As MarketList, ByVal poMarket As Market)

    ''' <summary>
    ''' Passes this list along with the market, so a subscriber watching several filter lists can
    ''' tell which one matched. An exception from a handler is written to the trace instead of
    ''' reaching moData_MarketDetails.
    ''' </summary>
    Private Sub RaiseFilterMarketDetails(ByVal poMarket As Market)

        Try
            RaiseEvent FilterMarketDetails(Me, poMarket)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseFilterMarketDetails Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketListComplete(ByVal poMarketList As MarketList)

    ''' <summary>
    ''' Unlike the other raisers, this one is Friend and takes the list as a parameter instead of
    ''' using Me. Within this class it is called with Me from ProcessDetailsMulti and
    ''' ProcessFilterResult.
    ''' </summary>
    Friend Sub RaiseMarketListComplete(ByVal poMarketList As MarketList)

        Try
            RaiseEvent MarketListComplete(poMarketList)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketListComplete Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketDetails(ByVal poMarket As Market)

    ''' <summary>
    ''' Re-raises a per-market details event forwarded by MarketDetailsHandler. As with the other
    ''' raisers here, a handler exception is traced under the Error category and swallowed, so it
    ''' does not reach the Market that fired the original event.
    ''' </summary>
    Private Sub RaiseMarketDetails(ByVal poMarket As Market)

        Try
            RaiseEvent MarketDetails(poMarket)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketDetails Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketDepthUpdate(ByVal poMarket As Market)

    Private Sub RaiseMarketDepthUpdate(ByVal poMarket As Market)

        Try
            RaiseEvent MarketDepthUpdate(poMarket)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketDepthUpdate Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketDepthTrade(ByVal poMarket As Market, ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As Date)

    Private Sub RaiseMarketDepthTrade(ByVal poMarket As Market, ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As Date)

        Try
            RaiseEvent MarketDepthTrade(poMarket, piLastTradeTicks, piLastTradeVolume, piLastTradeTotalVolume, piTotalTradedVolume, pbDueToSpread, penAtBidOrOffer, pdTime)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketDepthTrade Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketSettlement(ByVal poMarket As Market)

    Private Sub RaiseMarketSettlement(ByVal poMarket As Market)

        Try
            RaiseEvent MarketSettlement(poMarket)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketSettlement Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketHighLow(ByVal poMarket As Market)

    Private Sub RaiseMarketHighLow(ByVal poMarket As Market)

        Try
            RaiseEvent MarketHighLow(poMarket)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketHighLow Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)

    Private Sub RaiseMarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)

        Try
            RaiseEvent MarketTradeVolume(poMarket, poChanges)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketTradeVolume Error: " & ex.ToString, "Error")
        End Try

    End Sub


    Public Event MarketTradeHistory(ByVal poMarket As Market)

    Private Sub RaiseMarketTradeHistory(ByVal poMarket As Market)

        Try
            RaiseEvent MarketTradeHistory(poMarket)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketTradeHistory Error: " & ex.ToString, "Error")
        End Try

    End Sub


    ''' <summary>
    ''' The depth buffer and depth level arguments are ByRef through MarketCheckSubscriptionHandler
    ''' and RaiseMarketCheckSubscription. Values a subscriber assigns here are therefore written
    ''' back to whoever called that handler.
    ''' </summary>
    Public Event MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)

    Private Sub RaiseMarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)

        Try
            RaiseEvent MarketCheckSubscription(poMarket, penDepthBuffer, penDepthLevels)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketCheckSubscription Error: " & ex.ToString, "Error")
        End Try

    End Sub


    <Obsolete("This event is no longer supported.")> _
    Public Event MarketTickData(ByVal poMarket As Market, ByVal poTickData As Market.TickData)


    <Obsolete("This event is no longer supported.")> _
    Public Event MarketBarData(ByVal poMarket As Market, ByVal poBarData As Market.BarData)


    <Obsolete("This event is no longer supported.")> _
    Public Event ChartDataRequestFailed(ByVal poMarket As Market, ByVal psRequestID As String)

#End Region

    ''' <summary>
    ''' The market data source this list belongs to. It is declared WithEvents so that
    ''' moData_MarketDetails receives its MarketDetails event. It is also used for sending messages,
    ''' for filter registration and for reaching the Host.
    ''' </summary>
    Private WithEvents moData As MarketData
    ''' <summary>
    ''' True for the master list. A master list ignores Refresh and moData_MarketDetails, and it
    ''' raises no MarketListComplete from ProcessDetailsMulti.
    ''' </summary>
    Private mbMaster As Boolean
    ''' <summary>
    ''' The primary store, keyed by MarketID. Count, enumeration, Contains and the string indexer
    ''' read it directly, and Add is the only place that inserts into it.
    ''' </summary>
    Private moHash As Dictionary(Of String, Market)
    ''' <summary>
    ''' A sorted snapshot of the moHash values, built on demand by GetSortedList. Nothing means the
    ''' snapshot is stale, and Add resets it before inserting.
    ''' </summary>
    Private moSortedMarketList As ArrayList = Nothing
    ''' <summary>
    ''' Maps a MarketIdent to its Market, for messages that address a market by ident instead of by
    ''' MarketID. Only ProcessIdent fills it, so an ident-addressed message that arrives before its
    ''' ident message finds no market and is dropped.
    ''' </summary>
    Private moMarketIdents As Hashtable

    ''' <summary>
    ''' Filter criteria, set once by the second constructor and sent by Refresh. On a master list
    ''' they keep their default values. In moData_MarketDetails, a zero expiry, ContractType.Any and
    ''' StrategyType.Any each act as wildcards.
    ''' </summary>
    Private msFilterID As String
    Private msExchangeID As String
    Private msContractID As String
    Private miExpiryDate As Integer
    Private menContractType As ContractType
    Private menStrategyType As StrategyType
    Private mbIncludeExpired As Boolean

    ''' <summary>
    ''' Refresh clears mbComplete, and arriving results set it again. mbPending blocks a second
    ''' Refresh, and only ProcessFilterResult clears it.
    ''' </summary>
    Private mbComplete As Boolean
    Private mbPending As Boolean

    ''' <summary>
    ''' Master list constructor. No filter ID is created and nothing is registered with MarketData,
    ''' so this list is filled only through ProcessDetails, ProcessDetailsMulti and
    ''' ProcessFilterResult.
    ''' </summary>
    Friend Sub New(ByVal poData As MarketData, ByVal pbMaster As Boolean)

        moHash = New Dictionary(Of String, Market)
        moMarketIdents = New Hashtable

        moData = poData
        mbMaster = pbMaster

    End Sub

    Friend Sub New(ByVal poData As MarketData, ByVal psExchangeID As String, ByVal psContractID As String, _
                   ByVal piExpiryDate As Integer, ByVal penContractType As ContractType, ByVal penStrategyType As StrategyType, _
                   ByVal pbIncludeExpired As Boolean)

        moHash = New Dictionary(Of String, Market)
        moMarketIdents = New Hashtable

        moData = poData
        mbMaster = False

        ' Each filter list gets a fresh upper-case GUID, so two lists with identical criteria
        ' still have distinct IDs. Refresh sends this ID with its request.
        msFilterID = UCase(System.Guid.NewGuid.ToString)
        msExchangeID = psExchangeID
        msContractID = psContractID
        miExpiryDate = piExpiryDate
        menContractType = penContractType
        menStrategyType = penStrategyType
        mbIncludeExpired = pbIncludeExpired

        ' Called after every criterion is stored, so the list handed to MarketData already carries
        ' its complete filter.
        moData.AddFilter(Me, msFilterID)

    End Sub

    ''' <summary>
    ''' Positional access uses the sorted snapshot, not the dictionary, so index 0 is the first
    ''' market in MarketComparer order. An index outside 0 to Count - 1 throws from ArrayList.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Market
        Get
            Return CType(GetSortedList().Item(index), Market)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an unknown MarketID instead of throwing, because TryGetValue leaves
    ''' moMarket as Nothing on a miss.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal MarketID As String) As Market
        Get
            Dim moMarket As Market = Nothing

            moHash.TryGetValue(MarketID, moMarket)

            Return moMarket
        End Get
    End Property

    Public Function Contains(ByVal MarketID As String) As Boolean
        Return moHash.ContainsKey(MarketID)
    End Function

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return moHash.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the dictionary values in dictionary order. That order need not match the sorted
    ''' order used by the integer indexer and by CopyTo.
    ''' </summary>
    Public Function GetEnumerator() As Collections.IEnumerator Implements ICollection.GetEnumerator
        GetEnumerator = moHash.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Copies the MarketID-to-Market pairs into a new Hashtable. Only the table is new; the Market
    ''' objects are shared with this list.
    ''' </summary>
    Public Function Clone() As Hashtable
        Return New Hashtable(moHash)
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        ' Copies the markets in sorted order, starting at the given index of the target array.
        GetSortedList().CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds the snapshot only when the cache is Nothing, which means on first use or after an
    ''' Add. Later calls return that same ArrayList instance, not a copy, until the next Add
    ''' invalidates it.
    ''' </summary>
    Public Function GetSortedList() As ArrayList

        If moSortedMarketList Is Nothing Then
            moSortedMarketList = New ArrayList(moHash.Values)
            moSortedMarketList.Sort(New MarketComparer)
        End If

        Return moSortedMarketList

    End Function


    ''' <summary>
    ''' Looks up this list's ExchangeID in the exchange collection, then looks up its ContractID in
    ''' that exchange's contracts. Returns Nothing if the exchange is missing or if any step throws;
    ''' the exception is traced.
    ''' </summary>
    Friend Function GetContract() As Contract

        GetContract = Nothing

        Try
            Dim moExchange As Exchange = moData.Exchanges.Item(ExchangeID)
            If Not moExchange Is Nothing Then
                GetContract = moExchange.Contracts(ContractID)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketList::GetContract Error: {0}", ex.ToString), "Error")
        End Try

    End Function

    ''' <summary>
    ''' Walks the sorted snapshot and returns the first enabled market whose strategy type and
    ''' details both match. If none matches and pbReturnSomething is True, the first market in
    ''' sorted order is returned, even if it is disabled or mismatched. An empty list gives Nothing
    ''' in every case.
    ''' </summary>
    Friend Function GetFirstMarket(ByVal penStrategyType As StrategyType, ByVal psMarketDetails As String, ByVal pbReturnSomething As Boolean) As Market

        Dim moArrayList As ArrayList
        moArrayList = GetSortedList()

        For Each poMarket As Market In moArrayList
            If poMarket.Enabled Then
                If poMarket.StrategyType = penStrategyType Then
                    If poMarket.Details = psMarketDetails Then
                        Return poMarket
                    End If
                End If
            End If
        Next

        If moArrayList.Count > 0 Then
            If pbReturnSomething Then
                Return CType(moArrayList.Item(0), Market)
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Collects the enabled option, call and put markets of the given strategy that share one
    ''' expiry. A piExpiry of zero (Integer Nothing) means taking the expiry of the first qualifying
    ''' market in sorted order. For example, with qualifying expiries 5, 5, 7 in that order,
    ''' miExpiry becomes 5 and two markets are returned. A nonzero piExpiry keeps only exact
    ''' matches.
    ''' </summary>
    Friend Function GetFirstOptionMarkets(ByVal penStrategyType As StrategyType, ByVal piExpiry As Integer) As ArrayList

        Dim moArrayList As New ArrayList()

        Try
            Dim moArrayList2 As ArrayList = GetSortedList()

            Dim miExpiry As Integer = piExpiry

            For Each poMarket As Market In moArrayList2
                If poMarket.Enabled Then
                    If poMarket.StrategyType = penStrategyType Then
                        If poMarket.ContractType = ContractType.Option OrElse poMarket.ContractType = ContractType.OptionCall OrElse poMarket.ContractType = ContractType.OptionPut Then
                            If miExpiry = Nothing Then
                                miExpiry = poMarket.ExpiryDate
                            End If
                            If poMarket.ExpiryDate = miExpiry Then
                                moArrayList.Add(poMarket)
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' An exception stops the scan, and the markets gathered so far are still returned.
            Trace.WriteLine(String.Format("MarketList::GetFirstOptionMarkets Error: {0}", ex.ToString), "Error")
        End Try

        Return moArrayList

    End Function

    ''' <summary>
    ''' Forwards the message to MarketData and returns its success flag. Refresh stores this flag as
    ''' the pending state.
    ''' </summary>
    Friend Function SendMessage(ByVal poMessage As Messages.Message) As Boolean

        Return moData.SendMessage(poMessage)

    End Function

    ''' <summary>
    ''' Resubscribes each market currently held, whether or not it is enabled.
    ''' </summary>
    Friend Sub InitialiseConnectionData()

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("MarketList::InitialiseConnectionData Resubscribing to markets", "API")

        Dim moMarket As Market

        For Each moMarket In moHash.Values
            moMarket.Resubscribe()
        Next

    End Sub

    ''' <summary>
    ''' Forwards the teardown to each held market. The markets stay in the list, so a later
    ''' InitialiseConnectionData can resubscribe them.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()

        For Each moMarket As Market In moHash.Values
            moMarket.DeInitialiseConnectionData()
        Next

    End Sub


    ''' <summary>
    ''' A non-empty MarketID takes priority, and the ident table is used only when it is empty.
    ''' Either way, a message for a market not in this list is ignored.
    ''' </summary>
    Friend Sub ProcessDepth2(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketDepth2 = CType(poMessage, Messages.MsgMarketDepth2)
        Dim moMarket As Market = Nothing

        If moMessage.MarketID <> "" Then
            moMarket = Me.Item(moMessage.MarketID)
        Else
            ' A Hashtable returns Nothing for a missing key, so an unknown ident falls through to
            ' the Nothing check instead of throwing.
            moMarket = CType(moMarketIdents(moMessage.MarketIdent), Market)
        End If

        If Not moMarket Is Nothing Then
            moMarket.ProcessDepth2(moMessage)
        End If

    End Sub

    ''' <summary>
    ''' Like the other MarketID-addressed processors below, this casts to the specific message type,
    ''' so passing the wrong type raises InvalidCastException. Messages for markets not in this list
    ''' are dropped.
    ''' </summary>
    Friend Sub ProcessDepthTrade(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketDepthTrade2 = CType(poMessage, Messages.MsgMarketDepthTrade2)
        Dim moMarket As Market

        moMarket = Me.Item(moMessage.MarketID)
        If Not moMarket Is Nothing Then
            moMarket.ProcessDepthTrade(moMessage)
        End If

    End Sub

    Friend Sub ProcessSettlement(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketSettlement = CType(poMessage, Messages.MsgMarketSettlement)
        Dim moMarket As Market

        moMarket = Me.Item(moMessage.MarketID)
        If Not moMarket Is Nothing Then
            moMarket.ProcessSettlement(moMessage)
        End If

    End Sub

    ''' <summary>
    ''' Ident-only variant: the market is found solely through moMarketIdents and receives only the
    ''' message's Settlement part, not the whole message.
    ''' </summary>
    Friend Sub ProcessSettlement2(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketSettlement2 = CType(poMessage, Messages.MsgMarketSettlement2)
        Dim moMarket As Market

        moMarket = CType(moMarketIdents(moMessage.MarketIdent), Market)

        If Not moMarket Is Nothing Then
            moMarket.ProcessSettlement(moMessage.Settlement)
        End If

    End Sub

    Friend Sub ProcessSnapshot(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketSnapshot = CType(poMessage, Messages.MsgMarketSnapshot)
        Dim moMarket As Market

        moMarket = Me.Item(moMessage.MarketID)
        If Not moMarket Is Nothing Then
            moMarket.ProcessSnapshot(moMessage)
        End If

    End Sub

    Friend Sub ProcessHighLow(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketHighLow = CType(poMessage, Messages.MsgMarketHighLow)
        Dim moMarket As Market

        moMarket = Me.Item(moMessage.MarketID)
        If Not moMarket Is Nothing Then
            moMarket.ProcessHighLow(moMessage)
        End If

    End Sub

    ''' <summary>
    ''' Ident-addressed like ProcessSettlement2, and passes on only the HighLow part.
    ''' </summary>
    Friend Sub ProcessHighLow2(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketHighLow2 = CType(poMessage, Messages.MsgMarketHighLow2)
        Dim moMarket As Market

        moMarket = CType(moMarketIdents(moMessage.MarketIdent), Market)

        If Not moMarket Is Nothing Then
            moMarket.ProcessHighLow(moMessage.HighLow)
        End If

    End Sub

    Friend Sub ProcessPriceLimits(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketPriceLimits = CType(poMessage, Messages.MsgMarketPriceLimits)
        Dim moMarket As Market

        moMarket = Me.Item(moMessage.MarketID)
        If Not moMarket Is Nothing Then
            moMarket.ProcessPriceLimits(moMessage)
        End If

    End Sub

    Friend Sub ProcessTradeVolume(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketTradeVolume = CType(poMessage, Messages.MsgMarketTradeVolume)
        Dim moMarket As Market

        moMarket = Me.Item(moMessage.MarketID)
        If Not moMarket Is Nothing Then
            moMarket.ProcessTradeVolume(moMessage)
        End If

    End Sub

    Friend Sub ProcessTradeHistory(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketTradeHistory = CType(poMessage, Messages.MsgMarketTradeHistory)
        Dim moMarket As Market

        moMarket = Me.Item(moMessage.MarketID)
        If Not moMarket Is Nothing Then
            moMarket.ProcessTradeHistory(moMessage)
        End If

    End Sub

    ''' <summary>
    ''' Returns the existing market for the MarketID, or creates one. A new market gets its details
    ''' applied before Add, so it already carries its IDs when inserted. Add attaches the forwarding
    ''' handlers afterwards, so events raised during that first ProcessDetails do not reach this
    ''' list's subscribers. An existing market is updated only when pbIncludeExpired is False; with
    ''' True it is returned unchanged.
    ''' </summary>
    Friend Function ProcessDetails(ByVal poMessage As Messages.Message, ByVal pbIncludeExpired As Boolean) As Market

        Dim moMessage As Messages.MsgMarketDetails = CType(poMessage, Messages.MsgMarketDetails)

        ProcessDetails = Me.Item(moMessage.MarketID)

        If ProcessDetails Is Nothing Then
            ProcessDetails = New Market(moData, moMessage.MarketID)
            ProcessDetails.ProcessDetails(moMessage)
            Add(ProcessDetails)
        Else
            If pbIncludeExpired = False Then
                ProcessDetails.ProcessDetails(moMessage)
            End If
        End If

    End Function

    ''' <summary>
    ''' The old entry for this ident is removed first because Hashtable.Add throws on a duplicate
    ''' key; this lets an ident be rebound to another market. If the MarketID is not yet in the
    ''' list, the ident stays unmapped and the miss is traced. Details must therefore be processed
    ''' before the ident message.
    ''' </summary>
    Friend Sub ProcessIdent(ByVal poMessage As Messages.Message)

        Dim moMessage As Messages.MsgMarketIdent = CType(poMessage, Messages.MsgMarketIdent)
        Dim moMarket As Market

        moMarketIdents.Remove(moMessage.MarketIdent)

        moMarket = Me.Item(moMessage.MarketID)
        If moMarket IsNot Nothing Then
            moMarketIdents.Add(moMessage.MarketIdent, moMarket)
        Else
            Trace.WriteLine(String.Format("MarketList::ProcessIdent MarketID [{0}] not found for MarketIdent [{1}]", moMessage.MarketID, moMessage.MarketIdent), "Error")
        End If

    End Sub

    ''' <summary>
    ''' Runs each inner message through ProcessDetails and returns the markets in message order, new
    ''' and existing alike. A filter list then marks itself complete and raises MarketListComplete
    ''' once for the whole batch; the master list raises nothing.
    ''' </summary>
    Friend Function ProcessDetailsMulti(ByVal poMessage As Messages.Message, ByVal pbIncludeExpired As Boolean) As ArrayList

        Dim moMessage As Messages.MsgMarketDetailsMulti = CType(poMessage, Messages.MsgMarketDetailsMulti)
        Dim moMarket As Market

        ProcessDetailsMulti = New ArrayList()

        For Each loMsg As Messages.Message In moMessage
            moMarket = Me.ProcessDetails(loMsg, pbIncludeExpired)
            ProcessDetailsMulti.Add(moMarket)
        Next

        If mbMaster = False Then
            mbComplete = True
            RaiseMarketListComplete(Me)
        End If

    End Function

    ''' <summary>
    ''' Adds each market from a filter response, with Add skipping any already present. It then
    ''' marks the list complete and no longer pending, so Refresh may send again. MarketListComplete
    ''' is raised even when poCol is empty.
    ''' </summary>
    Friend Sub ProcessFilterResult(ByVal poCol As ArrayList)

        Dim moMarket As Market

        For Each moMarket In poCol
            Add(moMarket)
        Next

        mbComplete = True
        mbPending = False
        RaiseMarketListComplete(Me)

    End Sub

    ''' <summary>
    ''' Only a MarketID not yet in the dictionary is inserted, so each market's events are hooked up
    ''' and forwarded once. Duplicates are silently ignored.
    ''' </summary>
    Private Sub Add(ByVal poMarket As Market)

        If moHash.ContainsKey(poMarket.MarketID) = False Then

            '-- this NEEDS to be null cus if we ask for it it will regenerate it with all
            '-- the old data. this is not a good idea cus the new item has not yet been added!
            moSortedMarketList = Nothing

            Try

                ' The market is inserted before its events are hooked. If an AddHandler throws,
                ' the market stays in the dictionary and the error is traced.
                moHash.Item(poMarket.MarketID) = poMarket

                ' Each Market event is routed to a private handler that re-raises it as the
                ' matching list event.
                AddHandler poMarket.MarketDetails, AddressOf Me.MarketDetailsHandler
                AddHandler poMarket.MarketDepthUpdate, AddressOf Me.MarketDepthUpdateHandler
                AddHandler poMarket.MarketDepthTrade, AddressOf Me.MarketDepthTradeHandler
                AddHandler poMarket.MarketHighLow, AddressOf Me.MarketHighLowHandler
                AddHandler poMarket.MarketTradeVolume, AddressOf Me.MarketTradeVolumeHandler
                AddHandler poMarket.MarketTradeHistory, AddressOf Me.MarketTradeHistoryHandler
                AddHandler poMarket.MarketSettlement, AddressOf Me.MarketSettlementHandler
                AddHandler poMarket.MarketCheckSubscription, AddressOf Me.MarketCheckSubscriptionHandler


            Catch ex As Exception
                Trace.WriteLine("MarketList::Add Error: " & ex.ToString, "Error")
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Applies to filter lists only: every market announced by MarketData is tested against the
    ''' stored criteria. ExchangeID and ContractID must match exactly, while an expiry of zero,
    ''' ContractType.Any and StrategyType.Any accept any value. A match is added, which does nothing
    ''' if it is already present. FilterMarketDetails is raised on every matching announcement,
    ''' including repeats for markets already held.
    ''' </summary>
    Private Sub moData_MarketDetails(ByVal poMarket As Market) Handles moData.MarketDetails

        If mbMaster = False Then
            If poMarket.ExchangeID = msExchangeID Then
                If poMarket.ContractID = msContractID Then
                    If poMarket.ExpiryDate = miExpiryDate OrElse miExpiryDate = Nothing Then
                        If poMarket.ContractType = menContractType OrElse menContractType = ContractType.Any Then
                            If poMarket.StrategyType = menStrategyType OrElse menStrategyType = StrategyType.Any Then
                                Add(poMarket)
                                RaiseFilterMarketDetails(poMarket)
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends a filter request for a filter list unless one is already pending; on the master list
    ''' it does nothing. Complete becomes False at once and mbPending takes the send result. A
    ''' failed send leaves the list ready for another Refresh, while a successful send blocks
    ''' further requests until ProcessFilterResult runs.
    ''' </summary>
    Public Sub Refresh()

        If mbMaster = False Then
            If mbPending = False Then
                mbComplete = False

                Dim oMessage As New Messages.MsgMarketFilterRequest
                oMessage.FilterID = msFilterID
                oMessage.ExchangeID = msExchangeID
                oMessage.ContractID = msContractID
                oMessage.ExpiryDate = miExpiryDate
                oMessage.ContractType = menContractType
                oMessage.StrategyType = menStrategyType
                oMessage.IncludeExpired = mbIncludeExpired
                mbPending = Me.SendMessage(oMessage)
            End If
        End If

    End Sub

    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Public ReadOnly Property IncludeExpired() As Boolean
        Get
            Return mbIncludeExpired
        End Get
    End Property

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

    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return miExpiryDate
        End Get
    End Property

    Public ReadOnly Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
    End Property

    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return menStrategyType
        End Get
    End Property

    ''' <summary>
    ''' Comes from MarketData, so every list built on the same data shares one Host.
    ''' </summary>
    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property

    ''' <summary>
    ''' The handlers below are attached to each market in Add. They forward to the raisers, which
    ''' keep subscriber exceptions from reaching the Market.
    ''' </summary>
    Private Sub MarketDetailsHandler(ByVal poMarket As Market)

        RaiseMarketDetails(poMarket)

    End Sub

    Private Sub MarketDepthUpdateHandler(ByVal poMarket As Market)

        RaiseMarketDepthUpdate(poMarket)

    End Sub

    Private Sub MarketDepthTradeHandler(ByVal poMarket As Market, ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As Date)

        RaiseMarketDepthTrade(poMarket, piLastTradeTicks, piLastTradeVolume, piLastTradeTotalVolume, piTotalTradedVolume, pbDueToSpread, penAtBidOrOffer, pdTime)

    End Sub

    Private Sub MarketSettlementHandler(ByVal poMarket As Market)

        RaiseMarketSettlement(poMarket)

    End Sub

    Private Sub MarketHighLowHandler(ByVal poMarket As Market)

        RaiseMarketHighLow(poMarket)

    End Sub

    Private Sub MarketTradeVolumeHandler(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)

        RaiseMarketTradeVolume(poMarket, poChanges)

    End Sub

    Private Sub MarketTradeHistoryHandler(ByVal poMarket As Market)

        RaiseMarketTradeHistory(poMarket)

    End Sub

    ''' <summary>
    ''' The ByRef arguments pass straight through, so a subscriber's changes to the buffer or the
    ''' levels flow back to the caller of this handler.
    ''' </summary>
    Private Sub MarketCheckSubscriptionHandler(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)

        RaiseMarketCheckSubscription(poMarket, penDepthBuffer, penDepthLevels)

    End Sub

    ''' <summary>
    ''' Returns the Host's lock object, so locking on this list and locking on the Host use the same
    ''' monitor.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return moData.Host.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' All four lock methods delegate to the Host with the same arguments. The lock state therefore
    ''' lives on the Host, not on this list, and is shared with every other user of that Host.
    ''' </summary>
    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock()
        moData.Host.EnterLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock(ByVal psTag As String)
        moData.Host.EnterLock(psTag)
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock()
        moData.Host.ExitLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock(ByVal psTag As String)
        moData.Host.ExitLock(psTag)
    End Sub

End Class
