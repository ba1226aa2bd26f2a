Option Strict On

Imports T4.Messages
Imports T4.Definitions
Imports System.Collections.ObjectModel

#Region "ExchangeList"


''' <summary>
''' Exchange List.
''' </summary>
''' <remarks>The ExchangeList object is a local cache of all the exchanges available at login. The Complete flag is always set, so the cached exchange list MAY be used by the application.</remarks>
Public Class ExchangeList
    Implements ICollection

#Region "Events"
#Region "ExchangeUpdate"

    ''' <summary>
    ''' An exchange was added to or updated within the exchange list. The exchange just updated or added is passed as the second parameter.
    ''' </summary>
    ''' <param name="poExchangeList">The exchange list the exchange was added to or updated.</param>
    ''' <param name="poExchange">The Exchange added to or updated within poExchangeList.</param>
    Public Event ExchangeUpdate( _
    ByVal poExchangeList As ExchangeList, _
    ByVal poExchange As Exchange)

    Private Sub RaiseExchangeUpdate(
    ByVal poExchange As Exchange)
        ' A throwing handler is traced rather than propagated, so message processing
        ' continues. Handlers after the throwing one in the invocation list are not called for
        ' this raise.
        Try
            RaiseEvent ExchangeUpdate(Me, poExchange)
        Catch ex As Exception
            Trace.WriteLine("ExchangeList::RaiseExchangeUpdate Error: " & ex.ToString, "Error")
        End Try
    End Sub

#End Region

#Region "ExchangeListComplete"

    ''' <summary>
    ''' The delegate called to raise the ExchangeListComplete event.
    ''' </summary>
    ''' <param name="poExchangeList">The exchange list which has been crystallized</param>
    Public Delegate Sub ExchangeListCompleteEventHandler( _
    ByVal poExchangeList As ExchangeList)

    ''' <summary>
    ''' Event that was raised when the exchange list had been crystallized. It is no longer raised.
    ''' </summary>
    ''' <param name="poExchangeList">The ExchangeList instance raising the event.</param>
    <Obsolete("This method is no longer raised as Complete is true. The exchange list for each user is populated prior to LoginSuccess being raised.")>
    Public Event ExchangeListComplete As ExchangeListCompleteEventHandler
#End Region
#End Region

#Region "Member Variables"

    ''' <summary>
    ''' The MarketData component. Used to create Contract and Instrument instances
    ''' </summary>
    Private moData As MarketData
    ''' <summary>
    ''' Holds the exchanges, reachable both by position and by ExchangeID string. Entries are
    ''' only ever added here, never removed.
    ''' </summary>
    Private moHA As New HashArrayList

#End Region

#Region "Constructors"

    Friend Sub New( _
    ByVal poData As MarketData)
        moData = poData
    End Sub

#End Region

#Region "Member Functions"

    ''' <summary>
    ''' Returns an existing exchange by it's ExchangeID or creates a new one if not found
    ''' </summary>
    ''' <param name="poEx">The exchange details.</param>
    ''' <returns>An instance.</returns>
    Friend Function GetOrAdd(ByVal poEx As Messages.MsgLoginResponse2.Exchange) As Exchange

        ' A Nothing result means the ID is not cached yet. The new exchange is stored under
        ' its own ExchangeID, so later calls with the same ID return this same instance.
        Dim loEx As Exchange = Me(poEx.ExchangeID)

        If loEx Is Nothing Then
            loEx = New Exchange(Me, moData, poEx)
            moHA.Add(loEx, loEx.ExchangeID)
        End If
        Return loEx

    End Function


#Region "IList"

    ' This class implements the GetEnumerator method. It will use 
    ' the HashArrayList's enumerator (through method delegation).

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moHA.GetEnumerator
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As Exchange
        Get
            Return CType(moHA.Item(index), Exchange)
        End Get
    End Property

    ''' <summary>
    ''' Overload resolution picks this indexer for a String argument and the Integer one for a
    ''' number. A numeric-looking ID passed as a String is still looked up by ID.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ExchangeID As String) As Exchange
        Get
            Return CType(moHA.Item(ExchangeID), Exchange)
        End Get
    End Property

    Public Function Contains(ByVal ExchangeID As String) As Boolean
        Return moHA.Contains(ExchangeID)
    End Function

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return moHA.Count
        End Get
    End Property

#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns True if the exchange list has been crystallised
    ''' </summary>
    ''' <remarks>Once the exchange list has been crystallised, it is guaranteed to be complete and no further changes will be made.</remarks>
    <Obsolete("This property is no longer needed. The exchange list for each user is populated prior to LoginSuccess being raised.")>
    Public ReadOnly Property Complete() As Boolean
        Get
            ' Always True whatever the state of moHA, matching the obsolete
            ' ExchangeListComplete event, which this class never raises.
            Return True
        End Get
    End Property

    Public Function Clone() As Hashtable
        Return moHA.CloneHash
    End Function


    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub

    ''' <summary>
    ''' Always False even though SyncRoot exists. Callers enumerating or copying across threads
    ''' must lock SyncRoot themselves.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns a generic ArrayList of the Exchange objects in alphabetical, respecting the fact that two exchanges can have the same description.
    ''' </summary>
    Public Function GetSortedList() As ArrayList
        Dim loList As ArrayList

        ' The ArrayList constructor copies the elements into a new list, so sorting reorders
        ' only this list and never the cached order in moHA.
        loList = New ArrayList(moHA.CloneArray)
        ' ArrayList.Sort is not stable, so exchanges with equal descriptions may come out in
        ' either order from call to call.
        loList.Sort(New ExchangeComparer)

        Return loList

    End Function


#End Region

#Region "Subs"

    ''' <summary>
    ''' Routes server messages to the exchange named by their ExchangeID, creating that exchange
    ''' on first sight and raising ExchangeUpdate only on creation.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As Message)
        Dim lsExchangeID As String = ""
        Select Case poMessage.MessageType
            Case MessageType.ExchangeDetails2
                lsExchangeID = CType(poMessage, MsgExchangeDetails2).ExchangeID
            Case MessageType.ContractDetails2
                lsExchangeID = CType(poMessage, MsgContractDetails2).ExchangeID
            Case MessageType.ContractDetailsMulti
                lsExchangeID = CType(poMessage, MsgContractDetailsMulti).ExchangeID
        End Select
        ' Message types other than the three above leave the ID empty, and an empty or
        ' whitespace ID is ignored. No exchange is created for such a message.
        If Not String.IsNullOrWhiteSpace(lsExchangeID) Then
            Dim loExchange As Exchange = Me(lsExchangeID)
            If loExchange Is Nothing Then
                loExchange = New Exchange(Me, Host.MarketData, lsExchangeID)
                moHA.Add(loExchange, lsExchangeID)
                ' The new exchange is given the message before ExchangeUpdate is raised, so
                ' handlers already see the description, contract type and flags when the
                ' message was ExchangeDetails2.
                loExchange.Message(poMessage)
                RaiseExchangeUpdate(loExchange)
            Else
                loExchange.Message(poMessage)
            End If
        End If

    End Sub

#Region "SendMessage"
    Friend Sub SendMessage(ByVal poMessage As Message)
        moData.SendMessage(poMessage)
    End Sub
#End Region

#Region "Lock and Unlock"
    ''' <summary>
    ''' The SyncRoot object for the current ExchangeList.
    ''' </summary>
    ''' <remarks>The SyncRoot can be used by pSyncLock the ExchangeList to prevent other threads from gaining access 
    ''' to the objects within. This should be done for a minimum period of time e.g. when constructing or deconstructing
    ''' the ladder or when manipulating a Chart.</remarks>
    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            ' This is the Host's lock, shared by everything locked through the Host. Holding
            ' it here blocks all that work, not just this list.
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


    ''' <summary>
    '''  the Host for the Exchangelist
    ''' </summary>
    ''' <remarks>you use this to get to to the global accounts, settings, tradelist, marketdata and mlocdata</remarks>
    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property

#End Region

#End Region

End Class

''' <summary>
''' Orders exchanges by description for GetSortedList. Non-Exchange values are tolerated only
''' when paired with an Exchange.
''' </summary>
Friend Class ExchangeComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim lxEx, lyEx As Exchange

        ' Same reference, including both Nothing, compares equal without the type checks, so
        ' two Nothing values do not throw.
        If x Is y Then
            Return 0
        End If

        If TypeOf x Is Exchange AndAlso _
        TypeOf y Is Exchange Then
            lxEx = CType(x, Exchange)
            lyEx = CType(y, Exchange)
            ' String.Compare is culture-sensitive, and a Nothing description sorts before any
            ' text. Equal descriptions return 0, which is how two exchanges with the same
            ' description are allowed.
            Return String.Compare(lxEx.Description, lyEx.Description)
        ElseIf TypeOf x Is Exchange Then
            ' Any Exchange sorts before a non-Exchange. For example, Exchange against Nothing
            ' gives -1 and Nothing against Exchange gives 1.
            Return -1
        ElseIf TypeOf y Is Exchange Then
            Return 1
        End If

        ' Reached only when neither argument is an Exchange. Inside ArrayList.Sort this
        ' surfaces wrapped in an InvalidOperationException.
        Throw New Exception("ExchangeComparer::Compare Error - Neither object an exchange.")
    End Function
End Class

#End Region

#Region "Exchange has Collections removed for R3.2 with holding of issue list in ExchangeSpecificData"
''' <summary>
''' This class holds the data for an Exchange which is downloaded from T4.
''' 
''' The ExchangeList holds the complete list of exchanges which can be used by the client.
''' The complete exchange list is downloaded at login. If it is not complete, 
''' new exchanges can appear if they have become downstream. In this case, 
''' the ExchangeUpdate event of the ExchangeList is raised.
''' </summary>
''' <remarks>The Exchange object holds information about the exchange, such as its ID and Description. The primary use of Exchange object is to obtain a list of contracts traded on the exchange. </remarks>
Public Class Exchange
    Friend Sub New( _
    ByVal poList As ExchangeList, _
    ByVal poData As MarketData,
    ByVal poEx As MsgLoginResponse2.Exchange)
        moList = poList
        moData = poData
        moDetails = poEx
        ' The contract list exists from construction in both constructors, before any contract
        ' message arrives.
        moContracts = New ContractList(Me, moData)
    End Sub

    Friend Sub New( _
    ByVal poList As ExchangeList, _
    ByVal poData As MarketData,
    ByVal psExchangeID As String)
        moList = poList
        moData = poData
        ' The field initializer has already created moDetails, so only the ID is set here.
        ' Description stays unset until ExchangeDetails2 arrives, so ToString and the sort see
        ' no description for such an exchange.
        moDetails.ExchangeID = psExchangeID
        moContracts = New ContractList(Me, moData)
    End Sub

#Region "Member Variables"
    ''' <summary>
    ''' The ExchangeList which owns this Exchange object.
    ''' </summary>
    Private moList As ExchangeList

    ''' <summary>
    ''' The MarketData object.
    ''' </summary>
    Private moData As MarketData

    ''' <summary>
    ''' The properties of the exchange.
    ''' </summary>
    Private moDetails As New MsgLoginResponse2.Exchange

    ''' <summary>
    ''' Contains the available contracts on the exchange.
    ''' </summary>
    Private moContracts As ContractList
    Private mbContractsRequested As Boolean = False
#End Region

#Region "Events"
    ''' <summary>
    ''' An exchange update event is raised when the exchange details are updated.
    ''' </summary>
    ''' <param name="poExchange"></param>
    ''' <remarks>Most efficient method of getting updates for the following....
    ''' DESCRIPTION TEXT 
    ''' CONTRACT TYPE 
    ''' DISABLED FLAG 
    ''' EXCHANGE UDS</remarks>
    Public Event ExchangeUpdate( _
    ByVal poExchange As Exchange)

    Private Sub RaiseExchangeUpdate()
        ' As in the list, a subscriber's exception is logged and does not reach the message
        ' processing that called ProcessExchangeDetails.
        Try
            RaiseEvent ExchangeUpdate(Me)
        Catch ex As Exception
            Trace.WriteLine("Exchange::RaiseExchangeUpdate Error: " & ex.ToString, "Error")
        End Try
    End Sub

#End Region

#Region "Member Functions"
    ''' <summary>
    ''' Processes exchange details and passes contract details on to the contract list. Called
    ''' internally when processing messages from T4
    ''' </summary>
    ''' <param name="poMessage"></param>
    Friend Sub Message(ByVal poMessage As Message)
        ' ExchangeDetails2 updates this exchange. Both contract message types go to the
        ' contract list. Any other type reaching Case Else is dropped after the contract list
        ' check.
        Select Case poMessage.MessageType
            Case MessageType.ExchangeDetails2
                ProcessExchangeDetails(poMessage)
            Case Else
                If moContracts Is Nothing Then
                    moContracts = New ContractList(Me, moData)
                End If
                Select Case poMessage.MessageType
                    Case MessageType.ContractDetails2
                        moContracts.ProcessContractDetails(poMessage)
                    Case MessageType.ContractDetailsMulti
                        moContracts.ProcessContractDetailsMulti(poMessage)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Only description, contract type, disabled flag and UDS are taken from the message. The
    ''' ExchangeID set at construction is never replaced. The event is raised after all four
    ''' fields are written, so handlers see a consistent set.
    ''' </summary>
    Private Sub ProcessExchangeDetails(ByVal poMessage As Message)
        With CType(poMessage, MsgExchangeDetails2)
            moDetails.Description = .Description
            moDetails.ContractType = .ContractType
            moDetails.Disabled = .Disabled
            moDetails.UDS = .UDS
        End With
        RaiseExchangeUpdate()
    End Sub

#Region "SendMessage"
    Friend Sub SendMessage(ByVal poMessage As Message)
        moData.SendMessage(poMessage)
    End Sub
#End Region

#End Region

#Region "Properties"

#Region "ExchangeID"
    ''' <summary>
    ''' Returns the exchane identifer for the exchange object. T4 identifies each 
    ''' exchange by a unique string. The developer can use this ExchangeID to find a
    ''' specific exchange in the ExchangeList object.
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property ExchangeID() As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property
#End Region
#Region "Description"
    ''' <summary>
    ''' Returns the description for the exchange. This string is suitable for 
    ''' displaying to the user.
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property Description() As String
        Get
            Return moDetails.Description
        End Get
    End Property
#End Region
#Region "ContractType"
    ''' <summary>
    ''' Returns the contract type associated with the exchange
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property
#End Region
#Region "Contracts"
    ''' <summary>
    ''' The contracts for the exchange are returned in a ContractList object. This object is a 
    ''' collection of Contract objects which are the instruments traded on the exchange. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks>The contract list is requested the first time this property is read, unless it is already complete.</remarks>
    Public ReadOnly Property Contracts() As ContractList
        Get
            ' Reading this property can send a request, and it still returns at once.
            ' Contracts arrive later through ContractDetails2 and ContractDetailsMulti
            ' messages. The flag is set only when a request is sent, so if the list is already
            ' complete nothing is sent and later reads test Complete again.
            If mbContractsRequested = False Then
                If moContracts.Complete = False Then
                    mbContractsRequested = True
                    moContracts.RequestContracts()
                End If
            End If
            Return moContracts
        End Get
    End Property
#End Region

#Region "Enabled"
    ''' <summary>
    ''' Returns True if the exchange is not disabled.
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return Not moDetails.Disabled
        End Get
    End Property
#End Region

#Region "HasPermission"
    <Obsolete("This property is obsolete. Use the equivalent property in the user specific exchange list.")>
    Public ReadOnly Property HasPermission() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "HasChartPermission"
    <Obsolete("This property is obsolete. Use the equivalent property in the user specific exchange list.")>
    Public ReadOnly Property HasChartPermission() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region


#Region "Lock and Unlock"
    ''' <summary>
    ''' The SyncRoot object for the current Exchange.
    ''' </summary>
    ''' <remarks>The SyncRoot can be used by pSyncLock the ExchangeList to prevent other threads from gaining access 
    ''' to the objects within. This should be done for a minimum period of time e.g. when constructing or deconstructing
    ''' the ladder or when manipulating a Chart.</remarks>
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


#Region "Host"
    ''' <summary>
    '''  the Host for the Exchange
    ''' </summary>
    ''' <remarks>you use this to get to to the global accounts, settings, tradelist, marketdata and mlocdata</remarks>
    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property
#End Region

#End Region

#Region "Functions to Override"

    ''' <summary>
    ''' Used to dispaly the Exchange Description ToString is redefined to facilitate this.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return Description
    End Function
#End Region


End Class
#End Region

#Region "ExchangeLoader"
''' <summary>
''' The ExchangeLoader is used when attempting to load a small or moderate number of exchanges. It is only
''' practical to load a small number of exchanges: the larger the number of exchanges which are being
''' loaded, the greater the management object one would implement to control the loading and unloading of
''' exchanges. Most applications in T4 use the Matrix mechanism which consists of the MatrixBuilder and 
''' MatrixLoader. It is recommended that any attempt to load large numbers of 
''' exchanges and contracts uses the matrix objects.
''' </summary>
Public Class ExchangeLoader
#Region "Events"
    ''' <summary>
    ''' The event is raised once the exchange is loaded into the MarketData
    ''' component.
    ''' </summary>
    ''' <param name="poExchangeLoader"></param>
    ''' <param name="poExchange"></param>
    Public Event ExchangeLoadComplete( _
    ByVal poExchangeLoader As ExchangeLoader, _
    ByVal poExchange As Exchange)

    Private Sub RaiseExchangeLoadComplete(ByVal poExchange As Exchange)
        ' The exception is swallowed here so LoadExchange's own catch does not raise the event
        ' a second time.
        Try
            RaiseEvent ExchangeLoadComplete(Me, poExchange)
        Catch ex As Exception
            Trace.WriteLine("ExchangeLoader::RaiseExchangeLoadComplete Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property
    ''' <summary>
    ''' The ExchangeLoader is most often used when requesting a small
    ''' discrete number of exchanges. We recommend that any client
    ''' who wishes to bind large numbers of exchanges and contracts
    ''' uses the MatrixBuilder and MatrixLoader object to perform
    ''' this task.
    ''' </summary>
    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moExchange
        End Get
    End Property

    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Public Property Tag() As Object
        Get
            Return moTag
        End Get
        Set(ByVal value As Object)
            moTag = value
        End Set
    End Property

#End Region

#Region "Member Variables"
    Private moHost As Host

    Private msExchangeID As String

    Private moExchange As Exchange

    Private mbComplete As Boolean = False

    Private moTag As Object

    Private mbLoadRequested As Boolean = False

#End Region

#Region "Constructors"
    Public Sub New( _
    ByVal poHost As Host)
        moHost = poHost
    End Sub


#End Region

#Region "Subs"
    ''' <summary>
    ''' The LoadExchange method is used to look up the exchange object
    ''' in the Exchange list of the MarketData component. 
    ''' </summary>
    ''' <remarks>When the exchange has been looked up, 
    ''' the ExchangeLoadComplete event is raised. If the exchange
    ''' cannot be found or loaded, the ExchangeLoadComplete event will
    ''' be raised with a null Exchange. It is critical 
    ''' that developer check that the exchange is not null before attempting
    ''' to access its data.</remarks>
    Public Sub LoadExchange( _
    ByVal psExchangeID As String)
        ' One load per instance. A second call throws even after the first has completed, so a
        ' new ExchangeLoader is needed for each exchange.
        If mbLoadRequested = False Then
            mbLoadRequested = True
            msExchangeID = psExchangeID

            Try
                ' The lookup runs synchronously, so ExchangeLoadComplete fires before
                ' LoadExchange returns. Handlers must be attached before this call or they
                ' miss the only raise.
                ExchangeListComplete()
            Catch ex As Exception
                ' Handler exceptions are already caught inside RaiseExchangeLoadComplete, so
                ' this path mostly covers a failed lookup. It still completes the load with a
                ' null exchange.
                Trace.WriteLine(String.Format("ExchangeLoader::LoadExchange [{0}] Error: {1}", msExchangeID, ex.ToString), "Error")
                mbComplete = True
                RaiseExchangeLoadComplete(Nothing)
            End Try
        Else
            Throw New Exception("Only one request can be made per instance")
        End If
    End Sub

#Region "MarketData Events"
    ''' <summary>
    ''' Completes the load in every branch, passing Nothing when the ID is not in the MarketData
    ''' exchange list.
    ''' </summary>
    Private Sub ExchangeListComplete()
        moExchange = moHost.MarketData.Exchanges(msExchangeID)
        If moExchange Is Nothing Then
            Trace.WriteLine(String.Format("ExchangeLoader::ExchangeListComplete [{0}]: Exchange was not found in exchange list.", msExchangeID), "Warning")
            ' Complete is set before the event, so a handler reading Complete sees True for
            ' both a found and a missing exchange.
            mbComplete = True
            RaiseExchangeLoadComplete(Nothing)
        Else
            mbComplete = True
            RaiseExchangeLoadComplete(moExchange)
        End If
    End Sub

#End Region

#End Region


End Class
#End Region
