''' <summary>
''' Translates ICE Impact message type codes, which are single characters held in strings, to and
''' from the program's MessageType values, using two shared lookups that keep no state. Decoding
''' needs to know whether the message came over TCP or multicast, because the codes "q" and "V" mean
''' different types for each. Encoding gives the same code whatever version is passed. As a result,
''' a code and a type do not always survive a round trip unchanged.
''' </summary>
Public Class ICEImpact
    ''' <summary>
    ''' Transport the message was received over. It changes only how "q" and "V" are decoded: TCP
    ''' gets one mapping, and both MULTICAST and Unknown get the other.
    ''' </summary>
    Public Enum MessageVersion
        Unknown
        TCP
        MULTICAST
    End Enum

    ''' <summary>
    ''' Maps one code to a MessageType. Several letters appear in both cases as separate entries,
    ''' for example "Q" is a heartbeat while "q" is an option order or strategy definition. Only "q"
    ''' and "V" depend on penVersion; every other code gives the same type for all versions.
    ''' </summary>
    Public Shared Function GetMessageTypeFromICEMessageTypeCode(ByVal psType As String, ByVal penVersion As MessageVersion) As MessageType
        Select Case psType
            Case "1" : Return MessageType.ICEImpactLogin
            Case "2" : Return MessageType.ICEImpactProductDefintion
            Case "3" : Return MessageType.ICEImpactMarketDataByMarketType
            Case "4" : Return MessageType.ICEImpactMarketDataByMarketID
            Case "5" : Return MessageType.ICEImpactDebug
            Case "6" : Return MessageType.ICEImpactLogoutRequest
            Case "7" : Return MessageType.ICEImpactHistoricalReplay
            Case "8" : Return MessageType.ICEImpactHistoricalReplayResponse
            Case "A" : Return MessageType.ICEImpactLoginResponse
            Case "B" : Return MessageType.ICEImpactProductDefinitionResponse
            Case "C" : Return MessageType.ICEImpactMarketSnapshot
            Case "D" : Return MessageType.ICEImpactMarketSnapshotOrder
            Case "E" : Return MessageType.ICEImpactAddModifyOrder
            Case "F" : Return MessageType.ICEImpactDeleteOrder
            Case "G" : Return MessageType.ICEImpactTrade
            Case "H" : Return MessageType.ICEImpactInvestigatedTrade
            Case "I" : Return MessageType.ICEImpactCancelledTrade
            Case "J" : Return MessageType.ICEImpactMarketStatistics
            Case "K" : Return MessageType.ICEImpactMarketStateChange
            Case "L" : Return MessageType.ICEImpactSystemText
            Case "M" : Return MessageType.ICEImpactOpenInterest
            Case "N" : Return MessageType.ICEImpactOpenPrice
            Case "O" : Return MessageType.ICEImpactSettlementPrice
            Case "P" : Return MessageType.ICEImpactDebugResponse
            Case "Q" : Return MessageType.ICEImpactHeartbeat
            Case "S" : Return MessageType.ICEImpactErrorResponse
            Case "T" : Return MessageType.ICEImpactMessageBundleMarker
            Case "U" : Return MessageType.ICEImpactMarketSnapshotOptionOrder
            ' Under TCP this code gives the same type as "U", so "q" and "U" both decode to the
            ' snapshot option order. Under MULTICAST or Unknown it gives the option strategy
            ' definition, which is the only type that encodes back to "q".
            Case "q"
                If penVersion = MessageVersion.TCP Then 'different mapping for tcp and udp
                    Return MessageType.ICEImpactMarketSnapshotOptionOrder
                Else
                    Return MessageType.ICEImpactOptionStrategyDefinition
                End If
            Case "d" : Return MessageType.ICEImpactFuturesStrategyDefinition
            ' Same split as "q": TCP reads "V" as an add or modify option order, and any other
            ' version reads it as interval price limits. The encoder turns both of those types
            ' back into "V".
            Case "V"
                If penVersion = MessageVersion.TCP Then
                    Return MessageType.ICEImpactAddModifyOptionOrder
                Else
                    Return MessageType.ICEImpactIntervalPriceLimits
                End If
            Case "W" : Return MessageType.ICEImpactOptionTrade
            Case "X" : Return MessageType.ICEImpactInvestigatedOptionTrade
            Case "Y" : Return MessageType.ICEImpactCancelledOptionTrade
            Case "Z" : Return MessageType.ICEImpactOptionMarketStatistics
            Case "f" : Return MessageType.ICEImpactMarketEvent
            Case "g" : Return MessageType.ICEImpactPreOpenPriceIndicator
            Case "i" : Return MessageType.ICEImpactStripInfo
            Case "m" : Return MessageType.ICEImpactSnapshotPriceLevel
            Case "p" : Return MessageType.ICEImpactOptionsProductDefinitionResponse
            Case "r" : Return MessageType.ICEImpactDeletePriceLevel
            Case "s" : Return MessageType.ICEImpactChangePriceLevel
            Case "t" : Return MessageType.ICEImpactAddPriceLevel
            Case "u" : Return MessageType.ICEImpactEndOfDayMarketSummary
            Case "v" : Return MessageType.ICEImpactOptionOpenInterest
            Case "w" : Return MessageType.ICEImpactOptionSettlementPrice
            Case "z" : Return MessageType.ICEImpactMarkerIndexPrices
            Case "l" : Return MessageType.ICEImpactOptionMarketDefinition
            ' Unlisted codes, an empty string included, fall back to the generic Heartbeat, not
            ' ICEImpactHeartbeat, which only "Q" produces. Callers therefore cannot tell an
            ' unknown code from a plain heartbeat by the result alone.
            Case Else : Return MessageType.Heartbeat
        End Select
    End Function

    ''' <summary>
    ''' Reverse lookup that returns a single code per type, whatever penVersion is passed. Because
    ''' decoding depends on version, a round trip can change the type: ICEImpactIntervalPriceLimits
    ''' encodes to "V", and a TCP decode of "V" gives ICEImpactAddModifyOptionOrder.
    ''' </summary>
    Public Shared Function GetICEMessageTypeCodeFromMessageType(ByVal penType As MessageType, ByVal penVersion As MessageVersion) As String
        Select Case penType
            Case MessageType.ICEImpactLogin : Return "1"
            Case MessageType.ICEImpactProductDefintion : Return "2"
            Case MessageType.ICEImpactMarketDataByMarketType : Return "3"
            Case MessageType.ICEImpactMarketDataByMarketID : Return "4"
            Case MessageType.ICEImpactDebug : Return "5"
            Case MessageType.ICEImpactLogoutRequest : Return "6"
            Case MessageType.ICEImpactHistoricalReplay : Return "7"
            Case MessageType.ICEImpactHistoricalReplayResponse : Return "8"
            Case MessageType.ICEImpactLoginResponse : Return "A"
            Case MessageType.ICEImpactProductDefinitionResponse : Return "B"
            Case MessageType.ICEImpactMarketSnapshot : Return "C"
            Case MessageType.ICEImpactMarketSnapshotOrder : Return "D"
            Case MessageType.ICEImpactAddModifyOrder : Return "E"
            Case MessageType.ICEImpactDeleteOrder : Return "F"
            Case MessageType.ICEImpactTrade : Return "G"
            Case MessageType.ICEImpactInvestigatedTrade : Return "H"
            Case MessageType.ICEImpactCancelledTrade : Return "I"
            Case MessageType.ICEImpactMarketStatistics : Return "J"
            Case MessageType.ICEImpactMarketStateChange : Return "K"
            Case MessageType.ICEImpactSystemText : Return "L"
            Case MessageType.ICEImpactOpenInterest : Return "M"
            Case MessageType.ICEImpactOpenPrice : Return "N"
            Case MessageType.ICEImpactSettlementPrice : Return "O"
            ' Converting "U" back gives this type for every version.
            Case MessageType.ICEImpactMarketSnapshotOptionOrder : Return "U"
            Case MessageType.ICEImpactAddModifyOptionOrder : Return "V"
            Case MessageType.ICEImpactOptionTrade : Return "W"
            Case MessageType.ICEImpactInvestigatedOptionTrade : Return "X"
            Case MessageType.ICEImpactCancelledOptionTrade : Return "Y"
            Case MessageType.ICEImpactOptionMarketStatistics : Return "Z"

            Case MessageType.ICEImpactDebugResponse : Return "P"
            Case MessageType.ICEImpactHeartbeat : Return "Q"
            Case MessageType.ICEImpactErrorResponse : Return "S"
            Case MessageType.ICEImpactMessageBundleMarker : Return "T"
            Case MessageType.ICEImpactOptionsProductDefinitionResponse : Return "p"
            Case MessageType.ICEImpactMarketEvent : Return "f"
            Case MessageType.ICEImpactStripInfo : Return "i"
            Case MessageType.ICEImpactMarkerIndexPrices : Return "z"
            Case MessageType.ICEImpactEndOfDayMarketSummary : Return "u"
            Case MessageType.ICEImpactPreOpenPriceIndicator : Return "g"
            Case MessageType.ICEImpactOptionOpenInterest : Return "v"
            Case MessageType.ICEImpactOptionSettlementPrice : Return "w"
            Case MessageType.ICEImpactSnapshotPriceLevel : Return "m"
            Case MessageType.ICEImpactAddPriceLevel : Return "t"
            Case MessageType.ICEImpactChangePriceLevel : Return "s"
            Case MessageType.ICEImpactDeletePriceLevel : Return "r"
            Case MessageType.ICEImpactOptionMarketDefinition : Return "l"
            Case MessageType.ICEImpactOptionStrategyDefinition : Return "q"
            Case MessageType.ICEImpactFuturesStrategyDefinition : Return "d"
            ' Shares "V" with ICEImpactAddModifyOptionOrder above. When "V" is decoded, only the
            ' version decides between the two, and this type comes back only for MULTICAST or
            ' Unknown.
            Case MessageType.ICEImpactIntervalPriceLimits : Return "V"
            ' Any type without an ICE code becomes an empty string. An empty code in turn decodes
            ' to the generic Heartbeat.
            Case Else : Return String.Empty
        End Select
    End Function
End Class
