' Keeps one Position per market for an account, stored in a HashArrayList under the market ID so
' positions can be read by index, by market ID or by Market. Message processing and order
' submission both route through GetPosition, which creates a missing Position on first use under
' the host lock and subscribes to all of its events. Each of those events is re-raised unchanged
' as a Friend event of this list, so listeners inside the assembly hear about every position of
' the account from one place. Locking and SyncRoot are delegated to the Host.
Imports System.Collections.Generic
Imports T4.Messages
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class PositionList
    Implements ICollection
#Region "events"
    ''' <summary>
    ''' Each event here is raised only by the matching handler further down, with the arguments the
    ''' Position supplied.
    ''' </summary>
    Friend Event PositionUpdate(ByVal poPosition As Position)
    Friend Event OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Friend Event OrderUpdate(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Friend Event OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Friend Event OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
    Friend Event OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
    Friend Event OrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
#End Region ' events

#Region "private data"
    ''' <summary>
    ''' Holds the Position objects added by GetPosition, keyed by market ID; nothing in this class
    ''' removes an entry.
    ''' </summary>
    Private moHA As New HashArrayList
    Private moAccount As Account
    Private moHost As Host



#End Region ' private data

#Region "constructors and destructors"
    Friend Sub New(ByVal poHost As Host, ByVal poAccount As Account)
        moAccount = poAccount
        moHost = poHost
    End Sub
#End Region ' constructors and destructors

#Region "public properties"
    ''' <summary>
    ''' Unlike the market ID and Market overloads, reading by index never creates a Position.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Position
        Get
            Return CType(moHA(index), Position)
        End Get
    End Property

    ''' <summary>
    ''' Not a pure lookup: an unknown market ID creates and registers a new Position. Use Contains
    ''' to test without creating one.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal MarketID As String) As Position
        Get
            Return GetPosition(MarketID)
        End Get
    End Property

    ''' <summary>
    ''' poMarket must not be Nothing, because its MarketID is read directly.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal poMarket As Market) As Position
        Get
            Return GetPosition(poMarket.MarketID)
        End Get
    End Property

    ''' <summary>
    ''' Only tests the stored keys, so it never creates a Position.
    ''' </summary>
    Public Function Contains(ByVal MarketID As String) As Boolean
        Return moHA.Contains(MarketID)
    End Function
#End Region ' public properties

#Region "public ICollection Implementation"
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHA.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moHA.GetEnumerator
    End Function

    Public Function Clone() As Hashtable
        Return moHA.CloneHash()
    End Function

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub

    ''' <summary>
    ''' Reports False even though SyncRoot hands out the host's lock object; callers that need
    ''' consistency take that lock themselves.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property
#End Region ' public ICollection Implementation

#Region "Message Processing"
    ''' <summary>
    ''' A message for a market not yet seen creates its Position first, then the Position applies
    ''' the update.
    ''' </summary>
    Friend Function ProcessPosition(ByVal poMessage As MsgAccountPosition2, ByVal pbAccountComplete As Boolean) As Position
        Dim loPosition As Position

        loPosition = GetPosition(poMessage.MarketID)
        loPosition.ProcessPosition(poMessage, pbAccountComplete)
        Return loPosition
    End Function

    Friend Sub ProcessAccountComplete()
        Dim loPosition As Position

        ' Only positions already held receive the account-complete call from here.
        For Each loPosition In moHA
            loPosition.ProcessAccountComplete()
        Next
    End Sub

    Friend Sub ProcessDayChange(ByVal poMessage As MsgAccountDayChange)
        Dim loPosition As Position

        loPosition = GetPosition(poMessage.MarketID)
        loPosition.ProcessDayChange(poMessage)
    End Sub

    ''' <summary>
    ''' Returns whatever Long the Position's own ProcessOrderUpdate produces.
    ''' </summary>
    Friend Function ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateMulti, ByVal pbAccountComplete As Boolean) As Long
        Dim loPosition As Position

        loPosition = GetPosition(poMessage.MarketID)
        Return loPosition.ProcessOrderUpdate(poMessage, pbAccountComplete)
    End Function

    Friend Sub ProcessOrderPerformance(ByVal poMessage As MsgOrderPerformance3, ByVal pbAccountComplete As Boolean)
        Dim loPosition As Position

        loPosition = GetPosition(poMessage.MarketID)
        loPosition.ProcessOrderPerformance(poMessage, pbAccountComplete)
    End Sub

    Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)
        Dim loPosition As Position

        loPosition = GetPosition(poMessage.MarketID)
        loPosition.ProcessOrderHistory(poMessage)
    End Sub

#End Region ' Message Processing

#Region "Private Methods"
    Private Function GetPosition(ByVal psMarketID As String) As Position
        Dim loPosition As Position

        ''try not to use lock
        loPosition = moHA(psMarketID)
        ' The common case of an existing Position returns without touching the host lock.
        If loPosition Is Nothing Then
            Try
                ' The tag names this caller for the host lock; the Finally releases it even when
                ' building the Position throws.
                moHost.EnterLock("PositionList::GetPosition")
                ''must check again as someone may have created it
                loPosition = moHA(psMarketID)
                ' Without this second read, two threads that both missed above could each
                ' construct a Position for the same market.
                If loPosition Is Nothing Then
                    ' The Market comes from the host's market data by this ID, and the Position
                    ' gets the same host and account as this list.
                    loPosition = New Position(moHost.MarketData.Markets(psMarketID), moAccount, moHost)
                    ' Stored under the market ID, the same key that Contains and every Item and
                    ' GetPosition lookup use.
                    moHA.Add(loPosition, psMarketID)
                    ''yes memory leak isn't there but may change later
                    AddHandler loPosition.OrderAdded, AddressOf OrderAddedHandler
                    AddHandler loPosition.OrderFill, AddressOf OrderFillHandler
                    AddHandler loPosition.OrderFillLeg, AddressOf OrderFillLegHandler
                    AddHandler loPosition.OrderRemoved, AddressOf OrderRemovedHandler
                    AddHandler loPosition.OrderUpdate, AddressOf OrderUpdateHandler
                    AddHandler loPosition.PositionUpdate, AddressOf PositionUpdateHandler
                    AddHandler loPosition.OrderPerformance, AddressOf OrderPerformanceHandler
                End If
            Finally
                moHost.ExitLock("PositionList::GetPosition")
            End Try
        End If

        Return loPosition
    End Function
#End Region ' Private Methods

#Region "Reset Connection Data"
    Friend Sub DeInitialiseConnectionData()
        Dim loP As Position

        ' Each Position resets its own connection data, but the list keeps every Position; it is
        ' not cleared here.
        For Each loP In moHA
            loP.DeInitialiseConnectionData()
        Next loP
    End Sub
#End Region ' Reset Connection Data

#Region "Event Handlers"
    Private Sub PositionUpdateHandler(ByVal poPosition As Position)
        RaiseEvent PositionUpdate(poPosition)
    End Sub

    Private Sub OrderAddedHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        RaiseEvent OrderAdded(poPosition, poOrders)
    End Sub

    Private Sub OrderUpdateHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        RaiseEvent OrderUpdate(poPosition, poOrders)
    End Sub

    Private Sub OrderRemovedHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        RaiseEvent OrderRemoved(poPosition, poOrders)
    End Sub

    Private Sub OrderFillHandler(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
        RaiseEvent OrderFill(poPosition, poOrder, poTrade)
    End Sub

    Private Sub OrderFillLegHandler(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
        RaiseEvent OrderFillLeg(poPosition, poOrder, poTradeLeg)
    End Sub

    Private Sub OrderPerformanceHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        RaiseEvent OrderPerformance(poPosition, poOrders)
    End Sub

#End Region ' Event Handlers

#Region "Order Submission"
    ''' <summary>
    ''' The two overloads share their first five parameters and differ only in the next two: Double
    ''' limit and stop prices here, Int32 limit and stop ticks below. A call passing Integer values
    ''' such as 5 and 0 binds to the tick version, so pass Double values to reach this one. Both
    ''' create the market's Position if needed and leave building the order to it.
    ''' </summary>
    Friend Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Int32, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Int32, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order
        Return Me.GetPosition(poMarket.MarketID).SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End Function

    Friend Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Int32, ByVal piLimitTicks As Int32, ByVal piStopTicks As Int32, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Int32, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order

        Return Me.GetPosition(poMarket.MarketID).SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End Function

    ''' <summary>
    ''' Submission, revision and pull each go to the OrderList of the market's Position, creating
    ''' that Position first if the market has none.
    ''' </summary>
    Friend Function SubmitOrders(ByVal poMarket As Market) As OrderList.Submission
        Return Me.GetPosition(poMarket.MarketID).Orders.SubmitOrders()
    End Function

    Friend Function ReviseOrders(ByVal poMarket As Market) As OrderList.Revision
        Return Me.GetPosition(poMarket.MarketID).Orders.ReviseOrders()
    End Function

    Friend Function PullOrders(ByVal poMarket As Market) As OrderList.Pull
        Return Me.GetPosition(poMarket.MarketID).Orders.PullOrders()
    End Function

    <Obsolete("This method is no longer supported.", False)> _
    Friend Function RequestStatusOrders(ByVal poMarket As Market) As OrderList.StatusRequest
        ' Still resolves or creates the Position before delegating, like the other order calls.
        Return Me.GetPosition(poMarket.MarketID).Orders.RequestStatusOrders()
    End Function
#End Region ' Order Submission


#Region " Obsolete Functionality "
    ''' <summary>
    ''' Returns the Host's SyncRoot rather than an object of this list's own.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return moHost.SyncRoot
        End Get
    End Property

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.", False)> _
    Public Sub EnterLock()
        moHost.EnterLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.", False)> _
    Public Sub EnterLock(ByVal psTag As String)
        moHost.EnterLock(psTag)
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.", False)> _
    Public Sub ExitLock()
        moHost.ExitLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.", False)> _
    Public Sub ExitLock(ByVal psTag As String)
        moHost.ExitLock(psTag)
    End Sub

    ''' <summary>
    ''' Exposes the Host passed to the constructor.
    ''' </summary>
    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property


#End Region

End Class
