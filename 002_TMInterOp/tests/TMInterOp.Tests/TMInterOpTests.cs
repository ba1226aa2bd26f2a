using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Threading;
using TMInterOp;
using Xunit;

public class TMCryptTests
{
    static unsafe byte[] Encrypt(byte[] plain, string key)
    {
        // The 16 spare bytes give Encrypt room to pad. Encrypt returns the count it wrote, and
        // Take(n) trims the buffer to that count.
        var outBuf = new byte[plain.Length + 16];
        int n;
        fixed (byte* p = plain) fixed (byte* o = outBuf) n = new TMCrypt().Encrypt(p, plain.Length, o, key);
        return outBuf.Take(n).ToArray();
    }

    static unsafe byte[] Decrypt(byte[] cipher, string key)
    {
        fixed (byte* p = cipher) return new TMCrypt().Decrypt(p, cipher.Length, key);
    }

    [Fact]
    public void DesRoundTripAndWrongKey()
    {
        byte[] plain = Encoding.ASCII.GetBytes("order 42 at 1234.50");
        byte[] cipher = Encrypt(plain, "k3y-8chr");
        // The 19-byte text comes back as 24 bytes, three 8-byte blocks.
        Assert.Equal(24, cipher.Length);
        Assert.NotEqual(plain, cipher.Take(plain.Length).ToArray());
        Assert.Equal(plain, Decrypt(cipher, "k3y-8chr"));
        // The test expects a wrong key to yield other bytes rather than throw.
        Assert.NotEqual(plain, Decrypt(cipher, "other-ky"));
    }

    [Fact]
    public void SSLPostReturnsTheReply()
    {
        int port = FreePort();
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        listener.Start();
        string seen = null;
        // Records the SOAPAction header and the body as "action|body", so one assert covers both.
        var server = new Thread(() =>
        {
            var ctx = listener.GetContext();
            using (var r = new StreamReader(ctx.Request.InputStream)) seen = ctx.Request.Headers["SOAPAction"] + "|" + r.ReadToEnd();
            byte[] reply = Encoding.UTF8.GetBytes("<ok>done</ok>");
            ctx.Response.OutputStream.Write(reply, 0, reply.Length);
            ctx.Response.Close();
        });
        server.Start();
        char[] answer = new TMCrypt().SSLPost("<q>1</q>", "http://127.0.0.1:" + port + "/svc", "text/xml", "text/xml", "urn:Quote");
        server.Join(5000);
        listener.Stop();
        Assert.Equal("<ok>done</ok>", new string(answer));
        Assert.Equal("urn:Quote|<q>1</q>", seen);
    }

    [Fact]
    public void SendEmailHandsTheMessageToSmtpAndFailsWithNoServer()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        var data = new StringBuilder();
        // A minimal SMTP peer that greets with 220 and records every command, answering each with
        // 250. After DATA it collects lines until a lone ".", and it stops at QUIT.
        var server = new Thread(() =>
        {
            using (var client = listener.AcceptTcpClient())
            using (var stream = client.GetStream())
            using (var reader = new StreamReader(stream, Encoding.ASCII))
            using (var writer = new StreamWriter(stream, Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" })
            {
                writer.WriteLine("220 localhost ready");
                string line;
                bool inData = false;
                while ((line = reader.ReadLine()) != null)
                {
                    if (inData)
                    {
                        if (line == ".") { inData = false; writer.WriteLine("250 queued"); }
                        else data.AppendLine(line);
                    }
                    else if (line.StartsWith("DATA")) { inData = true; writer.WriteLine("354 go ahead"); }
                    else if (line.StartsWith("QUIT")) { writer.WriteLine("221 bye"); break; }
                    else { data.AppendLine(line); writer.WriteLine("250 ok"); }
                }
            }
        });
        server.Start();
        // The comma-separated recipient list must yield one RCPT TO per address.
        bool sent = new TMCrypt().SendEmail("user", "pw", "a@example.org,b@example.org", "host@example.org",
            "127.0.0.1", port, false, "Fill report", "Bought 2", "");
        server.Join(5000);
        listener.Stop();
        Assert.True(sent);
        string text = data.ToString();
        Assert.Contains("RCPT TO:<a@example.org>", text);
        Assert.Contains("RCPT TO:<b@example.org>", text);
        Assert.Contains("Subject: Fill report", text);
        Assert.Contains("Bought 2", text);

        // FreePort's listener is already stopped, so nothing answers on that port and SendEmail
        // must return false.
        Assert.False(new TMCrypt().SendEmail("user", "pw", "a@example.org", "host@example.org",
            "127.0.0.1", FreePort(), false, "x", "y", ""));
    }

    /// <summary>
    /// Binding port 0 lets the OS choose a free port. The listener is stopped at once so the caller
    /// can use the number.
    /// </summary>
    static int FreePort()
    {
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }
}

public class SessionSecurityTests
{
    [Fact]
    public void ClientKeyIsTheModularPowerOfTheServerPublic()
    {
        int[] primes = { 99991, 99989, 99971, 99961 };
        var s = new Session_Security();
        // The 20-digit string matches the four server public values below, five digits each.
        Assert.True(s.eFipsCreateSessionKeys("12345234563456745678", 5, 7, 11, 13,
            primes[0], primes[1], primes[2], primes[3], 3, 0));
        int[] serverPublic = { 12345, 23456, 34567, 45678 };
        string expected = "";
        for (int i = 0; i < 4; i++)
        {
            // Each client key is serverPublic[i] raised to ClientSecret[i] modulo primes[i], plus
            // the 3 passed above; the first, for example, uses 12345 and modulus 99991.
            var key = BigInteger.ModPow(serverPublic[i], (BigInteger)s.ClientSecret[i], primes[i]) + 3;
            Assert.Equal((double)key, s.ClientKey[i]);
            expected += s.ClientKey[i].ToString();
        }
        // eFipsClientKey must equal the four keys' decimal strings joined in order.
        Assert.Equal(expected, s.eFipsClientKey());
    }
}
