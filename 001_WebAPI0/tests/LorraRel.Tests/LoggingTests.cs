using System;
using System.IO;
using System.Text.RegularExpressions;
using LorraRel;
using Xunit;

public class LoggingTests
{
    [Fact]
    public void WritesTimestampedLinesWithThreadAndDirection()
    {
        string dir = Path.Combine(Path.GetTempPath(), "lorrarel-log-" + Guid.NewGuid().ToString("N"));
        var log = new Logging(dir, "t.log", "start", "T4");
        log.LogMessage("->", "order");
        log.LogMessage("", "plain", "Sub");
        log.Shutdown();
        string[] lines = File.ReadAllLines(Path.Combine(dir, "t.log"));
        Assert.Equal("start", lines[0]);
        Assert.Matches(new Regex(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d:\d{3}: T4: Id=\d+ -> order$"), lines[1]);
        Assert.Matches(new Regex(@": T4:Sub: Id=\d+ plain$"), lines[2]);
        Directory.Delete(dir, true);
    }

    [Fact]
    public void TruncatesAFileOver30MBAtOpenOnly()
    {
        string dir = Path.Combine(Path.GetTempPath(), "lorrarel-log-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string file = Path.Combine(dir, "big.log");
        using (var fs = File.Create(file)) fs.SetLength(30 * 1024 * 1024 + 1);
        new Logging(dir, "big.log", "fresh", "").Shutdown();
        Assert.Equal(new[] { "fresh" }, File.ReadAllLines(file));
        new Logging(dir, "big.log", "again", "").Shutdown();
        Assert.Equal(new[] { "fresh", "again" }, File.ReadAllLines(file));
        Directory.Delete(dir, true);
    }
}
