Imports T4.Messages

''' <summary>
''' One client-side order. All of its state lives in a single update message, which full updates
''' replace and partial updates patch. The public properties read from that message.
''' </summary>
Public Class Order

   ''' <summary>
   ''' OrderUpdate is raised at the end of the full, failed, status and trade handlers, after a
   ''' local revise, pull or status request, on logoff of a Working or Held order, and when Checked
   ''' changes value. When it fires, the public properties already show the new state.
   ''' </summary>
   Public Event OrderUpdate(ByVal poOrder As Order)
   Friend Sub RaiseOrderUpdate()
      ' Handler exceptions are logged and swallowed, so processing continues. Handlers after the
      ' one that threw are not called for that event.
      Try
         RaiseEvent OrderUpdate(Me)
      Catch loEx As Exception
         Trace.WriteLine("Order::RaiseOrderUpdate Error: " & loEx.ToString, "Error")
      End Try
   End Sub

   ''' <summary>
   ''' OrderFill is raised only for a live trade update, carrying the individual Trade just
   ''' appended. Fills rebuilt by a full update or by the rebuilding constructor raise no OrderFill.
   ''' </summary>
   Public Event OrderFill(ByVal poOrder As Order, ByVal poTrade As Trade)
   ''' <summary>
   ''' Uses the same catch-and-trace pattern as RaiseOrderUpdate. A handler that throws cannot stop
   ''' ProcessOrderTrade, so the owning list is still told of the fill and OrderUpdate still
   ''' follows.
   ''' </summary>
   Private Sub RaiseOrderFill(ByVal poTrade As Trade)
      Try
         RaiseEvent OrderFill(Me, poTrade)
      Catch loEx As Exception
         Trace.WriteLine("Order::RaiseOrderFill Error: " & loEx.ToString, "Error")
      End Try
   End Sub

   ''' <summary>
   ''' OrderFillLeg is raised only by ProcessOrderTradeLeg, with the TradeLeg just appended. It is
   ''' the only event a leg fill produces, because that handler raises no OrderUpdate.
   ''' </summary>
   Public Event OrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
   Private Sub RaiseOrderFillLeg(ByVal poTradeLeg As TradeLeg)
      Try
         RaiseEvent OrderFillLeg(Me, poTradeLeg)
      Catch loEx As Exception
         Trace.WriteLine("Order::RaiseOrderFillLeg Error: " & loEx.ToString, "Error")
      End Try
   End Sub

   ''' <summary>
   ''' Declared with the named delegate below, so handlers receive this order together with the
   ''' HistoryList built from the history message.
   ''' </summary>
   Public Event HistoryLoaded As HistoryLoadedEventHandler
   Private Sub RaiseHistoryLoaded(ByVal poHistory As HistoryList)
      Try
         RaiseEvent HistoryLoaded(Me, poHistory)
      Catch loEx As Exception
         Trace.WriteLine("Order::RaiseHistoryLoaded Error: " & loEx.ToString, "Error")
      End Try
   End Sub

   ''' <summary>
   ''' Raised only from ProcessOrderPerformance, and only when the submission Speed reports that a
   ''' changed value made all four durations non-zero. Handlers can then read SubmissionSpeed in
   ''' full.
   ''' </summary>
   Public Event OrderPerformance(ByVal poOrder As Order)
   Private Sub RaiseOrderPerformance()
      Try
         RaiseEvent OrderPerformance(Me)
      Catch loEx As Exception
         Trace.WriteLine("Order::RaiseOrderPerformance Error: " & loEx.ToString, "Error")
      End Try
   End Sub

#Region " Private Members "

   ''' <summary>
   ''' The host is used to send every outgoing message, to take the lock around revisions, to supply
   ''' remote time for the pull grace check, to record host-wide order speed, and to look up
   ''' markets, accounts and users.
   ''' </summary>
   Private moHost As Host
   ''' <summary>
   ''' This message holds the order's whole state, including the pending New values and the accepted
   ''' Current values.
   ''' </summary>
   Private moUpdateMessage As New MsgOrderUpdate
   ''' <summary>
   ''' Only AddSubmissionOrder creates this timer. CheckPerformance reads it and sets it back to
   ''' Nothing after the first reply that clears the pending state, so at most one reply is timed
   ''' per submission.
   ''' </summary>
   Private moPerformanceTimer As PerformanceTimer
   ''' <summary>
   ''' Supplied by the owning list at construction. If the list had none, the Market property fills
   ''' it on first read by looking up MarketID.
   ''' </summary>
   Private moMarket As Market
   ''' <summary>
   ''' Supplied by the owning list at construction. If the list had none, the Account property fills
   ''' it on first read by looking up AccountID.
   ''' </summary>
   Private moAccount As Account
   ''' <summary>
   ''' The owning list receives OnOrderFill, OnOrderFillLeg and OnOrderUpdate calls from this order,
   ''' so list-level events follow the order's own events.
   ''' </summary>
   Private moList As OrderList
   ''' <summary>
   ''' Kept only on the client. No message reads or writes it, so it survives full updates that
   ''' replace the stored message.
   ''' </summary>
   Private miChecked As Int32

   ' --- Performance Speed
   Public Class Speed
      ''' <summary>
      ''' Complete is True only when all four durations are non-zero. Both Update overloads
      ''' recompute it after storing their values.
      ''' </summary>
      Private mbComplete As Boolean = False
      ''' <summary>
      ''' Filled from the local performance timer, in milliseconds. The other three fields are
      ''' filled only from performance messages.
      ''' </summary>
      Private miAPI As Int32 = 0
      Private miUserHandler As Int32 = 0
      Private miAccountHandler As Int32 = 0
      Private miExchangeHandler As Int32 = 0

      ''' <summary>
      ''' Returns True only when at least one duration changed and all four durations are non-zero.
      ''' A zero duration counts as not yet reported. Complete is recomputed on every call, even
      ''' when nothing changed.
      ''' </summary>
      Friend Function Update(ByVal poMessage As MsgOrderPerformance3, _
                             ByVal poUpdate As MsgOrderPerformance3.Order) As Boolean
         ' Example: CheckPerformance first stores an API value of 12 through the other overload. A
         ' message carrying 12, 3, 4 and 5 then changes three fields, and all four are non-zero,
         ' so the result is True. Sending the same message again changes nothing, so the result is
         ' False and OrderPerformance is not raised twice.
         Dim lbUpdate As Boolean = False

         If miAPI <> poUpdate.APIDuration Then
            miAPI = poUpdate.APIDuration
            lbUpdate = True
         End If
         If miUserHandler <> poUpdate.UHDuration Then
            miUserHandler = poUpdate.UHDuration
            lbUpdate = True
         End If
         If miAccountHandler <> poUpdate.AHDuration Then
            miAccountHandler = poUpdate.AHDuration
            lbUpdate = True
         End If
         If miExchangeHandler <> poUpdate.EHDuration Then
            miExchangeHandler = poUpdate.EHDuration
            lbUpdate = True
         End If

         mbComplete = (miAPI <> 0 AndAlso miUserHandler <> 0 AndAlso miAccountHandler <> 0 AndAlso miExchangeHandler <> 0)

         If lbUpdate AndAlso mbComplete Then
            Return True
         Else
            Return False
         End If
      End Function

      ''' <summary>
      ''' Sets only the API round trip and reports nothing. With only this overload, Complete stays
      ''' False until the other three durations arrive through the message overload.
      ''' </summary>
      Friend Sub Update(ByVal piAPIDuration As Int32)
         ' Stores the value without comparing it, so calling this again simply overwrites it.
         ' Complete can only become True here if the message overload has already stored the other
         ' three durations.
         miAPI = piAPIDuration

         mbComplete = (miAPI <> 0 AndAlso miUserHandler <> 0 AndAlso miAccountHandler <> 0 AndAlso miExchangeHandler <> 0)
      End Sub

      ''' <summary>
      ''' Each round-trip value reads 0 until it has been reported, so callers can tell a missing
      ''' value from a measured one only by testing against 0 or by checking Complete.
      ''' </summary>
      Public ReadOnly Property APIRoundTrip() As Int32
         Get
            Return miAPI
         End Get
      End Property

      Public ReadOnly Property UserHandlerRoundTrip() As Int32
         Get
            Return miUserHandler
         End Get
      End Property

      Public ReadOnly Property AccountHandlerRoundTrip() As Int32
         Get
            Return miAccountHandler
         End Get
      End Property

      Public ReadOnly Property ExchangeHandlerRoundTrip() As Int32
         Get
            Return miExchangeHandler
         End Get
      End Property

      Public ReadOnly Property Complete() As Boolean
         Get
            Return mbComplete
         End Get
      End Property

   End Class

#End Region

#Region " Constructors "

   ''' <summary>
   ''' moMarket and moAccount come from the owning list and must be set before TradeData is created,
   ''' because TradeData reads Market. A new order gets an upper-cased GUID as its UniqueID.
   ''' </summary>
   Friend Sub New(ByVal poHost As Host, _
                  ByVal poList As OrderList)

      ' Every fill collection, timer and event path below reaches the host through this field, so
      ' it must be set first.
      moHost = poHost
      moList = poList

      ' When the list supplies no market, the new TradeData below reads the Market property, which
      ' looks the market up by MarketID. On a fresh order that ID is still unset, because
      ' CreateSubmit has not yet run.
      moMarket = moList.Market
      moAccount = moList.Account

      moTrades = New TradeData(Me)

      ' The UniqueID goes into every outgoing message for this order and is the prefix of every
      ' TradeID, for example "<UniqueID>_0_T".
      moUpdateMessage.UniqueID = UCase(System.Guid.NewGuid.ToString)

   End Sub

   ''' <summary>
   ''' Rebuilds an existing order from a full update. Fills are recorded in message order with IDs
   ''' from 0, and no fill events are raised.
   ''' </summary>
   Friend Sub New(ByVal poHost As Host, _
                  ByVal poList As OrderList, _
                  ByVal poMessage As MsgOrderUpdate)

      ' Same field setup as the first constructor. The order's identity, however, comes from the
      ' supplied message and not from a new GUID.
      moHost = poHost
      moList = poList

      moMarket = moList.Market
      moAccount = moList.Account

      moTrades = New TradeData(Me)

      ' From here on the order's state is whatever this message holds. Partial updates later patch
      ' the stored message field by field.
      moUpdateMessage = poMessage

      ' Trades are added in the message's order, so the first gets index 0 in its TradeID.
      ' Aggregates build up by tick price as the loop runs.
      For Each loTrade As MsgOrderUpdate.Trade In poMessage.Trades
         moTrades.Add(loTrade.Volume, _
                      loTrade.Ticks, _
                      loTrade.ResidualVolume, _
                      loTrade.Time, _
                      loTrade.ExchangeTradeID, _
                      loTrade.ExchangeTime, _
                      loTrade.ContraTrader, _
                      loTrade.ContraBroker, _
                      loTrade.TradeDate)
      Next

      ' Each leg fill is resolved against the market's legs by its LegIndex, so the market must
      ' already be known at this point.
      For Each loTradeLeg As MsgOrderUpdate.TradeLeg In poMessage.TradeLegs
         moTrades.AddLeg(loTradeLeg.LegIndex, _
                         loTradeLeg.Volume, _
                         loTradeLeg.Ticks, _
                         loTradeLeg.Time, _
                         loTradeLeg.ExchangeTradeID, _
                         loTradeLeg.ExchangeTime, _
                         loTradeLeg.ContraTrader, _
                         loTradeLeg.ContraBroker, _
                         loTradeLeg.ResidualVolume, _
                         loTradeLeg.TradeDate)
      Next

   End Sub

#End Region

   ''' <summary>
   ''' Records a round trip only when the stored order was awaiting a response, the incoming update
   ''' clears it, and a timer is running. It reads the stored ResponsePending, so it must run before
   ''' the stored message is replaced or patched. Clearing the timer afterwards means a second reply
   ''' cannot time the same request again.
   ''' </summary>
   Private Sub CheckPerformance(ByVal penResponsePending As ResponsePending, _
                                ByVal poMsgPerf As MsgOrderPerformance3)
      ' Example: the stored pending state is Submission, the incoming update says None, and the
      ' timer was started by AddSubmissionOrder, so the round trip is recorded. If the update
      ' still says Submission, or the timer is already cleared, nothing is recorded.
      If moUpdateMessage.ResponsePending <> ResponsePending.None AndAlso _
         penResponsePending = ResponsePending.None AndAlso _
         moPerformanceTimer IsNot Nothing Then
         ' The host-wide statistic takes the value returned by StopMilliseconds, together with the
         ' stored exchange ID and the pending kind being answered. The per-order speeds below read
         ' ElapsedMilliseconds from the same timer afterwards.
         moHost.Performance.UpdateOrderSpeed(CLng(moPerformanceTimer.StopMilliseconds), moUpdateMessage.ExchangeID, moUpdateMessage.ResponsePending)

         ' A pending kind with no case here, such as Status, records only the host-wide figure and
         ' leaves all three Speed objects untouched.
         Select Case moUpdateMessage.ResponsePending
            Case ResponsePending.Submission
               ' Only a submission adds an entry to the performance message. The three server-side
               ' durations are sent as 0 for the server to fill in.
               moSubmissionSpeed.Update(CInt(moPerformanceTimer.ElapsedMilliseconds))
               poMsgPerf.Add(moUpdateMessage.UniqueID, CInt(moPerformanceTimer.ElapsedMilliseconds), 0, 0, 0)
            Case ResponsePending.Revision
               moRevisionSpeed.Update(CInt(moPerformanceTimer.ElapsedMilliseconds))
            Case ResponsePending.Pull
               moPullSpeed.Update(CInt(moPerformanceTimer.ElapsedMilliseconds))
         End Select
         moPerformanceTimer = Nothing
      End If
   End Sub

#Region " Friend Methods "

   ''' <summary>
   ''' A full update replaces the whole stored message and rebuilds all fills from the message.
   ''' Earlier fills and aggregates are discarded, and no fill events are raised for the rebuilt
   ''' trades.
   ''' </summary>
   Friend Sub ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateBase,
                                 ByVal poMsgPerf As MsgOrderPerformance3)
      ' The caller must pass a MsgOrderUpdate. CType throws InvalidCastException for any other
      ' message type, before any state is touched.
      Dim loUpdate As MsgOrderUpdate = CType(poMessage, MsgOrderUpdate)

      ' This must come before moUpdateMessage is replaced below, because CheckPerformance compares
      ' the old pending state with the new one. Swapping the two lines would compare the message
      ' with itself, and no timing would be recorded.
      CheckPerformance(loUpdate.ResponsePending, poMsgPerf)

      ' Checked, the Speed records, the timer and the cached market and account live outside the
      ' message. They therefore survive this replacement, while every message-held value comes
      ' from the update.
      moUpdateMessage = loUpdate

      ' Save off the trades
      moTrades = New TradeData(Me)

      For Each loTrade As MsgOrderUpdate.Trade In loUpdate.Trades
         moTrades.Add(loTrade.Volume, _
                      loTrade.Ticks, _
                      loTrade.ResidualVolume, _
                      loTrade.Time, _
                      loTrade.ExchangeTradeID, _
                      loTrade.ExchangeTime, _
                      loTrade.ContraTrader, _
                      loTrade.ContraBroker, _
                      loTrade.TradeDate)
      Next

      For Each loTradeLeg As MsgOrderUpdate.TradeLeg In loUpdate.TradeLegs
         moTrades.AddLeg(loTradeLeg.LegIndex, _
                         loTradeLeg.Volume, _
                         loTradeLeg.Ticks, _
                         loTradeLeg.Time, _
                         loTradeLeg.ExchangeTradeID, _
                         loTradeLeg.ExchangeTime, _
                         loTradeLeg.ContraTrader, _
                         loTradeLeg.ContraBroker, _
                         loTradeLeg.ResidualVolume, _
                         loTradeLeg.TradeDate)
      Next

      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Order::ProcessOrderUpdate " & poMessage.UniqueID & _
                         ", Trades: " & moTrades.Trades.Count & ", TradeLegs: " & moTrades.TradeLegs.Count, "API")
      End If

      ' Only the order's own event is raised here. This method does not call the list's
      ' OnOrderUpdate.
      RaiseOrderUpdate()
   End Sub

   Friend Function ProcessOrderPerformance(ByVal poMessage As MsgOrderPerformance3, _
                                              ByVal poUpdate As MsgOrderPerformance3.Order) As Boolean
      Dim lbReturn As Boolean = False

      ' Only the submission speed receives server-side durations. OrderPerformance is raised only
      ' when that update both changes a value and completes all four durations.
      lbReturn = moSubmissionSpeed.Update(poMessage, poUpdate)

      ' The timing is already stored in the submission Speed whether or not the event fires. The
      ' event only signals that the set has become complete.
      If lbReturn Then
         RaiseOrderPerformance()
      End If

      ' The caller learns whether OrderPerformance was raised.
      Return lbReturn

   End Function

   Friend Sub ProcessOrderFailed(ByVal poMessage As MsgOrderUpdateBase,
                                 ByVal poMsgPerf As MsgOrderPerformance3)
      ' The caller must pass a MsgOrderUpdateFailed, or CType throws before CheckPerformance runs.
      Dim loUpdate As MsgOrderUpdateFailed = CType(poMessage, MsgOrderUpdateFailed)

      ' Runs before ResponsePending is patched below, so the stored pending kind is the one being
      ' answered.
      CheckPerformance(loUpdate.ResponsePending, poMsgPerf)

      ' Change and ExchangeTime are copied for every failed update. Change then selects which
      ' rollback below applies, if any.
      moUpdateMessage.Change = loUpdate.Change
      moUpdateMessage.ExchangeTime = loUpdate.ExchangeTime

      ' A rejected submission is marked Rejected with nothing working. The requested New values are
      ' copied into Current so the order shows what was asked for. A rejected revision rolls the
      ' New values back to the last accepted Current values, so the order keeps its previous
      ' terms.
      Select Case loUpdate.Change
         ' Example: a submission of New 5 at 200 ticks that is rejected becomes Rejected, with
         ' Current 5 at 200 and WorkingVolume 0, and SubmitTime takes the failure time. Change
         ' values not listed in either case leave all volume and price fields as they were.
         Case OrderChange.SubmissionRejected, OrderChange.SubmissionFailed, OrderChange.SubmissionRiskRejected
            moUpdateMessage.Status = OrderStatus.Rejected
            moUpdateMessage.WorkingVolume = 0
            moUpdateMessage.CurrentVolume = moUpdateMessage.NewVolume
            moUpdateMessage.CurrentLimitTicks = moUpdateMessage.NewLimitTicks
            moUpdateMessage.CurrentStopTicks = moUpdateMessage.NewStopTicks
            moUpdateMessage.CurrentMaxShow = moUpdateMessage.NewMaxShow
            moUpdateMessage.SubmitTime = loUpdate.Time

         ' Example: Current is 10 at 100 ticks and a revision asked for New 15 at 101. After the
         ' rejection New is again 10 at 100, so a later CreateRevise compares against the accepted
         ' terms.
         Case OrderChange.RevisionRejected, OrderChange.RevisionFailed, OrderChange.RevisionRiskFailed
            moUpdateMessage.NewVolume = moUpdateMessage.CurrentVolume
            moUpdateMessage.NewLimitTicks = moUpdateMessage.CurrentLimitTicks
            moUpdateMessage.NewStopTicks = moUpdateMessage.CurrentStopTicks
            moUpdateMessage.NewMaxShow = moUpdateMessage.CurrentMaxShow
      End Select

      ' A pending value of NoChange leaves the stored pending state as it was. Any other value
      ' replaces it.
      If loUpdate.ResponsePending <> ResponsePending.NoChange Then
         ' When the update carries None, CreateRevise and CreatePull accept a new request straight
         ' away.
         moUpdateMessage.ResponsePending = loUpdate.ResponsePending
      End If

      moUpdateMessage.StatusDetail = loUpdate.StatusDetail
      moUpdateMessage.Time = loUpdate.Time

      ' The three server names are overwritten on every partial update, so they always name the
      ' servers of the most recent message.
      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr

      ' A zero or negative sequence leaves the previously stored sequence in place.
      If loUpdate.SequenceOrder > 0 Then
         moUpdateMessage.SequenceOrder = loUpdate.SequenceOrder
      End If

      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Order::ProcessOrderFailed " & poMessage.UniqueID & ", Reason: " & loUpdate.StatusDetail, "API")
      End If

      RaiseOrderUpdate()
   End Sub

   ''' <summary>
   ''' The status, volume, price and routing fields are overwritten from the update.
   ''' TotalFillVolume, BuySell, OpenClose, the account routing fields and the recorded fills are
   ''' kept from earlier messages.
   ''' </summary>
   Friend Sub ProcessOrderStatus(ByVal poMessage As MsgOrderUpdateBase,
                                 ByVal poMsgPerf As MsgOrderPerformance3)
      ' The caller must pass a MsgOrderUpdateStatus, or CType throws before anything changes.
      Dim loUpdate As MsgOrderUpdateStatus = CType(poMessage, MsgOrderUpdateStatus)

      CheckPerformance(loUpdate.ResponsePending, poMsgPerf)

      moUpdateMessage.Change = loUpdate.Change
      moUpdateMessage.ExchangeTime = loUpdate.ExchangeTime
      ' Status and pending state are copied as received. Unlike the failed-update handler, this
      ' one does not test for NoChange.
      moUpdateMessage.Status = loUpdate.Status
      moUpdateMessage.ResponsePending = loUpdate.ResponsePending
      moUpdateMessage.StatusDetail = loUpdate.StatusDetail
      moUpdateMessage.Time = loUpdate.Time

      ' These Current values and the order details are taken wholesale from the server, with no
      ' comparison to the stored values.
      moUpdateMessage.CurrentVolume = loUpdate.CurrentVolume
      moUpdateMessage.CurrentLimitTicks = loUpdate.CurrentLimitTicks
      moUpdateMessage.CurrentStopTicks = loUpdate.CurrentStopTicks
      moUpdateMessage.PriceType = loUpdate.PriceType
      moUpdateMessage.TimeType = loUpdate.TimeType
      moUpdateMessage.ExchangeOrderID = loUpdate.ExchangeOrderID
      moUpdateMessage.WorkingVolume = loUpdate.WorkingVolume
      moUpdateMessage.ExecutingLoginID = loUpdate.ExecutingLoginID
      moUpdateMessage.UserID = loUpdate.UserID
      moUpdateMessage.UserName = loUpdate.UserName
      moUpdateMessage.RoutingUserID = loUpdate.RoutingUserID
      moUpdateMessage.RoutingUserName = loUpdate.RoutingUserName
      moUpdateMessage.UserAddress = loUpdate.UserAddress
      moUpdateMessage.SessionID = loUpdate.SessionID
      moUpdateMessage.AppID = loUpdate.AppID
      moUpdateMessage.AppName = loUpdate.AppName
      moUpdateMessage.ActivationType = loUpdate.ActivationType
      moUpdateMessage.ActivationValue = loUpdate.ActivationValue
      moUpdateMessage.TrailTicks = loUpdate.TrailTicks
      moUpdateMessage.FirstExchangeTag = loUpdate.FirstExchangeTag
      moUpdateMessage.LastExchangeTag = loUpdate.LastExchangeTag
      moUpdateMessage.CurrentMaxShow = loUpdate.CurrentMaxShow

      ' The server's New values replace the locally set ones. A revision built by CreateRevise
      ' therefore shows the server's view once any status update arrives.
      moUpdateMessage.NewVolume = loUpdate.NewVolume
      moUpdateMessage.NewLimitTicks = loUpdate.NewLimitTicks
      moUpdateMessage.NewStopTicks = loUpdate.NewStopTicks
      moUpdateMessage.NewMaxShow = loUpdate.NewMaxShow

      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr

      ' A tag change sent by UpdateTag becomes visible here, when the server's status update
      ' carries it back.
      moUpdateMessage.Tag = loUpdate.Tag

      ' These routing fields come from the server. The account routing fields set in CreateSubmit
      ' are not touched here.
      moUpdateMessage.SMPID = loUpdate.SMPID
      moUpdateMessage.ExchangeLoginID = loUpdate.ExchangeLoginID
      moUpdateMessage.ExchangeLocation = loUpdate.ExchangeLocation
      moUpdateMessage.ATSRegulatoryID = loUpdate.ATSRegulatoryID

      ' Like the failed-update handler, this handler ignores a sequence of zero or less and keeps
      ' the stored one.
      If loUpdate.SequenceOrder > 0 Then
         moUpdateMessage.SequenceOrder = loUpdate.SequenceOrder
      End If

      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Order::ProcessOrderStatus " + poMessage.UniqueID, "API")
      End If

      RaiseOrderUpdate()
   End Sub

   Friend Sub ProcessOrderTrade(ByVal poMessage As MsgOrderUpdateBase,
                                ByVal poMsgPerf As MsgOrderPerformance3)
      ' The caller must pass a MsgOrderUpdateTrade, or CType throws before anything changes.
      Dim loUpdate As MsgOrderUpdateTrade = CType(poMessage, MsgOrderUpdateTrade)

      CheckPerformance(loUpdate.ResponsePending, poMsgPerf)

      moUpdateMessage.Change = loUpdate.Change
      moUpdateMessage.ExchangeTime = loUpdate.ExchangeTime
      ' Status and pending state are copied as received, so a fill that also answers a request
      ' clears the pending state here.
      moUpdateMessage.Status = loUpdate.Status
      moUpdateMessage.ResponsePending = loUpdate.ResponsePending
      moUpdateMessage.StatusDetail = loUpdate.StatusDetail
      moUpdateMessage.Time = loUpdate.Time

      ' After a fill the order is reported with its resulting price type. StopLimit becomes
      ' Limit. StopSameLimit becomes Limit, with the stop price moved into the limit and
      ' the stop cleared. StopMarket becomes Market. The copy into CurrentLimitTicks must happen
      ' before CurrentStopTicks is zeroed.
      Select Case moUpdateMessage.PriceType
         ' Every fill runs this conversion. After the first fill the type is already Limit or
         ' Market, so later fills leave it alone. Types not listed are never changed.
         Case PriceType.StopLimit
            moUpdateMessage.PriceType = PriceType.Limit
         Case PriceType.StopSameLimit
            moUpdateMessage.PriceType = PriceType.Limit
            moUpdateMessage.CurrentLimitTicks = moUpdateMessage.CurrentStopTicks
            moUpdateMessage.CurrentStopTicks = 0
         Case PriceType.StopMarket
            moUpdateMessage.PriceType = PriceType.Market
      End Select

      ' Working and total fill volumes are taken from the server and not summed from the Trades
      ' list. They can therefore be read without walking the fills.
      moUpdateMessage.WorkingVolume = loUpdate.WorkingVolume
      moUpdateMessage.TotalFillVolume = loUpdate.TotalFillVolume

      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr

      ' Add returns the individual fill, not the aggregate entry. The aggregate for this tick
      ' price is created or grown inside Add.
      Dim loTrade As Trade = moTrades.Add(loUpdate.Volume, _
                                          loUpdate.Ticks, _
                                          loUpdate.ResidualVolume, _
                                          loUpdate.Time, _
                                          loUpdate.ExchangeTradeID, _
                                          loUpdate.ExchangeTime, _
                                          loUpdate.ContraTrader, _
                                          loUpdate.ContraBroker, _
                                          loUpdate.TradeDate)
      ' The fill event is raised first, then the list is told of the fill, and OrderUpdate comes
      ' last. Handlers of OrderFill therefore see the order before its OrderUpdate is raised.
      RaiseOrderFill(loTrade)

      ' The list is notified with the same individual Trade passed to OrderFill.
      moList.OnOrderFill(Me, loTrade)

      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Order::ProcessOrderTrade " & poMessage.UniqueID, "API")
      End If

      RaiseOrderUpdate()
   End Sub

   ''' <summary>
   ''' This handler only stores the server names and adds the leg fill. It does not update status or
   ''' pending state, does not time the round trip, and raises no OrderUpdate.
   ''' </summary>
   Friend Sub ProcessOrderTradeLeg(ByVal poMessage As MsgOrderUpdateBase,
                                   ByVal poMsgPerf As MsgOrderPerformance3)
      ' The caller must pass a MsgOrderUpdateTradeLeg, or CType throws. The performance message
      ' argument is not used here.
      Dim loUpdate As MsgOrderUpdateTradeLeg = CType(poMessage, MsgOrderUpdateTradeLeg)

      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr

      ' Leg fills are numbered separately from whole-order fills. The first leg fill gets
      ' "<UniqueID>_0_TL" even if trades already exist.
      Dim loTradeLeg As TradeLeg = moTrades.AddLeg(loUpdate.LegIndex, _
                                                   loUpdate.Volume, _
                                                   loUpdate.Ticks, _
                                                   loUpdate.Time, _
                                                   loUpdate.ExchangeTradeID, _
                                                   loUpdate.ExchangeTime, _
                                                   loUpdate.ContraTrader, _
                                                   loUpdate.ContraBroker, _
                                                   loUpdate.ResidualVolume, _
                                                   loUpdate.TradeDate)
      RaiseOrderFillLeg(loTradeLeg)

      ' The list is notified after OrderFillLeg, mirroring the order used for whole-order fills.
      moList.OnOrderFillLeg(Me, loTradeLeg)

      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Order::ProcessOrderTradeLeg " & poMessage.UniqueID, "API")
      End If

   End Sub

   ''' <summary>
   ''' History does not change the stored message, the fills or the pending state. It is only
   ''' wrapped and handed to handlers.
   ''' </summary>
   Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)
      ' The history message is wrapped in a HistoryList and passed on unchanged through
      ' HistoryLoaded.
      Dim loHistoryList As New HistoryList(poMessage)

      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Order::ProcessOrderHistory " & poMessage.UniqueID, "API")
      End If

      RaiseHistoryLoaded(loHistoryList)
   End Sub

   ''' <summary>
   ''' Only the New fields and the order details are filled here. The Current values stay at their
   ''' message defaults until the server replies. Submit must run afterwards, because it copies
   ''' these fields into the outgoing message.
   ''' </summary>
   Friend Function CreateSubmit(ByVal poMarket As Market, _
                                ByVal poAccount As Account, _
                                ByVal penBuySell As BuySell, _
                                ByVal penPriceType As PriceType, _
                                ByVal penTimeType As TimeType, _
                                ByVal piVolume As Int32, _
                                ByVal piLimitTicks As Int32, _
                                ByVal piStopTicks As Int32, _
                                ByVal penOpenClose As OpenClose, _
                                ByVal psTag As String, _
                                ByVal piTrailTicks As Int32, _
                                ByVal piTrailRevisionInterval As Int32, _
                                ByVal piTrailRevisionChange As Int32, _
                                ByVal penActivationType As ActivationType, _
                                ByVal psActivationValue As String, _
                                ByVal poUserRouting As OrderList.UserRouting, _
                                ByVal poAccountRouting As OrderList.AccountRouting, _
                                ByVal pbPrimaryUser As Boolean, _
                                ByVal piMaxShow As Int32, _
                                ByVal poUser As User) As Boolean

      ' The IDs are copied from the supplied market and account. The cached moMarket and moAccount
      ' fields are not changed here.
      moUpdateMessage.MarketID = poMarket.MarketID
      moUpdateMessage.ExchangeID = poMarket.ExchangeID
      moUpdateMessage.AccountID = poAccount.AccountID
      moUpdateMessage.NewVolume = piVolume
      moUpdateMessage.NewLimitTicks = piLimitTicks
      moUpdateMessage.NewStopTicks = piStopTicks
      moUpdateMessage.BuySell = penBuySell
      moUpdateMessage.PriceType = penPriceType
      moUpdateMessage.TimeType = penTimeType
      moUpdateMessage.OpenClose = penOpenClose
      moUpdateMessage.Tag = psTag
      ' The submission is marked as awaiting a response at creation, so revisions are refused
      ' until the server answers.
      moUpdateMessage.ResponsePending = ResponsePending.Submission
      ' Before any server reply, the order's working volume is its requested volume.
      moUpdateMessage.WorkingVolume = piVolume
      moUpdateMessage.TrailTicks = piTrailTicks
      moUpdateMessage.TrailRevisionInterval = piTrailRevisionInterval
      moUpdateMessage.TrailRevisionChange = piTrailRevisionChange
      moUpdateMessage.ActivationType = penActivationType
      moUpdateMessage.ActivationValue = psActivationValue
      moUpdateMessage.NewMaxShow = piMaxShow

      ' With no user routing, login and location are blank. They are carried only on the
      ' submission, since later requests always send them blank.
      If poUserRouting Is Nothing Then
         moUpdateMessage.ExchangeLoginID = ""
         moUpdateMessage.ExchangeLocation = ""
      Else
         moUpdateMessage.ExchangeLoginID = poUserRouting.ExchangeLoginID
         moUpdateMessage.ExchangeLocation = poUserRouting.ExchangeLocation
      End If

      ' With no account routing, every routing field takes its None, Undefined or blank value.
      ' These values go out with the submission and are kept locally for the order's lifetime.
      If poAccountRouting Is Nothing Then
         moUpdateMessage.AccountNumber = ""
         moUpdateMessage.CTI = CTI.None
         moUpdateMessage.Origin = Origin.Undefined
         moUpdateMessage.AccountCode = AccountCode.None
         moUpdateMessage.BillingFee = BillingFee.Undefined
         moUpdateMessage.MemberAllocation = ""
         moUpdateMessage.TraderAllocation = ""
         moUpdateMessage.CustomerReference = ""
         moUpdateMessage.OmnibusAccount = ""
      Else
         moUpdateMessage.AccountNumber = poAccountRouting.AccountNumber
         moUpdateMessage.CTI = poAccountRouting.CTI
         moUpdateMessage.Origin = poAccountRouting.Origin
         moUpdateMessage.AccountCode = poAccountRouting.AccountCode
         moUpdateMessage.BillingFee = poAccountRouting.BillingFee
         moUpdateMessage.MemberAllocation = poAccountRouting.MemberAllocation
         moUpdateMessage.TraderAllocation = poAccountRouting.TraderAllocation
         moUpdateMessage.CustomerReference = poAccountRouting.CustomerReference
         moUpdateMessage.OmnibusAccount = poAccountRouting.OmnibusAccount
      End If

      ' An order with an activation condition starts in Held. This lets it be revised or pulled
      ' before it is working.
      If penActivationType <> ActivationType.Immediate Then
         ' An Immediate order keeps whatever status the stored message already holds. For a
         ' freshly constructed order, that is the message default.
         moUpdateMessage.Status = OrderStatus.Held
      End If

      ' The primary user flag is copied into every later submission, revision, pull and status
      ' request message.
      If pbPrimaryUser Then
         moUpdateMessage.PrimaryUser = PrimaryUserType.Primary
      Else
         moUpdateMessage.PrimaryUser = PrimaryUserType.Secondary
      End If

      ' With no user given, the user fields are blanked rather than left as they were.
      If Not poUser Is Nothing Then
         moUpdateMessage.UserID = poUser.UserID
         moUpdateMessage.UserName = poUser.Username
      Else
         moUpdateMessage.UserID = ""
         moUpdateMessage.UserName = ""
      End If

      ' This method always returns True; all inputs are copied without checks.
      Return True
   End Function

   ''' <summary>
   ''' No pending or status check is made here. Every call builds and sends a submission from the
   ''' stored fields, and no OrderUpdate is raised.
   ''' </summary>
   Friend Function Submit() As Boolean
      Dim loMessage As New MsgOrderSubmission2

      loMessage.AccountID = moUpdateMessage.AccountID
      loMessage.MarketID = moUpdateMessage.MarketID
      loMessage.ExchangeID = moUpdateMessage.ExchangeID
      ' The message time is the local clock, while CreatePull's grace check compares against the
      ' host's remote time.
      loMessage.Time = Now
      ' Each submission gets a fresh link GUID with OrderLink.None, so it is sent as a single
      ' unlinked order.
      loMessage.OrdersLinked = Guid.NewGuid.ToString
      loMessage.OrderLink = OrderLink.None

      ' Called without an activation type, so the stored activation type is used. Adding the entry
      ' also starts the round-trip timer.
      AddSubmissionOrder(loMessage)

      If goSwitchTrace.TraceVerbose Then
         Trace.WriteLine("Order::Submit Submitting order: " & loMessage.ToXML(), "API")
      End If

      ' The outgoing message is built completely before it is sent, so the trace shows exactly
      ' what was sent.
      moHost.SendMessage(loMessage, False)

      ' True is returned whether or not the send succeeded, because no result from SendMessage is
      ' read.
      Return True
   End Function

   ''' <summary>
   ''' Prices are converted to ticks by the order's market, and the full ReviseTicks does the rest.
   ''' A null market here would fail before any state changes.
   ''' </summary>
   Public Overloads Function RevisePrice(ByVal piVolume As Int32, _
                                         ByVal pdblLimitPrice As Double, _
                                         ByVal pdblStopPrice As Double, _
                                         ByVal piTrailTicks As Int32, _
                                         ByVal psActivationValue As String, _
                                         ByVal piMaxShow As Int32, _
                                         ByVal poUser As User) As Boolean
      Return ReviseTicks(piVolume, _
                         moMarket.ConvertPrice(pdblLimitPrice), _
                         moMarket.ConvertPrice(pdblStopPrice), _
                         piTrailTicks, psActivationValue, piMaxShow, poUser)
   End Function

   Public Overloads Function RevisePrice(ByVal piVolume As Int32, _
                                         ByVal pdblLimitPrice As Double, _
                                         ByVal pdblStopPrice As Double, _
                                         ByVal piTrailTicks As Int32, _
                                         ByVal psActivationValue As String, _
                                         ByVal poUser As User) As Boolean
      ' When no max show is given, the current max show is passed. It is compared with the pending
      ' New max show, so a pending max show change is replaced by the current value.
      Return ReviseTicks(piVolume, moMarket.ConvertPrice(pdblLimitPrice), _
                                         moMarket.ConvertPrice(pdblStopPrice), _
                                         piTrailTicks, _
                                         psActivationValue, moUpdateMessage.CurrentMaxShow, poUser)
   End Function

   ''' <summary>
   ''' No user is passed, so a successful revision blanks UserID and UserName on the order.
   ''' </summary>
   Public Overloads Function RevisePrice(ByVal piVolume As Int32, _
                                         ByVal pdblLimitPrice As Double, _
                                         ByVal pdblStopPrice As Double, _
                                         ByVal piTrailTicks As Int32, _
                                         ByVal psActivationValue As String) As Boolean
      Return ReviseTicks(piVolume, moMarket.ConvertPrice(pdblLimitPrice), _
                                         moMarket.ConvertPrice(pdblStopPrice), _
                                         piTrailTicks, _
                                         psActivationValue, moUpdateMessage.CurrentMaxShow, Nothing)
   End Function

   ''' <summary>
   ''' The stop price, trail and activation value are kept at their stored values; only volume and
   ''' limit come from the caller.
   ''' </summary>
   Public Overloads Function RevisePrice(ByVal piVolume As Int32, _
                                         ByVal pdblLimitPrice As Double) As Boolean
      Return ReviseTicks(piVolume, _
                         moMarket.ConvertPrice(pdblLimitPrice), _
                         moUpdateMessage.CurrentStopTicks, _
                         moUpdateMessage.TrailTicks, _
                         moUpdateMessage.ActivationValue, moUpdateMessage.CurrentMaxShow, Nothing)
   End Function

   ''' <summary>
   ''' CreateRevise runs before the lock is taken. It may already have changed the New fields and
   ''' pending state by the time the lock is entered.
   ''' </summary>
   Public Overloads Function ReviseTicks(ByVal piVolume As Int32, _
                                         ByVal piLimitTicks As Int32, _
                                         ByVal piStopTicks As Int32, _
                                         ByVal piTrailTicks As Int32, _
                                         ByVal psActivationValue As String, _
                                         ByVal piMaxShow As Int32, _
                                         ByVal poUser As User) As Boolean

      ' --- Create the revisions
      If CreateRevise(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, piMaxShow, poUser) Then
         ' The lock covers building the message, sending it and raising the update events.
         ' Handlers therefore run inside the host lock. The Finally block releases the lock even
         ' if the list notification throws.
         moHost.EnterLock("Order::ReviseTicks")
         Try
            ' --- Send the message
            Dim loMessage As New MsgOrderRevision2
            ' The account, market and exchange IDs identify where the revision goes. Per-order
            ' details are added by AddRevisionOrder.
            loMessage.AccountID = moUpdateMessage.AccountID
            loMessage.MarketID = moUpdateMessage.MarketID
            loMessage.ExchangeID = moUpdateMessage.ExchangeID
            loMessage.Time = Now

            ' The revision flags are worked out from the New fields, which CreateRevise has just
            ' updated, against the Current fields last accepted by the server.
            AddRevisionOrder(loMessage)

            If goSwitchTrace.TraceVerbose Then
               Trace.WriteLine("Order::Revise Revising order: " & loMessage.ToXML(), "API")
            End If

            moHost.SendMessage(loMessage, False)

            ' --- Raise the order update event
            RaiseOrderUpdate()

            ' --- Raise the list updated event
            moList.OnOrderUpdate(Me)
         Finally
            moHost.ExitLock("Order::ReviseTicks")
         End Try
         ' True means a revision message was sent. False means CreateRevise refused or found
         ' nothing to change, and no event was raised.
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' The current max show is passed, so any pending max show change is replaced by the current
   ''' value, as in the matching RevisePrice overload.
   ''' </summary>
   Public Overloads Function ReviseTicks(ByVal piVolume As Int32, _
                                         ByVal piLimitTicks As Int32, _
                                         ByVal piStopTicks As Int32, _
                                         ByVal piTrailTicks As Int32, _
                                         ByVal psActivationValue As String, _
                                         ByVal poUser As User) As Boolean
      Return ReviseTicks(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, moUpdateMessage.CurrentMaxShow, poUser)
   End Function

   Public Overloads Function ReviseTicks(ByVal piVolume As Int32, _
                                         ByVal piLimitTicks As Int32, _
                                         ByVal piStopTicks As Int32, _
                                         ByVal piTrailTicks As Int32, _
                                         ByVal psActivationValue As String) As Boolean
      Return ReviseTicks(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, moUpdateMessage.CurrentMaxShow, Nothing)
   End Function

   ''' <summary>
   ''' The stop, trail, activation value and current max show are kept, so only volume and limit can
   ''' trigger a revision.
   ''' </summary>
   Public Overloads Function ReviseTicks(ByVal piVolume As Int32, _
                                         ByVal piLimitTicks As Int32) As Boolean
      Return ReviseTicks(piVolume, piLimitTicks, moUpdateMessage.CurrentStopTicks, moUpdateMessage.TrailTicks, moUpdateMessage.ActivationValue, moUpdateMessage.CurrentMaxShow, Nothing)
   End Function

   ''' <summary>
   ''' Example: a Working order with New and Current both 10 at 100 ticks, pending None.
   ''' ReviseTicks(10, 101) changes NewLimitTicks, returns True and sets pending to Revision.
   ''' Repeating the call returns False, because the pending state is now Revision.
   ''' </summary>
   Friend Function CreateRevise(ByVal piVolume As Int32, _
                                ByVal piLimitTicks As Int32, _
                                ByVal piStopTicks As Int32, _
                                ByVal piTrailTicks As Int32, _
                                ByVal psActivationValue As String, _
                                ByVal piMaxShow As Int32, _
                                ByVal poUser As User) As Boolean
      Dim lbReturn As Boolean = False

      ' --- Only send message when working
      If IsWorking OrElse moUpdateMessage.Status = OrderStatus.Held Then
         ' --- Check that the order is not already awaiting a response
         If ResponsePending = ResponsePending.None Then
            ' --- Build the parameters for the message
            If moUpdateMessage.NewVolume <> piVolume Then
               moUpdateMessage.NewVolume = piVolume
               lbReturn = True
            End If

            If moUpdateMessage.NewLimitTicks <> piLimitTicks Then
               moUpdateMessage.NewLimitTicks = piLimitTicks
               lbReturn = True
            End If

            If moUpdateMessage.NewStopTicks <> piStopTicks Then
               moUpdateMessage.NewStopTicks = piStopTicks
               lbReturn = True
            End If

            ' A trail of zero or less, or an empty activation value, means "leave unchanged".
            ' Neither can be cleared through a revision.
            If piTrailTicks > 0 AndAlso moUpdateMessage.TrailTicks <> piTrailTicks Then
               moUpdateMessage.TrailTicks = piTrailTicks
               lbReturn = True
            End If

            If psActivationValue <> "" AndAlso _
               moUpdateMessage.ActivationValue <> psActivationValue Then
               moUpdateMessage.ActivationValue = psActivationValue
               lbReturn = True
            End If

            ' Max show has no "leave unchanged" value. A zero here counts as a real change
            ' whenever the pending value differs.
            If moUpdateMessage.NewMaxShow <> piMaxShow Then
               moUpdateMessage.NewMaxShow = piMaxShow
               lbReturn = True
            End If

            ' The user is set and the order marked as awaiting a revision only when at least one
            ' field changed. Otherwise False is returned and no message is sent. While the
            ' revision is pending, further revisions and pulls are refused (pulls until the
            ' one-second grace in CreatePull).
            If lbReturn Then
               ' --- Set the user
               If Not poUser Is Nothing Then
                  ' The user is replaced only when the revision goes ahead. A refused or empty
                  ' revision leaves the previous user fields intact.
                  moUpdateMessage.UserID = poUser.UserID
                  moUpdateMessage.UserName = poUser.Username
               Else
                  moUpdateMessage.UserID = ""
                  moUpdateMessage.UserName = ""
               End If
               ' --- Send the message
               moUpdateMessage.ResponsePending = ResponsePending.Revision

            Else
               If goSwitchTrace.TraceInfo Then
                  Trace.WriteLine("Order::CreateRevise No changes made to order: " & moUpdateMessage.UniqueID, "API")
               End If
            End If
         Else
            If goSwitchTrace.TraceInfo Then
               Trace.WriteLine("Order::CreateRevise Still waiting for response [" & ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "API")
            End If
         End If
      Else
         If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Order::CreateRevise Order not working: " & moUpdateMessage.UniqueID, "API")
         End If
      End If

      Return lbReturn
   End Function

   ''' <summary>
   ''' No user is passed, so a successful pull blanks the order's user fields.
   ''' </summary>
   Public Overloads Function Pull() As Boolean

      Return Pull(Nothing)

   End Function

   ''' <summary>
   ''' Unlike ReviseTicks, no host lock is taken around building, sending and raising events here.
   ''' </summary>
   Public Overloads Function Pull(ByVal poUser As User) As Boolean
      If CreatePull(poUser) Then
         ' --- Send the message
         Dim loMessage As New MsgOrderPull2
         loMessage.AccountID = moUpdateMessage.AccountID
         loMessage.MarketID = moUpdateMessage.MarketID
         loMessage.ExchangeID = moUpdateMessage.ExchangeID
         loMessage.Time = Now

         AddPullOrder(loMessage)

         If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("Order::Pull Pulling order: " & loMessage.ToXML(), "API")
         End If

         moHost.SendMessage(loMessage, False)

         ' --- Raise the order update event
         RaiseOrderUpdate()

         ' --- Raise the list updated event
         moList.OnOrderUpdate(Me)

         ' True means a pull message was sent and both the order's and the list's update
         ' notifications ran.
         Return True
      Else
         Return False
      End If
   End Function

   ''' <summary>
   ''' Example of the grace rule: the order's Time is 10:00:00 and a revision is pending. At remote
   ''' time 10:00:00.8 the pull is refused. At 10:00:01.2, one second earlier is 10:00:00.2, which
   ''' is later than Time, so the pull goes ahead and replaces the pending Revision with Pull.
   ''' </summary>
   Friend Function CreatePull(ByVal poUser As User) As Boolean
      Dim lbReturn As Boolean = False

      ' --- Only send message when working
      If IsWorking OrElse moUpdateMessage.Status = OrderStatus.Held Then
         ' --- Check that the order is not already awaiting a response
         If ResponsePending = ResponsePending.None OrElse moHost.RemoteTime.AddSeconds(-1) > Time Then
            ' A New volume of 0 marks the order as being pulled.
            moUpdateMessage.NewVolume = 0
            ' The user fields are replaced with the caller's user, or blanked when none is given.
            If Not poUser Is Nothing Then
               moUpdateMessage.UserID = poUser.UserID
               moUpdateMessage.UserName = poUser.Username
            Else
               moUpdateMessage.UserID = ""
               moUpdateMessage.UserName = ""
            End If
            lbReturn = True
            moUpdateMessage.ResponsePending = ResponsePending.Pull
         Else
            If goSwitchTrace.TraceInfo Then
               Trace.WriteLine("Order::CreatePull Still waiting for response [" & ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "API")
            End If
         End If
      Else
         If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Order::CreatePull Order not working: " & moUpdateMessage.UniqueID, "API")
         End If
      End If

      Return lbReturn
   End Function

   <Obsolete("This method is no longer supported.")> _
   Public Overloads Function StatusRequest() As Boolean
      Return StatusRequest(Nothing)
   End Function

   <Obsolete("This method is no longer supported.")> _
   Public Overloads Function StatusRequest(ByVal poUser As User) As Boolean
      ' Because CreateStatusRequest always returns True, every call sends a request and raises
      ' both update notifications.
      If CreateStatusRequest(poUser) Then
         ' --- Send the message
         Dim loMessage As New MsgOrderStatusRequest
         loMessage.AccountID = moUpdateMessage.AccountID
         loMessage.MarketID = moUpdateMessage.MarketID
         loMessage.ExchangeID = moUpdateMessage.ExchangeID
         loMessage.Time = Now

         AddStatusRequestOrder(loMessage)

         If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("Order::RequestOrderStatus order: " & loMessage.ToXML(), "API")
         End If

         moHost.SendMessage(loMessage, False)

         ' --- Raise the order update event
         RaiseOrderUpdate()

         ' --- Raise the list updated event
         moList.OnOrderUpdate(Me)

         Return True
      Else
         Return False
      End If
   End Function

   ''' <summary>
   ''' The pending Status set here has no case in CheckPerformance, so its reply records only the
   ''' host-wide speed when a timer happens to be running.
   ''' </summary>
   Friend Function CreateStatusRequest(ByVal poUser As User) As Boolean
      ' There is no status or pending check here. Any outstanding pending state is overwritten
      ' with ResponsePending.Status, and the method always returns True.
      moUpdateMessage.ResponsePending = ResponsePending.Status

      ' --- Set the user
      If Not poUser Is Nothing Then
         moUpdateMessage.UserID = poUser.UserID
         moUpdateMessage.UserName = poUser.Username
      Else
         moUpdateMessage.UserID = ""
         moUpdateMessage.UserName = ""
      End If

      Return True
   End Function

   Public Sub UpdateTag(ByVal psTag As String)
      ' Only a changed tag is sent, and only when the host user is in the Trading role. The stored
      ' Tag is not changed here; it changes only when a later server update carries it.
      If psTag <> moUpdateMessage.Tag Then
         ' The role check is made on every call. Without the role, the change is traced under
         ' Error and the call returns without sending.
         If moHost.IsInRole("Trading") Then
            ' The tag message names the order by UniqueID along with its account, market and
            ' exchange, with no other order details.
            Dim loMessage As New MsgOrderTag
            loMessage.UniqueID = moUpdateMessage.UniqueID
            loMessage.AccountID = moUpdateMessage.AccountID
            loMessage.MarketID = moUpdateMessage.MarketID
            loMessage.ExchangeID = moUpdateMessage.ExchangeID
            loMessage.Tag = psTag

            moHost.SendMessage(loMessage, False)
         Else
            Trace.WriteLine("Order::UpdateTag No permission for trading", "Error")
         End If
      End If
   End Sub

#Region " Add Orders "

   ''' <summary>
   ''' A new order has only its New values filled, so the entry sends New limit, stop, volume and
   ''' max show.
   ''' </summary>
   Friend Function AddSubmissionOrder(ByVal poMessage As MsgOrderSubmission2, Optional ByVal penActivation As ActivationType = ActivationType.Undefined) As MsgOrderSubmission2.Order
      Dim loOrder As MsgOrderSubmission2.Order = poMessage.Add

      loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
      loOrder.UniqueID = moUpdateMessage.UniqueID
      loOrder.Tag = moUpdateMessage.Tag
      loOrder.BuySell = moUpdateMessage.BuySell
      loOrder.LimitTicks = moUpdateMessage.NewLimitTicks
      loOrder.PriceType = moUpdateMessage.PriceType
      loOrder.StopTicks = moUpdateMessage.NewStopTicks
      loOrder.TimeType = moUpdateMessage.TimeType
      loOrder.Volume = moUpdateMessage.NewVolume
      loOrder.OpenClose = moUpdateMessage.OpenClose
      loOrder.TrailTicks = moUpdateMessage.TrailTicks
      loOrder.TrailRevisionInterval = moUpdateMessage.TrailRevisionInterval
      loOrder.TrailRevisionChange = moUpdateMessage.TrailRevisionChange

      ' The default of Undefined keeps the stored activation type. Any other value overwrites the
      ' stored type before it is copied into the message.
      If penActivation <> ActivationType.Undefined Then
         moUpdateMessage.ActivationType = penActivation
      End If
      loOrder.ActivationType = moUpdateMessage.ActivationType
      loOrder.ActivationValue = moUpdateMessage.ActivationValue
      loOrder.MaxShow = moUpdateMessage.NewMaxShow

      ' Account routing, user routing and user fields are set on the message itself, not on the
      ' entry, so they apply to every entry that message carries.
      poMessage.AccountNumber = moUpdateMessage.AccountNumber
      poMessage.CTI = moUpdateMessage.CTI
      poMessage.Origin = moUpdateMessage.Origin
      poMessage.AccountCode = moUpdateMessage.AccountCode
      poMessage.BillingFee = moUpdateMessage.BillingFee
      poMessage.MemberAllocation = moUpdateMessage.MemberAllocation
      poMessage.TraderAllocation = moUpdateMessage.TraderAllocation
      poMessage.CustomerReference = moUpdateMessage.CustomerReference
      poMessage.OmnibusAccount = moUpdateMessage.OmnibusAccount
      poMessage.ExchangeLoginID = moUpdateMessage.ExchangeLoginID
      poMessage.ExchangeLocation = moUpdateMessage.ExchangeLocation
      poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
      poMessage.UserID = moUpdateMessage.UserID
      poMessage.UserName = moUpdateMessage.UserName

      ' The timer starts here, before the message is sent, so the measured round trip includes the
      ' send. CheckPerformance stops and clears it when a reply clears the pending state.
      moPerformanceTimer = New PerformanceTimer(True)

      Return loOrder
   End Function

   Friend Function AddRevisionOrder(ByVal poMessage As MsgOrderRevision2) As MsgOrderRevision2.Order
      ' The entry sends the full New terms, as well as the flags below that mark which of them
      ' differ from Current.
      Dim loOrder As MsgOrderRevision2.Order = poMessage.Add

      loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
      loOrder.UniqueID = moUpdateMessage.UniqueID
      loOrder.Tag = moUpdateMessage.Tag
      loOrder.LimitTicks = moUpdateMessage.NewLimitTicks
      loOrder.StopTicks = moUpdateMessage.NewStopTicks
      loOrder.Volume = moUpdateMessage.NewVolume
      loOrder.TrailTicks = moUpdateMessage.TrailTicks
      loOrder.TrailRevisionInterval = moUpdateMessage.TrailRevisionInterval
      loOrder.TrailRevisionChange = moUpdateMessage.TrailRevisionChange
      loOrder.MaxShow = moUpdateMessage.NewMaxShow

      ' The revision type starts at 0 and ORs in a flag for each field whose New value differs
      ' from Current. A volume change adds 1 and a limit change adds 2, so a change to both gives
      ' 3.
      loOrder.RevisionType = 0
      If moUpdateMessage.NewVolume <> moUpdateMessage.CurrentVolume Then
         loOrder.RevisionType = loOrder.RevisionType Or 1
      End If
      If moUpdateMessage.NewLimitTicks <> moUpdateMessage.CurrentLimitTicks Then
         loOrder.RevisionType = loOrder.RevisionType Or 2
      End If
      If moUpdateMessage.NewStopTicks <> moUpdateMessage.CurrentStopTicks Then
         loOrder.RevisionType = loOrder.RevisionType Or 3
      End If
      ' The activation value is sent with a revision, but the activation type is not.
      loOrder.ActivationValue = moUpdateMessage.ActivationValue

      ' Exchange login and location are sent only with the submission. Revisions, pulls and status
      ' requests send them blank.
      poMessage.ExchangeLoginID = ""
      poMessage.ExchangeLocation = ""
      poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
      poMessage.UserID = moUpdateMessage.UserID
      poMessage.UserName = moUpdateMessage.UserName

      Return loOrder
   End Function

   ''' <summary>
   ''' A pull entry identifies the order only. The server is given no volume or price terms.
   ''' </summary>
   Friend Function AddPullOrder(ByVal poMessage As MsgOrderPull2) As MsgOrderPull2.Order
      Dim loOrder As MsgOrderPull2.Order = poMessage.Add

      loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
      loOrder.UniqueID = moUpdateMessage.UniqueID
      loOrder.Tag = moUpdateMessage.Tag

      poMessage.ExchangeLoginID = ""
      poMessage.ExchangeLocation = ""
      poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
      poMessage.UserID = moUpdateMessage.UserID
      poMessage.UserName = moUpdateMessage.UserName

      Return loOrder
   End Function

   ''' <summary>
   ''' Like a pull entry, this one carries only the exchange order ID, UniqueID and tag.
   ''' </summary>
   Friend Function AddStatusRequestOrder(ByVal poMessage As MsgOrderStatusRequest) As MsgOrderStatusRequest.Order
      Dim loOrder As MsgOrderStatusRequest.Order = poMessage.Add

      loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
      loOrder.UniqueID = moUpdateMessage.UniqueID
      loOrder.Tag = moUpdateMessage.Tag

      poMessage.ExchangeLoginID = ""
      poMessage.ExchangeLocation = ""
      poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
      poMessage.UserID = moUpdateMessage.UserID
      poMessage.UserName = moUpdateMessage.UserName

      Return loOrder
   End Function

#End Region

   ''' <summary>
   ''' Working and Held orders are marked "Status Unknown" and True is returned. For any other
   ''' status the function ends without Return, so it yields False and raises no event.
   ''' </summary>
   Friend Function Logoff() As Boolean
      Select Case moUpdateMessage.Status
         Case OrderStatus.Working, _
              OrderStatus.Held
            ' Only StatusDetail changes. Status stays Working or Held, so IsWorking and the revise
            ' and pull gates still treat the order as live.
            moUpdateMessage.StatusDetail = "Status Unknown"
            RaiseOrderUpdate()
            Return True
      End Select
   End Function

#End Region

   ''' <summary>
   ''' Held returns False here. CreateRevise and CreatePull test for Held separately, so held orders
   ''' can still be revised or pulled.
   ''' </summary>
   Public ReadOnly Property IsWorking() As Boolean
      Get
         Return moUpdateMessage.Status = OrderStatus.Working
      End Get
   End Property

   Public ReadOnly Property UniqueID() As String
      Get
         Return moUpdateMessage.UniqueID
      End Get
   End Property

   Public ReadOnly Property ExchangeOrderID() As String
      Get
         Return moUpdateMessage.ExchangeOrderID
      End Get
   End Property

   Public ReadOnly Property SubmitTime() As Date
      Get
         Return moUpdateMessage.SubmitTime
      End Get
   End Property

   ''' <summary>
   ''' This is the time of the last server or failed update. CreatePull compares it with host remote
   ''' time for its one-second grace.
   ''' </summary>
   Public ReadOnly Property Time() As Date
      Get
         Return moUpdateMessage.Time
      End Get
   End Property

   ''' <summary>
   ''' RequestHistory sends this trade date along with the UniqueID.
   ''' </summary>
   Public ReadOnly Property TradeDate() As Date
      Get
         Return moUpdateMessage.TradeDate
      End Get
   End Property

   Public ReadOnly Property UserID() As String
      Get
         Return moUpdateMessage.UserID
      End Get
   End Property

   Public ReadOnly Property Username() As String
      Get
         Return moUpdateMessage.UserName
      End Get
   End Property

   Public ReadOnly Property RoutingUserID() As String
      Get
         Return moUpdateMessage.RoutingUserID
      End Get
   End Property

   Public ReadOnly Property RoutingUsername() As String
      Get
         Return moUpdateMessage.RoutingUserName
      End Get
   End Property

   Public ReadOnly Property UserAddress() As String
      Get
         Return moUpdateMessage.UserAddress
      End Get
   End Property

   Public ReadOnly Property MarketID() As String
      Get
         Return moUpdateMessage.MarketID
      End Get
   End Property

   Public ReadOnly Property AccountID() As String
      Get
         Return moUpdateMessage.AccountID
      End Get
   End Property

   Public ReadOnly Property BuySell() As BuySell
      Get
         Return moUpdateMessage.BuySell
      End Get
   End Property

   Public ReadOnly Property TimeType() As TimeType
      Get
         Return moUpdateMessage.TimeType
      End Get
   End Property

   Public ReadOnly Property PriceType() As PriceType
      Get
         Return moUpdateMessage.PriceType
      End Get
   End Property

   Public ReadOnly Property CurrentVolume() As Int32
      Get
         Return moUpdateMessage.CurrentVolume
      End Get
   End Property

   Public ReadOnly Property CurrentLimitTicks() As Int32
      Get
         Return moUpdateMessage.CurrentLimitTicks
      End Get
   End Property

   Public ReadOnly Property CurrentStopTicks() As Int32
      Get
         Return moUpdateMessage.CurrentStopTicks
      End Get
   End Property

   ''' <summary>
   ''' The New values are the most recently requested terms. They equal Current once the server has
   ''' accepted them, or once a failed revision rolls them back.
   ''' </summary>
   Public ReadOnly Property NewVolume() As Int32
      Get
         Return moUpdateMessage.NewVolume
      End Get
   End Property

   Public ReadOnly Property NewLimitTicks() As Int32
      Get
         Return moUpdateMessage.NewLimitTicks
      End Get
   End Property

   Public ReadOnly Property NewStopTicks() As Int32
      Get
         Return moUpdateMessage.NewStopTicks
      End Get
   End Property

   ''' <summary>
   ''' CreateRevise needs None here, and CreatePull needs None or an update at least one second old.
   ''' Any other value makes them refuse.
   ''' </summary>
   Public ReadOnly Property ResponsePending() As ResponsePending
      Get
         Return moUpdateMessage.ResponsePending
      End Get
   End Property

   Public ReadOnly Property Status() As OrderStatus
      Get
         Return moUpdateMessage.Status
      End Get
   End Property

   Public ReadOnly Property StatusDetail() As String
      Get
         Return moUpdateMessage.StatusDetail
      End Get
   End Property

   Public ReadOnly Property OpenClose() As OpenClose
      Get
         Return moUpdateMessage.OpenClose
      End Get
   End Property

   Public ReadOnly Property AccountNumber() As String
      Get
         Return moUpdateMessage.AccountNumber
      End Get
   End Property

   Public ReadOnly Property CTI() As CTI
      Get
         Return moUpdateMessage.CTI
      End Get
   End Property

   Public ReadOnly Property Origin() As Origin
      Get
         Return moUpdateMessage.Origin
      End Get
   End Property

   Public ReadOnly Property AccountCode() As AccountCode
      Get
         Return moUpdateMessage.AccountCode
      End Get
   End Property

   Public ReadOnly Property MemberAllocation() As String
      Get
         Return moUpdateMessage.MemberAllocation
      End Get
   End Property

   Public ReadOnly Property TraderAllocation() As String
      Get
         Return moUpdateMessage.TraderAllocation
      End Get
   End Property

   Public ReadOnly Property CustomerReference() As String
      Get
         Return moUpdateMessage.CustomerReference
      End Get
   End Property

   Public ReadOnly Property BillingFee() As BillingFee
      Get
         Return moUpdateMessage.BillingFee
      End Get
   End Property

   Public ReadOnly Property OmnibusAccount() As String
      Get
         Return moUpdateMessage.OmnibusAccount
      End Get
   End Property

   Public ReadOnly Property Tag() As String
      Get
         Return moUpdateMessage.Tag
      End Get
   End Property

   ''' <summary>
   ''' Supplied by trade and status-bearing updates from the server, not computed from the Trades
   ''' list.
   ''' </summary>
   Public ReadOnly Property TotalFillVolume() As Int32
      Get
         Return moUpdateMessage.TotalFillVolume
      End Get
   End Property

   ''' <summary>
   ''' If the owning list gave no market, it is looked up once by MarketID and cached.
   ''' </summary>
   Public ReadOnly Property Market() As Market
      Get
         If moMarket Is Nothing Then
            ' The lookup runs only while the cache is empty. If it returns Nothing, the next read
            ' tries again.
            moMarket = moHost.MarketData.Markets(moUpdateMessage.MarketID)
         End If
         Return moMarket
      End Get
   End Property

   ''' <summary>
   ''' If the owning list gave no account, it is looked up once by AccountID and cached.
   ''' </summary>
   Public ReadOnly Property Account() As Account
      Get
         If moAccount Is Nothing Then
            ' Same lazy lookup as Market, keyed by the stored AccountID.
            moAccount = moHost.Accounts(moUpdateMessage.AccountID)
         End If
         Return moAccount
      End Get
   End Property

   ''' <summary>
   ''' Equals the requested volume right after CreateSubmit, 0 after a rejected submission, and
   ''' otherwise whatever the server last sent.
   ''' </summary>
   Public ReadOnly Property WorkingVolume() As Int32
      Get
         Return moUpdateMessage.WorkingVolume
      End Get
   End Property

   Public ReadOnly Property ExchangeTime() As Date
      Get
         Return moUpdateMessage.ExchangeTime
      End Get
   End Property

   Public ReadOnly Property Change() As OrderChange
      Get
         Return moUpdateMessage.Change
      End Get
   End Property

   Public ReadOnly Property ExchangeID() As String
      Get
         Return moUpdateMessage.ExchangeID
      End Get
   End Property

   Public ReadOnly Property ExchangeLoginID() As String
      Get
         Return moUpdateMessage.ExchangeLoginID
      End Get
   End Property

   Public ReadOnly Property ExchangeLocation() As String
      Get
         Return moUpdateMessage.ExchangeLocation
      End Get
   End Property

   Public ReadOnly Property ExecutingLoginID() As String
      Get
         Return moUpdateMessage.ExecutingLoginID
      End Get
   End Property

   ''' <summary>
   ''' A revision can only set this to a positive value. It reaches zero only through a server full
   ''' update.
   ''' </summary>
   Public ReadOnly Property TrailTicks() As Int32
      Get
         Return moUpdateMessage.TrailTicks
      End Get
   End Property

   Public ReadOnly Property TrailRevisionInterval() As Int32
      Get
         Return moUpdateMessage.TrailRevisionInterval
      End Get
   End Property

   Public ReadOnly Property TrailRevisionChange() As Int32
      Get
         Return moUpdateMessage.TrailRevisionChange
      End Get
   End Property

   Public ReadOnly Property OrderLink() As OrderLink
      Get
         Return moUpdateMessage.OrderLink
      End Get
   End Property

   ''' <summary>
   ''' Read from the stored message. The link GUID made in Submit goes only on the outgoing message
   ''' and is not stored here.
   ''' </summary>
   Public ReadOnly Property OrdersLinked() As String
      Get
         Return moUpdateMessage.OrdersLinked
      End Get
   End Property

   Public ReadOnly Property SessionID() As String
      Get
         Return moUpdateMessage.SessionID
      End Get
   End Property

   Public ReadOnly Property AppID() As String
      Get
         Return moUpdateMessage.AppID
      End Get
   End Property

   Public ReadOnly Property AppName() As String
      Get
         Return moUpdateMessage.AppName
      End Get
   End Property

   Public ReadOnly Property ExchangeSvr() As String
      Get
         Return moUpdateMessage.ExchangeSvr
      End Get
   End Property

   Public ReadOnly Property AccountSvr() As String
      Get
         Return moUpdateMessage.AccountSvr
      End Get
   End Property

   Public ReadOnly Property UserSvr() As String
      Get
         Return moUpdateMessage.UserSvr
      End Get
   End Property

   Public ReadOnly Property ActivationType() As ActivationType
      Get
         Return moUpdateMessage.ActivationType
      End Get
   End Property

   Public ReadOnly Property ActivationValue() As String
      Get
         Return moUpdateMessage.ActivationValue
      End Get
   End Property

   ''' <summary>
   ''' A full update replaces this object. A reference taken from Trades before that keeps pointing
   ''' at the discarded fills.
   ''' </summary>
   Private moTrades As TradeData
   Public ReadOnly Property Trades() As TradeData
      Get
         Return moTrades
      End Get
   End Property

   ''' <summary>
   ''' Only the submission Speed is exposed and receives server-side durations. The revision and
   ''' pull speeds are filled only from the local timer.
   ''' </summary>
   Private moSubmissionSpeed As New Speed
   Public ReadOnly Property SubmissionSpeed() As Speed
      Get
         Return moSubmissionSpeed
      End Get
   End Property

   Private moRevisionSpeed As New Speed
   Private moPullSpeed As New Speed

   Public ReadOnly Property ExchangeOrderRef() As String
      Get
         ' The exchange family is the text before the first underscore of the market's exchange
         ' ID; for example, "CME_X" gives "CME". For the listed families the first exchange tag is
         ' shown in base 36. Any other family returns the exchange order ID.
         Dim laSplit() As String = Split(moMarket.ExchangeID, "_")
         ' Split returns at least one element, so the first one exists even when the exchange ID
         ' has no underscore. In that case the whole ID is the family.
         Select Case UCase(laSplit(0))
            Case "CME", "DVCME", "L", "DVL"
               Return ByteUtil.ToBase36(CInt(moUpdateMessage.FirstExchangeTag))
            Case Else
               Return moUpdateMessage.ExchangeOrderID
         End Select
      End Get
   End Property

   Public ReadOnly Property CurrentMaxShow() As Int32
      Get
         Return moUpdateMessage.CurrentMaxShow
      End Get
   End Property

   Public ReadOnly Property NewMaxShow() As Int32
      Get
         Return moUpdateMessage.NewMaxShow
      End Get
   End Property

   Public ReadOnly Property PrimaryUser() As PrimaryUserType
      Get
         Return moUpdateMessage.PrimaryUser
      End Get
   End Property

   ''' <summary>
   ''' The user is looked up by UserID on every read.
   ''' </summary>
   Public ReadOnly Property User() As User
      Get
         ' Each read queries the host's users. An order whose UserID is blank gets whatever that
         ' lookup returns for a blank ID.
         Return moHost.Users.GetUserByID(moUpdateMessage.UserID)
      End Get
   End Property

   ''' <summary>
   ''' A display value kept only on the client. Changing it raises the same notifications as a
   ''' revision, without sending anything.
   ''' </summary>
   Public Property Checked() As Int32
      Get
         Return miChecked
      End Get
      Set(ByVal Value As Int32)
         ' Setting the same value raises nothing. A change raises OrderUpdate and notifies the
         ' list.
         If Value <> miChecked Then
            miChecked = Value
            RaiseOrderUpdate()
            moList.OnOrderUpdate(Me)
         End If
      End Set
   End Property

   Public ReadOnly Property FirstExchangeTag() As String
      Get
         ' For the listed exchange families the tag is shown in base 36; otherwise it is shown as
         ' its plain string form.
         Dim laSplit() As String = Split(moMarket.ExchangeID, "_")
         Select Case UCase(laSplit(0))
            Case "CME", "DVCME", "L", "DVL"
               Return ByteUtil.ToBase36(CInt(moUpdateMessage.FirstExchangeTag))
            Case Else
               Return CStr(moUpdateMessage.FirstExchangeTag)
         End Select
      End Get
   End Property

   ''' <summary>
   ''' Uses the same family rule as FirstExchangeTag, applied to the last exchange tag.
   ''' </summary>
   Public ReadOnly Property LastExchangeTag() As String
      Get
         Dim laSplit() As String = Split(moMarket.ExchangeID, "_")
         Select Case UCase(laSplit(0))
            Case "CME", "DVCME", "L", "DVL"
               Return ByteUtil.ToBase36(CInt(moUpdateMessage.LastExchangeTag))
            Case Else
               Return CStr(moUpdateMessage.LastExchangeTag)
         End Select
      End Get
   End Property

   Public ReadOnly Property Host() As Host
      Get
         Return moHost
      End Get
   End Property

   ''' <summary>
   ''' This only sends the request; HistoryLoaded is raised when a history message is processed.
   ''' </summary>
   Public Sub RequestHistory()
      ' The request identifies the order by UniqueID and TradeDate only. Nothing on the order
      ' changes until a history message is processed.
      Dim loMessage As New MsgOrderHistoryRequest

      loMessage.UniqueID = moUpdateMessage.UniqueID
      loMessage.TradeDate = moUpdateMessage.TradeDate

      moHost.SendMessage(loMessage, False)
   End Sub

   ''' <summary>
   ''' This and the lock methods below forward to the host without adding anything, so they share
   ''' the host's lock.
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

#Region " Trade Classes "
   ''' <summary>
   ''' Trade holds a single fill, and the same class also holds the per-price aggregate entries,
   ''' which have an empty TradeID.
   ''' </summary>
   Public Class Trade

      ''' <summary>
      ''' For a single fill this is "&lt;UniqueID&gt;_&lt;index&gt;_T". For an aggregate entry it is
      ''' empty.
      ''' </summary>
      Public ReadOnly TradeID As String
      Private moMarket As Market
      ''' <summary>
      ''' Volume is the only mutable field, so that aggregate entries can grow. Every other detail
      ''' is ReadOnly once constructed.
      ''' </summary>
      Private miVolume As Int32
      Public ReadOnly Ticks, ResidualVolume As Int32
      Public ReadOnly Time As Date
      Public ReadOnly ExchangeTradeID As String
      Public ReadOnly ExchangeTime As Date
      Public ReadOnly ContraTrader As String
      Public ReadOnly ContraBroker As String
      Public ReadOnly TradeDate As Date

      Friend Sub New(ByVal psTradeID As String, _
                     ByVal poMarket As Market, _
                     ByVal piVolume As Int32, _
                     ByVal piTicks As Int32, _
                     ByVal piResidualVolume As Int32, _
                     ByVal pdTime As Date, _
                     ByVal psExchangeTradeID As String, _
                     ByVal pdExchangeTime As Date,
                     ByVal psContraTrader As String,
                     ByVal psContraBroker As String,
                     ByVal pdTradeDate As Date)
         TradeID = psTradeID
         ' The market is kept only so ToString can convert ticks to the market's display price.
         moMarket = poMarket
         miVolume = piVolume
         Ticks = piTicks
         ResidualVolume = piResidualVolume
         Time = pdTime
         ExchangeTradeID = psExchangeTradeID
         ExchangeTime = pdExchangeTime
         ContraTrader = psContraTrader
         ContraBroker = psContraBroker
         TradeDate = pdTradeDate
      End Sub

      Public ReadOnly Property Volume() As Int32
         Get
            Return miVolume
         End Get
      End Property

      ''' <summary>
      ''' Used only on aggregate entries, to add a later fill's volume at the same price.
      ''' </summary>
      Friend Sub AggregateVolume(ByVal piVolume As Int32)
         ' Only volume is added. Time, residual volume and the exchange details stay those of the
         ' first fill at this price.
         miVolume += piVolume

      End Sub

      Public Overrides Function ToString() As String
         ' Shows volume at the market's display price, for example "5@" followed by the converted
         ' tick price.
         Return String.Format("{0}@{1}", miVolume, moMarket.ConvertTicksDisplay(Ticks))
      End Function

      ''' <summary>
      ''' Example: UniqueID "AB" and index 2 give "AB_2_T". The index is the Trades count before the
      ''' fill was added.
      ''' </summary>
      Friend Shared Function BuildTradeID(ByVal psUniqueID As String, ByVal piIndex As Int32) As String
         Return String.Format("{0}_{1}_T", psUniqueID, piIndex)
      End Function
   End Class

   ''' <summary>
   ''' TradeLeg is one fill on a single leg of a strategy market. It is immutable once built and
   ''' carries its own leg market for display.
   ''' </summary>
   Public Class TradeLeg

      Public ReadOnly TradeID As String
      Public ReadOnly Leg As Market.LegItem
      Public ReadOnly LegIndex As Int32
      ''' <summary>
      ''' RTS is True when the order's market is a Conversion strategy, and it is passed to the leg
      ''' market's display conversion.
      ''' </summary>
      Public ReadOnly RTS As Boolean
      Public ReadOnly Volume As Int32
      Public ReadOnly ResidualVolume As Int32
      Public ReadOnly Ticks As Int32
      Public ReadOnly Time As Date
      Public ReadOnly ExchangeTradeID As String
      Public ReadOnly ExchangeTime As Date
      Public ReadOnly ContraTrader As String
      Public ReadOnly ContraBroker As String
      Public ReadOnly TradeDate As Date

      Friend Sub New(ByVal psTradeID As String, _
                     ByVal poLeg As Market.LegItem, _
                     ByVal piLegIndex As Int32, _
                     ByVal piVolume As Int32, _
                     ByVal piTicks As Int32, _
                     ByVal pdTime As Date, _
                     ByVal psExchangeTradeID As String, _
                     ByVal pdExchangeTime As Date, _
                     ByVal pbRTS As Boolean, _
                     ByVal psContraTrader As String, _
                     ByVal psContraBroker As String, _
                     ByVal piResidualVolume As Int32,
                     ByVal pdTradeDate As Date)
         TradeID = psTradeID
         Leg = poLeg
         LegIndex = piLegIndex
         Volume = piVolume
         Ticks = piTicks
         Time = pdTime
         ExchangeTradeID = psExchangeTradeID
         ExchangeTime = pdExchangeTime
         RTS = pbRTS
         ContraTrader = psContraTrader
         ContraBroker = psContraBroker
         ResidualVolume = piResidualVolume
         TradeDate = pdTradeDate
      End Sub

      Public Overrides Function ToString() As String
         ' Prices are formatted with the leg's own market rather than the order's market, passing
         ' the RTS flag.
         Return String.Format("{0}@{1}", Volume, Leg.Market.ConvertTicksDisplay(Ticks, RTS))
      End Function

      ''' <summary>
      ''' The "_TL" suffix keeps leg IDs distinct from trade IDs that have the same index, for
      ''' example "AB_0_T" and "AB_0_TL".
      ''' </summary>
      Friend Shared Function BuildTradeID(ByVal psUniqueID As String, ByVal piIndex As Int32) As String
         Return String.Format("{0}_{1}_TL", psUniqueID, piIndex)
      End Function

   End Class

   ''' <summary>
   ''' TradeData holds three collections that grow together: each fill appended in arrival order,
   ''' one aggregate per tick price, and each leg fill in arrival order.
   ''' </summary>
   Public Class TradeData

      Private ReadOnly moOrder As Order
      Private moTrades As TradeList
      Private moAggs As AggregateTradeList
      Private moTradeLegs As TradeLegList
      Private moMarket As Market

      Friend Sub New(ByVal poOrder As Order)
         moOrder = poOrder
         ' Reading the order's Market property may trigger its lookup by MarketID. The market
         ' found then serves all three collections.
         moMarket = poOrder.Market

         moTrades = New TradeList(moMarket)
         moAggs = New AggregateTradeList(moMarket)
         moTradeLegs = New TradeLegList(moMarket)
      End Sub

      Public ReadOnly Property Trades() As TradeList
         Get
            Return moTrades
         End Get
      End Property

      Public ReadOnly Property Aggregates() As AggregateTradeList
         Get
            Return moAggs
         End Get
      End Property

      Public ReadOnly Property TradeLegs() As TradeLegList
         Get
            Return moTradeLegs
         End Get
      End Property

      Friend Function Add(ByVal piVolume As Int32, _
                          ByVal piTicks As Int32, _
                          ByVal piResidualVolume As Int32, _
                          ByVal pdTime As Date, _
                          ByVal psExchangeTradeID As String, _
                          ByVal pdExchangeTime As Date, _
                          ByVal psContraTrader As String, _
                          ByVal psContraBroker As String,
                          ByVal pdTradeDate As Date) As Trade
         Dim loTrade As Trade

         ' --- Build the trade item
         Dim lsTradeID As String = Trade.BuildTradeID(moOrder.UniqueID, moTrades.Count)

         Dim loT As New Trade(lsTradeID, _
                              moMarket, _
                              piVolume, _
                              piTicks, _
                              piResidualVolume, _
                              pdTime, _
                              psExchangeTradeID, _
                              pdExchangeTime, _
                              psContraTrader, _
                              psContraBroker, _
                              pdTradeDate)

         moTrades.Add(loT)

         ' --- Look up the aggregate
         loTrade = moAggs(CStr(loT.Ticks))

         ' The Hashtable indexer returns Nothing for a missing key, and Hashtable.Add throws on a
         ' duplicate key. The entry is therefore added only after the lookup has come back empty.
         If loTrade Is Nothing Then
            ' --- Doesn't exist so establish it
            loTrade = New Trade("", _
                                moMarket, _
                                loT.Volume, _
                                loT.Ticks, _
                                loT.ResidualVolume, _
                                loT.Time, _
                                loT.ExchangeTradeID, _
                                loT.ExchangeTime, _
                                loT.ContraTrader, _
                                loT.ContraBroker,
                                pdTradeDate)
            moAggs.Add(loTrade, CStr(loT.Ticks))
         Else
            loTrade.AggregateVolume(loT.Volume)
         End If

         ' The individual fill is returned, so events and the list see that fill and not the
         ' aggregate.
         Return loT
      End Function

      Friend Function AddLeg(ByVal piLegIndex As Int32, _
                             ByVal piVolume As Int32, _
                             ByVal piTicks As Int32, _
                             ByVal pdTime As Date, _
                             ByVal psExchangeTradeID As String, _
                             ByVal pdExchangeTime As Date, _
                             ByVal psContraTrader As String, _
                             ByVal psContraBroker As String, _
                             ByVal piResidualVolume As Int32,
                             ByVal pdTradeDate As Date) As TradeLeg
         ' The leg is found by its index in the market's legs.
         Dim loLeg As Market.LegItem = moMarket.Legs(piLegIndex)

         ' --- Build the trade item
         Dim lsTradeID As String = TradeLeg.BuildTradeID(moOrder.UniqueID, moTradeLegs.Count)

         Dim loTradeLeg As New TradeLeg(lsTradeID, _
                                        loLeg, _
                                        piLegIndex, _
                                        piVolume, _
                                        piTicks, _
                                        pdTime, _
                                        psExchangeTradeID, _
                                        pdExchangeTime, _
                                        moMarket.StrategyType = StrategyType.Conversion, _
                                        psContraTrader, _
                                        psContraBroker, _
                                        piResidualVolume,
                                        pdTradeDate)

         moTradeLegs.Add(loTradeLeg)

         Return loTradeLeg
      End Function

      ''' <summary>
      ''' This is a volume-weighted average of the order's own fills; leg fills are not included.
      ''' For example, 3@100 and 1@104 give (300 + 104) / 4 = 101. With no fills, Math.Max keeps the
      ''' divisor at 1 and the result is 0.
      ''' </summary>
      Public Function AverageFillTicks() As Double
         Dim ldblTicks As Double = 0.0
         Dim liVolume As Int32 = 0

         ' Example of the loop: after 3 at 100 and 1 at 104, the weighted sum is 404 and the
         ' volume is 4.
         For Each loTrade As Trade In moTrades
            ldblTicks += (loTrade.Ticks * loTrade.Volume)
            liVolume += loTrade.Volume
         Next

         Return (ldblTicks / Math.Max(liVolume, 1))

      End Function

      ''' <summary>
      ''' TradeList is a read-only public view over the fills. Only TradeData can add to it.
      ''' </summary>
      Public Class TradeList

         Private moCol As New ArrayList
         Private moMarket As Market

         Friend Sub New(ByVal poMarket As Market)
            moMarket = poMarket
         End Sub

         Friend Sub Add(ByVal poTrade As Trade)
            ' Adds take the list's SyncRoot lock, and ToString holds the same lock while it builds
            ' its text.
            SyncLock moCol.SyncRoot
               moCol.Add(poTrade)
            End SyncLock
         End Sub

         ''' <summary>
         ''' Indexes run from 0 to Count - 1. Any other index makes ArrayList throw
         ''' ArgumentOutOfRangeException.
         ''' </summary>
         Default Public ReadOnly Property Item(ByVal index As Int32) As Trade
            Get
               Return CType(moCol(index), Trade)
            End Get
         End Property

         Public ReadOnly Property Count() As Int32
            Get
               Return moCol.Count
            End Get
         End Property

         ''' <summary>
         ''' Returns the live ArrayList enumerator without taking the lock. If a fill is added
         ''' during enumeration, that enumerator throws InvalidOperationException on its next
         ''' MoveNext.
         ''' </summary>
         Public Overloads Function GetEnumerator() As System.Collections.IEnumerator
            Return moCol.GetEnumerator
         End Function

         ''' <summary>
         ''' Produces each fill's "volume@price" joined by ", ", in arrival order, or an empty
         ''' string when there are no fills.
         ''' </summary>
         Public Overloads Function ToString() As String
            Dim loTrade As Trade
            Dim lsText As String = ""

            SyncLock moCol.SyncRoot
               For Each loTrade In moCol
                  If lsText <> "" Then
                     lsText &= ", "
                  End If
                  lsText &= loTrade.ToString
               Next
            End SyncLock
            Return lsText
         End Function

      End Class

      ''' <summary>
      ''' AggregateTradeList holds one Trade per distinct tick price, keyed by the tick value as a
      ''' string.
      ''' </summary>
      Public Class AggregateTradeList

         Private moHash As New Hashtable
         Private moMarket As Market

         Friend Sub New(ByVal poMarket As Market)
            moMarket = poMarket
         End Sub

         Friend Sub Add(ByVal poTrade As Trade, ByVal psKey As String)
            SyncLock moHash.SyncRoot
               moHash.Add(psKey, poTrade)
            End SyncLock
         End Sub

         Default Public ReadOnly Property Item(ByVal key As String) As Trade
            Get
               Return CType(moHash(key), Trade)
            End Get
         End Property

         ''' <summary>
         ''' Lets callers test for a price without getting Nothing back from the indexer.
         ''' </summary>
         Public Overloads Function Contains(ByVal key As String) As Boolean
            Return moHash.Contains(key)
         End Function

         Public ReadOnly Property Count() As Int32
            Get
               Return moHash.Count
            End Get
         End Property

         ''' <summary>
         ''' Enumerates the aggregate Trades. Hashtable gives no defined order, so prices do not
         ''' come back sorted or in arrival order.
         ''' </summary>
         Public Overloads Function GetEnumerator() As System.Collections.IEnumerator
            Return moHash.Values.GetEnumerator
         End Function

         ''' <summary>
         ''' Works like TradeList.ToString, but the order of entries follows the Hashtable and not
         ''' arrival or price.
         ''' </summary>
         Public Overloads Function ToString() As String
            Dim loTrade As Trade
            Dim lsText As String = ""

            SyncLock moHash.SyncRoot
               For Each loTrade In moHash.Values
                  If lsText <> "" Then
                     lsText &= ", "
                  End If
                  lsText &= loTrade.ToString
               Next
            End SyncLock
            Return lsText
         End Function
      End Class

      ''' <summary>
      ''' TradeLegList holds leg fills in arrival order. Only TradeData adds to it.
      ''' </summary>
      Public Class TradeLegList

         Private moCol As New ArrayList
         Private moMarket As Market

         Friend Sub New(ByVal poMarket As Market)
            moMarket = poMarket
         End Sub

         ''' <summary>
         ''' Unlike the other two collections, adding here takes no lock.
         ''' </summary>
         Friend Sub Add(ByVal poTradeLeg As TradeLeg)
            moCol.Add(poTradeLeg)
         End Sub

         Default Public ReadOnly Property Item(ByVal index As Int32) As TradeLeg
            Get
               Return CType(moCol(index), TradeLeg)
            End Get
         End Property

         Public ReadOnly Property Count() As Int32
            Get
               Return moCol.Count
            End Get
         End Property

         Public Overloads Function GetEnumerator() As System.Collections.IEnumerator
            Return moCol.GetEnumerator
         End Function

      End Class

   End Class
#End Region

#Region " History Classes "

   ''' <summary>
   ''' Handlers receive the order that requested the history and the list built from the history
   ''' message.
   ''' </summary>
   Public Delegate Sub HistoryLoadedEventHandler(ByVal poOrder As Order, ByVal poHistory As HistoryList)

   ''' <summary>
   ''' History is a read-only view of one history entry. Each property reads straight from the
   ''' wrapped message item, except WorkingVolume.
   ''' </summary>
   Public Class History

      Private moHistory As MsgOrderHistoryItem2

      Friend Sub New(ByVal poHistory As MsgOrderHistoryItem2)
         moHistory = poHistory

      End Sub

      Public ReadOnly Property ExchangeOrderID() As String
         Get
            Return moHistory.ExchangeOrderID
         End Get
      End Property

      Public ReadOnly Property Time() As Date
         Get
            Return moHistory.Time
         End Get
      End Property

      Public ReadOnly Property TradeDate() As Date
         Get
            Return moHistory.TradeDate
         End Get
      End Property

      Public ReadOnly Property UserID() As String
         Get
            Return moHistory.UserID
         End Get
      End Property

      Public ReadOnly Property Username() As String
         Get
            Return moHistory.Username
         End Get
      End Property

      Public ReadOnly Property UserAddress() As String
         Get
            Return moHistory.UserAddress
         End Get
      End Property

      Public ReadOnly Property TimeType() As TimeType
         Get
            Return moHistory.TimeType
         End Get
      End Property

      Public ReadOnly Property PriceType() As PriceType
         Get
            Return moHistory.PriceType
         End Get
      End Property

      Public ReadOnly Property CurrentVolume() As Int32
         Get
            Return moHistory.CurrentVolume
         End Get
      End Property

      Public ReadOnly Property CurrentLimitTicks() As Int32
         Get
            Return moHistory.CurrentLimitTicks
         End Get
      End Property

      Public ReadOnly Property CurrentStopTicks() As Int32
         Get
            Return moHistory.CurrentStopTicks
         End Get
      End Property

      Public ReadOnly Property NewVolume() As Int32
         Get
            Return moHistory.NewVolume
         End Get
      End Property

      Public ReadOnly Property NewLimitTicks() As Int32
         Get
            Return moHistory.NewLimitTicks
         End Get
      End Property

      Public ReadOnly Property NewStopTicks() As Int32
         Get
            Return moHistory.NewStopTicks
         End Get
      End Property

      Public ReadOnly Property ResponsePending() As ResponsePending
         Get
            Return moHistory.ResponsePending
         End Get
      End Property

      Public ReadOnly Property Status() As OrderStatus
         Get
            Return moHistory.Status
         End Get
      End Property

      Public ReadOnly Property StatusDetail() As String
         Get
            Return moHistory.StatusDetail
         End Get
      End Property

      Public ReadOnly Property Tag() As String
         Get
            Return moHistory.Tag
         End Get
      End Property

      Public ReadOnly Property TotalFillVolume() As Int32
         Get
            Return moHistory.TotalFillVolume
         End Get
      End Property

      Public ReadOnly Property WorkingVolume() As Int32
         Get
            ' Outside Held and Working, a history entry reports no working volume, whatever
            ' the message holds.
            Select Case moHistory.Status
               Case OrderStatus.Held, OrderStatus.Working
                  Return moHistory.WorkingVolume
               Case Else
                  Return 0
            End Select
         End Get
      End Property

      Public ReadOnly Property ExchangeTime() As Date
         Get
            Return moHistory.ExchangeTime
         End Get
      End Property

      Public ReadOnly Property Change() As OrderChange
         Get
            Return moHistory.Change
         End Get
      End Property

      Public ReadOnly Property ExchangeID() As String
         Get
            Return moHistory.ExchangeID
         End Get
      End Property

      Public ReadOnly Property ExchangeLoginID() As String
         Get
            Return moHistory.ExchangeLoginID
         End Get
      End Property

      Public ReadOnly Property ExecutingLoginID() As String
         Get
            Return moHistory.ExecutingLoginID
         End Get
      End Property

      ''' <summary>
      ''' The sequence is reported as sent. The order's own handlers keep a stored sequence only
      ''' when a positive one arrives.
      ''' </summary>
      Public ReadOnly Property SequenceOrder() As Int32
         Get
            Return moHistory.SequenceOrder
         End Get
      End Property

      Public ReadOnly Property SessionID() As String
         Get
            Return moHistory.SessionID
         End Get
      End Property

      Public ReadOnly Property AppID() As String
         Get
            Return moHistory.AppID
         End Get
      End Property

      Public ReadOnly Property AppName() As String
         Get
            Return moHistory.AppName
         End Get
      End Property

      Public ReadOnly Property ExchangeSvr() As String
         Get
            Return moHistory.ExchangeSvr
         End Get
      End Property

      Public ReadOnly Property AccountSvr() As String
         Get
            Return moHistory.AccountSvr
         End Get
      End Property

      Public ReadOnly Property UserSvr() As String
         Get
            Return moHistory.UserSvr
         End Get
      End Property

      Public ReadOnly Property ActivationType() As ActivationType
         Get
            Return moHistory.ActivationType
         End Get
      End Property

      Public ReadOnly Property ActivationValue() As String
         Get
            Return moHistory.ActivationValue
         End Get
      End Property

      Public ReadOnly Property TrailTicks() As Int32
         Get
            Return moHistory.TrailTicks
         End Get
      End Property

      Public ReadOnly Property CurrentMaxShow() As Int32
         Get
            Return moHistory.CurrentMaxShow
         End Get
      End Property

      Public ReadOnly Property NewMaxShow() As Int32
         Get
            Return moHistory.NewMaxShow
         End Get
      End Property

   End Class

   ''' <summary>
   ''' HistoryList holds the History entries of one history message. It is built once and never
   ''' changed afterwards.
   ''' </summary>
   Public Class HistoryList

      Private moCol As New ArrayList

      Friend Sub New(ByVal poMessage As MsgOrderHistory2)
         ' Entries keep the order in which the history message lists them.
         For liIndex As Int32 = 0 To poMessage.Count - 1
            ' Each item must be a MsgOrderHistoryItem2, or CType throws and no list is built.
            Dim loHistory As MsgOrderHistoryItem2 = CType(poMessage.Item(liIndex), MsgOrderHistoryItem2)

            moCol.Add(New History(loHistory))
         Next
      End Sub

      ''' <summary>
      ''' Indexes run from 0 to Count - 1, in the message's order.
      ''' </summary>
      Default Public ReadOnly Property Item(ByVal index As Int32) As History
         Get
            Return CType(moCol(index), History)
         End Get
      End Property

      Public ReadOnly Property Count() As Int32
         Get
            Return moCol.Count
         End Get
      End Property

      Public Overloads Function GetEnumerator() As System.Collections.IEnumerator
         Return moCol.GetEnumerator
      End Function

   End Class

#End Region

End Class
