''' <summary>
''' Two-way map between exchange template numbers and MessageType values. Both Select Case tables
''' must list the same pairs. A template added to only one table breaks the round trip from number
''' to type and back.
''' </summary>
Public Class EurexETI
  ''' <summary>
  ''' An unlisted template returns MessageType.Heartbeat, which no listed number maps to. So a
  ''' Heartbeat result always means the number was not recognised. Example: 10100 gives
  ''' EurexETINewOrderSingle, and 99999 gives Heartbeat.
  ''' </summary>
  Public Shared Function GetMessageTypeForTemplate( _
    ByVal piTemplate As Integer) _
    As MessageType

    ' Case order does not matter while every number is distinct. If a number is repeated, Select
    ' Case takes the first match and the later Case is never reached.
    Select Case piTemplate
      ' Numbers 10000 to 10037 cover the gateway, session, user, throttle, subscription,
      ' retransmit, reject, service, news, risk, entitlement, gap fill and legal types. Numbers in
      ' that range that are not listed, such as 10004 or 10022, fall through to Case Else.
      Case 10020
        Return MessageType.EurexETIConnectionGatewayRequest
      Case 10021
        Return MessageType.EurexETIConnectionGatewayResponse
      ' Session logon and logout sit on consecutive numbers, 10000 with 10001 and 10002 with
      ' 10003. The logout notification at 10012 is not next to them.
      Case 10000
        Return MessageType.EurexETISessionLogon
      Case 10001
        Return MessageType.EurexETISessionLogonResponse
      Case 10002
        Return MessageType.EurexETISessionLogout
      Case 10003
        Return MessageType.EurexETISessionLogoutResponse
      Case 10012
        Return MessageType.EurexETISessionLogoutNotification
      ' EurexETIHeartbeat is a different member from the MessageType.Heartbeat that Case Else
      ' returns, so 10011 counts as a recognised template and maps back to 10011.
      Case 10011
        Return MessageType.EurexETIHeartbeat
      Case 10023
        Return MessageType.EurexETIHeartbeatNotification
      Case 10018
        Return MessageType.EurexETIUserLogon
      Case 10019
        Return MessageType.EurexETIUserLogonResponse
      ' User logout is 10029 and its response is 10024, so a request and its response are not
      ' always one apart. Copy each pair into the reverse table exactly as written here.
      Case 10029
        Return MessageType.EurexETIUserLogout
      Case 10024
        Return MessageType.EurexETIUserLogoutResponse
      Case 10028
        Return MessageType.EurexETIThrottleUpdateNotification
      Case 10025
        Return MessageType.EurexETISubscribe
      Case 10005
        Return MessageType.EurexETISubscribeResponse
      Case 10006
        Return MessageType.EurexETIUnsubscribe
      Case 10007
        Return MessageType.EurexETIUnsubscribeResponse
      Case 10008
        Return MessageType.EurexETIRetransmit
      Case 10009
        Return MessageType.EurexETIRetransmitResponse
      Case 10026
        Return MessageType.EurexETIRetransmitOrderQuote
      Case 10027
        Return MessageType.EurexETIRetransmitOrderQuoteResponse
      Case 10010
        Return MessageType.EurexETIReject
      ' Strategy creation uses 103xx. The trading session event at 10307 and the mass cancellation
      ' event at 10308, further down, share that range.
      Case 10301
        Return MessageType.EurexETICreateStrategy
      Case 10302
        Return MessageType.EurexETICreateStrategyResponse
      ' Order templates use 101xx. New, replace and cancel each have separate single-leg and
      ' multi-leg numbers: 10100/10113, 10106/10114 and 10109/10123.
      Case 10100
        Return MessageType.EurexETINewOrderSingle
      Case 10113
        Return MessageType.EurexETINewOrderMultiLeg
      Case 10101
        Return MessageType.EurexETINewOrderResponse
      Case 10103
        Return MessageType.EurexETIImmediateExecutionResponse
      Case 10104
        Return MessageType.EurexETIBookOrderExecution
      Case 10106
        Return MessageType.EurexETIReplaceOrderSingle
      Case 10114
        Return MessageType.EurexETIReplaceOrderMultiLeg
      Case 10107
        Return MessageType.EurexETIReplaceOrderResponse
      Case 10109
        Return MessageType.EurexETICancelOrderSingle
      Case 10123
        Return MessageType.EurexETICancelOrderMultiLeg
      Case 10110
        Return MessageType.EurexETICancelOrderResponse
      Case 10112
        Return MessageType.EurexETICancelOrderNotification
      Case 10122
        Return MessageType.EurexETIOrderMassCancellationNotification
      Case 10117
        Return MessageType.EurexETIExtendedOrderInformation
      ' Quote request templates use 104xx and trade notifications use 105xx.
      Case 10401
        Return MessageType.EurexETIQuoteRequest
      Case 10402
        Return MessageType.EurexETIQuoteRequestResponse
      Case 10500
        Return MessageType.EurexETITradeNotification
      Case 10501
        Return MessageType.EurexETITradeNotificationStatus
      Case 10030
        Return MessageType.EurexETIServiceAvailability
      Case 10031
        Return MessageType.EurexETINews
      Case 10307
        Return MessageType.EurexETITradingSessionEvent

      ' These five entries follow the block above in both tables. A new template must go into both
      ' tables, and its number must not already appear in this one.
      Case 10034
        Return MessageType.EurexETIEntitlementNotification
      Case 10033
        Return MessageType.EurexETIRiskNotification
      Case 10308
        Return MessageType.EurexETIMassCancellationEvent
      Case 10032
        Return MessageType.EurexETIGapFill
      Case 10037
        Return MessageType.EurexETILegalNotification


      ' Zero, negative numbers and every other unlisted value land here. For example, 0 (what
      ' GetTemplateForMessageType gives for an unmapped type) comes back as Heartbeat, so an
      ' unknown input chained through both functions settles on Heartbeat and 0.
      Case Else
        Return MessageType.Heartbeat
    End Select
  End Function

  ''' <summary>
  ''' Inverse of GetMessageTypeForTemplate. Listed types round-trip unchanged, for example 10500 to
  ''' EurexETITradeNotification and back to 10500. MessageType.Heartbeat is not listed, so an
  ''' unknown template ends as 0: 99999 gives Heartbeat, which gives 0.
  ''' </summary>
  Public Shared Function GetTemplateForMessageType( _
    ByVal penMessageType As MessageType) _
    As Integer

    ' Cases follow the same order as GetMessageTypeForTemplate. This lets the two tables be
    ' compared pair by pair to check that a template was added to both.
    Select Case penMessageType
      Case MessageType.EurexETIConnectionGatewayRequest
        Return 10020
      Case MessageType.EurexETIConnectionGatewayResponse
        Return 10021
      Case MessageType.EurexETISessionLogon
        Return 10000
      Case MessageType.EurexETISessionLogonResponse
        Return 10001
      Case MessageType.EurexETISessionLogout
        Return 10002
      Case MessageType.EurexETISessionLogoutResponse
        Return 10003
      Case MessageType.EurexETISessionLogoutNotification
        Return 10012
      ' Only EurexETIHeartbeat gives 10011. The plain MessageType.Heartbeat returned for unknown
      ' templates is not listed, so it goes to Case Else.
      Case MessageType.EurexETIHeartbeat
        Return 10011
      Case MessageType.EurexETIHeartbeatNotification
        Return 10023
      Case MessageType.EurexETIUserLogon
        Return 10018
      Case MessageType.EurexETIUserLogonResponse
        Return 10019
      Case MessageType.EurexETIUserLogout
        Return 10029
      Case MessageType.EurexETIUserLogoutResponse
        Return 10024
      Case MessageType.EurexETIThrottleUpdateNotification
        Return 10028
      Case MessageType.EurexETISubscribe
        Return 10025
      Case MessageType.EurexETISubscribeResponse
        Return 10005
      Case MessageType.EurexETIUnsubscribe
        Return 10006
      Case MessageType.EurexETIUnsubscribeResponse
        Return 10007
      Case MessageType.EurexETIRetransmit
        Return 10008
      Case MessageType.EurexETIRetransmitResponse
        Return 10009
      Case MessageType.EurexETIRetransmitOrderQuote
        Return 10026
      Case MessageType.EurexETIRetransmitOrderQuoteResponse
        Return 10027
      Case MessageType.EurexETIReject
        Return 10010
      Case MessageType.EurexETICreateStrategy
        Return 10301
      Case MessageType.EurexETICreateStrategyResponse
        Return 10302
      ' Each multi-leg request type has its own number, but new, replace and cancel each share one
      ' response type (10101, 10107, 10110). A response number alone therefore does not say
      ' whether the request was single-leg or multi-leg.
      Case MessageType.EurexETINewOrderSingle
        Return 10100
      Case MessageType.EurexETINewOrderMultiLeg
        Return 10113
      Case MessageType.EurexETINewOrderResponse
        Return 10101
      Case MessageType.EurexETIImmediateExecutionResponse
        Return 10103
      Case MessageType.EurexETIBookOrderExecution
        Return 10104
      Case MessageType.EurexETIReplaceOrderSingle
        Return 10106
      Case MessageType.EurexETIReplaceOrderMultiLeg
        Return 10114
      Case MessageType.EurexETIReplaceOrderResponse
        Return 10107
      Case MessageType.EurexETICancelOrderSingle
        Return 10109
      Case MessageType.EurexETICancelOrderMultiLeg
        Return 10123
      Case MessageType.EurexETICancelOrderResponse
        Return 10110
      Case MessageType.EurexETICancelOrderNotification
        Return 10112
      Case MessageType.EurexETIOrderMassCancellationNotification
        Return 10122
      Case MessageType.EurexETIExtendedOrderInformation
        Return 10117
      Case MessageType.EurexETIQuoteRequest
        Return 10401
      Case MessageType.EurexETIQuoteRequestResponse
        Return 10402
      Case MessageType.EurexETITradeNotification
        Return 10500
      Case MessageType.EurexETITradeNotificationStatus
        Return 10501
      Case MessageType.EurexETIServiceAvailability
        Return 10030
      Case MessageType.EurexETINews
        Return 10031
      Case MessageType.EurexETITradingSessionEvent
        Return 10307

      ' Keep these five entries matching the five at the same place in the first table. A wrong
      ' number here breaks the round trip for that type only.
      Case MessageType.EurexETIEntitlementNotification
        Return 10034
      Case MessageType.EurexETIRiskNotification
        Return 10033
      Case MessageType.EurexETIMassCancellationEvent
        Return 10308
      Case MessageType.EurexETIGapFill
        Return 10032
      Case MessageType.EurexETILegalNotification
        Return 10037


      ' Every listed template is 10000 or above, so 0 cannot be mistaken for a real template.
      Case Else
        Return 0
    End Select
  End Function

End Class
