using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using LorraRel;
using Xunit;

namespace LorraRel.Tests
{
    /// <summary>
    /// SSLSocket against a TLS peer on this machine holding localhost.pfx (self-signed for localhost,
    /// password "test"); what SSLSocket hands the host is read back from the BWInterOp stand-in's file.
    /// </summary>
    public class SSLSocketTests : IDisposable
    {
        readonly X509Certificate2 certificate = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "localhost.pfx"), "test");
        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        readonly string callbacks = Path.Combine(Path.GetTempPath(), "ssl-" + Guid.NewGuid().ToString("N") + ".txt");
        string received = "";

        public SSLSocketTests()
        {
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", callbacks);
            listener.Start();
            new Thread(Peer) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            listener.Stop();
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", null);
            File.Delete(callbacks);
        }

        /// <summary>Each client gets "ack " and the first message it sends, then the peer closes; after "reset" the peer
        /// resets the connection instead.</summary>
        void Peer()
        {
            while (true)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); } catch { return; }
                ThreadPool.QueueUserWorkItem(_ =>
                {
                    try
                    {
                        using (client)
                        using (var tls = new SslStream(client.GetStream()))
                        {
                            tls.AuthenticateAsServer(certificate);
                            byte[] buffer = new byte[256];
                            int n = tls.Read(buffer, 0, buffer.Length);
                            received = Encoding.UTF8.GetString(buffer, 0, n);
                            if (received == "reset") { client.LingerState = new LingerOption(true, 0); client.Client.Close(); return; }
                            byte[] reply = Encoding.UTF8.GetBytes("ack " + received);
                            tls.Write(reply, 0, reply.Length);
                        }
                    }
                    catch (Exception) { }   // a client that refused the certificate
                });
            }
        }

        unsafe bool Connect(SSLSocket socket, string host)
        {
            byte[] name = Encoding.ASCII.GetBytes(host);
            fixed (byte* p = name) return socket.Connect(p, name.Length, ((IPEndPoint)listener.LocalEndpoint).Port);
        }

        /// <summary>
        /// Mono's TLS takes trusted roots from ~/.config/.mono/new-certs/Trust: PEM files named by
        /// OpenSSL's subject-name hash, for a lower-case UTF-8 name the first four bytes of SHA-1 over
        /// the content of the DER name. Trusts the certificate there until the returned file is deleted.
        /// </summary>
        string Trust()
        {
            string dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust");
            byte[] name = certificate.SubjectName.RawData;
            string hash = BitConverter.ToUInt32(SHA1.Create().ComputeHash(name, 2, name.Length - 2), 0).ToString("x8"), file;
            for (int i = 0; File.Exists(file = Path.Combine(dir, hash + "." + i)); i++) { }
            Directory.CreateDirectory(dir);
            File.WriteAllText(file, "-----BEGIN CERTIFICATE-----\n" + Convert.ToBase64String(certificate.RawData) + "\n-----END CERTIFICATE-----\n");
            return file;
        }

        [Fact]
        public unsafe void SendsAndReceivesThroughTheTlsPeer()
        {
            string trusted = Trust();
            try
            {
                var socket = new SSLSocket();
                Assert.True(Connect(socket, "localhost"));
                // under Mono a send waits for a pending read, so the send goes first
                byte[] message = Encoding.UTF8.GetBytes("order 42");
                fixed (byte* p = message) socket.BeginSend(p, message.Length);
                socket.BeginReceive();
                string line = null;
                for (int i = 0; i < 100 && line == null; i++, Thread.Sleep(50))
                    line = File.Exists(callbacks) ? File.ReadLines(callbacks).FirstOrDefault() : null;
                Thread.Sleep(300);
                socket.Close();
                Assert.Equal("order 42", received);
                Assert.Matches("^SSLCallback\tutf8\t\\d+\tack order 42$", line);
                Assert.Equal(new[] { "ack order 42", "" }, File.ReadLines(callbacks).Select(l => l.Split('\t').Last()));   // the peer's close, once
            }
            finally
            {
                File.Delete(trusted);
            }
        }

        [Fact]
        public unsafe void AFailedReadAndSendAreReportedThroughTheExceptionCallback()
        {
            string trusted = Trust();
            try
            {
                var socket = new SSLSocket();
                Assert.True(Connect(socket, "localhost"));
                Func<int> failures = () => File.Exists(callbacks) ? File.ReadLines(callbacks).Count(l => l.StartsWith("ExceptionCallback\tutf8\t")) : 0;
                byte[] message = Encoding.UTF8.GetBytes("reset");
                fixed (byte* p = message) socket.BeginSend(p, message.Length);
                socket.BeginReceive();
                for (int i = 0; i < 100 && failures() < 1; i++) Thread.Sleep(50);
                fixed (byte* p = message) socket.BeginSend(p, message.Length);
                for (int i = 0; i < 100 && failures() < 2; i++) Thread.Sleep(50);
                socket.Close();
                Assert.Equal(2, failures());   // the read, then the send
            }
            finally
            {
                File.Delete(trusted);
            }
        }

        [Fact]
        public void ConnectIsFalseForACertificateThatFailsValidation()
        {
            Assert.False(Connect(new SSLSocket(), "localhost"));             // not trusted
            string trusted = Trust();
            try
            {
                Assert.False(Connect(new SSLSocket(), IPAddress.Loopback.ToString()));   // trusted, another name
                var socket = new SSLSocket();
                Assert.True(Connect(socket, "localhost"));
                socket.Close();
            }
            finally
            {
                File.Delete(trusted);
            }
        }
    }
}
