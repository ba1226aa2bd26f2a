' Keeps the client-side state of one trading account: its static details and its latest balance
' and status update, both taken from server messages, plus a position list that holds the
' positions, orders and fills. The host feeds messages into the Process methods. The account
' stores them but raises its own events only after it has been marked complete, and it passes
' order and position events from the position list outward through private handlers. When
' unrealised P&L is enabled, position changes trigger a summed UPL recalculation and warning
' percentages, and AccountUpdate is raised only when those figures change. Subscribe and
' Unsubscribe send subscription messages under the host lock and track completion, which is reset
' on unsubscribe, on disconnection and on some status changes.
Imports T4.Messages

Public Class Account

#Region "Events"
   ''' <summary>
   ''' Every Raise helper below wraps RaiseEvent in Try/Catch. An exception thrown by a subscriber's
   ''' handler is written to the trace under "Error" and does not reach the message processing or
   ''' position-list code that triggered the event.
   ''' </summary>
   Public Event AccountDetails(ByVal poAccount As Account)
   Private Sub RaiseAccountDetails()
      Try
         RaiseEvent AccountDetails(Me)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseAccountDetails Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event AccountComplete(ByVal poAccount As Account)
   Private Sub RaiseAccountComplete()
      Try
         RaiseEvent AccountComplete(Me)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseAccountComplete Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event AccountUpdate(ByVal poAccount As Account)
   Private Sub RaiseAccountUpdate()
      Try
         RaiseEvent AccountUpdate(Me)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseAccountUpdate Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
   Private Sub RaiseAccountNotify(ByVal psText As String, ByVal pbImportant As Boolean)
      Try
         RaiseEvent AccountNotify(Me, psText, pbImportant)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseAccountNotify Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position)
   Private Sub RaisePositionUpdate(ByVal poPosition As Position)
      Try
         RaiseEvent PositionUpdate(Me, poPosition)
      Catch ex As Exception
         Trace.WriteLine("Account::RaisePositionUpdate Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
   Private Sub RaiseOrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
      Try
         RaiseEvent OrderAdded(Me, poPosition, poOrders)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseOrderAdded Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event OrderUpdate(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
   Private Sub RaiseOrderUpdate(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
      Try
         RaiseEvent OrderUpdate(Me, poPosition, poOrders)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseOrderUpdate Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
   Private Sub RaiseOrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
      Try
         RaiseEvent OrderRemoved(Me, poPosition, poOrders)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseOrderRemoved Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
   Private Sub RaiseOrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
      Try
         RaiseEvent OrderFill(Me, poPosition, poOrder, poTrade)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseOrderFill Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
   Private Sub RaiseOrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
      Try
         RaiseEvent OrderFillLeg(Me, poPosition, poOrder, poTradeLeg)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseOrderFillLeg Error: " + ex.ToString(), "Error")
      End Try
   End Sub

   Public Event OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
   Private Sub RaiseOrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
      Try
         RaiseEvent OrderPerformance(Me, poPosition, poOrders)
      Catch ex As Exception
         Trace.WriteLine("Account::RaiseOrderPerformance Error: " + ex.ToString(), "Error")
      End Try
   End Sub

#End Region

#Region "Privates"
   ''' <summary>
   ''' Holds the static account details. The constructor sets only the ID and account number here,
   ''' and ProcessAccountDetails replaces the whole object, so every detail property reads from the
   ''' message that arrived last.
   ''' </summary>
   Private moAccountMessage As MsgAccountDetails = New MsgAccountDetails
   ''' <summary>
   ''' Holds the latest balance and status message. Until the first update arrives this is a fresh
   ''' instance, so Status and the money properties read its defaults. DeInitialiseConnectionData
   ''' also writes Status on it directly.
   ''' </summary>
   Private moUpdateMessage As MsgAccountUpdate2 = New MsgAccountUpdate2

   Private mbSubscribed As Boolean = False

   ''' <summary>
   ''' Declared WithEvents so the moPositions_ handlers below receive the list's events. The
   ''' constructor creates the list once, with this account as its owner.
   ''' </summary>
   Private WithEvents moPositions As PositionList

   Private moHost As Host

   Private mbHasOrders As Boolean = False

   ''' <summary>
   ''' Completion gate, set only by ProcessAccountComplete. While it is False, details and update
   ''' messages are stored but raise no account events. It is also passed to the position list with
   ''' each position, order update and performance message.
   ''' </summary>
   Private mbComplete As Boolean = False

   ''' <summary>
   ''' Holds the largest value returned by the position list's order-update processing. Math.Max
   ''' keeps it from decreasing, and SubscribeImp sends it with the account ID.
   ''' </summary>
   Private mlLastUpdate As Long = 0L

   ''' <summary>
   ''' While this is False, mdblUPL and mdblUPLT are not recalculated and keep their last values.
   ''' UPL, PL, PLTrade and AvailableCash then include whatever was summed earlier, which is zero if
   ''' nothing was ever summed.
   ''' </summary>
   Private mbEnableUPL As Boolean = False
   Private mdblUPL As Double
   Private mdblUPLT As Double

   ''' <summary>
   ''' Cached warning percentages from CalcWarning, kept so that each recalculation can tell whether
   ''' any of them changed.
   ''' </summary>
   Private miWarningPL As Integer
   Private miWarningLossLimit As Integer
   Private miWarningMargin As Integer
#End Region

#Region "Constructor"
   Friend Sub New(ByVal poHost As Host, ByVal psAccountID As String, ByVal psAccount As String)
      moHost = poHost
      moAccountMessage.AccountID = psAccountID
      moAccountMessage.Account = psAccount
      moPositions = New PositionList(moHost, Me)
   End Sub
#End Region

#Region "Processing Functions"
   ''' <summary>
   ''' The flag is set first so that Complete reads True inside the handlers. UPL is summed before
   ''' any event so that AccountUpdate handlers see current totals. AccountComplete is raised last,
   ''' after the position list has done its own completion processing.
   ''' </summary>
   Friend Sub ProcessAccountComplete()
      mbComplete = True

      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Account::ProcessAccountComplete [" + moAccountMessage.Account + "] raising Events", "API")
      End If
      If mbEnableUPL Then
         CalculateUPL()
      End If
      RaiseAccountDetails()
      RaiseAccountUpdate()
      moPositions.ProcessAccountComplete()
      RaiseAccountComplete()
   End Sub

   ''' <summary>
   ''' The details are always stored, so the detail properties are current at once; the details and
   ''' update events wait for completion.
   ''' </summary>
   Friend Sub ProcessAccountDetails(ByVal poMessage As MsgAccountDetails)
      moAccountMessage = poMessage
      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine("Account::ProcessAccountDetails Account: " + moAccountMessage.Account + ", " + moAccountMessage.AccountID, "API")
      End If

      If mbComplete Then
         RaiseAccountDetails()

         ' Resubscribes only when the last update reported NotAccessible and the account is still
         ' subscribed. Clearing mbComplete before SubscribeImp holds back account events until the
         ' server completes the account again. The UPL check below still runs in this same call.
         If moUpdateMessage.Status = AccountStatus.NotAccessible AndAlso Subscribed Then
            If goSwitchTrace.TraceInfo Then
               Trace.WriteLine(String.Format("Account::ProcessAccountDetails Resubscribing to [{0}], EnableUPL: {1} due to Status=NotAccessible and received AccountDetails", moAccountMessage.AccountID, mbEnableUPL), "API")
            End If
            mbComplete = False
            SubscribeImp()
         End If

         ' Passing True makes each position recompute its own UPL before the sum. AccountUpdate is
         ' raised only if a total or a warning percentage changed.
         If mbEnableUPL AndAlso CalculateUPL(True) Then
            RaiseAccountUpdate()
         End If
      End If
   End Sub

   Friend Sub ProcessAccountUpdate(ByVal poMessage As MsgAccountUpdate2)
      ' The update is stored even while the account is incomplete, so Status, Balance and similar
      ' properties are current before completion; only the events wait.
      moUpdateMessage = poMessage
      If mbComplete Then
         ' Here the change flag from CalculateUPL is ignored, because AccountUpdate is raised on
         ' every update message. Positions are not asked to recompute; their current figures are
         ' summed.
         If mbEnableUPL Then
            CalculateUPL()
         End If
         RaiseAccountUpdate()
         ' AccountUpdate is raised before the reset, so handlers see the new status. After a
         ' NotSubscribed reset, nothing is raised again until a fresh completion. NotAccessible
         ' keeps completion so that fresh details can resubscribe, and ProcessAccountDetails
         ' resets it then.
         Select Case moUpdateMessage.Status
            Case AccountStatus.NotAccessible
               moPositions.DeInitialiseConnectionData()
            Case AccountStatus.NotSubscribed
               mbComplete = False
               moPositions.DeInitialiseConnectionData()
            Case Else
         End Select
      End If
   End Sub

   ''' <summary>
   ''' Notifications are raised straight away, without waiting for completion.
   ''' </summary>
   Friend Sub ProcessAccountNotify(ByVal poMessage As MsgAccountNotify)
      If goSwitchTrace.TraceInfo Then
         Trace.WriteLine(String.Format("Account::ProcessAccountNotify [{0}] Text: {1}", moAccountMessage.Account, poMessage.Text), "API")
      End If
      RaiseAccountNotify(poMessage.Text, poMessage.Important)
   End Sub

   ''' <summary>
   ''' Returns the position that the list produced for the message; the completion flag is passed
   ''' along with it.
   ''' </summary>
   Friend Function ProcessAccountPosition(ByVal poMessage As MsgAccountPosition2) As Position
      Return moPositions.ProcessPosition(poMessage, mbComplete)
   End Function

   Friend Sub ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateMulti)
      ' Any order update marks HasOrders True. Only UpdateHasOrdersFills, run on a day change, can
      ' set it back to False.
      mbHasOrders = True
      mlLastUpdate = Math.Max(mlLastUpdate, moPositions.ProcessOrderUpdate(poMessage, mbComplete))
   End Sub

   Friend Sub ProcessOrderPerformance(ByVal poMessage As MsgOrderPerformance3)
      moPositions.ProcessOrderPerformance(poMessage, mbComplete)
   End Sub

   ''' <summary>
   ''' Order history goes to the position list without the completion flag, unlike the other order
   ''' messages.
   ''' </summary>
   Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)
      moPositions.ProcessOrderHistory(poMessage)
   End Sub

   Friend Sub ProcessAccountDayChange(ByVal poMessage As MsgAccountDayChange)
      moPositions.ProcessDayChange(poMessage)
      ' HasOrders is recomputed from the positions' order counts after the list has processed the
      ' day change, since this is the only place it can be cleared.
      UpdateHasOrdersFills()
   End Sub
#End Region

   ''' <summary>
   ''' Sums each position's USD UPL and trade UPL into account totals, and returns True when either
   ''' total or any warning percentage changed. Options, synthetics and UDS are clipped by
   ''' direction. For example, a long option (Net 2) at -300 adds 0, a short one at +200 adds 0, and
   ''' a short one at -150 adds -150. Every other contract type adds its full figures.
   ''' </summary>
   Private Function CalculateUPL(Optional ByVal pbRecalcPositions As Boolean = False) As Boolean
      Dim lbChanged As Boolean = False
      Dim ldblUPL, ldblUPLT As Double
      For Each loPosition As Position In moPositions

         If pbRecalcPositions Then
            loPosition.CalculateUPL()
         End If

         Select Case loPosition.Market.ContractType
            Case ContractType.Option, ContractType.Synthetic, ContractType.UDS
               If loPosition.Net > 0 Then
                  ' Only add positive UPL for a long Option - the value is not quantifiable
                  ldblUPL += Math.Max(0, loPosition.UPLUSD)
                  ldblUPLT += Math.Max(0, loPosition.UPLTUSD)
               ElseIf loPosition.Net < 0 Then
                  ' Only add negative UPL for a short Option - covers what it will cost to close (buy) at maturity
                  ldblUPL += Math.Min(0, loPosition.UPLUSD)
                  ldblUPLT += Math.Min(0, loPosition.UPLTUSD)
               Else
                  ' Position is flat - no effect on UPL
                  ldblUPL += loPosition.UPLUSD
                  ldblUPLT += loPosition.UPLTUSD
               End If
            Case Else
               ' Standard future/FOREX - take all UPL figures
               ldblUPL += loPosition.UPLUSD
               ldblUPLT += loPosition.UPLTUSD
         End Select
      Next
      ' An exact Double comparison with the cached totals sets the change flag, and the new totals
      ' are stored only when they differ.
      If ldblUPL <> mdblUPL OrElse ldblUPLT <> mdblUPLT Then
         mdblUPL = ldblUPL
         mdblUPLT = ldblUPLT
         lbChanged = True
      End If
      ' CalcWarning sits on the left of OrElse, so it always runs and refreshes the warning
      ' percentages even when the totals have already changed.
      lbChanged = CalcWarning() OrElse lbChanged
      Return lbChanged
   End Function

#Region "Properties"
   Public ReadOnly Property AccountID() As String
      Get
         Return moAccountMessage.AccountID
      End Get
   End Property

   ''' <summary>
   ''' Falls back to AccountName alone when no display name is set. Otherwise DisplayName "Main"
   ''' with AccountName "ACC1" gives "Main (ACC1)".
   ''' </summary>
   Public ReadOnly Property Description() As String
      Get
         If String.IsNullOrEmpty(moAccountMessage.DisplayName) Then
            Return moAccountMessage.AccountName
         End If
         Return String.Format("{0} ({1})", moAccountMessage.DisplayName, moAccountMessage.AccountName)
      End Get
   End Property

   Public ReadOnly Property AccountNumber() As String
      Get
         Return moAccountMessage.Account
      End Get
   End Property
   Public ReadOnly Property Enabled() As AccountEnabled
      Get
         Return moAccountMessage.Enabled
      End Get
   End Property

   Public ReadOnly Property Deleted() As Boolean
      Get
         Return moAccountMessage.Deleted
      End Get
   End Property

   Public ReadOnly Property MaxClipSize() As Integer
      Get
         Return moAccountMessage.MaxClipSize
      End Get
   End Property

   Public ReadOnly Property MaxPosition() As Integer
      Get
         Return moAccountMessage.MaxPosition
      End Get
   End Property

   Public ReadOnly Property MaxAccountPosition() As Integer
      Get
         Return moAccountMessage.MaxAccountPosition
      End Get
   End Property

   Public ReadOnly Property StrategyMaxClipSize() As Integer
      Get
         Return moAccountMessage.StrategyMaxClipSize
      End Get
   End Property

   Public ReadOnly Property StrategyMaxPosition() As Integer
      Get
         Return moAccountMessage.StrategyMaxPosition
      End Get
   End Property

   Public ReadOnly Property PreTradeDisabled() As Boolean
      Get
         Return moAccountMessage.PreTradeDisabled
      End Get
   End Property

   Public ReadOnly Property PositionRollover() As Boolean
      Get
         Return moAccountMessage.PositionRollover
      End Get
   End Property

   Public ReadOnly Property PLRollover() As Boolean
      Get
         Return moAccountMessage.PLRollover
      End Get
   End Property

   Public ReadOnly Property MinBalance() As Double
      Get
         Return moAccountMessage.MinBalance
      End Get
   End Property

   Public ReadOnly Property MarginPC() As Integer
      Get
         Return moAccountMessage.MarginPC
      End Get
   End Property

   Public ReadOnly Property OvernightMarginPC() As Integer
      Get
         Return moAccountMessage.OvernightMarginPC
      End Get
   End Property

   Public ReadOnly Property LossLimit() As Double
      Get
         Return moAccountMessage.LossLimit
      End Get
   End Property

   Public ReadOnly Property DayLossLimit() As Double
      Get
         Return moAccountMessage.DayLossLimit
      End Get
   End Property

   Public ReadOnly Property LossLimitPC() As Integer
      Get
         Return moAccountMessage.LossLimitPC
      End Get
   End Property

   Public ReadOnly Property Status() As AccountStatus
      Get
         Return moUpdateMessage.Status
      End Get
   End Property

   Public ReadOnly Property Balance() As Double
      Get
         Return moUpdateMessage.Balance
      End Get
   End Property

   ''' <summary>
   ''' Combines the server's realised P&amp;L with the locally summed UPL, so it follows prices only
   ''' while UPL is enabled. PLTrade below uses the trade UPL total instead.
   ''' </summary>
   Public ReadOnly Property PL() As Double
      Get
         Return moUpdateMessage.RPL + mdblUPL
      End Get
   End Property

   Public ReadOnly Property RPL() As Double
      Get
         Return moUpdateMessage.RPL
      End Get
   End Property

   Public ReadOnly Property UPL() As Double
      Get
         Return mdblUPL
      End Get
   End Property

   Public ReadOnly Property OvernightUPL() As Double
      Get
         Return moUpdateMessage.OvernightUPL
      End Get
   End Property

   Public ReadOnly Property PLTrade() As Double
      Get
         Return moUpdateMessage.RPL + mdblUPLT
      End Get
   End Property

   Public ReadOnly Property UPLTrade() As Double
      Get
         Return mdblUPLT
      End Get
   End Property

   Public ReadOnly Property Margin() As Double
      Get
         Return moUpdateMessage.Margin
      End Get
   End Property

   Public ReadOnly Property Positions() As PositionList
      Get
         Return moPositions
      End Get
   End Property

   Public ReadOnly Property HasOrders() As Boolean
      Get
         Return mbHasOrders
      End Get
   End Property

   ''' <summary>
   ''' Balance 10000, RPL 200, UPL -700 and Margin 4000 give 10000 + 200 - 700 - 4000 = 5500.
   ''' </summary>
   Public ReadOnly Property AvailableCash() As Double
      Get
         Return moUpdateMessage.Balance + moUpdateMessage.RPL + mdblUPL - moUpdateMessage.Margin
      End Get
   End Property

   Public ReadOnly Property Subscribed() As Boolean
      Get
         Return mbSubscribed
      End Get
   End Property

   Public ReadOnly Property EnableUPL() As Boolean
      Get
         Return mbEnableUPL
      End Get
   End Property

   Public ReadOnly Property Complete() As Boolean
      Get
         Return mbComplete
      End Get
   End Property

   Friend ReadOnly Property LastUpdate() As Long
      Get
         Return mlLastUpdate
      End Get
   End Property

   Public ReadOnly Property OrderRouting() As Boolean
      Get
         Return moAccountMessage.OrderRouting
      End Get
   End Property
   Public ReadOnly Property ActiveTimeStart() As String
      Get
         Return moAccountMessage.ActiveTimeStart
      End Get
   End Property
   Public ReadOnly Property ActiveTimeStop() As String
      Get
         Return moAccountMessage.ActiveTimeStop
      End Get
   End Property

   Public ReadOnly Property WarningThresholdPL() As Integer
      Get
         Return moAccountMessage.WarningThresholdPL
      End Get
   End Property
   Public ReadOnly Property WarningThresholdLossLimit() As Integer
      Get
         Return moAccountMessage.WarningThresholdLossLimit
      End Get
   End Property
   Public ReadOnly Property WarningThresholdMargin() As Integer
      Get
         Return moAccountMessage.WarningThresholdMargin
      End Get
   End Property

   ''' <summary>
   ''' Derives three warning percentages from P&amp;L net of fees, and returns True if any of them
   ''' differs from its cached value. With RPL 200, UPL -700 and fees 100, PL is -600. Balance 10000
   ''' and MinBalance 2000 give a base of 8000, so WarningPL is CalcPC(600, 8000) = 7.5, which CInt
   ''' rounds to 8. A profit gives a negative amount and therefore 0.
   ''' </summary>
   Private Function CalcWarning() As Boolean
      Dim lbChanged As Boolean
      Dim liWarningLossLimit As Integer
      Dim liWarningLLLimit As Integer
      Dim liWarningLLPC As Integer
      Dim liWarningMargin As Integer

      Dim ldblPL As Double
      ldblPL = moUpdateMessage.RPL + mdblUPL - moUpdateMessage.FeesAndCommissions
      ' Warning P&L
      Dim liCurrent As Integer = CalcPC(-ldblPL, moUpdateMessage.Balance - moAccountMessage.MinBalance)
      If miWarningPL <> liCurrent Then
         miWarningPL = liCurrent
         lbChanged = True
      End If

      ' Warning Loss Limit
      If moAccountMessage.LossLimit > 0.0 Then
         ' Takes the larger of two figures: the loss against LossLimit, and the day's loss against
         ' DayLossLimit, where the day's P&L leaves out OvernightUPL and fees. With LossLimit
         ' 1000, the loss of 600 is 60. With OvernightUPL -200 the day figure is -300, which
         ' against a DayLossLimit of 500 is also 60. Both parts give 0 unless LossLimit is
         ' positive.
         liWarningLLLimit = Math.Max(CalcPC(-ldblPL, moAccountMessage.LossLimit), _
                                   CalcPC(-(moUpdateMessage.RPL + mdblUPL - moUpdateMessage.OvernightUPL), _
                                          moAccountMessage.DayLossLimit))
      Else
         liWarningLLLimit = 0
      End If
      If moAccountMessage.LossLimitPC > 0 Then
         ' Turns LossLimitPC into an amount of the balance above MinBalance. With LossLimitPC 10,
         ' the 8000 base gives 800, so a loss of 600 gives 75.
         liWarningLLPC = CalcPC(-ldblPL, (moUpdateMessage.Balance - moAccountMessage.MinBalance) * moAccountMessage.LossLimitPC / 100.0)
      Else
         liWarningLLPC = 0
      End If

      ' The reported loss-limit warning is whichever of the two limit checks is further along.
      liWarningLossLimit = Math.Max(liWarningLLLimit, liWarningLLPC)
      If miWarningLossLimit <> liWarningLossLimit Then
         miWarningLossLimit = liWarningLossLimit
         lbChanged = True
      End If

      ' Warning Margin
      liWarningMargin = CalcPC(moUpdateMessage.Margin, moUpdateMessage.Balance - moAccountMessage.MinBalance + ldblPL)
      If miWarningMargin <> liWarningMargin Then
         miWarningMargin = liWarningMargin
         lbChanged = True
      End If
      Return lbChanged
   End Function

   ' Percent function with rounding strategy
   Private Function CalcPC(ByVal pdblAmount As Double, ByVal pdblTotal As Double) As Integer
      ' Gives pdblAmount as a whole percentage of |pdblTotal|, with the divisor floored at 1 so a
      ' zero or tiny total cannot divide by zero; (250, -1000) gives 25. Negative results become
      ' 0, and results above Int32.MaxValue are capped before CInt. CInt rounds halves to the even
      ' integer, so 12.5 gives 12. If the conversion throws, the result is 0.
      Try
         Dim ldblAbsTotal As Double = Math.Max(1, Math.Abs(pdblTotal))
         Dim ldblPC As Double = pdblAmount / ldblAbsTotal * 100.0
         Return Math.Max(0, CInt(Math.Min(ldblPC, CDbl(Int32.MaxValue))))
      Catch ex As Exception
         Return 0
      End Try
   End Function

   Public ReadOnly Property WarningPL() As Integer
      Get
         Return miWarningPL
      End Get
   End Property
   Public ReadOnly Property WarningLossLimit() As Integer
      Get
         Return miWarningLossLimit
      End Get
   End Property
   Public ReadOnly Property WarningMargin() As Integer
      Get
         Return miWarningMargin
      End Get
   End Property

   Public ReadOnly Property Firm() As String
      Get
         Return moAccountMessage.Firm
      End Get
   End Property
   Public ReadOnly Property Mode() As AccountMode
      Get
         Return moAccountMessage.Mode
      End Get
   End Property

   Public ReadOnly Property FeesAndCommissions() As Double
      Get
         Return moUpdateMessage.FeesAndCommissions
      End Get
   End Property

   Friend ReadOnly Property WideMarket() As Integer
      Get
         Return moAccountMessage.WideMarket
      End Get
   End Property
#End Region

   Public Overrides Function ToString() As String
      ' Trim drops the separating space when Description is empty, leaving just the account
      ' number.
      Return String.Format("{0} {1}", AccountNumber, Description).Trim()
   End Function

#Region "Methods"

   Public ReadOnly Property Host() As Host
      Get
         Return moHost
      End Get
   End Property

   Public Sub Subscribe()
      ' The parameterless overload subscribes with UPL enabled.
      Subscribe(True)
   End Sub

   Public Sub Subscribe(ByVal pbEnableUPL As Boolean)
      ' Only the first call while unsubscribed does anything: it resets completion, records the
      ' UPL choice, sends the subscription, and counts the account once in the host's performance
      ' figures. A second Subscribe with a different UPL flag is ignored until Unsubscribe has
      ' run.
      If Not mbSubscribed Then
         mbSubscribed = True
         mbComplete = False
         mbEnableUPL = pbEnableUPL

         If goSwitchTrace.TraceInfo Then
            Trace.WriteLine(String.Format("Account::Subscribe2 Subscribing to [{0}], EnableUPL: {1}", moAccountMessage.AccountID, pbEnableUPL), "API")
         End If

         SubscribeImp()

         moHost.Performance.IncrementAccountCount()
      End If
   End Sub

   Public Sub Unsubscribe()
      ' Mirrors Subscribe. Disabling UPL also freezes the cached UPL totals at their last values.
      If mbSubscribed Then
         mbSubscribed = False
         mbComplete = False
         mbEnableUPL = False

         If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Account::Unsubscribe Unsubscribing from " + moAccountMessage.AccountID, "API")
         End If

         UnsubscribeImp()

         moHost.Performance.DecrementAccountCount()
      End If
   End Sub

   Friend Sub SubscribeImp()
      ' Builds a one-account subscribe message carrying the host's account buffer setting and
      ' LastUpdate, and sends it while the host lock is held. Finally releases the lock even if
      ' sending throws. This method neither checks nor changes mbSubscribed; each caller shown
      ' here checks the subscription first.
      Try
         moHost.EnterLock("Account::SubscribeImp")
         Dim loMessage As New T4.Messages.MsgAccountSubscribe
         With loMessage
            .Subscribe = moHost.Accounts.AccountBuffer
            .Add(AccountID, LastUpdate)
            moHost.SendMessage(loMessage, False)
         End With
      Finally
         moHost.ExitLock("Account::SubscribeImp")
      End Try
   End Sub

   Friend Sub UnsubscribeImp()
      Try
         moHost.EnterLock("Account::UnsubscribeImp")
         Dim loMessage As New T4.Messages.MsgAccountSubscribe
         With loMessage
            ' The same message type, with Subscribe 0 and 0 in place of LastUpdate, is what
            ' Unsubscribe sends for this account ID.
            .Subscribe = 0
            .Add(AccountID, 0)
            moHost.SendMessage(loMessage, False)
         End With
      Finally
         moHost.ExitLock("Account::UnsubscribeImp")
      End Try
   End Sub

   Friend Sub InitialiseConnectionData()
      ' Re-sends the subscription only for subscribed accounts. Completion then waits for the
      ' server again, because DeInitialiseConnectionData cleared it for those accounts.
      If Subscribed Then
         SubscribeImp()
      End If
   End Sub

   Friend Sub DeInitialiseConnectionData()
      ' For subscribed accounts, Status is set locally to NotSubscribed and AccountUpdate is
      ' raised so handlers see the change. Positions are de-initialised whether or not the account
      ' was subscribed.
      If mbSubscribed Then
         moUpdateMessage.Status = AccountStatus.NotSubscribed
         mbComplete = False
         RaiseAccountUpdate()
      End If
      moPositions.DeInitialiseConnectionData()
   End Sub

   Private Sub moPositions_OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderAdded
      ' The position-list handlers below pass each event on unchanged, with this account added as
      ' the first argument.
      RaiseOrderAdded(poPosition, poOrders)
   End Sub

   Private Sub moPositions_OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade) Handles moPositions.OrderFill
      RaiseOrderFill(poPosition, poOrder, poTrade)
   End Sub

   Private Sub moPositions_OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg) Handles moPositions.OrderFillLeg
      RaiseOrderFillLeg(poPosition, poOrder, poTradeLeg)
   End Sub

   Private Sub moPositions_OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderRemoved
      RaiseOrderRemoved(poPosition, poOrders)
   End Sub

   Private Sub moPositions_OrderUpdate(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderUpdate
      RaiseOrderUpdate(poPosition, poOrders)
   End Sub

   Private Sub moPositions_PositionUpdate(ByVal poPosition As Position) Handles moPositions.PositionUpdate
      ' Account UPL is updated first, so that AccountUpdate, when the figures changed, reaches
      ' handlers before the PositionUpdate that caused it.
      If mbEnableUPL AndAlso CalculateUPL() Then
         RaiseAccountUpdate()
      End If
      RaisePositionUpdate(poPosition)
   End Sub

   Private Sub moPositions_OrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderPerformance
      RaiseOrderPerformance(poPosition, poOrders)
   End Sub

   ''' <summary>
   ''' These first overloads take limit and stop as Double prices; the later overloads take Integer
   ''' values named as ticks. Overload resolution chooses by argument type, so Integer arguments
   ''' bind to the tick versions and Double arguments to these. Each overload forwards to the
   ''' position list; the shorter ones pass Nothing for routing and defaults for the other fields.
   ''' </summary>
   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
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
                        ByVal poUserRouting As OrderList.UserRouting, _
                        ByVal poAccountRouting As OrderList.AccountRouting) As Order
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, _
                                        penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
   End Function
   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
                        ByVal penPriceType As PriceType, _
                        ByVal penTimeType As TimeType, _
                        ByVal piVolume As Integer, _
                        ByVal pdblLimitPrice As Double, _
                        ByVal pdblStopPrice As Double, _
                        ByVal penOpenClose As OpenClose, _
                        ByVal psTag As String, _
                        ByVal piTrailTicks As Integer, _
                        ByVal penActivationType As ActivationType, _
                        ByVal psActivationValue As String) As Order
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, _
                                        penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
   End Function
   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
                        ByVal penPriceType As PriceType, _
                        ByVal penTimeType As TimeType, _
                        ByVal piVolume As Integer, _
                        ByVal pdblLimitPrice As Double, _
                        ByVal pdblStopPrice As Double) As Order
      ' OpenClose.Undefined is the value passed when no open/close choice is given. Empty tag,
      ' zero trail ticks and activation type 0 fill the remaining defaults.
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, _
                                        OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
   End Function
   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
                        ByVal penPriceType As PriceType, _
                        ByVal penTimeType As TimeType, _
                        ByVal piVolume As Integer, _
                        ByVal pdblLimitPrice As Double) As Order
      ' The limit-only form passes a stop price of 0.0.
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, 0.0, _
                                        OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
   End Function

   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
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
                        ByVal poUserRouting As OrderList.UserRouting, _
                        ByVal poAccountRouting As OrderList.AccountRouting) As Order
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, _
                                        penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
   End Function
   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
                        ByVal penPriceType As PriceType, _
                        ByVal penTimeType As TimeType, _
                        ByVal piVolume As Integer, _
                        ByVal piLimitTicks As Integer, _
                        ByVal piStopTicks As Integer, _
                        ByVal penOpenClose As OpenClose, _
                        ByVal psTag As String, _
                        ByVal piTrailTicks As Integer, _
                        ByVal penActivationType As ActivationType, _
                        ByVal psActivationValue As String) As Order
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, _
                                        penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
   End Function
   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
                        ByVal penPriceType As PriceType, _
                        ByVal penTimeType As TimeType, _
                        ByVal piVolume As Integer, _
                        ByVal piLimitTicks As Integer, _
                        ByVal piStopTicks As Integer) As Order
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, _
                                        OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
   End Function
   Public Function SubmitNewOrder(ByVal poMarket As Market, _
                        ByVal penBuySell As BuySell, _
                        ByVal penPriceType As PriceType, _
                        ByVal penTimeType As TimeType, _
                        ByVal piVolume As Integer, _
                        ByVal piLimitTicks As Integer) As Order
      ' The limit-only tick form passes 0 stop ticks.
      Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, 0, _
                                        OpenClose.Undefined, "", 0, 0, "", Nothing, Nothing)
   End Function

   ''' <summary>
   ''' SubmitOrders, ReviseOrders and PullOrders return the position list's Submission, Revision and
   ''' Pull objects for the given market, adding nothing of their own.
   ''' </summary>
   Public Function SubmitOrders(ByVal poMarket As Market) As OrderList.Submission
      Return moPositions.SubmitOrders(poMarket)
   End Function

   Public Function ReviseOrders(ByVal poMarket As Market) As OrderList.Revision
      Return moPositions.ReviseOrders(poMarket)
   End Function

   Public Function PullOrders(ByVal poMarket As Market) As OrderList.Pull
      Return moPositions.PullOrders(poMarket)
   End Function

   <Obsolete("This method is no longer supported.")> _
   Public Function RequestStatusOrders(ByVal poMarket As Market) As OrderList.StatusRequest
      Return moPositions.RequestStatusOrders(poMarket)
   End Function

#End Region

#Region "General Functions"
   Private Sub UpdateHasOrdersFills()
      ' Stops at the first position that has any order; an empty position list gives False.
      Dim lbHasOrders As Boolean = False
      For Each loPosition As Position In moPositions
         lbHasOrders = loPosition.Orders.Count > 0
         If lbHasOrders Then Exit For
      Next
      mbHasOrders = lbHasOrders
   End Sub
#End Region

#Region "Locks"
   ''' <summary>
   ''' These lock members forward straight to the host, so locking through an account and through
   ''' its host use the same lock.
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

End Class
