Imports System.IO
Imports System.IO.Compression
Imports System.Xml

Public Class UtilTests

    <Fact>
    Public Sub DateRangeSetOperations()
        ' d(i) is day i of one fixed month.
        Dim d As Func(Of Integer, Date) = Function(i) New Date(2024, 1, i)
        Dim loParts = DateRange.Remove(New DateRange(d(1), d(10)), New DateRange(d(4), d(6)))
        ' Removing days 4–6 from 1–10 leaves 1–3 and 7–10. The bounds are whole inclusive days, so
        ' the pieces stop a day short of the removed range.
        Assert.Equal({New DateRange(d(1), d(3)), New DateRange(d(7), d(10))}, loParts)
        Assert.Empty(DateRange.Remove(New DateRange(d(1), d(10)), New DateRange(d(1), d(20))))
        Assert.True(DateRange.Intersection(New DateRange(d(1), d(10)), New DateRange(d(5), d(20))) = New DateRange(d(5), d(10)))
        ' Contains includes the end day.
        Assert.True(New DateRange(d(1), d(10)).Contains(d(10)))
        ' Ranges that only touch day to day, 1–10 and 11–12, do not intersect.
        Assert.False(New DateRange(d(1), d(10)).Intersects(New DateRange(d(11), d(12))))
    End Sub

    <Fact>
    Public Sub Encodes7BitIntegersBothWays()
        ' 300 = 2×128 + 44. The low 7 bits, 44 (0x2C), are written with the continuation bit 0x80
        ' as 0xAC, and then 2 ends the value.
        Assert.Equal(New Byte() {&HAC, 2}, EncodingUtil.Encode7BitInt(300))
        ' Zero, negatives and both extremes must round-trip. The encoded length is not checked.
        For Each liValue In {0, 127, 128, 300, -1, Integer.MinValue, Integer.MaxValue}
            Assert.Equal(liValue, EncodingUtil.Decode7BitInt(EncodingUtil.Encode7BitInt(liValue)))
        Next
        For Each llValue In {0L, -1L, 638461152000000000L, Long.MinValue, Long.MaxValue}
            Dim loStream As New MemoryStream
            EncodingUtil.Encode7BitLong(llValue, New BinaryWriter(loStream))
            ' The BinaryWriter overload must produce exactly the bytes the array overload returns.
            Assert.Equal(EncodingUtil.Encode7BitLong(llValue), loStream.ToArray())
            Assert.Equal(llValue, EncodingUtil.Decode7BitLong(loStream.ToArray()))
        Next
    End Sub

    <Fact>
    Public Sub XmlHelpers()
        Dim loDoc As New XmlDocument
        loDoc.LoadXml("<a x=""1"" />")
        XMLUtil.SaveAttribute(loDoc.DocumentElement, "y", 2)
        Assert.Equal("1", XMLUtil.GetAttribute(loDoc.DocumentElement, "x", "d"))
        Assert.Equal("2", XMLUtil.GetAttribute(loDoc.DocumentElement, "y", "d"))
        ' A missing attribute returns the given default.
        Assert.Equal("d", XMLUtil.GetAttribute(loDoc.DocumentElement, "z", "d"))
        ' FormatXML indents with two spaces. CRs are stripped, so the platform's line ending does
        ' not matter.
        Assert.Equal("<a>" & vbLf & "  <b />" & vbLf & "</a>", XMLUtil.FormatXML("<a><b/></a>").Replace(vbCr, ""))
        ' Input that cannot be parsed comes back unchanged.
        Assert.Equal("<bad", XMLUtil.FormatXML("<bad"))
        ' NUL and vertical tab (11) are removed. The surrogate pair that forms one character is
        ' kept.
        Assert.Equal("a" & ChrW(&HD83D) & ChrW(&HDE00) & "b", XMLUtil.StripInvalidChars("a" & ChrW(0) & ChrW(&HD83D) & ChrW(&HDE00) & ChrW(11) & "b"))
        ' "&" is escaped too, so text that was already escaped does not turn back into markup on
        ' Unescape.
        Assert.Equal("&lt;x&gt; &amp;lt;", XMLUtil.Escape("<x> &lt;"))
        Assert.Equal("<x> &lt;", XMLUtil.Unescape(XMLUtil.Escape("<x> &lt;")))
        loDoc.LoadXml("<s><e k=""v"">t<!--c--></e><![CDATA[x]]></s>")
        Dim loDest As New XmlDocument
        loDest.LoadXml("<d />")
        XMLUtil.CopyChildNodes(loDoc.DocumentElement, loDest.DocumentElement)
        ' Elements, attributes, text, comments and CDATA are all copied.
        Assert.Equal("<d><e k=""v"">t<!--c--></e><![CDATA[x]]></d>", loDest.OuterXml)
    End Sub

    <Fact>
    Public Sub ZlibRoundTripIsReadableByAnotherZlib()
        Dim lbData = Text.Encoding.ASCII.GetBytes(String.Join(",", Enumerable.Range(0, 500)))
        Dim lbZip = ZipUtil.CompressBytes(lbData, lbData.Length + 64)
        ' 0x78 is the usual first zlib header byte for deflate with a 32 KB window.
        Assert.Equal(&H78, CInt(lbZip(0)))
        Assert.Equal(lbData, ZipUtil.UncompressBytes(lbZip, lbData.Length))
        ' Skipping the 2 header bytes and the 4-byte Adler-32 trailer leaves raw deflate data,
        ' which DeflateStream must read.
        Using loInflate As New DeflateStream(New MemoryStream(lbZip, 2, lbZip.Length - 6), CompressionMode.Decompress), loOut As New MemoryStream
            loInflate.CopyTo(loOut)
            Assert.Equal(lbData, loOut.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TradeDateRollsAtChangeTimeAndSkipsNonTradingDays()
        ' The trade date changes at 17:00. Saturdays and Sundays are marked as not trading, and
        ' one listed day changes at 13:00 instead.
        Dim loTradeDate As New TradeDate(New Date(1, 1, 1, 17, 0, 0), "sat=N;sun=N;2024-12-24=13:00")
        ' A time exactly at the change time still belongs to the same trade date.
        Assert.Equal(New Date(2024, 3, 14), loTradeDate.GetTradeDate(New Date(2024, 3, 14, 17, 0, 0)))
        ' One second later, the time rolls to the next day.
        Assert.Equal(New Date(2024, 3, 15), loTradeDate.GetTradeDate(New Date(2024, 3, 14, 17, 0, 1)))
        ' An evening after the change time, followed by the N-marked Saturday and Sunday, rolls
        ' past both to the next trading day.
        Assert.Equal(New Date(2024, 3, 18), loTradeDate.GetTradeDate(New Date(2024, 3, 15, 18, 0, 0)))
        Assert.Equal(New Date(2024, 12, 24), loTradeDate.GetTradeDate(New Date(2024, 12, 24, 12, 0, 0)))
        ' On the listed day, the earlier change time applies: 12:00 stays on that day, while 13:30
        ' rolls to the next.
        Assert.Equal(New Date(2024, 12, 25), loTradeDate.GetTradeDate(New Date(2024, 12, 24, 13, 30, 0)))
    End Sub

    <Fact>
    Public Sub DeleteOldFilesRemovesOnlyOldFiles()
        Dim lsPath = Path.Combine(Path.GetTempPath(), "t4del" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lsPath)
        Try
            File.WriteAllText(Path.Combine(lsPath, "old.log"), "x")
            File.WriteAllText(Path.Combine(lsPath, "new.log"), "x")
            File.WriteAllText(Path.Combine(lsPath, "old.txt"), "x")
            File.SetLastWriteTime(Path.Combine(lsPath, "old.log"), Now.AddDays(-10))
            File.SetLastWriteTime(Path.Combine(lsPath, "old.txt"), Now.AddDays(-10))
            File.SetLastWriteTime(Path.Combine(lsPath, "new.log"), Now.AddDays(-1))
            ' Only *.log files older than 3 days should go. old.txt does not match the pattern,
            ' and new.log is 1 day old.
            FileUtil.DeleteOldFiles(lsPath, "*.log", 3)
            Dim loWatch = Stopwatch.StartNew()
            ' The test polls for up to 5 s, because the deletion is not assumed to be finished
            ' when DeleteOldFiles returns. The extra 200 ms then lets any other deletion show up
            ' before the check.
            While File.Exists(Path.Combine(lsPath, "old.log")) AndAlso loWatch.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(20)
            End While
            Threading.Thread.Sleep(200)
            Assert.Equal({"new.log", "old.txt"}, Directory.GetFiles(lsPath).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        Finally
            Directory.Delete(lsPath, True)
        End Try
    End Sub

    <Fact>
    Public Sub FingerPrintIsStableWithoutWmi()
        FingerPrint.CalcFingerPrint(False)
        Dim lsPrint = FingerPrint.FingerPrint()
        ' The fingerprint must be eight groups of four uppercase hex digits joined by hyphens.
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){7}$", lsPrint)
        ' A second call must return the same value.
        Assert.Equal(lsPrint, FingerPrint.FingerPrint())
        FingerPrint.IsVirtualMachine()
        Dim loTimer As New PerformanceTimer(True)
        Threading.Thread.Sleep(20)
        ' The timer starts at construction. The wide range allows for sleep and timer granularity
        ' around the 20 ms wait.
        Assert.InRange(loTimer.StopMilliseconds(), 15D, 2000D)
    End Sub

End Class
