' Keeps the orders of one account in one market in a store keyed by UniqueID that also keeps their
' order, and turns incoming update, performance and day-change messages into grouped notifications
' raised as events. Each inbound handler looks orders up by UniqueID and hands its part of the
' message to the Order. It then gathers the touched orders into an UpdateList so that each event
' fires once per message. Added and performance notices are held back until the account is
' complete, and ProcessAccountComplete then announces every held order at once. Outbound work goes
' through the Submission, Revision, Pull and StatusRequest batches, which build one message per
' send and route it through the host, whose lock this list also shares.
Option Strict On
Option Explicit On

Imports T4.Messages

Public Class OrderList
    Implements System.Collections.ICollection

    ''' <summary>
    ''' Batch limit shared by all four batch classes through their MaxBatchOrders field. A batch
    ''' that already holds this many orders either sends itself and starts a fresh batch, or refuses
    ''' the next order by returning Nothing, depending on the auto-send argument.
    ''' </summary>
    Const mciMaxBatchOrders As Integer = 16

#Region " Public events"
    ''' <summary>
    ''' These events are Friend, so only code in the same assembly can attach handlers. Each passes
    ''' this list as the sender together with an UpdateList, which holds any order at most once.
    ''' </summary>
    Friend Event OrderAdded(ByVal poList As OrderList, ByVal poOrders As UpdateList)
    Friend Event OrderUpdate(ByVal poList As OrderList, ByVal poOrders As UpdateList)
    Friend Event OrderRemoved(ByVal poList As OrderList, ByVal poOrders As UpdateList)
    ''' <summary>
    ''' The fill events carry a single order and trade instead of a list; in this class they are
    ''' raised only through OnOrderFill and OnOrderFillLeg.
    ''' </summary>
    Friend Event OrderFill(ByVal poList As OrderList, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
    Friend Event OrderFillLeg(ByVal poList As OrderList, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
    Friend Event OrderPerformance(ByVal poList As OrderList, ByVal poOrders As UpdateList)
#End Region

#Region " Private member variables"
    Private moHost As Host
    Private moMarket As Market
    Private moAccount As Account
    ''' <summary>
    ''' Single store of orders, read both by position (Item(Integer), ProcessAccountComplete,
    ''' ProcessDayChange) and by UniqueID key (Item(String), Contains, the Process methods).
    ''' </summary>
    Private moHA As New HashArrayList
#End Region

#Region " Class construction"
    ''' <summary>
    ''' The host, account and market are fixed for the life of the list. UpdateLists built where no
    ''' message is at hand take their AccountID and MarketID from these fields.
    ''' </summary>
    Friend Sub New(ByVal poAccount As Account, ByVal poMarket As Market, ByVal poHost As Host)
        MyBase.New()

        moHost = poHost
        moAccount = poAccount
        moMarket = poMarket
    End Sub
#End Region

#Region " Internal host interface functions"
    ''' <summary>
    ''' Every outbound batch message (submission, revision, pull, status request) reaches the host
    ''' through this method, always passing False as the host's second argument.
    ''' </summary>
    Friend Sub SendMessage(ByVal poMessage As Message)
        moHost.SendMessage(poMessage, False)
    End Sub

    ''' <summary>
    ''' Routes a history message to the order with the same UniqueID. If the order is not held, the
    ''' call ends in an exception, and so does any failure inside the order. Either way it is traced
    ''' under the "Error" category and swallowed, so the caller never sees it.
    ''' </summary>
    Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)
        Try
            Dim loOrder As Order

            loOrder = Me.Item(poMessage.UniqueID)
            loOrder.ProcessOrderHistory(poMessage)

        Catch loEx As Exception
            Trace.WriteLine(String.Format("OrderList::ProcessOrderHistory Error: {0}", loEx.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Applies each sub-message of a multi-update to its order and returns the latest Order.Time,
    ''' in ticks, among the orders it touched, or 0 when none were touched. Orders it has not seen
    ''' before are created only from full OrderUpdate messages. New and changed orders are reported
    ''' through separate events. Performance data gathered by the orders is sent back through the
    ''' host once, after the loop.
    ''' </summary>
    Friend Function ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateMulti, ByVal pbAccountComplete As Boolean) As Long
        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order updates: {0}", poMessage.ToXML()), "API")
        End If

        ' Starts at 0 so that the Math.Max calls keep the largest time. For example, touched
        ' orders stamped at 100 and 250 ticks return 250, and a message whose every element is
        ' skipped returns 0.
        Dim loHighestTime As Long = 0
        ' New orders and changed orders go into separate lists so listeners get OrderAdded and
        ' OrderUpdate apart. Both lists copy the message's Historical flag.
        Dim loUpdateList As New OrderList.UpdateList(poMessage.AccountID, poMessage.MarketID)
        loUpdateList.Historical = poMessage.Historical
        Dim loAddList As New OrderList.UpdateList(poMessage.AccountID, poMessage.MarketID)
        loAddList.Historical = poMessage.Historical
        ' Filled in by the Order process methods during the loop. It is sent only if at least one
        ' entry was added.
        Dim loPerformance As New MsgOrderPerformance3
        loPerformance.AccountID = poMessage.AccountID
        loPerformance.MarketID = poMessage.MarketID

        ' Set by any failed update. It lets OrderUpdate fire even before the account is complete,
        ' so failures are not held back.
        Dim lbFailed As Boolean = False

        ' Elements are read through the MessageArray base and each is cast to MsgOrderUpdateBase.
        ' An element of any other type throws InvalidCastException, which this method does not
        ' catch.
        For liIndex As Integer = 0 To CType(poMessage, MessageArray).Count - 1
            Dim loUpdate As MsgOrderUpdateBase = CType(CType(poMessage, MessageArray).Item(liIndex), MsgOrderUpdateBase)

            Dim loOrder As Order = Me.Item(loUpdate.UniqueID)

            ' Orders not yet in the list are created only from a full OrderUpdate message. Failed,
            ' status and trade messages carry too little to build an Order, so they are traced and
            ' dropped. A complete update arriving later still adds the order.
            If loOrder Is Nothing Then
                ' // Only add complete updates to the list.
                ' // This could happen if we sneak in here before the account complete message
                ' // but after a "Complete" status orders has been set. It's possible because
                ' // we kick off account complete processing on a thread and we leave the account
                ' // request result processing function prior to this actually happening.
                '// Another alternative is to queue status orders to the end of the account complete processing.
                If loUpdate.MessageType = MessageType.OrderUpdate Then
                    ' The order is built from the full update, then added with pbRaiseEvent False
                    ' so it is announced once, through loAddList, and not once by Add as well.
                    loOrder = New Order(moHost, Me, CType(loUpdate, MsgOrderUpdate))
                    Add(loOrder, False)
                    loAddList.Add(loOrder)
                    ' New orders count towards the returned highest time, the same as updated
                    ' ones.
                    loHighestTime = Math.Max(loHighestTime, loOrder.Time.Ticks)
                Else
                    Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order not found and not a complete update: {0}", loUpdate.UniqueID), "Warning")
                End If
            Else
                ' A message type not listed here takes no action, yet the order still goes into
                ' loUpdateList below and is reported as updated.
                Select Case loUpdate.MessageType
                    Case MessageType.OrderUpdate
                        loOrder.ProcessOrderUpdate(loUpdate, loPerformance)

                    Case MessageType.OrderUpdateFailed
                        loOrder.ProcessOrderFailed(loUpdate, loPerformance)
                        lbFailed = True

                    Case MessageType.OrderUpdateStatus
                        loOrder.ProcessOrderStatus(loUpdate, loPerformance)

                    Case MessageType.OrderUpdateTrade
                        loOrder.ProcessOrderTrade(loUpdate, loPerformance)

                    Case MessageType.OrderUpdateTradeLeg
                        loOrder.ProcessOrderTradeLeg(loUpdate, loPerformance)

                End Select
                ' UpdateList.Add skips IDs it already holds, so several sub-messages for one order
                ' yield a single entry.
                loUpdateList.Add(loOrder)
                loHighestTime = Math.Max(loHighestTime, loOrder.Time.Ticks)
            End If
        Next

        ' Before the account is complete no OrderAdded is raised here. The orders are already in
        ' the store, so ProcessAccountComplete's single OrderAdded for every held order includes
        ' them.
        If loAddList.Count > 0 Then
            If pbAccountComplete Then
                RaiseEvent OrderAdded(Me, loAddList)
            End If
        End If

        If loUpdateList.Count > 0 Then
            ' Once any element has failed, the whole update list is raised, not just the failed
            ' orders, even when the account is not yet complete.
            If pbAccountComplete OrElse lbFailed Then
                RaiseEvent OrderUpdate(Me, loUpdateList)
            End If
        End If

        If loPerformance.Count > 0 Then
            ' Performance goes out through the host's DelaySendMessage, not this list's
            ' SendMessage. It is skipped when no Order method added an entry.
            moHost.DelaySendMessage(loPerformance)
        End If

        Return loHighestTime
    End Function

    ''' <summary>
    ''' Hands each performance entry to the order with its UniqueID, passing both the whole message
    ''' and that entry. Entries for orders not held are skipped. Orders whose
    ''' ProcessOrderPerformance returns True are reported, but only once the account is complete;
    ''' before then the list is dropped, and this class keeps nothing to replay it later.
    ''' </summary>
    Friend Sub ProcessOrderPerformance(ByVal poMessage As T4.Messages.MsgOrderPerformance3, ByVal pbAccountComplete As Boolean)
        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::ProcessOrderPerformance Orders: {0}", poMessage.ToXML()), "API")
        End If

        Dim loSendList As New OrderList.UpdateList(poMessage.AccountID, poMessage.MarketID)
        ' Always non-historical here, unlike ProcessOrderUpdate, which copies the flag from its
        ' message.
        loSendList.Historical = False

        Dim loOrder As Order
        For liPerfLoop As Integer = 0 To poMessage.Count - 1
            Dim loPerf As T4.Messages.MsgOrderPerformance3.Order = poMessage.Item(liPerfLoop)
            loOrder = Me.Item(loPerf.UniqueID)

            If Not loOrder Is Nothing Then
                If loOrder.ProcessOrderPerformance(poMessage, loPerf) Then
                    loSendList.Add(loOrder)
                End If
            End If
        Next

        If loSendList.Count > 0 Then
            If pbAccountComplete Then
                RaiseEvent OrderPerformance(Me, loSendList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Announces every held order in store order as one OrderAdded marked Historical. The list
    ''' carries the IDs this OrderList was built with, because no message is at hand. An empty store
    ''' raises nothing.
    ''' </summary>
    Friend Sub ProcessAccountComplete()
        Dim loUpdateList As New OrderList.UpdateList(moAccount.AccountID, moMarket.MarketID)
        loUpdateList.Historical = True

        Dim loOrder As Order
        ' Walks positions 0 to Count - 1 and reads each order through the integer Item overload.
        For liIndex As Integer = 0 To (moHA.Count - 1)
            loOrder = Me.Item(liIndex)
            loUpdateList.Add(loOrder)
        Next

        If loUpdateList.Count > 0 Then
            RaiseEvent OrderAdded(Me, loUpdateList)
        End If
    End Sub

    ''' <summary>
    ''' Drops orders that are no longer working and whose trade date is earlier than the message's,
    ''' then reports them in one OrderRemoved. Working orders always stay. If the message's trade
    ''' date has zero ticks, every non-working order goes, whatever its date.
    ''' </summary>
    Friend Sub ProcessDayChange(ByVal poMessage As MsgAccountDayChange)
        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::ProcessDayChange: {0}", poMessage.ToXML()), "API")
        End If

        Dim loRemoved As New OrderList.UpdateList(poMessage.AccountID, poMessage.MarketID)
        Dim loOrder As Order

        ' Walks from the last position down, so a removal at liOrder does not move the positions
        ' still to be visited. All of those are lower than liOrder.
        For liOrder As Integer = moHA.Count - 1 To 0 Step -1
            loOrder = CType(moHA(liOrder), Order)

            If Not loOrder.IsWorking Then
                ' Worked case with a message trade date D. A finished order dated the day before D
                ' is removed, a finished order dated D stays, and a working order dated the day
                ' before D stays. With a zero-tick message date, both finished orders are removed.
                If (poMessage.TradeDate.Ticks = 0) OrElse (loOrder.TradeDate < poMessage.TradeDate) Then
                    loRemoved.Add(loOrder)
                    moHA.Remove(liOrder)
                End If
            End If
        Next

        If loRemoved.Count > 0 Then
            ' One event for all removed orders. The list leaves Historical at its default and uses
            ' the message's account and market IDs.
            RaiseEvent OrderRemoved(Me, loRemoved)
        End If
    End Sub
#End Region

#Region "Public insert orders API"
    ''' <summary>
    ''' Converts the limit and stop prices to ticks through this list's market and calls the tick
    ''' overload. The default stop price of 0.0 is converted as well, not passed through as 0 ticks.
    ''' </summary>
    Friend Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal pdblLimitPrice As Double, _
                                   Optional ByVal pdblStopPrice As Double = 0.0, _
                                   Optional ByVal penOpenClose As OpenClose = OpenClose.Undefined, _
                                   Optional ByVal psTag As String = "", _
                                   Optional ByVal piTrailTicks As Integer = 0, _
                                   Optional ByVal penActivationType As ActivationType = ActivationType.Immediate, _
                                   Optional ByVal psActivationValue As String = "", _
                                   Optional ByVal poUserRouting As UserRouting = Nothing, _
                                   Optional ByVal poAccountRouting As AccountRouting = Nothing _
                                   ) As Order
        Return SubmitNewOrder(penBuySell, _
                              penPriceType, _
                              penTimeType, _
                              piVolume, _
                              moMarket.ConvertPrice(pdblLimitPrice), _
                              moMarket.ConvertPrice(pdblStopPrice), _
                              penOpenClose, _
                              psTag, _
                              piTrailTicks, _
                              penActivationType, _
                              psActivationValue, _
                              poUserRouting, _
                              poAccountRouting _
                              )
    End Function
    ''' <summary>
    ''' Builds one order with no trail revision values, primary user True, max show 0 and no user.
    ''' It adds the order to the store, raising OrderAdded, and only then calls Submit. Listeners
    ''' therefore see the order before its submit runs, and the order can already be found by
    ''' UniqueID when updates for it come back.
    ''' </summary>
    Friend Function SubmitNewOrder(ByVal penBuySell As BuySell, _
                                   ByVal penPriceType As PriceType, _
                                   ByVal penTimeType As TimeType, _
                                   ByVal piVolume As Integer, _
                                   ByVal piLimitTicks As Integer, _
                                   Optional ByVal piStopTicks As Integer = 0, _
                                   Optional ByVal penOpenClose As OpenClose = OpenClose.Undefined, _
                                   Optional ByVal psTag As String = "", _
                                   Optional ByVal piTrailTicks As Integer = 0, _
                                   Optional ByVal penActivationType As ActivationType = ActivationType.Immediate, _
                                   Optional ByVal psActivationValue As String = "", _
                                   Optional ByVal poUserRouting As UserRouting = Nothing, _
                                   Optional ByVal poAccountRouting As AccountRouting = Nothing _
                                   ) As Order

        Dim loOrder As Order = CreateNewOrder(penBuySell, _
                                              penPriceType, _
                                              penTimeType, _
                                              piVolume, _
                                              piLimitTicks, _
                                              piStopTicks, _
                                              penOpenClose, _
                                              psTag, _
                                              piTrailTicks, _
                                              0, _
                                              0, _
                                              penActivationType, _
                                              psActivationValue, _
                                              poUserRouting, _
                                              poAccountRouting, _
                                              True, _
                                              0, _
                                              Nothing _
                                              )
        Add(loOrder, True)
        loOrder.Submit()

        Return loOrder
    End Function

    ''' <summary>
    ''' Creates an order and fills in its submission fields, but neither stores it nor sends it.
    ''' SubmitNewOrder stores and submits it at once, while Submission queues it until its own
    ''' Submit.
    ''' </summary>
    Private Function CreateNewOrder(ByVal penBuySell As BuySell, _
                                           ByVal penPriceType As PriceType, _
                                           ByVal penTimeType As TimeType, _
                                           ByVal piVolume As Integer, _
                                           ByVal piLimitTicks As Integer, _
                                           ByVal piStopTicks As Integer, _
                                           ByVal penOpenClose As OpenClose, _
                                           ByVal psTag As String, _
                                           ByVal piTrailTicks As Integer, _
                                           ByVal piTrailRevisionInterval As Integer, _
                                           ByVal piTrailRevisionChange As Integer, _
                                           ByVal penActivationType As ActivationType, _
                                           ByVal psActivationValue As String, _
                                           ByVal poUserRouting As UserRouting, _
                                           ByVal poAccountRouting As AccountRouting, _
                                           ByVal pbPrimaryUser As Boolean, _
                                           ByVal piMaxShow As Integer, _
                                           ByVal poUser As User _
                                           ) As Order

        Dim loOrder As New Order(moHost, Me)
        loOrder.CreateSubmit(moMarket, moAccount, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, piTrailRevisionInterval, piTrailRevisionChange, penActivationType, psActivationValue, poUserRouting, poAccountRouting, pbPrimaryUser, piMaxShow, poUser)

        Return loOrder
    End Function
#End Region

#Region " Order Lists "
    ''' <summary>
    ''' Each factory returns a new, empty batch bound to this list. The list keeps no reference to
    ''' its batches, so a batch that is never sent simply has no effect on the list.
    ''' </summary>
    Friend Function SubmitOrders() As OrderList.Submission
        Return New OrderList.Submission(Me)
    End Function

    Friend Function ReviseOrders() As OrderList.Revision
        Return New OrderList.Revision(Me)
    End Function

    Friend Function PullOrders() As OrderList.Pull
        Return New OrderList.Pull(Me)
    End Function

    ''' <summary>
    ''' Kept for callers that still use it; it returns a StatusRequest, which is itself marked
    ''' obsolete.
    ''' </summary>
    <Obsolete("This method is no longer supported.")> _
    Friend Function RequestStatusOrders() As OrderList.StatusRequest
        Return New OrderList.StatusRequest(Me)
    End Function
#End Region

#Region " Data manipulation "
    Friend Sub DeInitialiseConnectionData()
        ' // The list is not cleaned out here as its data is still used to
        ' // show the "actual" day at the login screen.

        Return
    End Sub
#End Region

#Region " Add orders to list "
    ''' <summary>
    ''' Stores the order under its UniqueID. When asked, it raises OrderAdded with a one-order list
    ''' whose account and market IDs come from the order itself, not from this list.
    ''' </summary>
    Friend Sub Add(ByVal poOrder As Order, Optional ByVal pbRaiseEvent As Boolean = True)
        Dim loUpdateList As OrderList.UpdateList

        moHA.Add(poOrder, poOrder.UniqueID)

        If pbRaiseEvent Then
            loUpdateList = New OrderList.UpdateList(poOrder.AccountID, poOrder.MarketID)
            loUpdateList.Add(poOrder)

            RaiseEvent OrderAdded(Me, loUpdateList)
        End If
    End Sub

    ''' <summary>
    ''' Stores every order in the collection. When asked, it raises a single OrderAdded using this
    ''' list's account and market IDs, and an empty collection raises nothing. Submission.Submit
    ''' relies on this to announce a whole batch at once.
    ''' </summary>
    Friend Sub Add(ByVal poCol As ArrayList, Optional ByVal pbRaiseEvent As Boolean = True)
        Dim loOrder As Order
        Dim loUpdateList As OrderList.UpdateList

        If pbRaiseEvent Then
            loUpdateList = New OrderList.UpdateList(moAccount.AccountID, moMarket.MarketID)

            For Each loOrder In poCol
                moHA.Add(loOrder, loOrder.UniqueID)

                loUpdateList.Add(loOrder)
            Next

            If loUpdateList.Count > 0 Then
                RaiseEvent OrderAdded(Me, loUpdateList)
            End If
        Else
            For Each loOrder In poCol
                moHA.Add(loOrder, loOrder.UniqueID)
            Next
        End If
    End Sub
#End Region

#Region " Public list functions "
    ''' <summary>
    ''' Positional read of the store; the order follows insertion, as adjusted by ProcessDayChange
    ''' removals.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Order
        Get
            Return CType(moHA(index), Order)
        End Get
    End Property

    ''' <summary>
    ''' Lookup by key. ProcessOrderUpdate and ProcessOrderPerformance read a Nothing result as an
    ''' order not held.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal UniqueID As String) As Order
        Get
            Return CType(moHA(UniqueID), Order)
        End Get
    End Property

    Public Function Contains(ByVal UniqueID As String) As Boolean
        Return moHA.Contains(UniqueID)
    End Function

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHA.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the store itself, not a snapshot, so its contents follow any change made by the
    ''' Process methods.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moHA.GetEnumerator
    End Function

    ' Returns a copy of the internal list
    Public Function Clone() As Hashtable
        Return moHA.CloneHash()
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub

    ''' <summary>
    ''' Always False: callers who need consistency must lock SyncRoot themselves.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Market() As T4.API.Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Account() As T4.API.Account
        Get
            Return moAccount
        End Get
    End Property

    Public ReadOnly Property Host() As T4.API.Host
        Get
            Return moHost
        End Get
    End Property
#End Region

#Region " Trading functions "
    ''' <summary>
    ''' Relay points through which fills reach listeners of this list. They raise the events at
    ''' once, whatever the account state.
    ''' </summary>
    Friend Sub OnOrderFill(ByVal poOrder As Order, ByVal poTrade As Order.Trade)
        RaiseEvent OrderFill(Me, poOrder, poTrade)
    End Sub

    Friend Sub OnOrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
        RaiseEvent OrderFillLeg(Me, poOrder, poTradeLeg)
    End Sub

    ''' <summary>
    ''' Reports one order straight away in a list carrying this list's IDs. It has no
    ''' account-complete check, unlike ProcessOrderUpdate.
    ''' </summary>
    Friend Sub OnOrderUpdate(ByVal poOrder As Order)
        Dim loSendList As New OrderList.UpdateList(moAccount.AccountID, moMarket.MarketID)
        loSendList.Add(poOrder)

        RaiseEvent OrderUpdate(Me, loSendList)
    End Sub
#End Region

#Region " Thread safety functions "
    ''' <summary>
    ''' Returns the host's lock object, so locking on an order list serialises with everything else
    ''' that locks the host.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return moHost.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' All four lock methods only forward to the host, with or without the tag.
    ''' </summary>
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

#Region "OrderList members"

    ''' <summary>
    ''' Grouped notification passed with the list events. Outside code can only read it, because Add
    ''' is Friend. Each order appears once by UniqueID, at the position of its first addition.
    ''' </summary>
    Public Class UpdateList
        Private moHa As New HashArrayList
        Public ReadOnly AccountID As String
        Public ReadOnly MarketID As String
        ''' <summary>
        ''' Writable flag. ProcessAccountComplete sets it True and ProcessOrderPerformance sets it
        ''' False, while ProcessOrderUpdate copies it from the message. Every other list here keeps
        ''' the default False.
        ''' </summary>
        Public Historical As Boolean

        Friend Sub New(ByVal psAccountID As String, ByVal psMarketID As String)
            MyBase.New()

            AccountID = psAccountID
            MarketID = psMarketID
        End Sub

        Friend Sub Add(ByVal poOrder As Order)
            ' Duplicate IDs are ignored, so the first addition keeps its place and no second entry
            ' appears.
            If Not moHa.Contains(poOrder.UniqueID) Then
                moHa.Add(poOrder, poOrder.UniqueID)
            End If
        End Sub

        Default Public ReadOnly Property Item(ByVal OrderID As String) As Order
            Get
                Return CType(moHa(OrderID), Order)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Order
            Get
                Return CType(moHa(index), Order)
            End Get
        End Property

        Public Function Contains(ByVal OrderID As String) As Boolean
            Return moHa.Contains(OrderID)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moHa.Count
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator
            Return moHa.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' Routing details handed unchanged to the order at creation. The parameterless constructor
    ''' sets both fields to empty strings, not Nothing.
    ''' </summary>
    Public Class UserRouting
        Public ExchangeLoginID As String
        Public ExchangeLocation As String

        Public Sub New(ByVal psExchangeLoginID As String)
            ExchangeLoginID = psExchangeLoginID
            ExchangeLocation = ""
        End Sub

        Public Sub New()
            ExchangeLoginID = ""
            ExchangeLocation = ""
        End Sub
    End Class

    ''' <summary>
    ''' Data carrier handed unchanged through CreateNewOrder to the order. The parameterless
    ''' constructor sets the string fields to empty strings and the remaining fields to Nothing.
    ''' </summary>
    Public Class AccountRouting
        Public AccountNumber As String
        Public CTI As T4.CTI
        Public Origin As T4.Origin
        Public AccountCode As T4.AccountCode
        Public MemberAllocation As String
        Public TraderAllocation As String
        Public CustomerReference As String
        Public BillingFee As T4.BillingFee
        Public OmnibusAccount As String

        Public Sub New(ByVal psAccountNumber As String, _
                       ByVal penCTI As CTI, _
                       ByVal penOrigin As Origin, _
                       ByVal penAccountCode As AccountCode, _
                       ByVal penBillingFee As BillingFee,
                       ByVal psMemberAllocation As String, _
                       ByVal psTraderAllocation As String, _
                       ByVal psCustomerReference As String, _
                       ByVal psOmnibusAccount As String)

            AccountNumber = psAccountNumber
            CTI = penCTI
            Origin = penOrigin
            AccountCode = penAccountCode
            BillingFee = penBillingFee
            MemberAllocation = psMemberAllocation
            TraderAllocation = psTraderAllocation
            CustomerReference = psCustomerReference
            OmnibusAccount = psOmnibusAccount
        End Sub

        Public Sub New()
            AccountNumber = ""
            CTI = Nothing
            Origin = Nothing
            AccountCode = Nothing
            BillingFee = Nothing
            MemberAllocation = ""
            TraderAllocation = ""
            CustomerReference = ""
            OmnibusAccount = ""
        End Sub
    End Class

    ''' <summary>
    ''' Queue of new orders that Submit sends as one message. Queued orders are not in the OrderList
    ''' until Submit runs. OrderLink and ATSRegulatoryID apply to the whole batch and are read only
    ''' at Submit.
    ''' </summary>
    Public Class Submission
        Private moList As OrderList
        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders
        Private moCol As New ArrayList
        ''' <summary>
        ''' When not None, Add refuses to auto-send a full batch. Each Submit stamps its own new
        ''' OrdersLinked GUID, so splitting a linked batch would put its orders in two link groups.
        ''' </summary>
        Private menOrderLink As OrderLink = OrderLink.None
        Private msATSRegulatoryID As String = ""

        Friend Sub New(ByVal poList As OrderList)
            MyBase.New()
            moList = poList
        End Sub

        ''' <summary>
        ''' Price overload with full options. The limit is converted through moList.Market and the
        ''' stop through Me.Market, which returns that same market, and the result is passed on to
        ''' the tick overload.
        ''' </summary>
        Public Function Add(ByVal penBuySell As BuySell, _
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
                            ByVal piMaxShow As Integer, _
                            ByVal poUserRouting As UserRouting, _
                            ByVal poAccountRouting As AccountRouting, _
                            ByVal pbPrimaryUser As Boolean, _
                            ByVal poUser As User, _
                            ByVal pbAutoSendOnMaxSize As Boolean
                            ) As Order
            Return Me.Add(penBuySell, _
                          penPriceType, _
                          penTimeType, _
                          piVolume, _
                          moList.Market.ConvertPrice(pdblLimitPrice), _
                          Me.Market.ConvertPrice(pdblStopPrice), _
                          penOpenClose, _
                          psTag, _
                          piTrailTicks, _
                          penActivationType, _
                          psActivationValue, _
                          piMaxShow, _
                          poUserRouting, _
                          poAccountRouting, _
                          pbPrimaryUser, _
                          poUser, _
                          pbAutoSendOnMaxSize)
        End Function
        ''' <summary>
        ''' Same as the full price overload, with no routing, primary user True, no user and
        ''' auto-send on.
        ''' </summary>
        Public Function Add(ByVal penBuySell As BuySell, _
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
                            ByVal piMaxShow As Integer
                            ) As Order
            Return Me.Add(penBuySell, _
                          penPriceType, _
                          penTimeType, _
                          piVolume, _
                          moList.Market.ConvertPrice(pdblLimitPrice), _
                          Me.Market.ConvertPrice(pdblStopPrice), _
                          penOpenClose, _
                          psTag, _
                          piTrailTicks, _
                          penActivationType, _
                          psActivationValue, _
                          piMaxShow, _
                          Nothing, _
                          Nothing, _
                          True, _
                          Nothing, _
                          True)
        End Function
        ''' <summary>
        ''' The stop is passed as 0 ticks directly, unlike the longer price overloads, which convert
        ''' a stop price.
        ''' </summary>
        Public Function Add(ByVal penBuySell As BuySell, _
                            ByVal penPriceType As PriceType, _
                            ByVal penTimeType As TimeType, _
                            ByVal piVolume As Integer, _
                            ByVal pdblLimitPrice As Double
                            ) As Order
            Return Me.Add(penBuySell, _
                          penPriceType, _
                          penTimeType, _
                          piVolume, _
                          moList.Market.ConvertPrice(pdblLimitPrice), _
                          0, _
                          OpenClose.Undefined, _
                          "", _
                          0, _
                          ActivationType.Immediate, _
                          "", _
                          0, _
                          Nothing, _
                          Nothing, _
                          True, _
                          Nothing, _
                          True)
        End Function
        ''' <summary>
        ''' Core queueing step. If the batch already holds MaxBatchOrders orders, it sends and
        ''' clears the batch only when auto-send is on and no link is set; otherwise it returns
        ''' Nothing and leaves the batch as it was. For example, with 16 queued and auto-send on,
        ''' the 17th call sends those 16 and leaves a batch holding only the new order.
        ''' </summary>
        Public Function Add(ByVal penBuySell As BuySell, _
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
                            ByVal piMaxShow As Integer, _
                            ByVal poUserRouting As UserRouting, _
                            ByVal poAccountRouting As AccountRouting, _
                            ByVal pbPrimaryUser As Boolean, _
                            ByVal poUser As User, _
                            ByVal pbAutoSendOnMaxSize As Boolean
                            ) As Order
            Dim loOrder As Order

            If moCol.Count >= MaxBatchOrders Then
                If pbAutoSendOnMaxSize AndAlso menOrderLink = OrderLink.None Then
                    Submit()
                    ' Submit leaves moCol as it is. Without this Clear, the orders just sent would
                    ' be sent again with the next batch.
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            ' Built with no trail revision values. The order is held only by this batch until
            ' Submit stores it in the list.
            loOrder = moList.CreateNewOrder(penBuySell, _
                                            penPriceType, _
                                            penTimeType, _
                                            piVolume, _
                                            piLimitTicks, _
                                            piStopTicks, _
                                            penOpenClose, _
                                            psTag, _
                                            piTrailTicks, _
                                            0, _
                                            0, _
                                            penActivationType, _
                                            psActivationValue, _
                                            poUserRouting, _
                                            poAccountRouting, _
                                            pbPrimaryUser, _
                                            piMaxShow, _
                                            poUser)
            moCol.Add(loOrder)

            Return loOrder
        End Function
        ''' <summary>
        ''' Tick overload with no routing, primary user True, no user and auto-send on.
        ''' </summary>
        Public Function Add(ByVal penBuySell As BuySell, _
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
                            ByVal piMaxShow As Integer
                            ) As Order
            Return Me.Add(penBuySell, _
                          penPriceType, _
                          penTimeType, _
                          piVolume, _
                          piLimitTicks, _
                          piStopTicks, _
                          penOpenClose, _
                          psTag, _
                          piTrailTicks, _
                          penActivationType, _
                          psActivationValue, _
                          piMaxShow, _
                          Nothing, _
                          Nothing, _
                          True, _
                          Nothing, _
                          True)
        End Function
        ''' <summary>
        ''' Shortest tick overload: no stop, undefined open/close, empty tag, no trail, immediate
        ''' activation, no max show, and auto-send on.
        ''' </summary>
        Public Function Add(ByVal penBuySell As BuySell, _
                            ByVal penPriceType As PriceType, _
                            ByVal penTimeType As TimeType, _
                            ByVal piVolume As Integer, _
                            ByVal piLimitTicks As Integer
                            ) As Order
            Return Me.Add(penBuySell, _
                          penPriceType, _
                          penTimeType, _
                          piVolume, _
                          piLimitTicks, _
                          0, _
                          OpenClose.Undefined, _
                          "", _
                          0, _
                          ActivationType.Immediate, _
                          "", _
                          0, _
                          Nothing, _
                          Nothing, _
                          True, _
                          Nothing, _
                          True)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Builds one MsgOrderSubmission2 for the queued orders and adds them to the OrderList,
        ''' raising one OrderAdded, before sending. It returns True whether or not anything was
        ''' queued. The queue is not emptied here; only Add's auto-send path clears it afterwards.
        ''' </summary>
        Public Function Submit() As Boolean
            If moCol.Count > 0 Then
                Dim loSubmission As New MsgOrderSubmission2
                loSubmission.AccountID = moList.Account.AccountID
                loSubmission.MarketID = moList.Market.MarketID
                loSubmission.ExchangeID = moList.Market.ExchangeID
                loSubmission.Time = Now
                loSubmission.OrderLink = menOrderLink
                loSubmission.ATSRegulatoryID = msATSRegulatoryID
                ' A new GUID on every call ties together the orders of this one message; a later
                ' Submit gets a different value.
                loSubmission.OrdersLinked = Guid.NewGuid.ToString

                For liOrder As Integer = 0 To moCol.Count - 1
                    Dim loOrder As Order = CType(moCol(liOrder), Order)
                    ' For a Chain2 link, only the first order may start live. It goes Immediate if
                    ' it was set to Hold, AtOrAboveTradeTicks or AtOrBelowTradeTicks, and every
                    ' later order is forced to Hold.
                    Select Case menOrderLink
                        Case OrderLink.Chain2
                            If liOrder > 0 Then
                                loOrder.AddSubmissionOrder(loSubmission, ActivationType.Hold)
                            Else
                                If (loOrder.ActivationType = ActivationType.Hold) OrElse (loOrder.ActivationType = ActivationType.AtOrAboveTradeTicks) OrElse (loOrder.ActivationType = ActivationType.AtOrBelowTradeTicks) Then
                                    loOrder.AddSubmissionOrder(loSubmission, ActivationType.Immediate)
                                Else
                                    loOrder.AddSubmissionOrder(loSubmission, ActivationType.Undefined)
                                End If
                            End If

                        ' Every other link type passes Undefined for every order, the same value a
                        ' Chain2 first order gets when its activation is not one of the three
                        ' listed.
                        Case Else
                            loOrder.AddSubmissionOrder(loSubmission, ActivationType.Undefined)

                    End Select
                Next

                ' Orders go into the list before the message is sent, so they can be found by
                ' UniqueID once replies arrive.
                moList.Add(moCol, True)

                If goSwitchTrace.TraceVerbose Then
                    Trace.WriteLine("OrderList::Submission::Submit Submitting orders: " + loSubmission.ToXML(), "API")
                End If

                moList.SendMessage(loSubmission)

                Return True
            End If

            Return True
        End Function

        Public ReadOnly Property Market() As T4.API.Market
            Get
                Return moList.Market
            End Get
        End Property

        Public ReadOnly Property Account() As T4.API.Account
            Get
                Return moList.Account
            End Get
        End Property

        ''' <summary>
        ''' Read both by Add, to block auto-send, and by Submit, for the Chain2 activations and the
        ''' message's OrderLink. Setting it any time before Submit therefore applies to the whole
        ''' batch.
        ''' </summary>
        Public Property OrderLink() As OrderLink
            Get
                Return menOrderLink
            End Get
            Set(ByVal value As OrderLink)
                menOrderLink = value
            End Set
        End Property

        Public Property ATSRegulatoryID() As String
            Get
                Return msATSRegulatoryID
            End Get
            Set(ByVal value As String)
                msATSRegulatoryID = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Batch of existing orders to revise in one message. Every order must match this list's market
    ''' and account and share one ExecutingLoginID. The orders are already in the OrderList, so
    ''' Revise only sends them and raises per-order updates.
    ''' </summary>
    Public Class Revision
        Private moList As OrderList
        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders
        Private moCol As New ArrayList
        ''' <summary>
        ''' ExecutingLoginID of the last order queued. Since each queued order must match it, it
        ''' stands for the whole batch.
        ''' </summary>
        Private msExecutingLoginID As String
        Private msATSRegulatoryID As String = ""

        Friend Sub New(ByVal poList As OrderList)
            MyBase.New()
            moList = poList
        End Sub

        ''' <summary>
        ''' Converts both prices to ticks through the list's market, then defers to the full
        ''' AddTicks.
        ''' </summary>
        Public Function AddPrice(ByVal poOrder As Order, _
                                 ByVal piVolume As Integer, _
                                 ByVal pdblLimitPrice As Double, _
                                 ByVal pdblStopPrice As Double, _
                                 ByVal piTrailTicks As Integer, _
                                 ByVal psActivationValue As String, _
                                 ByVal piMaxShow As Integer, _
                                 ByVal poUser As User, _
                                 ByVal pbAutoSendOnMaxSize As Boolean
                                 ) As Order
            Return Me.AddTicks(poOrder, _
                               piVolume, _
                               moList.Market.ConvertPrice(pdblLimitPrice), _
                               moList.Market.ConvertPrice(pdblStopPrice), _
                               piTrailTicks, _
                               psActivationValue, _
                               piMaxShow, _
                               poUser, _
                               pbAutoSendOnMaxSize)
        End Function
        ''' <summary>
        ''' Same as the full AddPrice, with no user and auto-send on.
        ''' </summary>
        Public Function AddPrice(ByVal poOrder As Order, _
                                 ByVal piVolume As Integer, _
                                 ByVal pdblLimitPrice As Double, _
                                 ByVal pdblStopPrice As Double, _
                                 ByVal piTrailTicks As Integer, _
                                 ByVal psActivationValue As String, _
                                 ByVal piMaxShow As Integer
                                 ) As Order
            Return Me.AddTicks(poOrder, _
                               piVolume, _
                               moList.Market.ConvertPrice(pdblLimitPrice), _
                               moList.Market.ConvertPrice(pdblStopPrice), _
                               piTrailTicks, _
                               psActivationValue, _
                               piMaxShow, _
                               Nothing, _
                               True)
        End Function
        ''' <summary>
        ''' Nothing passed for the Integer parameters becomes 0 and for the String becomes Nothing.
        ''' The stop, trail and max show are therefore 0 ticks here, and auto-send stays on.
        ''' </summary>
        Public Function AddPrice(ByVal poOrder As Order, _
                                 ByVal piVolume As Integer, _
                                 ByVal pdblLimitPrice As Double
                                 ) As Order
            Return Me.AddTicks(poOrder, _
                               piVolume, _
                               moList.Market.ConvertPrice(pdblLimitPrice), _
                               Nothing, _
                               Nothing, _
                               Nothing, _
                               Nothing, _
                               Nothing, _
                               True)
        End Function

        ''' <summary>
        ''' Checks run in a fixed order: fullness is noted first, then a market or account mismatch
        ''' throws, then a login mismatch throws. Only after that is a full batch sent or refused. A
        ''' mismatched order therefore throws even when the batch is full, without sending anything.
        ''' If CreateRevise returns False, nothing is queued and Nothing is returned, though a full
        ''' batch may already have been sent and cleared.
        ''' </summary>
        Public Function AddTicks(ByVal poOrder As Order, _
                                 ByVal piVolume As Integer, _
                                 ByVal piLimitTicks As Integer, _
                                 ByVal piStopTicks As Integer, _
                                 ByVal piTrailTicks As Integer, _
                                 ByVal psActivationValue As String, _
                                 ByVal piMaxShow As Integer, _
                                 ByVal poUser As User, _
                                 ByVal pbAutoSendOnMaxSize As Boolean
                                 ) As Order
            Dim lbFull As Boolean = False

            If moCol.Count >= MaxBatchOrders Then lbFull = True

            If (poOrder.MarketID <> moList.Market.MarketID) OrElse (poOrder.AccountID <> moList.Account.AccountID) Then
                Trace.WriteLine(String.Format("OrderList::Revision::Add Error adding order [{0}] to batch as it's account [{1} = {2}] or market [{3} = {4}] do not match.", poOrder.UniqueID, poOrder.AccountID, moList.Account.AccountID, poOrder.MarketID, moList.Market.MarketID), "Error")
                Throw New Exception("MarketID and AccountID do not match the batch")
            End If

            ' An empty batch accepts any login; after that, every order must carry the same
            ' ExecutingLoginID as the ones before it.
            If (moCol.Count > 0) AndAlso (poOrder.ExecutingLoginID <> msExecutingLoginID) Then
                Trace.WriteLine(String.Format("OrderList::Revision::Add Error adding order [{0}] to batch as it's ExecutingLoginID [{1} = {2}] do not match existing orders in the batch.", poOrder.UniqueID, poOrder.ExecutingLoginID, msExecutingLoginID), "Error")
                Throw New Exception("ExecutingLoginID does not match the rest of the orders in the batch")
            End If

            If lbFull Then
                If pbAutoSendOnMaxSize Then
                    Me.Revise()
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            ' The order itself records the revision. A False result leaves the batch and
            ' msExecutingLoginID unchanged.
            If poOrder.CreateRevise(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, piMaxShow, poUser) Then
                moCol.Add(poOrder)
                msExecutingLoginID = poOrder.ExecutingLoginID
                Return poOrder
            End If

            Return Nothing
        End Function
        ''' <summary>
        ''' Same as the full AddTicks, with no user and auto-send on.
        ''' </summary>
        Public Function AddTicks(ByVal poOrder As Order, _
                                 ByVal piVolume As Integer, _
                                 ByVal piLimitTicks As Integer, _
                                 ByVal piStopTicks As Integer, _
                                 ByVal piTrailTicks As Integer, _
                                 ByVal psActivationValue As String, _
                                 ByVal piMaxShow As Integer
                                 ) As Order
            Return Me.AddTicks(poOrder, _
                               piVolume, _
                               piLimitTicks, _
                               piStopTicks, _
                               piTrailTicks, _
                               psActivationValue, _
                               piMaxShow, _
                               Nothing, _
                               True)
        End Function
        ''' <summary>
        ''' Nothing passed for the Integer parameters becomes 0, so there is no stop, trail or max
        ''' show; there is also no user, and auto-send is on.
        ''' </summary>
        Public Function AddTicks(ByVal poOrder As Order, _
                                 ByVal piVolume As Integer, _
                                 ByVal piLimitTicks As Integer _
                                 ) As Order
            Return Me.AddTicks(poOrder, _
                               piVolume, _
                               piLimitTicks, _
                               Nothing, _
                               Nothing, _
                               Nothing, _
                               Nothing, _
                               Nothing, _
                               True)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Builds one MsgOrderRevision2 from the queued orders and sends it, then raises each
        ''' order's update. It returns True whether or not anything was queued and does not clear
        ''' the batch.
        ''' </summary>
        Public Function Revise() As Boolean
            If moCol.Count > 0 Then
                Dim loRevision As New MsgOrderRevision2
                loRevision.AccountID = moList.Account.AccountID
                loRevision.MarketID = moList.Market.MarketID
                loRevision.ExchangeID = moList.Market.ExchangeID
                loRevision.Time = Now
                loRevision.ATSRegulatoryID = msATSRegulatoryID

                For liOrder As Integer = 0 To moCol.Count - 1
                    Dim loOrder As Order = CType(moCol(liOrder), Order)
                    loOrder.AddRevisionOrder(loRevision)
                Next

                If goSwitchTrace.TraceVerbose Then
                    Trace.WriteLine("OrderList::Revision::Revise Revising order: " + loRevision.ToXML(), "API")
                End If

                moList.SendMessage(loRevision)

                ' Order updates are raised only after the message has gone out, so listeners see
                ' orders whose revision has already been sent.
                For liOrder As Integer = 0 To moCol.Count - 1
                    Dim loOrder As Order

                    loOrder = CType(moCol(liOrder), Order)
                    loOrder.RaiseOrderUpdate()
                Next

                Return True
            End If

            Return True
        End Function

        Public ReadOnly Property Market() As T4.API.Market
            Get
                Return moList.Market
            End Get
        End Property

        Public ReadOnly Property Account() As T4.API.Account
            Get
                Return moList.Account
            End Get
        End Property

        Public Property ATSRegulatoryID() As String
            Get
                Return msATSRegulatoryID
            End Get
            Set(ByVal value As String)
                msATSRegulatoryID = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Batch of existing orders to pull in one message, with the same market, account and login
    ''' rules as Revision. PullOrders sends the batch and then raises each order's update.
    ''' </summary>
    Public Class Pull
        Private moList As OrderList
        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders
        Private msATSRegulatoryID As String = ""
        Private moCol As New ArrayList
        Private msExecutingLoginID As String

        Friend Sub New(ByVal poList As OrderList)
            MyBase.New()
            moList = poList
        End Sub

        ''' <summary>
        ''' No user and auto-send on.
        ''' </summary>
        Public Function Add(ByVal poOrder As Order) As Order
            Return Me.Add(poOrder, Nothing, True)
        End Function

        ''' <summary>
        ''' Same check order as Revision.AddTicks: fullness is noted, mismatches throw, and only
        ''' then is a full batch sent or refused. If CreatePull returns False, the order is not
        ''' queued and Nothing is returned.
        ''' </summary>
        Public Function Add(ByVal poOrder As Order, _
                            ByVal poUser As User, _
                            ByVal pbAutoSendOnMaxSize As Boolean
                           ) As Order
            Dim lbFull As Boolean = False

            If moCol.Count >= MaxBatchOrders Then lbFull = True

            If (poOrder.MarketID <> moList.Market.MarketID) OrElse (poOrder.AccountID <> moList.Account.AccountID) Then
                Trace.WriteLine(String.Format("OrderList::Pull::Add Error adding order [{0}] to batch as it's account [{1} = {2}] or market [{3} = {4}] do not match.", poOrder.UniqueID, poOrder.AccountID, moList.Account.AccountID, poOrder.MarketID, moList.Market.MarketID), "Error")
                Throw New Exception("MarketID and AccountID do not match the batch")
            End If

            If (moCol.Count > 0) AndAlso (poOrder.ExecutingLoginID <> msExecutingLoginID) Then
                Trace.WriteLine(String.Format("OrderList::Pull::Add Error adding order [{0}] to batch as it's ExecutingLoginID [{1} = {2}] do not match existing orders in the batch.", poOrder.UniqueID, poOrder.ExecutingLoginID, msExecutingLoginID), "Error")
                Throw New Exception("ExecutingLoginID does not match the rest of the orders in the batch")
            End If

            If lbFull Then
                If pbAutoSendOnMaxSize Then
                    Me.PullOrders()
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            If poOrder.CreatePull(poUser) Then
                moCol.Add(poOrder)
                msExecutingLoginID = poOrder.ExecutingLoginID
                Return poOrder
            End If
            Return Nothing
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Builds one MsgOrderPull2 from the queued orders, sends it, then raises each order's
        ''' update. It returns True even when the batch is empty and leaves the batch uncleared.
        ''' </summary>
        Public Function PullOrders() As Boolean
            If moCol.Count > 0 Then
                Dim loPull As New MsgOrderPull2
                loPull.AccountID = moList.Account.AccountID
                loPull.MarketID = moList.Market.MarketID
                loPull.ExchangeID = moList.Market.ExchangeID
                loPull.Time = Now
                loPull.ATSRegulatoryID = msATSRegulatoryID

                For liOrder As Integer = 0 To moCol.Count - 1
                    Dim loOrder As Order = CType(moCol(liOrder), Order)
                    loOrder.AddPullOrder(loPull)
                Next

                If goSwitchTrace.TraceVerbose Then
                    Trace.WriteLine("OrderList::Pull::Pull Pulling order: " + loPull.ToXML(), "API")
                End If

                moList.SendMessage(loPull)

                For liOrder As Integer = 0 To moCol.Count - 1
                    Dim loOrder As Order

                    loOrder = CType(moCol(liOrder), Order)
                    loOrder.RaiseOrderUpdate()
                Next

                Return True
            End If

            Return True
        End Function

        Public ReadOnly Property Market() As T4.API.Market
            Get
                Return moList.Market
            End Get
        End Property

        Public ReadOnly Property Account() As T4.API.Account
            Get
                Return moList.Account
            End Get
        End Property

        Public Property ATSRegulatoryID() As String
            Get
                Return msATSRegulatoryID
            End Get
            Set(ByVal value As String)
                msATSRegulatoryID = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same batching rules as Pull, but it builds a MsgOrderStatusRequest, which carries no
    ''' ATSRegulatoryID.
    ''' </summary>
    <Obsolete("This class is no longer supported.")> _
    Public Class StatusRequest
        Private moList As OrderList
        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders
        Private moCol As New ArrayList
        Private msExecutingLoginID As String

        Friend Sub New(ByVal poList As OrderList)
            MyBase.New()
            moList = poList
        End Sub

        Public Function Add(ByVal poOrder As Order) As Order
            Return Me.Add(poOrder, Nothing, True)
        End Function

        ''' <summary>
        ''' Same check order as the other batches; if CreateStatusRequest returns False, the order
        ''' is not queued and Nothing is returned.
        ''' </summary>
        Public Function Add(ByVal poOrder As Order, _
                            ByVal poUser As User, _
                            ByVal pbAutoSendOnMaxSize As Boolean
                           ) As Order
            Dim lbFull As Boolean = False

            If moCol.Count >= MaxBatchOrders Then lbFull = True

            If (poOrder.MarketID <> moList.Market.MarketID) OrElse (poOrder.AccountID <> moList.Account.AccountID) Then
                Trace.WriteLine(String.Format("OrderList::StatusRequest::Add Error adding order [{0}] to batch as it's account [{1} = {2}] or market [{3} = {4}] do not match.", poOrder.UniqueID, poOrder.AccountID, moList.Account.AccountID, poOrder.MarketID, moList.Market.MarketID), "Error")
                Throw New Exception("MarketID and AccountID do not match the batch")
            End If

            If (moCol.Count > 0) AndAlso (poOrder.ExecutingLoginID <> msExecutingLoginID) Then
                Trace.WriteLine(String.Format("OrderList::StatusRequest::Add Error adding order [{0}] to batch as it's ExecutingLoginID [{1} = {2}] do not match existing orders in the batch.", poOrder.UniqueID, poOrder.ExecutingLoginID, msExecutingLoginID), "Error")
                Throw New Exception("ExecutingLoginID does not match the rest of the orders in the batch")
            End If

            If lbFull Then
                If pbAutoSendOnMaxSize Then
                    Me.RequestStatus()
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            If poOrder.CreateStatusRequest(poUser) Then
                moCol.Add(poOrder)
                msExecutingLoginID = poOrder.ExecutingLoginID
                Return poOrder
            End If
            Return Nothing
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Sends the queued orders in one status request, then raises each order's update. It
        ''' returns True in every case and leaves the batch as it was.
        ''' </summary>
        <Obsolete("This method is no longer supported.")> _
        Public Function RequestStatus() As Boolean
            If moCol.Count > 0 Then
                Dim loStatus As New MsgOrderStatusRequest
                loStatus.AccountID = moList.Account.AccountID
                loStatus.MarketID = moList.Market.MarketID
                loStatus.ExchangeID = moList.Market.ExchangeID
                loStatus.Time = Now

                For liOrder As Integer = 0 To moCol.Count - 1
                    Dim loOrder As Order = CType(moCol(liOrder), Order)
                    loOrder.AddStatusRequestOrder(loStatus)
                Next

                If goSwitchTrace.TraceVerbose Then
                    Trace.WriteLine("OrderList::StatusRequest::RequestStatus order: " + loStatus.ToXML(), "API")
                End If

                moList.SendMessage(loStatus)

                For liOrder As Integer = 0 To moCol.Count - 1
                    Dim loOrder As Order

                    loOrder = CType(moCol(liOrder), Order)
                    loOrder.RaiseOrderUpdate()
                Next

                Return True
            End If

            Return True
        End Function

        Public ReadOnly Property Market() As T4.API.Market
            Get
                Return moList.Market
            End Get
        End Property

        Public ReadOnly Property Account() As T4.API.Account
            Get
                Return moList.Account
            End Get
        End Property
    End Class
#End Region

End Class
