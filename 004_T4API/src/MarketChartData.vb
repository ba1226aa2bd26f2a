''' <summary>
''' Walks a batch of chart data messages as one continuous sequence and exposes the current item
''' through read-only properties. The constructor builds a ChartDataReader for the first message.
''' Each Read call asks that reader for its next item, and when the reader is exhausted it moves on
''' to a fresh reader for the next message. Every property delegates to the current reader and
''' returns an empty string, zero, False or the type's default value when there is no reader. Price
''' properties turn tick counts into prices through PriceConversion.ConvertTicks, and value
''' properties scale ticks by TickValue divided by Numerator.
''' </summary>
Public Class MarketChartData

#Region "Constructors"

  Friend Sub New(ByVal poMessages As List(Of T4.Messages.MsgChartDataBatch.MarketData), _
                 ByVal penRequestedDataType As ChartDataType)
    ' A Nothing or empty list leaves moReader as Nothing and menRequestedDataType unset, so Read
    ' returns False at once and DataType reports the enum's default rather than a requested type.
    If poMessages IsNot Nothing AndAlso poMessages.Count > 0 Then
      moChartDataMessages = poMessages
      menRequestedDataType = penRequestedDataType
      ' miCurrentMessageIndex is still 0 here, so the first reader always comes from the first
      ' message in the list.
      Dim oChartDataMessage As Messages.MsgChartDataBatch.MarketData = moChartDataMessages(miCurrentMessageIndex)
      ' T4Bin messages carry their payload in BinData; every other format is read from Data.
      If oChartDataMessage.DataFormat = ChartDataFormat.T4Bin Then
        moReader = ChartDataReader.GetChartDataReader(oChartDataMessage.BinData, oChartDataMessage.TradeDate, oChartDataMessage.MarketID, oChartDataMessage.DataFormat, menRequestedDataType)
      Else
        moReader = ChartDataReader.GetChartDataReader(oChartDataMessage.Data, oChartDataMessage.TradeDate, oChartDataMessage.MarketID, oChartDataMessage.DataFormat, menRequestedDataType)
      End If
    End If
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  '''   Read ChartData
  ''' </summary>
  ''' <returns>True if a ChartData item was read</returns>
  ''' <remarks>
  '''   Each call to this Method will automatically move the pointer to the next ChartData item
  ''' </remarks>
  Public Function Read() As Boolean

    ' Covers a batch that was Nothing or empty when constructed.
    If moReader Is Nothing Then
      Return False
    End If

    ' An exhausted reader triggers a move to the next message, and the loop repeats so that a
    ' message yielding no items is skipped. For example, with three messages where the second
    ' holds nothing, the first reader runs out, the second reader's first Read fails as well, and
    ' the third message's first item is returned.
    While moReader.Read = False
      miCurrentMessageIndex += 1
      ' Past the last message, moReader is left as the exhausted last reader rather than cleared,
      ' so the properties still report from it.
      If miCurrentMessageIndex >= moChartDataMessages.Count Then
        Return False
      End If
      Dim oChartDataMessage As Messages.MsgChartDataBatch.MarketData = moChartDataMessages(miCurrentMessageIndex)
      ' Must choose BinData or Data the same way the constructor does, so that later messages are
      ' read from the same field as the first.
      If oChartDataMessage.DataFormat = ChartDataFormat.T4Bin Then
        moReader = ChartDataReader.GetChartDataReader(oChartDataMessage.BinData, oChartDataMessage.TradeDate, oChartDataMessage.MarketID, oChartDataMessage.DataFormat, menRequestedDataType)
      Else
        moReader = ChartDataReader.GetChartDataReader(oChartDataMessage.Data, oChartDataMessage.TradeDate, oChartDataMessage.MarketID, oChartDataMessage.DataFormat, menRequestedDataType)
      End If
    End While
    ' Reached only once moReader.Read succeeds, so the properties now describe the item just read.
    Return True

  End Function

#End Region

#Region "Properties"

  ''' <summary>
  ''' Each reader is built from its own message's MarketID and TradeDate, so these can change when
  ''' Read moves on to a later message.
  ''' </summary>
  Public ReadOnly Property MarketID() As String
    Get
      If moReader IsNot Nothing Then
        Return moReader.MarketID
      Else
        Return ""
      End If
    End Get
  End Property

  ''' <summary>
  ''' With a reader, this reports the reader's own type rather than the requested value; the
  ''' requested value is the fallback only when no reader exists.
  ''' </summary>
  Public ReadOnly Property DataType() As ChartDataType
    Get
      If moReader IsNot Nothing Then
        Return moReader.DataType
      Else
        Return menRequestedDataType
      End If
    End Get
  End Property

  Public ReadOnly Property TradeDate() As Date
    Get
      If moReader IsNot Nothing Then
        Return moReader.TradeDate
      Else
        ' Nothing for a Date is its default value, midnight on 1 January of year 1, not a null.
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Checks only the current message's reader, not whether later messages in the batch are still to
  ''' be read.
  ''' </summary>
  Public ReadOnly Property Eof() As Boolean
    Get
      Return moReader Is Nothing OrElse moReader.Eof
    End Get
  End Property

  Public ReadOnly Property Change() As ChartDataChange
    Get
      If moReader IsNot Nothing Then
        Return moReader.Change
      Else
        Return 0
      End If
    End Get
  End Property

  Public ReadOnly Property Mode() As MarketMode
    Get
      If moReader IsNot Nothing Then
        Return moReader.Mode
      Else
        Return 0
      End If
    End Get
  End Property

  Public ReadOnly Property DueToSpread() As Boolean
    Get
      Return (moReader IsNot Nothing AndAlso moReader.DueToSpread)
    End Get
  End Property

  Public ReadOnly Property AtBidOrOffer() As BuySell
    Get
      If moReader IsNot Nothing Then
        Return moReader.AtBidOrOffer
      Else
        Return 0
      End If
    End Get
  End Property

  ''' <summary>
  ''' The aggressor is the opposite side of AtBidOrOffer: Buy maps to Sell and Sell maps to Buy. Any
  ''' other value, or no reader, gives 0.
  ''' </summary>
  Public ReadOnly Property Aggressor() As BuySell
    Get
      If moReader IsNot Nothing Then
        Select Case moReader.AtBidOrOffer
          Case T4.BuySell.Buy : Return T4.BuySell.Sell
          Case T4.BuySell.Sell : Return T4.BuySell.Buy
        End Select
      End If
      Return 0
    End Get
  End Property

  Public ReadOnly Property Numerator() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.Numerator
      Else
        ' Nothing for an Integer is 0, so callers cannot tell a missing reader from a zero
        ' numerator.
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property Denominator() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.Denominator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property PriceCode() As String
    Get
      If moReader IsNot Nothing Then
        Return moReader.PriceCode
      Else
        Return ""
      End If
    End Get
  End Property

  Public ReadOnly Property TickValue() As Double
    Get
      If moReader IsNot Nothing Then
        Return moReader.TickValue
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property Time() As Date
    Get
      If moReader IsNot Nothing Then
        Return moReader.Time
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TradeTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.TradeTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TradePrice() As Double
    Get
      If moReader IsNot Nothing Then
        ' The raw tick count is converted with the reader's PriceCode and Denominator, and
        ' PriceConversion decides the actual formula.
        Return PriceConversion.ConvertTicks(moReader.TradeTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TradeValue() As Double
    Get
      If moReader IsNot Nothing Then
        ' Ticks times TickValue divided by Numerator, computed as a Double. For example, 12 ticks
        ' with TickValue 12.5 give 150.0 when Numerator is 1 and 75.0 when it is 2. A zero
        ' Numerator yields Infinity or NaN instead of an exception.
        Return (moReader.TradeTicks * moReader.TickValue / moReader.Numerator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarStartTime() As Date
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarStartTime
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarCloseTime() As Date
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarCloseTime
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarVolume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarVolume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarBidVolume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarBidVolume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarOfferVolume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarOfferVolume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarTradeCount() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarTradeCount
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarTradesAtBid() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarTradesAtBid
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BarTradesAtOffer() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarTradesAtOffer
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TradeVolume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.TradeVolume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TotalTradedVolume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.TotalTradedVolume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property OpenTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        ' OpenTicks reads the reader's BarOpenTicks field; the High, Low and Close groups follow
        ' the same pattern, each in Ticks, Price and Value forms.
        Return moReader.BarOpenTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property OpenPrice() As Double
    Get
      If moReader IsNot Nothing Then
        Return PriceConversion.ConvertTicks(moReader.BarOpenTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property OpenValue() As Double
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarOpenTicks * moReader.TickValue / moReader.Numerator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property HighTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarHighTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property HighPrice() As Double
    Get
      If moReader IsNot Nothing Then
        Return PriceConversion.ConvertTicks(moReader.BarHighTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property HighValue() As Double
    Get
      If moReader IsNot Nothing Then
        ' Uses the same ticks, TickValue and Numerator scaling as TradeValue, so it shares the
        ' same zero-Numerator behaviour.
        Return moReader.BarHighTicks * moReader.TickValue / moReader.Numerator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property LowTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarLowTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property LowPrice() As Double
    Get
      If moReader IsNot Nothing Then
        Return PriceConversion.ConvertTicks(moReader.BarLowTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property LowValue() As Double
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarLowTicks * moReader.TickValue / moReader.Numerator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property CloseTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarCloseTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property ClosePrice() As Double
    Get
      If moReader IsNot Nothing Then
        Return PriceConversion.ConvertTicks(moReader.BarCloseTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property CloseValue() As Double
    Get
      If moReader IsNot Nothing Then
        Return moReader.BarCloseTicks * moReader.TickValue / moReader.Numerator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property SettlementTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        ' Settlement and held-settlement figures come in the same Ticks, Price and Value trio as
        ' the bar fields.
        Return moReader.SettlementTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property SettlementPrice() As Double
    Get
      If moReader IsNot Nothing Then
        Return PriceConversion.ConvertTicks(moReader.SettlementTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property SettlementValue() As Double
    Get
      If moReader IsNot Nothing Then
        Return moReader.SettlementTicks * moReader.TickValue / moReader.Numerator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property SettlementHeldTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.SettlementHeldTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property SettlementHeldPrice() As Double
    Get
      If moReader IsNot Nothing Then
        Return PriceConversion.ConvertTicks(moReader.SettlementHeldTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property SettlementHeldValue() As Double
    Get
      If moReader IsNot Nothing Then
        Return moReader.SettlementHeldTicks * moReader.TickValue / moReader.Numerator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property ClearedVolume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.ClearedVolume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property OpenInterest() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.OpenInterest
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property VWAP() As Integer
    Get
      If moReader IsNot Nothing Then
        ' VWAP is passed through as the reader's Integer with no ConvertTicks step, unlike the
        ' Price properties.
        Return moReader.VWAP
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property BuySell() As BuySell
    Get
      If moReader IsNot Nothing Then
        ' Nothing for the BuySell enum is its zero value, the same default that AtBidOrOffer and
        ' Aggressor return.
        Return moReader.BuySell
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property Volume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.Volume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOStartTime() As Date
    Get
      If moReader IsNot Nothing Then
        Return moReader.TPOStartTime
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOTicks() As Integer
    Get
      If moReader IsNot Nothing Then
        ' TPO ticks follow the same conversion rules as the bar ticks, so TPOPrice and TPOValue
        ' mirror OpenPrice and OpenValue.
        Return moReader.TPOTicks
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOPrice() As Double
    Get
      If moReader IsNot Nothing Then
        Return PriceConversion.ConvertTicks(moReader.TPOTicks, moReader.PriceCode, moReader.Denominator)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOValue() As Double
    Get
      If moReader IsNot Nothing Then
        Return moReader.TPOTicks * moReader.TickValue / moReader.Numerator
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOVolume() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.TPOVolume
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOVolumeAtBid() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.TPOVolumeAtBid
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOVolumeAtOffer() As Integer
    Get
      If moReader IsNot Nothing Then
        Return moReader.TPOVolumeAtOffer
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TPOIsOpening() As Boolean
    Get
      ' Both TPO flags report False when there is no reader, as DueToSpread does.
      Return (moReader IsNot Nothing AndAlso moReader.TPOIsOpening)
    End Get
  End Property

  Public ReadOnly Property TPOIsClosing() As Boolean
    Get
      Return (moReader IsNot Nothing AndAlso moReader.TPOIsClosing)
    End Get
  End Property

#End Region

#Region "Member Variables"

  ''' <summary>
  ''' The batch being walked; it is assigned only in the constructor.
  ''' </summary>
  Private moChartDataMessages As List(Of T4.Messages.MsgChartDataBatch.MarketData)
  ''' <summary>
  ''' Passed to every reader that is created, so all messages in the batch are read as the same
  ''' requested type.
  ''' </summary>
  Private menRequestedDataType As ChartDataType
  ''' <summary>
  ''' Index into moChartDataMessages of the message moReader was built from; it only ever increases.
  ''' </summary>
  Private miCurrentMessageIndex As Integer = 0
  ''' <summary>
  ''' Stays Nothing when the batch was Nothing or empty, which is the case every property's fallback
  ''' branch handles.
  ''' </summary>
  Private moReader As ChartDataReader = Nothing

#End Region

End Class
