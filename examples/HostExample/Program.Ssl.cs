// The host example's ssl session: SSLSocket against a TLS peer that the example starts on this machine.
using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using LorraRel;

namespace HostExample
{
    static partial class Program
    {
        /// <summary>
        /// Starts a TLS peer with the certificate ssl.certificate (a self-signed pfx for ssl.host, made
        /// by run.sh), trusts it for the run, connects an SSLSocket to it, sends a message and waits for
        /// the peer's answer through SSLCallback.
        /// </summary>
        static unsafe int Ssl()
        {
            var certificate = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Setting("ssl.certificate")), Setting("ssl.password"));
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            var peer = new Thread(() =>
            {
                try
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    using (var tls = new SslStream(client.GetStream()))
                    {
                        tls.AuthenticateAsServer(certificate);
                        // answers every message until the socket closes
                        byte[] buffer = new byte[256];
                        int n;
                        while ((n = tls.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            string message = Encoding.UTF8.GetString(buffer, 0, n);
                            Console.WriteLine("   peer got: " + message);
                            byte[] reply = Encoding.UTF8.GetBytes("ack " + message);
                            tls.Write(reply, 0, reply.Length);
                        }
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine("   peer: " + e.Message);
                }
            }) { IsBackground = true };
            peer.Start();

            string trusted = TrustForMono(certificate);
            try
            {
                var socket = new SSLSocket();
                byte[] host = Encoding.ASCII.GetBytes(Setting("ssl.host"));
                bool connected;
                fixed (byte* p = host) connected = socket.Connect(p, host.Length, port);
                if (!Call("Connect " + Setting("ssl.host") + ":" + port, connected)) return 1;
                // Mono's SslStream runs one BeginRead or BeginWrite at a time (a send waits for the
                // pending read to end), so the message goes out before the reading starts.
                byte[] message = Encoding.UTF8.GetBytes("order 42");
                fixed (byte* p = message) socket.BeginSend(p, message.Length);
                Console.WriteLine("-> BeginSend order 42");
                socket.BeginReceive();
                Console.WriteLine("-> BeginReceive");
                string[] reply = WaitFor("answer", f => f[0] == "SSLCallback" && f[3] == "ack order 42");
                socket.Close();
                Console.WriteLine("-> Close");
                return reply == null ? 1 : 0;
            }
            finally
            {
                File.Delete(trusted);
                listener.Stop();
            }
        }

        /// <summary>
        /// Mono's TLS takes trusted roots from ~/.config/.mono/new-certs/Trust: PEM files named by
        /// OpenSSL's subject-name hash, which for a lower-case UTF-8 name such as CN=localhost is the
        /// first four bytes of SHA-1 over the content of the DER name. Writes the certificate there and
        /// returns the file, for the caller to delete.
        /// </summary>
        static string TrustForMono(X509Certificate2 certificate)
        {
            string dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust");
            byte[] name = certificate.SubjectName.RawData;
            string hash = BitConverter.ToUInt32(SHA1.Create().ComputeHash(name, 2, name.Length - 2), 0).ToString("x8");
            string file;
            for (int i = 0; File.Exists(file = Path.Combine(dir, hash + "." + i)); i++) { }
            Directory.CreateDirectory(dir);
            File.WriteAllText(file, "-----BEGIN CERTIFICATE-----\n" + Convert.ToBase64String(certificate.RawData, Base64FormattingOptions.InsertLineBreaks)
                + "\n-----END CERTIFICATE-----\n");
            return file;
        }
    }
}
