/*
 * xUnit tests that configure T4TraceListener through its comma-separated settings string and check
 * what reaches disk or a TCP peer. Each test works in its own temporary directory. The three tests
 * cover category routing to the trace and error files, pruning of old logs with rollover at
 * MaxFileSize, and streaming of errors and warnings to a host.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using T4.TraceListener;
using Xunit;

public class T4TraceListenerTests
{
    /// <summary>
    /// A fresh directory per test keeps files from other runs out of the name patterns.
    /// </summary>
    private static string TempDir()
    {
        string sDir = Path.Combine(Path.GetTempPath(), "t4trace_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(sDir);
        return sDir;
    }

    private static string[] Lines(string sDir, string sPattern)
    {
        // Ordering by name also orders a run's files by their start time, because the names end in
        // date and time.
        return Directory.GetFiles(sDir, sPattern).OrderBy(f => f).SelectMany(File.ReadAllLines).ToArray();
    }

    [Fact]
    public void RoutesCategoriesToTraceAndErrorFilesAndCloseFlushes()
    {
        string sDir = TempDir();
        // The Path setting is a directory plus a file prefix, so the files are named
        // App_A_<pid>_....
        var oListener = new T4TraceListener("Instance=A,Path=" + sDir + "\\App");

        oListener.WriteLine("one", "API");
        oListener.WriteLine("two", "error");
        oListener.WriteLine("three", "Warning");
        oListener.WriteLine("four", "Timing");
        oListener.Close();

        string[] aTrace = Lines(sDir, "App_A_*.T4TraceLog");
        string[] aError = Lines(sDir, "App_A_*.T4TraceErrorLog");
        Assert.StartsWith("Process: ", aTrace[0]);
        // Column 1 is the sequence number, which starts at 1000, and column 4 is the message.
        // Lines without a tab are header lines.
        Assert.Equal(new[] { "1000\tone", "1001\ttwo", "1002\tthree", "1003\tfour" },
            aTrace.Where(l => l.Contains("\t")).Select(l => string.Join("\t", l.Split('\t')[1], l.Split('\t')[4])));
        // Only the error and warning categories reach the error log, and they match whatever their
        // case.
        Assert.Equal(new[] { "two", "three" }, aError.Where(l => l.Contains("\t")).Select(l => l.Split('\t')[4]));
        Directory.Delete(sDir, true);
    }

    [Fact]
    public void PrunesOldLogsAndRollsOverWithHeaderAgain()
    {
        string sDir = TempDir();
        string sOld = Path.Combine(sDir, "App_old.T4TraceLog");
        string sOther = Path.Combine(sDir, "App_old.txt");
        File.WriteAllText(sOld, "old");
        File.WriteAllText(sOther, "old");
        // The old files are backdated ten days. Only the log matches *.T4Trace*Log*, so only the
        // log should be pruned.
        File.SetLastWriteTime(sOld, DateTime.Now.AddDays(-10));
        File.SetLastWriteTime(sOther, DateTime.Now.AddDays(-10));

        var oListener = new T4TraceListener("Instance=B,Path=" + sDir + "\\App,MaxFileSize=100");
        // The test waits up to five seconds for pruning to remove the old log.
        for (int i = 0; i < 50 && File.Exists(sOld); i++)
            Thread.Sleep(100);
        Assert.False(File.Exists(sOld));
        Assert.True(File.Exists(sOther));

        // The header alone passes 100 bytes, so each batch ends its file.
        oListener.WriteLine("first", "API");
        Thread.Sleep(300);
        oListener.WriteLine("second", "API");
        oListener.Close();

        string[] aTrace = Lines(sDir, "App_B_*.T4TraceLog");
        // Two header lines mean the header was written again after the rollover.
        Assert.Equal(2, aTrace.Count(l => l.StartsWith("Process: ")));
        Assert.Equal(2, aTrace.Count(l => l.Contains("\t")));
        Directory.Delete(sDir, true);
    }

    [Fact]
    public void StreamsOnlyErrorsAndWarningsToTheConfiguredHost()
    {
        string sDir = TempDir();
        // Port 0 lets the system pick a free port.
        var oServer = new TcpListener(IPAddress.Loopback, 0);
        oServer.Start();
        int iPort = ((IPEndPoint)oServer.LocalEndpoint).Port;

        // Saving=false turns off file output, which the final assertion checks.
        var oListener = new T4TraceListener("Instance=C,Path=" + sDir + "\\App,Saving=false,Streaming=true,HostAddress=127.0.0.1:" + iPort);
        // This blocks until the listener's connection arrives.
        TcpClient oPeer = oServer.AcceptTcpClient();
        // TraceConnection drops messages while it is not connected, so the test waits before
        // writing.
        Thread.Sleep(300);
        oListener.WriteLine("fine", "API");
        oListener.WriteLine("broken", "ERROR");
        oListener.Close();

        // Frames: Int16 type, Int16 version, Int32 length, then MsgTraceMessage's fields.
        var oReader = new BinaryReader(oPeer.GetStream());
        Assert.Equal(71, oReader.ReadInt16());
        oReader.ReadInt16();
        oReader.ReadInt32();
        // The second string is the machine name that TraceConnection stamps on each message.
        Assert.Equal(new[] { "", Environment.MachineName }, new[] { oReader.ReadString(), oReader.ReadString() });
        oReader.ReadString();
        oReader.ReadInt64();
        oReader.ReadString();
        Assert.Equal(new[] { "broken", "ERROR" }, new[] { oReader.ReadString(), oReader.ReadString() });
        // Only the ERROR message was framed. After Close the stream ends, so reading another frame
        // throws.
        Assert.Throws<EndOfStreamException>(() => oReader.ReadInt16());

        oPeer.Close();
        oServer.Stop();
        Assert.Empty(Directory.GetFiles(sDir));
        Directory.Delete(sDir, true);
    }
}
