' Stand-in for the remote T4 trading server: one client connection. Frames are Int16 message
' type, Int16 version, Int32 length and the message bytes, little-endian, as the client's
' T4.Connections.Connection writes and reads them.
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Reads framed messages from one client and answers them from the server's world. Before a
''' login succeeds only Login and Heartbeat are taken.
''' </summary>
Friend Class Session

#Region " Data Members "
    Private ReadOnly moServer As Server
    Private ReadOnly moClient As TcpClient
    Private ReadOnly moStream As NetworkStream
    Private ReadOnly moSendLock As New Object
    Private msDescription As String
    Private mbClosed As Boolean = False
    ' Logged-in users by UserID; the master is the first.
    Private ReadOnly moUsers As New Dictionary(Of String, WorldUser)(StringComparer.OrdinalIgnoreCase)
    Private moMaster As WorldUser
    Private msAppName As String = ""
    Private ReadOnly moAccounts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly moDepth As New Dictionary(Of String, DepthLevels)
    Private menBandwidth As BandwidthType
    Private mbCompressed As Boolean = False
    Private mbTrace As Boolean = False
    ' Round trip in ms of the last heartbeat of this server the client answered.
    Private miLastPingTime As Integer = 0
#End Region

#Region " Construction "
    Public Sub New(ByVal poServer As Server, ByVal poClient As TcpClient)
        moServer = poServer
        moClient = poClient
        moStream = poClient.GetStream()
        msDescription = poClient.Client.RemoteEndPoint.ToString()
    End Sub

    Public Sub Start()
        Dim loThread As New Thread(AddressOf Run)
        loThread.Name = "T4Server-Session " & msDescription
        loThread.IsBackground = True
        loThread.Start()
    End Sub

    Public Sub Close()
        mbClosed = True
        Try
            moClient.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property

    Public ReadOnly Property LoggedIn() As Boolean
        Get
            Return moMaster IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property TraceSubscribed() As Boolean
        Get
            Return mbTrace
        End Get
    End Property

    Public Function IsSubscribed(ByVal psAccountID As String) As Boolean
        SyncLock moAccounts
            Return moAccounts.Contains(psAccountID)
        End SyncLock
    End Function

    Public Function IsDepthSubscribed(ByVal psMarketID As String) As Boolean
        SyncLock moDepth
            Return moDepth.ContainsKey(psMarketID)
        End SyncLock
    End Function

    Private Function GetUser(ByVal psUserID As String) As WorldUser
        Dim loUser As WorldUser = Nothing
        moUsers.TryGetValue(If(psUserID, ""), loUser)
        Return loUser
    End Function

    ''' <summary>
    ''' True when one of the users logged in here may use the account.
    ''' </summary>
    Public Function CanUseAccount(ByVal psAccountID As String) As Boolean
        Return AccountUser(psAccountID) IsNot Nothing
    End Function

    ''' <summary>
    ''' The first user logged in here who may use the account: the user an order sent without one is booked for.
    ''' </summary>
    Public Function AccountUser(ByVal psAccountID As String) As WorldUser
        For Each loUser As WorldUser In moUsers.Values
            If loUser.CanUse(psAccountID) Then Return loUser
        Next
        Return Nothing
    End Function
#End Region

#Region " Receiving "
    Private Sub Run()
        Try
            Dim loReader As New IO.BinaryReader(moStream)
            Do
                Dim liType As Int16 = loReader.ReadInt16
                Dim liVersion As Int16 = loReader.ReadInt16
                Dim liLength As Integer = loReader.ReadInt32
                If liLength < 0 Then Exit Do
                Dim lbData As Byte() = loReader.ReadBytes(liLength)
                If lbData.Length < liLength Then Exit Do
                moServer.CountBytes(8 + liLength, 0)

                Dim loMessage As Message = Message.GetMessageFromMessageType(liType, liVersion, lbData)
                If loMessage Is Nothing Then Continue Do
                If loMessage.MessageType = MessageType.Compressed Then loMessage = CType(loMessage, MsgCompressed).Message
                moServer.TraceTraffic(Me, loMessage)
                SyncLock moServer.SyncRoot
                    Process(loMessage)
                End SyncLock
            Loop
        Catch ex As IO.EndOfStreamException
        Catch ex As Exception
            If Not mbClosed Then Trace.WriteLine("Session::Run [" & msDescription & "] Error: " & ex.ToString, "Error")
        Finally
            Close()
            moServer.RemoveSession(Me)
        End Try
    End Sub

    Private Sub Process(ByVal poMessage As Message)
        Select Case poMessage.MessageType
            Case MessageType.Heartbeat
                Dim loReply As New MsgHeartbeatResponse
                loReply.TimeStamp = CType(poMessage, MsgHeartbeat).TimeStamp
                loReply.CPUUsage = moServer.CpuUsage()
                Send(loReply)
                Exit Sub
            Case MessageType.HeartbeatResponse
                miLastPingTime = CInt((moServer.World.Clock.Ticks - CType(poMessage, MsgHeartbeatResponse).TimeStamp) \ 10000)
                Exit Sub
            Case MessageType.Login
                ProcessLogin(CType(poMessage, MsgLogin))
                Exit Sub
        End Select

        If moMaster Is Nothing Then
            Trace.WriteLine("Session::Process [" & msDescription & "] " & poMessage.MessageType.ToString & " before login, ignored", "Warning")
            Exit Sub
        End If

        Select Case poMessage.MessageType
            Case MessageType.LoginResponse2 : ProcessLogoff(CType(poMessage, MsgLoginResponse2))
            Case MessageType.ConnectionSettings
                menBandwidth = CType(poMessage, MsgConnectionSettings).Bandwidth
                mbCompressed = CType(poMessage, MsgConnectionSettings).Compressed
            Case MessageType.UserSettings : ProcessUserSettings(CType(poMessage, MsgUserSettings))
            Case MessageType.ChangePassword : ProcessChangePassword(CType(poMessage, MsgChangePassword))
            Case MessageType.AccountSubscribe : ProcessAccountSubscribe(CType(poMessage, MsgAccountSubscribe))
            Case MessageType.ContractRequest : ProcessContractRequest(CType(poMessage, MsgContractRequest))
            Case MessageType.MarketFilterRequest : ProcessMarketFilter(CType(poMessage, MsgMarketFilterRequest))
            Case MessageType.MarketDepthSubscribe : ProcessDepthSubscribe(CType(poMessage, MsgMarketDepthSubscribe))
            Case MessageType.OrderSubmission2 : moServer.Submit(Me, CType(poMessage, MsgOrderSubmission2))
            Case MessageType.OrderRevision2 : moServer.Revise(Me, CType(poMessage, MsgOrderRevision2))
            Case MessageType.OrderPull2 : moServer.Pull(Me, CType(poMessage, MsgOrderPull2))
            Case MessageType.OrderHistoryRequest : ProcessOrderHistory(CType(poMessage, MsgOrderHistoryRequest))
            Case MessageType.TraceSubscribe
                If moMaster.Roles.Split("|"c).Contains("Monitor", StringComparer.OrdinalIgnoreCase) Then
                    mbTrace = True
                    moServer.SendPerformance(Me)
                End If
            Case MessageType.ChartDataBatchRequest : moServer.ChartDataBatch(Me, CType(poMessage, MsgChartDataBatchRequest))
            Case MessageType.ChartContractDataRequest : moServer.ChartContractData(Me, CType(poMessage, MsgChartContractDataRequest))
            Case MessageType.OrderPerformance3, MessageType.OrderTag
                ' The client's round-trip figures and tags need no reply.
            Case Else
                Trace.WriteLine("Session::Process [" & msDescription & "] " & poMessage.MessageType.ToString & " not handled by this stand-in", "Warning")
        End Select
    End Sub
#End Region

#Region " Sending "
    ''' <summary>
    ''' This server's heartbeat: its clock, and the round trip of the last one the client answered.
    ''' </summary>
    Public Sub SendHeartbeat()
        Dim loBeat As New MsgHeartbeat
        loBeat.TimeStamp = moServer.World.Clock.Ticks
        loBeat.LastPingTime = miLastPingTime
        Send(loBeat)
    End Sub

    Public Function Send(ByVal poMessage As Message) As Boolean
        If mbClosed Then Return False
        Try
            If mbCompressed Then poMessage = MsgCompressed.Compress(poMessage)
            Dim lbData As Byte() = If(poMessage.Bytes, New Byte() {})
            Dim loMem As New IO.MemoryStream
            Dim loWriter As New IO.BinaryWriter(loMem)
            loWriter.Write(CType(poMessage.MessageType, Int16))
            loWriter.Write(poMessage.MessageVersion)
            loWriter.Write(lbData.Length)
            loWriter.Write(lbData)
            loWriter.Flush()
            SyncLock moSendLock
                moStream.Write(loMem.GetBuffer, 0, CInt(loMem.Length))
            End SyncLock
            moServer.CountBytes(0, CInt(loMem.Length))
            Return True
        Catch ex As Exception
            Trace.WriteLine("Session::Send [" & msDescription & "] " & poMessage.MessageType.ToString & " Error: " & ex.Message, "Error")
            Close()
            Return False
        End Try
    End Function
#End Region

#Region " Login "
    ''' <summary>
    ''' Checks firm, user, lock and password in that order and answers with the first failure, or
    ''' with Success, the user's exchanges, accounts, the details of every market the accounts
    ''' hold, the currency rates and the firm's notice. A new password, when given, replaces the
    ''' old one once the old one is right.
    ''' </summary>
    Private Sub ProcessLogin(ByVal poLogin As MsgLogin)
        Dim loReply As New MsgLoginResponse2
        loReply.UserName = poLogin.Username
        loReply.ServerName = moServer.World.ServerName
        loReply.ServerVersion = moServer.World.ServerVersion

        Dim loFirm As WorldFirm = moServer.World.GetFirm(poLogin.Firm)
        Dim loUser As WorldUser = Nothing
        If loFirm IsNot Nothing Then loUser = loFirm.GetUser(poLogin.Username)

        If loFirm Is Nothing Then
            loReply.Result = LoginResult.FirmNotAllowed
        ElseIf loUser Is Nothing Then
            loReply.Result = LoginResult.UserNotAllowed
        ElseIf loUser.Locked Then
            loReply.Result = LoginResult.LockedOut
        ElseIf loUser.Password <> poLogin.Password Then
            loReply.Result = LoginResult.Failed
        ElseIf poLogin.AdditionalUser AndAlso (moMaster Is Nothing OrElse moMaster.Firm IsNot loFirm) Then
            loReply.Result = LoginResult.AdditionalUsersNotAllowed
        ElseIf poLogin.NewPassword <> "" Then
            loReply.Result = SetPassword(loUser, poLogin.NewPassword)
        ElseIf loFirm.PwdExpireDays > 0 AndAlso loUser.PasswordChanged <> Date.MinValue AndAlso loUser.PasswordChanged.AddDays(loFirm.PwdExpireDays) < Now Then
            loReply.Result = LoginResult.PasswordExpired
        Else
            loReply.Result = LoginResult.Success
        End If

        If loReply.Result = LoginResult.Success Then
            loReply.UserID = loUser.UserID
            loReply.Roles = loUser.RolesText
            loReply.BrandName = loFirm.Brand
            loReply.PwdComplexity = loFirm.PwdComplexity
            loReply.PwdExpireDays = loFirm.PwdExpireDays
            loReply.PwdHistoryDays = loFirm.PwdHistoryDays
            If loFirm.PwdExpireDays > 0 AndAlso loUser.PasswordChanged <> Date.MinValue Then loReply.PwdExpiresAt = loUser.PasswordChanged.AddDays(loFirm.PwdExpireDays)

            For Each loExchange As WorldExchange In moServer.World.Exchanges
                Dim loEx As New MsgLoginResponse2.Exchange
                loEx.ExchangeID = loExchange.ExchangeID
                loEx.Description = loExchange.Description
                loEx.ContractType = loExchange.ContractType
                loEx.HasPermission = loUser.MarketData <> MarketDataType.None
                loEx.MarketDataType = loUser.MarketData
                loReply.Exchanges.Add(loEx)
            Next
            Dim loMarkets As New List(Of WorldMarket)
            For Each loAccount As WorldAccount In loUser.Accounts
                Dim loAcct As New MsgLoginResponse2.Account
                loAcct.AccountID = loAccount.AccountID
                loAcct.AccountNumber = loAccount.Number
                loReply.Accounts.Add(loAcct)
                ' Markets with a position or an order, so the client knows them before the account loads.
                For Each loPosition As WorldPosition In loAccount.Positions
                    If Not loMarkets.Contains(loPosition.Market) Then loMarkets.Add(loPosition.Market)
                Next
                For Each loOrder As WorldOrder In loAccount.Orders
                    If Not loMarkets.Contains(loOrder.Market) Then loMarkets.Add(loOrder.Market)
                Next
            Next
            For Each loMarket As WorldMarket In loMarkets
                loReply.Messages.Add(MarketDetails(loMarket))
            Next
            For Each loRate As KeyValuePair(Of String, Double) In moServer.World.Currencies
                loReply.Messages.Add(AccountCurrency(loRate.Key, loRate.Value))
            Next
            If loFirm.Notice <> "" Then
                Dim loNotice As New MsgNotification
                loNotice.Text = loFirm.Notice
                loNotice.FirmID = loFirm.Name
                loNotice.UserID = loUser.UserID
                loReply.Messages.Add(loNotice)
            End If

            If moMaster Is Nothing Then
                moMaster = loUser
                msAppName = poLogin.AppName
                msDescription = loUser.Name & "@" & msDescription
            End If
            moUsers(loUser.UserID) = loUser
        End If

        Trace.WriteLine(String.Format("Session::ProcessLogin [{0}] {1}\{2} App [{3}] Additional: {4}: {5}", msDescription, poLogin.Firm, poLogin.Username, poLogin.AppName, poLogin.AdditionalUser, loReply.Result), "T4Server")
        Send(loReply)
    End Sub

    ''' <summary>
    ''' A new password must differ from the current and earlier ones and, where the firm asks for
    ''' complexity, hold 8 or more characters with a letter and a digit.
    ''' </summary>
    Private Shared Function SetPassword(ByVal poUser As WorldUser, ByVal psNew As String) As LoginResult
        If psNew = poUser.Password OrElse poUser.UsedPasswords.Contains(psNew) Then Return LoginResult.PasswordAlreadyUsed
        If poUser.Firm.PwdComplexity AndAlso (psNew.Length < 8 OrElse Not psNew.Any(AddressOf Char.IsLetter) OrElse Not psNew.Any(AddressOf Char.IsDigit)) Then Return LoginResult.PasswordChangeFailed
        poUser.UsedPasswords.Add(poUser.Password)
        poUser.Password = psNew
        poUser.PasswordChanged = Now
        Return LoginResult.Success
    End Function

    Private Sub ProcessChangePassword(ByVal poMessage As MsgChangePassword)
        Dim loReply As New MsgChangePasswordResponse
        loReply.UserID = poMessage.UserID
        Dim loUser As WorldUser = GetUser(poMessage.UserID)
        If loUser Is Nothing OrElse loUser.Password <> poMessage.Password Then
            loReply.Result = LoginResult.Failed
        Else
            loReply.Result = SetPassword(loUser, poMessage.NewPassword)
        End If
        Send(loReply)
    End Sub

    ''' <summary>
    ''' The client's closing notice: UserID "" for the whole connection, else one additional user
    ''' logging off.
    ''' </summary>
    Private Sub ProcessLogoff(ByVal poMessage As MsgLoginResponse2)
        If poMessage.UserID = "" OrElse poMessage.UserID = moMaster.UserID Then
            Close()
        Else
            moUsers.Remove(poMessage.UserID)
        End If
    End Sub

    ''' <summary>
    ''' Empty settings ask for the user's saved settings; anything else is saved for the next login.
    ''' </summary>
    Private Sub ProcessUserSettings(ByVal poMessage As MsgUserSettings)
        Dim loUser As WorldUser = GetUser(poMessage.UserID)
        If loUser Is Nothing Then Exit Sub
        If poMessage.Settings = "" Then
            Dim loReply As New MsgUserSettings
            loReply.UserID = loUser.UserID
            loReply.Settings = loUser.Settings
            Send(loReply)
        Else
            loUser.Settings = poMessage.Settings
        End If
    End Sub
#End Region

#Region " Accounts "
    ''' <summary>
    ''' Per account: details, balance, its notice, then per market its details, position and
    ''' orders, and last AccountComplete. An account none of the session's users may use is
    ''' answered NotAccessible.
    ''' </summary>
    Private Sub ProcessAccountSubscribe(ByVal poMessage As MsgAccountSubscribe)
        Dim loComplete As New MsgAccountComplete
        For Each loItem As MsgAccountSubscribe.Account In poMessage
            Dim loAccount As WorldAccount = Nothing
            moServer.World.Accounts.TryGetValue(loItem.AccountID, loAccount)

            If poMessage.Subscribe = AccountBuffer.NoSubscription Then
                SyncLock moAccounts
                    moAccounts.Remove(loItem.AccountID)
                End SyncLock
            ElseIf loAccount Is Nothing OrElse Not CanUseAccount(loAccount.AccountID) Then
                Dim loUpdate As New MsgAccountUpdate2
                loUpdate.AccountID = loItem.AccountID
                loUpdate.Status = AccountStatus.NotAccessible
                Send(loUpdate)
            Else
                SyncLock moAccounts
                    moAccounts.Add(loAccount.AccountID)
                End SyncLock
                Send(AccountDetails(loAccount))
                Send(AccountUpdate(loAccount))
                If loAccount.Notice <> "" Then
                    Dim loNotice As New MsgAccountNotify
                    loNotice.AccountID = loAccount.AccountID
                    loNotice.Text = loAccount.Notice
                    Send(loNotice)
                End If
                Dim loMarkets As New List(Of WorldMarket)
                For Each loPosition As WorldPosition In loAccount.Positions
                    loMarkets.Add(loPosition.Market)
                Next
                For Each loOrder As WorldOrder In loAccount.Orders
                    If Not loMarkets.Contains(loOrder.Market) Then loMarkets.Add(loOrder.Market)
                Next
                For Each loMarket As WorldMarket In loMarkets
                    Send(MarketDetails(loMarket))
                    Send(AccountPosition(loAccount.GetPosition(loMarket)))
                    Dim loOrders As New MsgOrderUpdateMulti
                    loOrders.AccountID = loAccount.AccountID
                    loOrders.MarketID = loMarket.MarketID
                    loOrders.Historical = True
                    For Each loOrder As WorldOrder In loAccount.Orders
                        If loOrder.Market Is loMarket Then loOrders.Add(OrderUpdate(loOrder))
                    Next
                    If loOrders.Count > 0 Then Send(loOrders)
                Next
                loComplete.Add(loAccount.AccountID)
            End If
        Next
        If loComplete.Count > 0 Then Send(loComplete)
    End Sub

    Private Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistoryRequest)
        Dim loOrder As WorldOrder = Nothing
        If Not moServer.World.Orders.TryGetValue(poMessage.UniqueID, loOrder) OrElse Not CanUseAccount(loOrder.Account.AccountID) Then Exit Sub
        Dim loReply As New MsgOrderHistory2
        loReply.UniqueID = loOrder.UniqueID
        loReply.AccountID = loOrder.Account.AccountID
        loReply.MarketID = loOrder.Market.MarketID
        For Each loItem As Message In loOrder.History
            loReply.Add(loItem)
        Next
        Send(loReply)
    End Sub
#End Region

#Region " Contracts and markets "
    Private Sub ProcessContractRequest(ByVal poMessage As MsgContractRequest)
        Dim loReply As New MsgContractDetailsMulti
        loReply.ExchangeID = poMessage.ExchangeID
        Dim loExchange As WorldExchange = moServer.World.GetExchange(poMessage.ExchangeID)
        If loExchange IsNot Nothing Then
            For Each loContract As WorldContract In loExchange.Contracts
                Dim loDetails As New MsgContractDetails2
                loDetails.ExchangeID = loExchange.ExchangeID
                loDetails.ContractID = loContract.ContractID
                loDetails.ContractType = loExchange.ContractType
                loDetails.Description = loContract.Description
                loDetails.Currency = loContract.Currency
                loDetails.DayChangeTime = loContract.DayChangeTime
                loReply.Add(loDetails)
            Next
        End If
        Send(loReply)
    End Sub

    ''' <summary>
    ''' Markets matching every part of the filter that is set; expired markets only on request.
    ''' </summary>
    Private Sub ProcessMarketFilter(ByVal poMessage As MsgMarketFilterRequest)
        Dim loReply As New MsgMarketDetailsMulti
        loReply.FilterID = poMessage.FilterID
        loReply.ExchangeID = poMessage.ExchangeID
        loReply.ContractID = poMessage.ContractID
        loReply.Expired = poMessage.IncludeExpired
        For Each loMarket As WorldMarket In moServer.World.Markets.Values
            If poMessage.MarketID <> "" AndAlso loMarket.MarketID <> poMessage.MarketID Then Continue For
            If poMessage.ExchangeID <> "" AndAlso loMarket.Contract.Exchange.ExchangeID <> poMessage.ExchangeID Then Continue For
            If poMessage.ContractID <> "" AndAlso loMarket.Contract.ContractID <> poMessage.ContractID Then Continue For
            If poMessage.ExpiryDate > 0 AndAlso loMarket.ExpiryDate <> poMessage.ExpiryDate Then Continue For
            If poMessage.ContractType <> ContractType.Any AndAlso poMessage.ContractType <> ContractType.Unknown AndAlso loMarket.Contract.Exchange.ContractType <> poMessage.ContractType Then Continue For
            If poMessage.StrategyType <> StrategyType.Any AndAlso poMessage.StrategyType <> StrategyType.None Then Continue For
            If loMarket.Expired AndAlso Not poMessage.IncludeExpired Then Continue For
            loReply.Add(MarketDetails(loMarket))
        Next
        Send(loReply)
    End Sub

    ''' <summary>
    ''' Buffer NoSubscription ends the subscription; otherwise the book goes out at once and
    ''' again after every change. An unknown market is rejected.
    ''' </summary>
    Private Sub ProcessDepthSubscribe(ByVal poMessage As MsgMarketDepthSubscribe)
        Dim loMarket As WorldMarket = moServer.World.GetMarket(poMessage.MarketID)
        If poMessage.DepthBuffer = DepthBuffer.NoSubscription Then
            SyncLock moDepth
                moDepth.Remove(poMessage.MarketID)
            End SyncLock
        ElseIf loMarket Is Nothing OrElse moMaster.MarketData = MarketDataType.None Then
            Dim loReject As New MsgMarketDepthSubscribeReject
            loReject.MarketID = poMessage.MarketID
            loReject.Time = Now
            loReject.Mode = If(loMarket Is Nothing, MarketMode.Unavailable, MarketMode.NoPermission)
            Send(loReject)
        Else
            Dim lenLevels As DepthLevels = poMessage.DepthLevels
            If lenLevels = DepthLevels.Undefined OrElse moMaster.MarketData = MarketDataType.TOB Then lenLevels = DepthLevels.BestOnly
            SyncLock moDepth
                moDepth(loMarket.MarketID) = lenLevels
            End SyncLock
            Send(moServer.MarketDepth(loMarket, lenLevels))
        End If
    End Sub

    Public Function DepthLevelsFor(ByVal psMarketID As String) As DepthLevels
        SyncLock moDepth
            Dim lenLevels As DepthLevels = DepthLevels.Undefined
            moDepth.TryGetValue(psMarketID, lenLevels)
            Return lenLevels
        End SyncLock
    End Function
#End Region

End Class
