' Reads binary chart data. Each constructor passes its source to ChartDataReader unchanged: a
' stream, a byte array, a zip entry, or a zip file plus entry. ReadToEnd then returns all
' remaining bytes in one call. The class adds no state of its own and works through the inherited
' BinReader and mbEof.
Option Compare Binary
Option Explicit On
Option Strict On

Imports C1.C1Zip

Namespace T4
  Public Class ChartDataReaderBin
    Inherits ChartDataReader
    ''' <summary>
    ''' Overloads without a cutoff pass DateTime.MaxValue, the latest representable time, as the
    ''' most recent allowed time.
    ''' </summary>
    Protected Friend Sub New(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
      MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, DateTime.MaxValue)
    End Sub
    Protected Friend Sub New(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As DateTime)
      MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub
    Protected Friend Sub New(ByVal psData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
      MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, DateTime.MaxValue)
    End Sub
    Protected Friend Sub New(ByVal psData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As DateTime)
      MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub
    ''' <summary>
    ''' Zip sources take no format argument, so only the trade date, market and data type are passed
    ''' on.
    ''' </summary>
    Protected Friend Sub New(ByVal poZipEntry As C1.C1Zip.C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
      MyBase.New(poZipEntry, pdTradeDate, psMarketID, penDataType)
    End Sub
    Protected Friend Sub New(ByVal poZip As C1.C1Zip.C1ZipFile, ByVal poZipEntry As C1.C1Zip.C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
      MyBase.New(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)
    End Sub
    Public Function ReadToEnd() As Byte()
      ' The end flag is set before reading, so it stays set even if ReadBytes throws.
      mbEof = True
      ' The count is the bytes left after the current position. For example, Length 1000 at
      ' Position 240 reads 760. This needs a stream that supports Length and Position, and CInt
      ' throws OverflowException if more than Integer.MaxValue bytes remain.
      Return BinReader.ReadBytes(CInt(BinReader.BaseStream.Length - BinReader.BaseStream.Position))
    End Function

  End Class
End Namespace
