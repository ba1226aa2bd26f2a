// The host example's tm session: TMInterOp's four calls, with an HTTP and an SMTP peer on this machine.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using TMInterOp;

namespace HostExample
{
    static partial class Program
    {
        /// <summary>
        /// Encrypts and decrypts a message with tm.key, posts a request to an HTTP listener, sends an
        /// e-mail from tm.from to tm.to through an SMTP peer and makes the session keys.
        /// </summary>
        static unsafe int Tm()
        {
            var crypt = new TMCrypt();
            string text = "order 42: buy 1 ESZ6 at 4500.25";
            byte[] plain = Encoding.UTF8.GetBytes(text);
            byte[] cipher = new byte[plain.Length + 8];   // DES pads up to the next 8 bytes
            int n;
            fixed (byte* p = plain) fixed (byte* c = cipher) n = crypt.Encrypt(p, plain.Length, c, Setting("tm.key"));
            Console.WriteLine("-> Encrypt: " + n + " bytes " + BitConverter.ToString(cipher, 0, n));
            byte[] back;
            fixed (byte* c = cipher) back = crypt.Decrypt(c, n, Setting("tm.key"));
            string decrypted = back == null ? null : Encoding.UTF8.GetString(back);
            Console.WriteLine("-> Decrypt: " + decrypted);

            // HTTP POST to a listener that answers with the SOAP action and the request it got
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            string url = "http://" + IPAddress.Loopback + ":" + ((IPEndPoint)probe.LocalEndpoint).Port + "/quote/";
            probe.Stop();
            var http = new HttpListener();
            http.Prefixes.Add(url);
            http.Start();
            var httpPeer = new Thread(() =>
            {
                try
                {
                    HttpListenerContext context = http.GetContext();
                    string request;
                    using (var reader = new StreamReader(context.Request.InputStream)) request = reader.ReadToEnd();
                    byte[] reply = Encoding.UTF8.GetBytes("<answer action=\"" + context.Request.Headers["SOAPAction"] + "\">" + request + "</answer>");
                    context.Response.OutputStream.Write(reply, 0, reply.Length);
                    context.Response.Close();
                }
                catch (Exception e)
                {
                    Console.WriteLine("   http peer: " + e.Message);
                }
            }) { IsBackground = true };
            httpPeer.Start();
            char[] answer = crypt.SSLPost("<quote symbol=\"ESZ6\"/>", url, "text/xml", "text/xml", "urn:Quote");
            httpPeer.Join(5000);
            http.Stop();
            Console.WriteLine("-> SSLPost " + url + ": " + new string(answer));

            // e-mail through an SMTP peer that shows the dialogue
            var smtp = new TcpListener(IPAddress.Loopback, 0);
            smtp.Start();
            var smtpPeer = new Thread(() => SmtpPeer(smtp)) { IsBackground = true };
            smtpPeer.Start();
            bool sent = crypt.SendEmail("host", "password", Setting("tm.to"), Setting("tm.from"), IPAddress.Loopback.ToString(),
                ((IPEndPoint)smtp.LocalEndpoint).Port, false, "Fill report", "Bought 1 ESZ6 at 4500.25", "");
            smtpPeer.Join(5000);
            smtp.Stop();
            Console.WriteLine("-> SendEmail to " + Setting("tm.to") + ": " + sent);

            // session keys from the values a server hands out: session ID, four alphas and primes, offsets
            var security = new Session_Security();
            bool made = security.eFipsCreateSessionKeys("12345234563456745678", 5, 7, 11, 13, 99991, 99989, 99971, 99961, 3, 0);
            Console.WriteLine("-> eFipsCreateSessionKeys: " + made + ", client public key " + security.eFipsClientPublicKey()
                + ", client key " + security.eFipsClientKey());

            return decrypted == text && answer.Length > 0 && sent && made ? 0 : 1;
        }

        /// <summary>
        /// Takes one SMTP session: accepts every command and the message, showing each line.
        /// </summary>
        static void SmtpPeer(TcpListener listener)
        {
            try
            {
                SmtpSession(listener.AcceptTcpClient());
            }
            catch (Exception e)
            {
                Console.WriteLine("   smtp peer: " + e.Message);
            }
        }

        static void SmtpSession(TcpClient connection)
        {
            using (TcpClient client = connection)
            using (NetworkStream stream = client.GetStream())
            using (var reader = new StreamReader(stream, Encoding.ASCII))
            using (var writer = new StreamWriter(stream, Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" })
            {
                writer.WriteLine("220 localhost ready");
                string line;
                bool inData = false;
                while ((line = reader.ReadLine()) != null)
                {
                    Console.WriteLine("   smtp peer got: " + line);
                    if (inData)
                    {
                        if (line == ".") { inData = false; writer.WriteLine("250 queued"); }
                    }
                    else if (line.StartsWith("DATA")) { inData = true; writer.WriteLine("354 go ahead"); }
                    else if (line.StartsWith("QUIT")) { writer.WriteLine("221 bye"); break; }
                    else writer.WriteLine("250 ok");
                }
            }
        }
    }
}
