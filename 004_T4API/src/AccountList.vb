Imports T4
Imports T4.Messages
Imports System.Collections
Imports System.Runtime

''' <summary>
''' Represents a list of <see cref="Account">Accounts</see>.
''' </summary>
''' <remarks>
''' <para>This is accessable from the Host object. Each Account represents an account <b>to which the user has been granted access</b>. These accounts may not belong to the current User, in which case they will be read-only (and Complete may if false).</para>
''' </remarks>
Public Class AccountList
  Implements ICollection, IDisposable

#Region " Public Events and Handlers"

  'Account List Complete
  <Obsolete("This method is no longer raised as Complete is true. The account list for each user is populated prior to LoginSuccess being raised.")> _
  Public Event AccountListComplete(ByVal poAccounts As AccountList)

  'Account Details
  Public Event AccountDetails(ByVal poAccounts As AccountList.UpdateList)
  ''' <summary>
  ''' Every Raise method here catches and traces exceptions from handlers, so a failing subscriber
  ''' cannot abort the message processing that raised the event. A handler that throws still stops
  ''' later handlers of the same event from running.
  ''' </summary>
  Private Sub RaiseAccountDetails(ByVal poAccounts As AccountList.UpdateList)
    Try
      RaiseEvent AccountDetails(poAccounts)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseAccountDetails Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Account Complete
  Public Event AccountComplete(ByVal poAccounts As AccountList.UpdateList)
  Private Sub RaiseAccountComplete(ByVal poAccounts As AccountList.UpdateList)
    Try
      RaiseEvent AccountComplete(poAccounts)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseAccountComplete Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Account Update
  Public Event AccountUpdate(ByVal poAccounts As AccountList.UpdateList)
  Private Sub RaiseAccountUpdate(ByVal poAccounts As AccountList.UpdateList)
    Try
      RaiseEvent AccountUpdate(poAccounts)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseAccountUpdate Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Account Notify
  Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
  Private Sub RaiseAccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
    Try
      RaiseEvent AccountNotify(poAccount, psText, pbImportant)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseAccountNotify Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  Public Event PositionUpdate(ByVal poPositions As AccountList.PositionUpdateList)
  Private Sub RaisePositionUpdate(ByVal poPositions As AccountList.PositionUpdateList)
    Try
      RaiseEvent PositionUpdate(poPositions)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaisePositionUpdate Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Order Added Event
  Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
  Private Sub RaiseOrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Try
      RaiseEvent OrderAdded(poAccount, poPosition, poOrders)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseOrderAdded Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Order Update Event
  Public Event OrderUpdate(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
  Private Sub RaiseOrderUpdate(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Try
      RaiseEvent OrderUpdate(poAccount, poPosition, poOrders)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseOrderUpdate Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Order Removed Event
  Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
  Private Sub RaiseOrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Try
      RaiseEvent OrderRemoved(poAccount, poPosition, poOrders)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseOrderRemoved Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Order Fill
  Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
  Private Sub RaiseOrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
    Try
      RaiseEvent OrderFill(poAccount, poPosition, poOrder, poTrade)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseOrderFill Error: " & oEx.ToString, "Error")
    End Try
  End Sub

  'Order Fill Leg
  Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
  Private Sub RaiseOrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
    Try
      RaiseEvent OrderFillLeg(poAccount, poPosition, poOrder, poTradeLeg)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseOrderFillLeg Error: " & oEx.ToString, "Error")
    End Try
  End Sub


  'Order Performance
  Public Event OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
  Private Sub RaiseOrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Try
      RaiseEvent OrderPerformance(poAccount, poPosition, poOrders)
    Catch oEx As Exception
      Trace.WriteLine("AccountList::RaiseOrderPerformance Error: " & oEx.ToString, "Error")
    End Try
  End Sub

#End Region

#Region " Public Classes "
  ''' <summary>
  ''' Represents the list of accounts that are currently being processed by an update event.
  ''' </summary>
  Public Class UpdateList

    ''' <summary>
    ''' Keyed by AccountID, so one list holds at most one entry per account.
    ''' </summary>
    Private moHash As New Hashtable


    Friend Sub New()
    End Sub


    ''' <summary>
    ''' Hashtable.Add throws ArgumentException if the same AccountID is added twice. The lists
    ''' built in this file add only one account each.
    ''' </summary>
    Friend Sub Add(ByVal poAccount As Account)
      moHash.Add(poAccount.AccountID, poAccount)
    End Sub

    ''' <summary>
    ''' Accesses the collection of accounts by AccountID.
    ''' </summary>
    ''' <returns>An account.</returns>
    Default Public ReadOnly Property Item(ByVal AccountID As String) As Account
      Get
        ' Returns Nothing for an AccountID that is not in the list.
        Return CType(moHash.Item(AccountID), Account)
      End Get
    End Property

    ''' <summary>
    ''' Determines whether the account specified by ID is in the collection.
    ''' </summary>
    ''' <param name="AccountID">The AccountID of the account to search for.</param>
    ''' <returns>True if the collection contains the account; otherwise, false.</returns>
    Public Function Contains(ByVal AccountID As String) As Boolean
      Return moHash.Contains(AccountID)
    End Function

    ''' <summary>
    ''' Returns the number of accounts being updated.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
      Get
        Return moHash.Count
      End Get
    End Property

    ''' <summary>
    ''' Gets an enumerator to enumerate through the accounts.
    ''' </summary>
    ''' <returns>An enumerator that enumerates the accounts.</returns>
    Function GetEnumerator() As IEnumerator
      ' Enumerates in Hashtable order, which is neither insertion order nor sorted order.
      Return moHash.Values.GetEnumerator
    End Function
  End Class



  Public Class PositionUpdateList

    ''' <summary>
    ''' ArrayList keeps insertion order and allows the same account or position more than once.
    ''' </summary>
    Private moCol As New ArrayList

    Friend Sub New()
    End Sub

    Friend Sub Add(ByVal poAccount As Account, ByVal poPosition As Position)
      moCol.Add(New PositionUpdate(poAccount, poPosition))
    End Sub


    ''' <summary>
    ''' Array to access the collection of position updates by row index.
    ''' </summary>
    ''' <returns>A position update.</returns>
    Default Public ReadOnly Property Item(ByVal index As Integer) As PositionUpdate
      Get
        ' Throws ArgumentOutOfRangeException when index is outside 0 to Count - 1.
        Return CType(moCol.Item(index), PositionUpdate)
      End Get
    End Property

    ''' <summary>
    ''' Returns the number of position updates in the collection.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
      Get
        Return moCol.Count
      End Get
    End Property

    ''' <summary>
    ''' The fields are ReadOnly, so the pair cannot be reassigned after construction.
    ''' </summary>
    Public Class PositionUpdate
      Public ReadOnly Account As Account
      Public ReadOnly Position As Position
      Friend Sub New(ByVal poAccount As Account, ByVal poPosition As Position)
        Account = poAccount
        Position = poPosition
      End Sub
    End Class

    ''' <summary>
    ''' Gets an enumerator to enumerate through the position updates.
    ''' </summary>
    ''' <returns>An enumerator that enumerates the elements of the ArrayList.</returns>
    Function GetEnumerator() As IEnumerator
      Return moCol.GetEnumerator
    End Function
  End Class

#End Region

#Region " Public Methods "

#Region " Misc Public Methods "

  ''' <summary>
  ''' poUser may be Nothing, and that is the only case in which the connection-data methods act.
  ''' </summary>
  Friend Sub New(ByVal poHost As Host, ByVal poUser As User)
    moHost = poHost
    moUser = poUser
  End Sub

  ''' <summary>
  ''' This holds no resources of its own and only marks the instance as disposed.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then

    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Call Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Public Property AccountBuffer() As AccountBuffer
    Get
      Return menAccountBuffer
    End Get
    Set(ByVal value As AccountBuffer)
      menAccountBuffer = value
    End Set
  End Property


  ''' <summary>
  ''' Initialise AccountList connection data structures.
  ''' </summary>
  Friend Sub InitialiseConnectionData()
    ' Only a list created without a User forwards this call to its accounts. For a per-user list
    ' it does nothing.
    If moUser Is Nothing Then
      For Each loAccount As Account In moHA
        loAccount.InitialiseConnectionData()
      Next
    End If
  End Sub

  ''' <summary>
  ''' Dispose of AccountList data structures.
  ''' </summary>
  Friend Sub DeInitialiseConnectionData()
    ' Same rule as InitialiseConnectionData: this acts only when the list was created without a
    ' User.
    If moUser Is Nothing Then
      For Each loAccount As Account In moHA
        loAccount.DeInitialiseConnectionData()
      Next
    End If
  End Sub

#End Region

#End Region

#Region " Friend Methods "

#Region " Message Processing "

  ''' <summary>
  ''' Message types not listed here are ignored without a trace. The older and newer versions of
  ''' account details and of order updates share one processor, which unwraps them.
  ''' </summary>
  Friend Sub Message(ByVal poMessage As Message)
    Select Case poMessage.MessageType
      Case MessageType.AccountComplete : ProcessAccountComplete(poMessage)
      Case MessageType.AccountSnapshot : ProcessAccountSnapshot(poMessage)

      Case MessageType.AccountDetails, MessageType.AccountDetails2 : ProcessAccountDetails(poMessage)
      Case MessageType.AccountUpdate2 : ProcessAccountUpdate(poMessage)
      Case MessageType.AccountPosition2 : ProcessAccountPosition(poMessage)
      Case MessageType.AccountDayChange : ProcessAccountDayChange(poMessage)
      Case MessageType.AccountNotify : ProcessAccountNotify(poMessage)

      Case MessageType.OrderUpdateMulti, MessageType.OrderUpdateMulti2 : ProcessOrderUpdate(poMessage)
      Case MessageType.OrderHistory2 : ProcessOrderHistory(poMessage)
      Case MessageType.OrderPerformance3 : ProcessOrderPerformance(poMessage)
    End Select
  End Sub

  ''' <summary>
  ''' Accounts are taken through the host's Accounts list and then added here, so this list holds
  ''' the object that list returns.
  ''' </summary>
  Friend Sub ProcessLoginResponse(ByVal poMessage As MsgLoginResponse2)
    For Each loAccountRef As MsgLoginResponse2.Account In poMessage.Accounts
      Dim loAccount As Account = moHost.Accounts.Add(loAccountRef.AccountID, loAccountRef.AccountNumber)
      Add(loAccount)
      ' Accounts already flagged as subscribed are subscribed again as they are listed.
      If loAccount.Subscribed Then
        loAccount.SubscribeImp()
      End If
    Next
  End Sub

  ''' <summary>
  ''' Accounts not marked Allowed are skipped. Unlike ProcessAccountDetails, AccountDetails is
  ''' raised at once for each account, one event per account, without waiting for Complete.
  ''' </summary>
  Friend Sub ProcessUserAccounts(ByVal poMessage As MsgUserAccounts)
    For Each loAccountRef As MsgUserAccounts.Account In poMessage
      If loAccountRef.Allowed Then
        ' This message carries no account number, so an empty one is passed.
        Dim loAccount As Account = moHost.Accounts.Add(loAccountRef.AccountID, "")
        Add(loAccount)
        If loAccount.Subscribed Then
          loAccount.SubscribeImp()
        End If
        Dim loUpdateList As New AccountList.UpdateList
        loUpdateList.Add(loAccount)
        RaiseAccountDetails(loUpdateList)
      End If
    Next
  End Sub

  Private Sub ProcessAccountComplete(ByVal poMessage As Message)
    Dim loMessage As MsgAccountComplete = CType(poMessage, MsgAccountComplete)
    ' Unknown IDs are traced and skipped, and the remaining IDs in the message are still
    ' processed.
    For Each lsAccountID As String In loMessage
      Dim loAccount As Account = Item(lsAccountID)
      If loAccount IsNot Nothing Then
        loAccount.ProcessAccountComplete()
      Else
        Trace.WriteLine("AccountList::ProcessAccountComplete Account [" & lsAccountID & "] not found.", "Error")
      End If
    Next
  End Sub

  Private Sub ProcessAccountSnapshot(ByVal poMessage As Message)
    Dim loMessage As MsgAccountSnapshot = CType(poMessage, MsgAccountSnapshot)
    ' If the account is unknown, every message inside the snapshot is dropped as well.
    Dim loAccount As Account = Item(loMessage.AccountID)
    If loAccount IsNot Nothing Then
      ' Each inner message is routed through Message again, so a snapshot may carry any message
      ' type that Message dispatches.
      For Each loMsg As Message In CType(loMessage, MessageArray)
        Me.Message(loMsg)
      Next
      ' The account is completed only after every inner message has been applied, so completion
      ' always follows the whole snapshot.
      loAccount.ProcessAccountComplete()
    Else
      Trace.WriteLine("AccountList::ProcessAccountSnapshot Account [" & loMessage.AccountID & "] not found.", "Error")
    End If
  End Sub


  Private Sub ProcessAccountDetails(ByVal poMessage As Message)
    Dim loUpdateList As New AccountList.UpdateList
    Dim loMessage As MsgAccountDetails
    ' The version 2 message wraps the same details payload.
    If poMessage.MessageType = MessageType.AccountDetails2 Then
      loMessage = CType(poMessage, MsgAccountDetails2).Details
    Else
      loMessage = CType(poMessage, MsgAccountDetails)
    End If
    ' This is the only processor here that creates an account for an unknown ID. All the others
    ' trace and drop the message.
    Dim loAccount As Account = Add(loMessage.AccountID, loMessage.Account)
    loUpdateList.Add(loAccount)
    loAccount.ProcessAccountDetails(loMessage)

    ' Details for an account that is not yet Complete are applied but not announced here.
    If (loUpdateList.Count > 0) AndAlso loAccount.Complete Then
      RaiseAccountDetails(loUpdateList)
    End If
  End Sub

  Private Sub ProcessAccountUpdate(ByVal poMessage As Message)
    Dim loMsg As MsgAccountUpdate2 = CType(poMessage, MsgAccountUpdate2)
    ' An update for an account not in this list is traced and discarded.
    Dim loAccount As Account = Item(loMsg.AccountID)
    If loAccount IsNot Nothing Then
      loAccount.ProcessAccountUpdate(loMsg)
    Else
      Trace.WriteLine("AccountList::ProcessAccountUpdate Account [" & loMsg.AccountID & "] not found.", "Error")
    End If
  End Sub

  Private Sub ProcessAccountPosition(ByVal poMessage As Message)
    Dim loMsg As MsgAccountPosition2 = CType(poMessage, MsgAccountPosition2)
    Dim loAccount As Account = Item(loMsg.AccountID)
    If loAccount IsNot Nothing Then
      loAccount.ProcessAccountPosition(loMsg)
    Else
      Trace.WriteLine("AccountList::ProcessAccountPosition Account [" & loMsg.AccountID & "] not found.", "Error")
    End If
  End Sub


  Private Sub ProcessAccountDayChange(ByVal poMessage As Message)
    Dim loMsg As MsgAccountDayChange = CType(poMessage, MsgAccountDayChange)
    Dim loAccount As Account = Item(loMsg.AccountID)
    If loAccount IsNot Nothing Then
      loAccount.ProcessAccountDayChange(loMsg)
    Else
      Trace.WriteLine("AccountList::ProcessAccountDayChange Account [" & loMsg.AccountID & "] not found.", "Error")
    End If
  End Sub

  Private Sub ProcessAccountNotify(ByVal poMessage As Message)
    Dim loMsg As MsgAccountNotify = CType(poMessage, MsgAccountNotify)
    Dim loAccount As Account = Item(loMsg.AccountID)
    If loAccount IsNot Nothing Then
      loAccount.ProcessAccountNotify(loMsg)
    Else
      Trace.WriteLine("AccountList::ProcessAccountNotify Account [" & loMsg.AccountID & "] not found.", "Error")
    End If
  End Sub

  Private Sub ProcessOrderUpdate(ByVal poMessage As Message)
    Dim loMessage As MsgOrderUpdateMulti
    If poMessage.MessageType = MessageType.OrderUpdateMulti2 Then
      ' OrderUpdateMulti2 wraps the same multi-update payload.
      loMessage = CType(poMessage, MsgOrderUpdateMulti2).Update
    Else
      loMessage = CType(poMessage, MsgOrderUpdateMulti)
    End If
    Dim loAccount As Account = Item(loMessage.AccountID)
    If loAccount IsNot Nothing Then
      loAccount.ProcessOrderUpdate(loMessage)
    Else
      Trace.WriteLine("AccountList::ProcessOrderUpdate Account [" & loMessage.AccountID & "] not found.", "Error")
    End If
  End Sub

  Private Sub ProcessOrderPerformance(ByVal poMessage As Message)
    Dim loMsg As MsgOrderPerformance3 = CType(poMessage, MsgOrderPerformance3)
    Dim loAccount As Account = Item(loMsg.AccountID)
    If loAccount IsNot Nothing Then
      loAccount.ProcessOrderPerformance(loMsg)
    Else
      Trace.WriteLine("AccountList::ProcessOrderPerformance Account [" & loMsg.AccountID & "] not found.", "Error")
    End If
  End Sub

  Private Sub ProcessOrderHistory(ByVal poMessage As Message)
    Dim loMsg As MsgOrderHistory2 = CType(poMessage, MsgOrderHistory2)
    Dim loAccount As Account = Item(loMsg.AccountID)
    If loAccount IsNot Nothing Then
      loAccount.ProcessOrderHistory(loMsg)
    Else
      Trace.WriteLine("AccountList::ProcessOrderHistory Account [" & loMsg.AccountID & "] not found.", "Error")
    End If
  End Sub


#End Region

#Region " Collection Methods "

  ''' <summary>
  ''' Gets the existing account or adds a new one.
  ''' </summary>
  ''' <param name="psAccountID">The server ID of the account.</param>
  ''' <param name="psAccount">The account code.</param>
  ''' <returns>The account.</returns>
  Private Function Add(ByVal psAccountID As String, ByVal psAccount As String) As Account
    ' Get-or-create. An existing account is returned unchanged, and psAccount is then ignored.
    Dim loAccount As Account = Item(psAccountID)
    If loAccount Is Nothing Then
      loAccount = New Account(moHost, psAccountID, psAccount)
      Add(loAccount)
    End If
    Return loAccount
  End Function

  Private Sub Add(ByVal poAccount As Account)
    ' New account
    If Not moHA.Contains(poAccount.AccountID) Then
      AddHandler poAccount.OrderFill, AddressOf OrderFillHandler
      AddHandler poAccount.OrderFillLeg, AddressOf OrderFillLegHandler
      AddHandler poAccount.OrderAdded, AddressOf OrderAddedHandler
      AddHandler poAccount.OrderRemoved, AddressOf OrderRemovedHandler
      AddHandler poAccount.OrderUpdate, AddressOf OrderUpdateHandler
      AddHandler poAccount.AccountNotify, AddressOf AccountNotifyHandler
      AddHandler poAccount.AccountComplete, AddressOf AccountCompleteHandler
      AddHandler poAccount.AccountDetails, AddressOf AccountDetailsHandler
      AddHandler poAccount.AccountUpdate, AddressOf AccountUpdateHandler
      AddHandler poAccount.PositionUpdate, AddressOf PositionUpdateHandler
      AddHandler poAccount.OrderPerformance, AddressOf OrderPerformanceHandler

      moHA.Add(poAccount, poAccount.AccountID)
    End If
  End Sub

  ''' <summary>
  ''' Array to access the collection of accounts by row index.
  ''' </summary>
  ''' <returns>An Account.</returns>
  Default Public ReadOnly Property Item(ByVal index As Integer) As Account
    Get
      Return DirectCast(moHA.Item(index), Account)
    End Get
  End Property

  ''' <summary>
  ''' Array to access the collection of accounts by AccountID.
  ''' </summary>
  ''' <param name="AccountID">AccountID of the object.</param>
  ''' <returns>The Account, or Nothing if it is not in the list.</returns>
  Default Public ReadOnly Property Item(ByVal AccountID As String) As Account
    Get
      Return DirectCast(moHA.Item(AccountID), Account)
    End Get
  End Property

  ''' <summary>
  ''' Determines whether the account specified by ID is in the collection.
  ''' </summary>
  ''' <param name="AccountID">The ID of the account to search for.</param>
  ''' <returns>True if the collection contains the account; otherwise, false.</returns>
  Public Function Contains(ByVal AccountID As String) As Boolean
    Return moHA.Contains(AccountID)
  End Function

  ''' <summary>
  ''' Returns the number of accounts in the list.
  ''' </summary>
  Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
    Get
      Return moHA.Count
    End Get
  End Property

  ''' <summary>
  ''' Gets an enumerator to enumerate through the accounts.
  ''' </summary>
  ''' <returns>An enumerator that enumerates the accounts.</returns>
  Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moHA.GetEnumerator
  End Function

#End Region

#Region " Properties "

  ''' <summary>
  ''' Returns true when all account details have been received.
  ''' </summary>
  ''' <remarks>
  ''' This property is no longer needed.  The account list for each user is populated prior to LoginSuccess being raised.</remarks>
  <Obsolete("This property is no longer needed. The account list for each user is populated prior to LoginSuccess being raised.")> _
  ReadOnly Property Complete() As Boolean
    Get
      ' Always true.
      Return True
    End Get
  End Property

#End Region

#Region " Helper Methods "

  ''' <summary>
  ''' Creates an exact copy of the hashtable.
  ''' </summary>
  ''' <returns>An exact copy of the hashtable.</returns>
  ''' <remarks>Most useful for creating a copy to work with outside of a Critical Section.</remarks>
  Public Function Clone() As System.Collections.Hashtable
    Return moHA.CloneHash
  End Function

  ''' <summary>
  ''' Copies the elements of the ArrayList to an Array, starting at a particular Array index.
  ''' </summary>
  ''' <param name="array">Specifies the one-dimensional Array that is the destination of the elements copied from ArrayList.</param>
  ''' <param name="index">Specifies the index in array at which copying begins.</param>
  Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    moHA.CopyTo(array, index)
  End Sub

  ''' <summary>
  ''' Gets a value indicating whether access to the list is synchronized (thread-safe).
  ''' </summary>
  ''' <value>Always false.</value>
  ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Creates a copy of the accounts sorted with the AccountComparer.
  ''' </summary>
  ''' <returns>A sorted copy of the accounts.</returns>
  ''' <remarks>Most useful for creating a copy to work with outside of a Critical Section.</remarks>
  Public Function GetSortedList() As ArrayList
    ' Sorting works on the array returned by CloneArray, so the order of this list is left as it
    ' is.
    Dim loAL As ArrayList = moHA.CloneArray
    loAL.Sort(New AccountComparer)
    Return loAL
  End Function

#End Region

#End Region

#Region " Content "

  Private moHA As New HashArrayList
  Private moHost As Host
  Private menAccountBuffer As AccountBuffer = AccountBuffer.Buffered

  Private moUser As User
  Private disposedValue As Boolean

#End Region

#Region " Helper Functions "

  ''' <summary>
  ''' Each account-level event is repackaged into a new list holding only that one account, so
  ''' subscribers always receive a single-entry list.
  ''' </summary>
  Private Sub AccountCompleteHandler(ByVal poAccount As Account)
    Dim loUpdateList As New AccountList.UpdateList
    loUpdateList.Add(poAccount)
    RaiseAccountComplete(loUpdateList)
  End Sub

  Private Sub AccountDetailsHandler(ByVal poAccount As Account)
    Dim loUpdateList As New AccountList.UpdateList
    loUpdateList.Add(poAccount)
    RaiseAccountDetails(loUpdateList)
  End Sub

  Private Sub AccountUpdateHandler(ByVal poAccount As Account)
    Dim loUpdateList As New AccountList.UpdateList
    loUpdateList.Add(poAccount)
    RaiseAccountUpdate(loUpdateList)
  End Sub

  ''' <summary>
  ''' The position event likewise carries exactly one account and position pair.
  ''' </summary>
  Private Sub PositionUpdateHandler(ByVal poAccount As Account, ByVal poPosition As Position)
    Dim loUpdateList As New AccountList.PositionUpdateList
    loUpdateList.Add(poAccount, poPosition)
    RaisePositionUpdate(loUpdateList)
  End Sub


  Private Sub AccountNotifyHandler(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
    RaiseAccountNotify(poAccount, psText, pbImportant)
  End Sub

  Private Sub OrderAddedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    RaiseOrderAdded(poAccount, poPosition, poOrders)
  End Sub

  Private Sub OrderUpdateHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    RaiseOrderUpdate(poAccount, poPosition, poOrders)
  End Sub

  Private Sub OrderRemovedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    RaiseOrderRemoved(poAccount, poPosition, poOrders)
  End Sub

  Private Sub OrderFillHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
    RaiseOrderFill(poAccount, poPosition, poOrder, poTrade)
  End Sub

  Private Sub OrderFillLegHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
    RaiseOrderFillLeg(poAccount, poPosition, poOrder, poTradeLeg)
  End Sub

  Private Sub OrderPerformanceHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    RaiseOrderPerformance(poAccount, poPosition, poOrders)
  End Sub

#End Region

  ''' <summary>
  ''' The account is looked up by AccountID in this list, and the order is sent through the
  ''' instance held here. For an account not in this list the result is Nothing and no order is
  ''' submitted. poAccount must not be Nothing.
  ''' </summary>
  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order
    Dim loAccount As Account = Item(poAccount.AccountID)
    If loAccount Is Nothing Then
      Return Nothing
    Else
      Return loAccount.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End If
  End Function

  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String) As Order
    Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
  End Function

  ''' <summary>
  ''' Passing Integer values for the last two arguments selects the tick-based overload of the
  ''' same shape below, not this price one. Pass Doubles to give prices.
  ''' </summary>
  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double) As Order
    ' Defaults are OpenClose.Undefined, an empty tag, zero trail ticks, activation type 0, an empty
    ' activation value and no routing.
    Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
  End Function

  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double) As Order
    ' Same defaults as above, with the stop price set to 0.
    Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, 0, OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
  End Function

  ''' <summary>
  ''' Tick-based variant. Limit and stop are Integer tick counts rather than prices; otherwise it
  ''' follows the price overload.
  ''' </summary>
  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order
    Dim loAccount As Account = Item(poAccount.AccountID)
    If loAccount Is Nothing Then
      Return Nothing
    Else
      Return loAccount.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End If
  End Function

  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String) As Order
    Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
  End Function

  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer) As Order
    ' Same defaults as the price overloads, with tick counts in place of prices.
    Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
  End Function

  Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer) As Order
    ' Same defaults, with the stop ticks set to 0.
    Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, 0, OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
  End Function

  ''' <summary>
  ''' Same lookup rule as SubmitNewOrder: Nothing for an account not in this list.
  ''' </summary>
  Public Function SubmitOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.Submission
    Dim loAccount As Account = Item(poAccount.AccountID)
    If loAccount Is Nothing Then
      Return Nothing
    Else
      Return loAccount.SubmitOrders(poMarket)
    End If
  End Function

  ''' <summary>
  ''' Same lookup rule as SubmitNewOrder: Nothing for an account not in this list.
  ''' </summary>
  Public Function ReviseOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.Revision
    Dim loAccount As Account = Item(poAccount.AccountID)
    If loAccount Is Nothing Then
      Return Nothing
    Else
      Return loAccount.ReviseOrders(poMarket)
    End If
  End Function

  ''' <summary>
  ''' Same lookup rule as SubmitNewOrder: Nothing for an account not in this list.
  ''' </summary>
  Public Function PullOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.Pull
    Dim loAccount As Account = Item(poAccount.AccountID)
    If loAccount Is Nothing Then
      Return Nothing
    Else
      Return loAccount.PullOrders(poMarket)
    End If
  End Function

  <Obsolete("This method is no longer supported.")> _
  Public Function RequestStatusOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.StatusRequest
    Dim loAccount As Account = Item(poAccount.AccountID)
    If loAccount Is Nothing Then
      Return Nothing
    Else
      Return loAccount.RequestStatusOrders(poMarket)
    End If
  End Function

  ''' <summary>
  ''' This is the host's lock object, so locking it also excludes every other holder of the host's
  ''' SyncRoot. Nothing in this class takes the lock itself, which is why IsSynchronized reports
  ''' false.
  ''' </summary>
  Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
    Get
      Return moHost.SyncRoot
    End Get
  End Property

  ''' <summary>
  ''' Enters a lock that can be used to synchronise with the host's data thread. For example, if running multiple accounts, and you require this synchronisation across all accounts, then sending an order to all accounts sequentially within the lock ensures no price data can be received between orders.
  ''' </summary>
  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
  Public Sub EnterLock()
    moHost.EnterLock()
  End Sub

  ''' <summary>
  ''' Enters a lock that can be used to synchronise with the host's data thread. For example, if running multiple accounts, and you require this synchronisation across all accounts, then sending an order to all accounts sequentially within the lock ensures no price data can be received between orders.
  ''' </summary>
  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
  Public Sub EnterLock(ByVal psTag As String)
    moHost.EnterLock(psTag)
  End Sub

  ''' <summary>
  ''' Exits the lock finalising the requisite functions.
  ''' </summary>
  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
  Public Sub ExitLock()
    moHost.ExitLock()
  End Sub

  ''' <summary>
  ''' Exits the lock finalising the requisite functions.
  ''' </summary>
  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
  Public Sub ExitLock(ByVal psTag As String)
    moHost.ExitLock(psTag)
  End Sub

  ''' <summary>
  ''' Gets the T4 Host object.
  ''' </summary>
  ''' <value>The Host object to which this AccountList belongs.</value>
  ''' <returns>The Host object to which this AccountList belongs.</returns>
  ReadOnly Property Host() As Host
    Get
      Return moHost
    End Get
  End Property

  ''' <summary>
  ''' Any exception while showing the picker returns poDefault instead of propagating.
  ''' </summary>
  Public Function AccountPicker(ByRef poDefault As Account) As Account
    Try
      Dim loForm As New frmAccountPicker
      AccountPicker = loForm.DisplaySingle(moHost, poDefault)
      loForm.Dispose()
    Catch ex As Exception
      AccountPicker = poDefault
    End Try
  End Function

  ''' <summary>
  ''' Any exception while showing the picker returns poDefault instead of propagating.
  ''' </summary>
  Public Function AccountPickerMulti(ByRef poDefault As ArrayList) As ArrayList
    Try
      Dim loForm As New frmAccountPicker
      AccountPickerMulti = loForm.DisplayMultiple(moHost, poDefault)
      loForm.Dispose()
    Catch ex As Exception
      AccountPickerMulti = poDefault
    End Try
  End Function

End Class
