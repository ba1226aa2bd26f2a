''' <summary>
''' Maps Liffe XDP identifiers to MessageType values through two independent lookups that keep no
''' state: one from a numeric packet type, the other from a message type code held as a string.
''' </summary>
Public Class LiffeXDP
    ''' <summary>
    ''' Only the seven listed packet numbers are recognised. Any other value, zero or negative
    ''' included, falls back to the generic MessageType.Heartbeat, which is separate from
    ''' LiffeXDPHeartbeat (packet 2), so an unknown packet looks like a plain heartbeat.
    ''' </summary>
    Public Shared Function GetMessageTypeForPacketType(ByVal piPacketType As Short) As MessageType
        Select Case piPacketType
            Case 2 : Return MessageType.LiffeXDPHeartbeat
            Case 24 : Return MessageType.LiffeXDPHeartbeatResponse
            Case 20 : Return MessageType.LiffeXDPRetransmissionRequest
            Case 10 : Return MessageType.LiffeXDPRetransmissionResponse
            Case 22 : Return MessageType.LiffeXDPRefreshRequest
            Case 23 : Return MessageType.LiffeXDPRefreshResponse
            Case 799 : Return MessageType.LiffeXDPGenericDerivativesMessage
            Case Else : Return MessageType.Heartbeat
        End Select
    End Function

    ''' <summary>
    ''' Matches the code as text, so "761" is recognised but a padded form such as " 761" is not.
    ''' Anything unlisted, an empty string included, becomes MessageType.FIXGeneric.
    ''' </summary>
    Public Shared Function LiffeMessageTypeToT4(ByVal psLiffeMessageType As String) As MessageType
        Select Case psLiffeMessageType
            Case "761" : Return MessageType.LiffeXDPExchangeMessage
            Case "752" : Return MessageType.LiffeXDPMarketStatus
            Case "702" : Return MessageType.LiffeXDPMarketUpdate
            Case "782" : Return MessageType.LiffeXDPOpenInterest
            Case "792" : Return MessageType.LiffeXDPOptionValuation
            Case "722" : Return MessageType.LiffeXDPOutrightStandingData
            Case "741" : Return MessageType.LiffeXDPProductAvailability
            Case "712" : Return MessageType.LiffeXDPSettlementPrices
            Case "732" : Return MessageType.LiffeXDPStrategyStandingData
            Case "772" : Return MessageType.LiffeXDPValueAddedParameters
            Case Else : Return MessageType.FIXGeneric
        End Select
    End Function

End Class
