Option Compare Binary
Option Explicit On
Option Strict On


Namespace T4
  ''' <summary>
  ''' Values shared by the chart data writers and readers.
  ''' </summary>
  Public Class ChartFormat

    ''' <summary>
    ''' Volumes traded at one price in a TPO period. The writers update it in place in the
    ''' pending set.
    ''' </summary>
    Public Class TPOValue
      Public Ticks As Integer = 0
      Public Volume As Integer = 0
      Public BidVolume As Integer = 0
      Public OfferVolume As Integer = 0

      Public Sub New()
      End Sub
    End Class

    ''' <summary>
    ''' Flags stored with a binary trade or RFQ record.
    ''' </summary>
    <Flags()>
    Public Enum TradeAttributes
      None = 0
      DueToSpread = 1
      AtBid = 2
      AtOffer = 4
    End Enum

  End Class
End Namespace
