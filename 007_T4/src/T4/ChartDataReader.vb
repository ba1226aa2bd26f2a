' Reads chart market data from a stream, byte array, string or ZIP entry, one record at a time,
' and exposes the latest record through read-only properties. The shared GetChartDataReader
' factories choose a binary or text subclass from the format argument or the entry's file
' extension. Callers loop on Read, check Change to see which kind of record arrived, then read the
' matching properties, which come from the state object of the market that record belongs to.
' ConvertToWriters and GetConvertedReader run that same loop to the end and pass each record to
' writers, re-encoding data into another format or data type.
Imports System.IO
Imports C1.C1Zip

Namespace T4
Partial Public MustInherit Class ChartDataReader
    Implements IDisposable

    'The abstract base class defines the read interface and common implementation

    Protected ReadOnly TextReader As TextReader
    ''' <summary>
    ''' Binary counterpart of TextReader; Dispose closes whichever of the two is set.
    ''' </summary>
    Protected ReadOnly BinReader As BinaryReader

    Private mlStreamLength As Long
    ''' <summary>
    ''' ZIP archive kept open for the life of the reader; Dispose closes it.
    ''' </summary>
    Private moZip As C1ZipFile
    ''' <summary>
    ''' Per-market state keyed by market ID, filled lazily by GetMarketState, so a file holding
    ''' several markets keeps separate running values for each.
    ''' </summary>
    Private moMarketState As Dictionary(Of String, ChartDataState)
    Public ReadOnly FormatType As ChartDataFormat
    Public ReadOnly DataType As ChartDataType
    ''' <summary>
    ''' End-of-data flag exposed through Eof.
    ''' </summary>
    Protected mbEof As Boolean
    Private miBinVersion As Int32

    ''' <summary>
    ''' Kind of record produced by the most recent Read; it selects which properties are meaningful
    ''' and drives the Select Case in both conversion methods.
    ''' </summary>
    Private menChange As ChartDataChange

    Private mdtTradeDate As Date
    ''' <summary>
    ''' Current market's state. It is the cached entry from moMarketState for the market of the
    ''' latest record, and nearly every data property reads from it.
    ''' </summary>
    Private moMktState As ChartDataState
    ''' <summary>
    ''' No pre-open indicators prior to this date.
    ''' </summary>
    Public ReadOnly mcdNoPreOpenIndicators As Date
    ''' <summary>
    ''' Will not populate data with a time subsequent to this time.
    ''' (Note that historic data or static data (eg Tick Settlement) can 
    ''' be for any time on the trade date.
    ''' </summary>
    Private ReadOnly mlMostRecentAllowedTime As Long
    ''' <summary>
    ''' When False, GetMarketState may reuse the state stored under the empty market ID for a newly
    ''' seen market; when True a fresh state is always created.
    ''' </summary>
    Private mbConsolidated As Boolean
    Private moMarketKey As Dictionary(Of Integer, String)

#Region "Interface"
    Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType) As ChartDataReader
        ' Uses Date.MaxValue as the latest allowed time.
        Return GetChartDataReader(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Function

    Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType) As ChartDataReader
        Return GetChartDataReader(poStream, pdTradeDate, penFormatType, penDataType, Date.MaxValue)
    End Function

    Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
        ' Only T4Bin gets the binary reader; every other format value goes to the text reader.
        If penFormatType = ChartDataFormat.T4Bin Then
            Return New ChartDataReaderBin(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        Else
            Return New ChartDataReaderText(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        End If
    End Function

    Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
        If penFormatType = ChartDataFormat.T4Bin Then
            ' String.Empty is passed as the market ID when the caller gives none.
            Return New ChartDataReaderBin(poStream, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
        Else
            Return New ChartDataReaderText(poStream, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
        End If
    End Function

    Public Shared Function GetChartDataReader(ByVal psData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType) As ChartDataReader
        ' Forwards to the byte-array overload below, with Date.MaxValue as the latest allowed
        ' time.
        Return GetChartDataReader(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Function

    Public Shared Function GetChartDataReader(ByVal psData() As Byte, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType) As ChartDataReader
        Return GetChartDataReader(psData, pdTradeDate, penFormatType, penDataType, Date.MaxValue)
    End Function

    Public Shared Function GetChartDataReader(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
        ' A byte array can only be read as T4Bin; any other format throws.
        If penFormatType = ChartDataFormat.T4Bin Then
            Return New ChartDataReaderBin(parrData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        Else
            'no text chart reader from byte array - we don't need it
            Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a text reader for binary data.")
        End If
    End Function

    Public Shared Function GetChartDataReader(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
        If penFormatType = ChartDataFormat.T4Bin Then
            Return New ChartDataReaderBin(parrData, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
        Else
            'no text chart reader from byte array - we don't need it
            Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a text reader for binary data.")
        End If
    End Function

    Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType) As ChartDataReader
        ' Forwards to the string overload below, with Date.MaxValue as the latest allowed time.
        Return GetChartDataReader(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Function

    Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType) As ChartDataReader
        Return GetChartDataReader(psData, pdTradeDate, penFormatType, penDataType, Date.MaxValue)
    End Function

    Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
        ' A string can only be read as text; asking for T4Bin throws.
        If penFormatType = ChartDataFormat.T4Bin Then
            'no binary chart reader from string - binary data needs to be encoded to byte array for transfer
            Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a binary reader for text data.")
        Else
            Return New ChartDataReaderText(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        End If
    End Function

    Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
        If penFormatType = ChartDataFormat.T4Bin Then
            'no binary chart reader from string - binary data needs to be encoded to byte array for transfer
            Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a binary reader for text data.")
        Else
            Return New ChartDataReaderText(psData, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
        End If
    End Function

    ''' <summary>
    ''' Used by mosaic to read controller data (text format)
    ''' </summary>
    Public Shared Function GetChartDataReader(ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String,
            ByVal penDataType As ChartDataType) As ChartDataReader
        ' The format comes from the entry's file extension, not from an argument. The extension is
        ' upper-cased and compared with "." plus the upper-cased enum name, so "day.t4bin" gives
        ' ".T4BIN" and matches T4Bin. Any other extension throws.
        Select Case System.IO.Path.GetExtension(poZipEntry.FileName).ToUpper
            Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
                Return New ChartDataReaderBin(poZipEntry, pdTradeDate, psMarketID, penDataType)
            Case "." & ChartDataFormat.CSV.ToString.ToUpper
                'CSV reader accepting market ID parameter
                Return New ChartDataReaderText(poZipEntry, pdTradeDate, psMarketID, penDataType)
            Case "." & ChartDataFormat.T4C.ToString.ToUpper
                'T4C reader accepting market ID parameter
                Return New ChartDataReaderText(poZipEntry, pdTradeDate, psMarketID, penDataType)
            Case Else
                Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}]", poZipEntry.FileName))
        End Select
    End Function

    ''' <summary>
    ''' Used by... webtrader? guihdr? (text format)
    ''' </summary>
    Public Shared Function GetChartDataReader(ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, penDataType As ChartDataType) As ChartDataReader
        ' Same extension dispatch as the overload above, but always passes String.Empty as the
        ' market ID.
        Select Case System.IO.Path.GetExtension(poZipEntry.FileName).ToUpper
            Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
                'no binary reader specifying market ID - needs to support multiple markets in one file
                Return New ChartDataReaderBin(poZipEntry, pdTradeDate, String.Empty, penDataType)
            Case "." & ChartDataFormat.CSV.ToString.ToUpper
                Return New ChartDataReaderText(poZipEntry, pdTradeDate, String.Empty, penDataType)
            Case "." & ChartDataFormat.T4C.ToString.ToUpper
                'T4C reader omitting market ID parameter
                Return New ChartDataReaderText(poZipEntry, pdTradeDate, String.Empty, penDataType)
            Case Else
                Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}]", poZipEntry.FileName))
        End Select
    End Function

    ''' <summary>
    ''' Used by mosaic to read archive data
    ''' </summary>
    Public Shared Function GetChartDataReader(ByVal poZip As C1ZipFile, ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, _
             ByVal penDataType As ChartDataType) As ChartDataReader
        ' Passes the open archive along with the entry. The error message shows both the file name
        ' and the upper-cased extension that failed to match.
        Select Case Path.GetExtension(poZipEntry.FileName).ToUpper
            Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
                Return New ChartDataReaderBin(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)
            Case "." & ChartDataFormat.CSV.ToString.ToUpper
                Return New ChartDataReaderText(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)
            Case "." & ChartDataFormat.T4C.ToString.ToUpper
                Return New ChartDataReaderText(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)
            Case Else
                Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}] ({1})", poZipEntry.FileName, Path.GetExtension(poZipEntry.FileName).ToUpper))
        End Select
    End Function

    ''' <summary>
    ''' Used by datasources and ZIP files etc. Needs Market ID if multiple markets per file
    ''' </summary>
    ''' Never called - maybe should be private?
    Public Shared Function GetChartDataReader(ByVal poZip As C1ZipFile, ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, _
            ByVal penDataType As ChartDataType) As ChartDataReader
        ' Dispatches like the overload above, but passes String.Empty as the market ID to each
        ' reader.
        Select Case Path.GetExtension(poZipEntry.FileName).ToUpper
            Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
                'no binary reader specifying market ID - needs to support multiple markets in one file
                Return New ChartDataReaderBin(poZip, poZipEntry, pdTradeDate, String.Empty, penDataType)
            Case "." & ChartDataFormat.CSV.ToString.ToUpper
                'CSV reader omitting market ID parameter
                Return New ChartDataReaderText(poZip, poZipEntry, pdTradeDate, String.Empty, penDataType)
            Case "." & ChartDataFormat.T4C.ToString.ToUpper
                'T4C reader omitting market ID parameter
                Return New ChartDataReaderText(poZip, poZipEntry, pdTradeDate, String.Empty, penDataType)
            Case Else
                Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}] ({1})", poZipEntry.FileName, Path.GetExtension(poZipEntry.FileName).ToUpper))
        End Select
    End Function

#End Region '"Pubic interface"
#Region "Constructors"
    ''' <summary>
    ''' All three short constructors forward to the overload that takes a latest allowed time,
    ''' passing Date.MaxValue.
    ''' </summary>
    Protected Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType)
        Me.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Sub
    Protected Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType)
        Me.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Sub
    Protected Sub New(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType)
        Me.New(parrData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
    End Sub
    ''' <summary>
    ''' Each close sits in its own Try and swallows its exception, so a failure closing one reader
    ''' does not stop the others or the ZIP file from being closed.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Try
            If TextReader IsNot Nothing Then TextReader.Close()
        Catch
        End Try
        Try
            If BinReader IsNot Nothing Then BinReader.Close()
        Catch
        End Try
        Try
            If moZip IsNot Nothing Then moZip.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region 'Constructors

#Region "Properties / Data"

    Public ReadOnly Property IsConsolidated As Boolean
        Get
            Return mbConsolidated
        End Get
    End Property
    ''' <summary>
    ''' True once the underlying reader has no more data.
    ''' </summary>
    Public ReadOnly Property Eof() As Boolean
        Get
            Return mbEof
        End Get
    End Property

    ''' <summary>
    ''' MarketID and the data properties below return values from moMktState, so they describe
    ''' whichever market the last record switched to. A value that a record did not touch keeps
    ''' whatever that market's state last held.
    ''' </summary>
    Public ReadOnly Property MarketID() As String
        Get
            Return moMktState.MarketID
        End Get
    End Property

    Public ReadOnly Property Numerator() As Integer
        Get
            Return moMktState.Numerator
        End Get
    End Property

    Public ReadOnly Property Denominator() As Integer
        Get
            Return moMktState.Denominator
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String
        Get
            Return moMktState.PriceCode
        End Get
    End Property

    Public ReadOnly Property TickValue() As Double
        Get
            Return moMktState.TickValue
        End Get
    End Property

    ''' <summary>
    ''' New Date throws when the stored tick count is outside the valid Date range. The catch traces
    ''' the reader's context and the raw tick value, then rethrows the same exception.
    ''' </summary>
    Public ReadOnly Property Time() As Date
        Get
            Try
                Return New Date(moMktState.LastTimeTicks)
            Catch ex As Exception
                Trace.WriteLine(String.Format("ChartDataReader::Time MarketID: [{0}], TradeDate: {1}, FormatType: {2}, DataType: {3}, mlLastTimeTicks: {4}, Error: {5}",
                    MarketID, TradeDate, FormatType.ToString, DataType.ToString, moMktState.LastTimeTicks, ex.ToString), "Error")
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property TradeTicks() As Integer
        Get
            ' Prices are held as integer tick counts, interpreted with Numerator, Denominator,
            ' PriceCode and TickValue.
            Return moMktState.LastTicks
        End Get
    End Property

    Public ReadOnly Property TradeVolume() As Integer
        Get
            Return moMktState.TradeVolume
        End Get
    End Property

    Public ReadOnly Property TotalTradedVolume() As Integer
        Get
            Return moMktState.LastTTV
        End Get
    End Property

    Public ReadOnly Property Change() As ChartDataChange
        Get
            Return menChange
        End Get
    End Property

    Public ReadOnly Property Mode() As MarketMode
        Get
            Return moMktState.Mode
        End Get
    End Property

    Public ReadOnly Property BidTicks() As Integer
        Get
            Return moMktState.BidTicks
        End Get
    End Property

    Public ReadOnly Property BidRealVolume() As Integer
        Get
            Return moMktState.BidRealVolume
        End Get
    End Property

    Public ReadOnly Property BidImpliedVolume() As Integer
        Get
            Return moMktState.BidImpliedVolume
        End Get
    End Property

    Public ReadOnly Property OfferTicks() As Integer
        Get
            Return moMktState.OfferTicks
        End Get
    End Property

    Public ReadOnly Property OfferRealVolume() As Integer
        Get
            Return moMktState.OfferRealVolume
        End Get
    End Property

    Public ReadOnly Property OfferImpliedVolume() As Integer
        Get
            Return moMktState.OfferImpliedVolume
        End Get
    End Property

    Public ReadOnly Property AtBidOrOffer() As BuySell
        Get
            Return moMktState.AtBidOrOffer
        End Get
    End Property

    Public ReadOnly Property DueToSpread() As Boolean
        Get
            Return moMktState.DueToSpread
        End Get
    End Property


    Public ReadOnly Property SettlementTicks() As Integer
        Get
            Return moMktState.SettlementTicks
        End Get
    End Property

    Public ReadOnly Property SettlementHeldTicks() As Integer
        Get
            Return moMktState.SettlementHeldTicks
        End Get
    End Property


    Public ReadOnly Property ClearedVolume() As Integer
        Get
            Return moMktState.ClearedVolume
        End Get
    End Property

    Public ReadOnly Property OpenInterest() As Integer
        Get
            Return moMktState.OpenInterest
        End Get
    End Property

    Public ReadOnly Property VWAP() As Integer
        Get
            Return moMktState.VWAP
        End Get
    End Property

    ''' <summary>
    ''' BarStartTime, BarCloseTime and TPOStartTime build a Date from the tick count stored in the
    ''' market state.
    ''' </summary>
    Public ReadOnly Property BarStartTime() As Date
        Get
            Return New Date(moMktState.BarStartTime)
        End Get
    End Property

    Public ReadOnly Property BarCloseTime() As Date
        Get
            Return New Date(moMktState.BarCloseTime)
        End Get
    End Property

    Public ReadOnly Property BarOpenTicks() As Integer
        Get
            Return moMktState.BarOpenTicks
        End Get
    End Property

    Public ReadOnly Property BarHighTicks() As Integer
        Get
            Return moMktState.BarHighTicks
        End Get
    End Property

    Public ReadOnly Property BarLowTicks() As Integer
        Get
            Return moMktState.BarLowTicks
        End Get
    End Property

    Public ReadOnly Property BarCloseTicks() As Integer
        Get
            Return moMktState.BarCloseTicks
        End Get
    End Property

    Public ReadOnly Property BarVolume() As Integer
        Get
            Return moMktState.BarVolume
        End Get
    End Property

    Public ReadOnly Property BarBidVolume() As Integer
        Get
            Return moMktState.BarBidVolume
        End Get
    End Property

    Public ReadOnly Property BarOfferVolume() As Integer
        Get
            Return moMktState.BarOfferVolume
        End Get
    End Property

    Public ReadOnly Property BarTradeCount() As Integer
        Get
            Return moMktState.BarTrades
        End Get
    End Property

    Public ReadOnly Property BarTradesAtBid() As Integer
        Get
            Return moMktState.BarTradesAtBid
        End Get
    End Property

    Public ReadOnly Property BarTradesAtOffer() As Integer
        Get
            Return moMktState.BarTradesAtOffer
        End Get
    End Property

    Public ReadOnly Property TradeDate() As Date
        Get
            Return mdtTradeDate
        End Get
    End Property

    Public ReadOnly Property TPOStartTime() As Date
        Get
            Return New Date(moMktState.TPOStartTime)
        End Get
    End Property

    Public ReadOnly Property TPOTicks() As Integer
        Get
            Return moMktState.TPOPriceTicks
        End Get
    End Property

    Public ReadOnly Property TPOVolume() As Integer
        Get
            Return moMktState.TPOVolume
        End Get
    End Property

    Public ReadOnly Property TPOVolumeAtBid() As Integer
        Get
            Return moMktState.TPOVolumeAtBid
        End Get
    End Property

    Public ReadOnly Property TPOVolumeAtOffer() As Integer
        Get
            Return moMktState.TPOVolumeAtOffer
        End Get
    End Property

    Public ReadOnly Property TPOIsOpening() As Boolean
        Get
            Return moMktState.TPOIsOpening
        End Get
    End Property

    Public ReadOnly Property TPOIsClosing() As Boolean
        Get
            Return moMktState.TPOIsClosing
        End Get
    End Property

    ''' <summary>
    ''' The RFQ side, read from the market state's RFQ field, not from any trade.
    ''' </summary>
    Public ReadOnly Property BuySell() As BuySell
        Get
            Return moMktState.RFQBuySell
        End Get
    End Property

    Public ReadOnly Property Volume() As Integer
        Get
            ' RFQ volume; for trade volume use TradeVolume.
            Return moMktState.RFQVolume
        End Get
    End Property

#End Region 'Properties / Data

#Region "Methods"
    ''' <summary>
    ''' Dispatches on the format fixed at construction. A format outside the three cases leaves the
    ''' function at its default return value of False.
    ''' </summary>
    Public Function Read() As Boolean
        'returns true if read succeeded, false at end of file
        Select Case FormatType
            Case ChartDataFormat.T4Bin
                Return ReadT4Bin()
            Case ChartDataFormat.CSV
                Return ReadCSV()
            Case ChartDataFormat.T4C
                Return ReadT4C()
        End Select
    End Function

    ''' <summary>
    ''' Drains this reader to the end and replays every record to every writer in oWriters, in list
    ''' order. It then disposes all the writers, so callers must not use them afterwards. piTTV is
    ''' reset to 0 and returns the sum of TradeVolume over only the trades that were written.
    ''' </summary>
    Public Sub ConvertToWriters(ByVal oWriters As IList(Of ChartDataWriter), ByRef piTTV As Integer)
        Dim iWriter As Integer

        piTTV = 0
        While Read()
            Select Case Change
                Case ChartDataChange.MarketMode
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveMarketMode(MarketID, Time.Ticks, Mode)
                    Next

                ' Quote records are read but not passed to any writer.
                Case ChartDataChange.Quote

                Case ChartDataChange.Settlement
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveSettlement(MarketID, Time.Ticks, SettlementTicks, Numerator, Denominator, PriceCode, TickValue)
                    Next

                Case ChartDataChange.HeldSettlement
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveHeldSettlement(MarketID, Time.Ticks, SettlementHeldTicks, Numerator, Denominator, PriceCode, TickValue)
                    Next

                Case ChartDataChange.ClearedVolume
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveClearedVolume(MarketID, Time.Ticks, ClearedVolume)
                    Next

                Case ChartDataChange.OpenInterest
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveOpenInterest(MarketID, Time.Ticks, OpenInterest)
                    Next

                Case ChartDataChange.VWAP
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveVWAP(MarketID, Time.Ticks, VWAP)
                    Next

                Case ChartDataChange.RFQ
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveRFQ(MarketID, Time.Ticks, BuySell, Volume)
                    Next

                Case ChartDataChange.Trade
                    ' Trades are written when the trade date is after mcdNoPreOpenIndicators. On
                    ' or before that date they are written only while the market mode is Open or
                    ' PreClosed, so trades in other modes (for example pre-open) are dropped and
                    ' left out of piTTV.
                    If TradeDate > mcdNoPreOpenIndicators OrElse Mode = MarketMode.Open OrElse Mode = MarketMode.PreClosed Then
                        piTTV += TradeVolume
                        For iWriter = 0 To oWriters.Count - 1
                            oWriters(iWriter).SaveTrade(MarketID, Time.Ticks, TradeVolume, TradeTicks, TotalTradedVolume, Numerator, Denominator, PriceCode, TickValue, DueToSpread, AtBidOrOffer)
                        Next
                    End If

                Case ChartDataChange.TPO
                    For iWriter = 0 To oWriters.Count - 1
                        ' TPO records carry their own start time, so TPOStartTime is passed
                        ' instead of Time.
                        oWriters(iWriter).SaveTPO(MarketID, TPOStartTime.Ticks, TPOTicks, TPOVolume, TPOVolumeAtBid, TPOVolumeAtOffer, TPOIsOpening, TPOIsClosing)
                    Next

                Case ChartDataChange.TradeBar
                    For iWriter = 0 To oWriters.Count - 1
                        ' Bars pass their own start and close times instead of the record time
                        ' Time.
                        oWriters(iWriter).SaveTradeBar(MarketID, BarStartTime.Ticks, BarCloseTime.Ticks, BarOpenTicks, BarHighTicks, BarLowTicks, BarCloseTicks,
                            BarVolume, BarBidVolume, BarOfferVolume, BarTradeCount, BarTradesAtBid, BarTradesAtOffer, Numerator, Denominator, PriceCode, TickValue)
                    Next

                Case ChartDataChange.None
                    ' A None change is written as a market definition (price format and tick
                    ' value) with no time.
                    For iWriter = 0 To oWriters.Count - 1
                        oWriters(iWriter).SaveMarketDef(MarketID, Numerator, Denominator, PriceCode, TickValue)
                    Next

            End Select
        End While
        ' Runs only after Read returns False, so writers are disposed once the reader has been
        ' fully consumed.
        For iWriter = 0 To oWriters.Count - 1
            oWriters(iWriter).Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Used by... Datasources?
    ''' </summary>
    ''' Never called - maybe should be private?
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType) As ChartDataReader
        'differentiate between a data type and change change.
        'the data type infers the types of data that can be changed.

        Return GetConvertedReader(penNewDataType, FormatType)       'returns the current file format by default
    End Function
    ''' <summary>
    ''' Used by ... Foxsrv and... ValueChartWeb (indirectly through ChartCache)
    ''' </summary>
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewDataFormat As ChartDataFormat) As ChartDataReader
        Dim iTTV As Integer
        Dim dtLastTradeTime As Date

        ' The identity function Function(s) s leaves market IDs unchanged. The TTV and
        ' last-trade-time outputs are local and thrown away.
        Return GetConvertedReader(penNewDataType, penNewDataFormat, iTTV, dtLastTradeTime, Function(s) s)
    End Function

    ''' <summary>
    ''' Used by foxsrv to map market IDs between services
    ''' </summary>
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewDataFormat As ChartDataFormat,
            ByVal pMapMarkets As Func(Of String, String)) As ChartDataReader
        Dim iTTV As Integer
        Dim dtLastTradeTime As Date

        ' Like the overload above, but with a caller-supplied market ID mapping; the TTV and
        ' last-trade-time outputs are again thrown away.
        Return GetConvertedReader(penNewDataType, penNewDataFormat, iTTV, dtLastTradeTime, pMapMarkets)
    End Function

    'Never called - maybe should be private?
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewDataFormat As ChartDataFormat, ByRef piTTV As Integer, ByRef pdtLastTradeTime As Date) As ChartDataReader
        ' Supplies the identity mapping so market IDs pass through unchanged.
        Return GetConvertedReader(penNewDataType, penNewDataFormat, piTTV, pdtLastTradeTime, Function(s) s)
    End Function

    ''' <summary>
    ''' Used by although not any more ValueChartWeb
    ''' </summary>
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date) As ChartDataReader
        ' Keeps the reader's current format and applies only the session filter.
        Return GetConvertedReader(penNewDataType, FormatType, pdtSessionStartTime, pdtSessionEndTime)
    End Function

    ''' <summary>
    ''' Used by... ValueChartWeb ... via Datasource
    ''' </summary>
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewFormatType As ChartDataFormat, ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date) As ChartDataReader
        ' True turns on the extra record kinds (held settlement, cleared volume, open interest,
        ' VWAP, RFQ).
        Return GetConvertedReader(penNewDataType, penNewFormatType, pdtSessionStartTime, pdtSessionEndTime, True)
    End Function

    ''' <summary>
    ''' Used by ... Datasources
    ''' </summary>
    ''' <param name="penNewDataType"></param>
    ''' <param name="penNewFormatType"></param>
    ''' <param name="pdtSessionStartTime"></param>
    ''' <param name="pdtSessionEndTime"></param>
    ''' <param name="pbSupportsClearedVolume">Pass False when converting reader for static service for their free historic data service, True for all other cases</param>
    ''' <returns></returns>
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewFormatType As ChartDataFormat, ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date, ByVal pbSupportsClearedVolume As Boolean) As ChartDataReader
        'build new reader from current reader
        'read current reader inline and create a new reader on the selected fields.

        If menChange = ChartDataChange.None Then
            ' The writer below needs TradeDate and MarketID. If nothing has been read yet (Change
            ' is still None), records are read until one reports a TradeDate change, or until the
            ' data ends. Records consumed by this loop are not passed to the writer.
            Do
                If Not Read() Then Exit Do
            Loop While menChange <> ChartDataChange.TradeDate
        End If

        Dim arData() As Byte
        ' The writer fills this in-memory stream, and its bytes become the data of the returned
        ' reader.
        Dim oStream As New MemoryStream     'new stream to write to
        Dim oWriter As ChartDataWriter      'new format (if required)
        If penNewFormatType = ChartDataFormat.T4Bin Then
            ' T4Bin gets the binary writer and every other format gets the text writer, matching
            ' the factory's choice when the bytes are read back.
            oWriter = New ChartDataWriterBin(oStream, TradeDate, MarketID, penNewFormatType, penNewDataType, mbConsolidated)
        Else
            oWriter = New ChartDataWriterText(oStream, TradeDate, MarketID, penNewFormatType, penNewDataType, mbConsolidated)
        End If

        ' Continues from wherever the reader currently is and runs to the end. After this the
        ' original reader is exhausted, and the returned reader is the one to use.
        While Read()
            'if new data type is different or does not exist in current data type - use current data type
            'NB - could verify new type exists in current...
            Select Case Change   'translates within market type 
                Case ChartDataChange.MarketMode
                    oWriter.SaveMarketMode(MarketID, Time.Ticks, Mode)

                Case ChartDataChange.Quote

                Case ChartDataChange.Settlement
                    oWriter.SaveSettlement(MarketID, Time.Ticks, SettlementTicks, Numerator, Denominator, PriceCode, TickValue)

                Case ChartDataChange.HeldSettlement
                    ' HeldSettlement, ClearedVolume, OpenInterest, VWAP and RFQ records are copied
                    ' only when pbSupportsClearedVolume is True. With False, only mode,
                    ' settlement, trade, TPO, bar and definition records are copied.
                    If pbSupportsClearedVolume Then
                        oWriter.SaveHeldSettlement(MarketID, Time.Ticks, SettlementHeldTicks, Numerator, Denominator, PriceCode, TickValue)
                    End If

                Case ChartDataChange.ClearedVolume
                    If pbSupportsClearedVolume Then
                        oWriter.SaveClearedVolume(MarketID, Time.Ticks, ClearedVolume)
                    End If

                Case ChartDataChange.OpenInterest
                    If pbSupportsClearedVolume Then
                        oWriter.SaveOpenInterest(MarketID, Time.Ticks, OpenInterest)
                    End If

                Case ChartDataChange.VWAP
                    If pbSupportsClearedVolume Then
                        oWriter.SaveVWAP(MarketID, Time.Ticks, VWAP)
                    End If

                Case ChartDataChange.RFQ
                    If pbSupportsClearedVolume Then
                        oWriter.SaveRFQ(MarketID, Time.Ticks, BuySell, Volume)
                    End If

                Case ChartDataChange.Trade
                    ' Trades pass the same pre-open rule as in ConvertToWriters and must also fall
                    ' inside the session window by their record Time.
                    If TradeDate > mcdNoPreOpenIndicators OrElse Mode = MarketMode.Open OrElse Mode = MarketMode.PreClosed Then
                        If IsTimeInSession(pdtSessionStartTime, pdtSessionEndTime, Time) Then
                            oWriter.SaveTrade(MarketID, Time.Ticks, TradeVolume, TradeTicks, TotalTradedVolume, Numerator, Denominator, PriceCode, TickValue, DueToSpread, AtBidOrOffer)
                        End If
                    End If

                Case ChartDataChange.TPO
                    ' TPO records are copied without the session filter.
                    oWriter.SaveTPO(MarketID, TPOStartTime.Ticks, TPOTicks, TPOVolume, TPOVolumeAtBid, TPOVolumeAtOffer, TPOIsOpening, TPOIsClosing)

                Case ChartDataChange.TradeBar
                    ' Bars are filtered by their start time alone, so a bar that starts inside the
                    ' session is kept even if it closes after the session ends.
                    If IsTimeInSession(pdtSessionStartTime, pdtSessionEndTime, BarStartTime) Then
                        oWriter.SaveTradeBar(MarketID, BarStartTime.Ticks, BarCloseTime.Ticks, BarOpenTicks, BarHighTicks, BarLowTicks, BarCloseTicks, BarVolume, BarBidVolume, BarOfferVolume, BarTradeCount, BarTradesAtBid, BarTradesAtOffer, Numerator, Denominator, PriceCode, TickValue)
                    End If

                Case ChartDataChange.None
                    oWriter.SaveMarketDef(MarketID, Numerator, Denominator, PriceCode, TickValue)

            End Select
        End While
        ' The writer must be disposed before ToArray, or data it still holds would be missing from
        ' the array.
        oWriter.Dispose()       'flush remaining data to stream
        arData = oStream.ToArray
        ' The new reader reads a copy of the bytes. It takes the trade date and market ID from
        ' this reader's current state, which is the market of the last record read, and has no
        ' time limit (Date.MaxValue).
        Return GetChartDataReader(New MemoryStream(arData), TradeDate, MarketID, penNewFormatType, penNewDataType, Date.MaxValue)
    End Function

    ''' <summary>
    ''' Changes the current market data state object.
    ''' </summary>
    ''' <param name="psMarketID"></param>
    ''' <remarks>
    ''' Changes to the //current// market data state object.
    ''' </remarks>
    Private Function GetMarketState(ByVal psMarketID As String) As ChartDataState
        ' A lookup happens only when the market changes, so consecutive records for the same
        ' market reuse moMktState without touching the dictionary.
        If moMktState Is Nothing OrElse moMktState.MarketID <> psMarketID Then
            If Not moMarketState.TryGetValue(psMarketID, moMktState) Then
                ' When the market is unknown and a state exists under the empty key, a
                ' non-consolidated reader stores that same object under the new ID. The two keys
                ' then share one state, so updates through either key show in both. Otherwise the
                ' market gets a new empty state.
                If moMarketState.TryGetValue("", moMktState) AndAlso Not mbConsolidated Then 'This was probably not a trading day for this market
                    moMarketState.Add(psMarketID, moMktState)
                Else
                    moMktState = New ChartDataState(psMarketID)
                    moMarketState.Add(psMarketID, moMktState)
                End If
            End If
        End If
        ' Sets moMktState as a side effect, so the data properties switch to this market.
        Return moMktState
    End Function

    ''' <summary>
    ''' Increments Time Ticks value unless last time passed Most Recent Allowed Time (parameter to constructor)
    ''' </summary>
    ''' <returns>True when inside allowed time or False if the latest calculated time is after the most recent allowed time</returns>
    Private Function IncrementTimeTicks(ByVal plTicks As Long) As Boolean
        Dim lTicks As Long
        ' Moves the current market's time forward by the decoded amount. Times are held per market
        ' state, so each market keeps its own running time.
        lTicks = GetIncrementedTime(moMktState.LastTimeTicks, plTicks)
        moMktState.LastTimeTicks = lTicks
        ' With no explicit False branch, the function returns its default False when the new time
        ' is at or past mlMostRecentAllowedTime. The time is stored before the check, so even a
        ' rejected time updates the state.
        If lTicks < mlMostRecentAllowedTime Then Return True
    End Function
    ''' <summary>
    ''' Returns the time if it is an absolute time, else base ticks plus increment
    ''' </summary>
    Private Function GetIncrementedTime(ByVal plBaseTicks As Long, ByVal plTicks As Long) As Long
        ' Values above this threshold are taken as absolute tick counts and replace the base.
        ' Smaller values are deltas added to the base, so base 1000 with increment 50 gives 1050.
        If plTicks > 599266080000000000 Then Return plTicks
        Return plBaseTicks + plTicks
    End Function

#End Region 'Methods
#Region "implementation"    'Implementation

    ''' <summary>
    ''' True if times are the same, or start same day and end appropraitely
    ''' </summary>
    Private Function IsTimeInSession(ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date, ByVal pdtTime As Date) As Boolean
        ' Only hour and minute are compared; the date and seconds of all three times are ignored.
        Dim iStartHour As Integer = pdtSessionStartTime.Hour
        Dim iStartMinutes As Integer = pdtSessionStartTime.Minute
        Dim iEndHour As Integer = pdtSessionEndTime.Hour
        Dim iEndMinutes As Integer = pdtSessionEndTime.Minute
        Dim iTestHour As Integer = pdtTime.Hour
        Dim iTestMinutes As Integer = pdtTime.Minute

        ' A default (Nothing) start time, or a start equal to the end, means no filter and
        ' everything passes.
        If pdtSessionStartTime = Nothing OrElse (iStartHour = iEndHour AndAlso iStartMinutes = iEndMinutes) Then
            Return True 'These sessions are totally meaningless, so allow everything through
        End If
        ' Start before end is a same-day session: the start is included and the end excluded. For
        ' 08:30–15:15, 08:29 fails, 08:30 passes, 15:14 passes and 15:15 fails.
        If iStartHour < iEndHour OrElse (iStartHour = iEndHour AndAlso iStartMinutes <= iEndMinutes) Then
            'Session within same day
            If iTestHour <= iStartHour AndAlso (iTestHour <> iStartHour OrElse iTestMinutes < iStartMinutes) Then Return False
            If iTestHour >= iEndHour AndAlso (iTestHour <> iEndHour OrElse iTestMinutes >= iEndMinutes) Then Return False
            Return True
        End If
        'Session day change
        If iTestHour > iEndHour OrElse (iTestHour = iEndHour AndAlso iTestMinutes >= iEndMinutes) Then
            'Test time after end time
            If iTestHour < iStartHour OrElse (iTestHour = iStartHour AndAlso iTestMinutes < iStartMinutes) Then Return False
        End If
        ' Reached by overnight sessions when the time is before the end, or at or after the start.
        Return True
    End Function

#End Region 'implementation

End Class
End Namespace
