using System;
using System.Collections.Generic;
using System.Text;
using System.Net.Sockets;
using System.Net.Security;
using System.Security.Authentication;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;

namespace LorraRel
{
    public class SSLSocket : ISSLSocket
    {
        private int id;
        private static int socketIDCounter = 0; // each new Socket will have a new ID
        private static Dictionary<int, SSLSocket> activeSockets = new Dictionary<int,SSLSocket>();

        private TcpClient tcpClient;
        private SslStream sslStream;
        private string server;
        private int port;
        private byte[] buffer;
        private Decoder decoder = Encoding.UTF8.GetDecoder();

        private List<byte[]> pendingMessages; // used so that only one message is being sent at a time

        [DllImport("BWInterOp.dll")]
        public static extern int SSLCallback(int socketID, char[] text);
        [DllImport("BWInterOp.dll")]
        public static extern int ExceptionCallback(int evCode, char[] text);

        public SSLSocket()
        {
            // IDs start at 0 and are passed to the native callbacks to tell sockets apart.
            id = socketIDCounter++; // increment the ID for the next Socket that is going to be constructed
            activeSockets.Add(id, this);
            buffer = new byte[2048]; // in case we need to receive a lot of bytes of data
            pendingMessages = new List<byte[]>();
        }

        ~SSLSocket()
        {

        }

        public unsafe bool Connect(byte* _server, int nBytes, int _port)
        {
            bool success = false;
            for (int i = 0; i < nBytes; i++)
            {
                server += (char)(*_server++);
            }
            port = _port;
            try
            {
                tcpClient = new TcpClient(server, port);
                // Passing true leaves the network stream open when sslStream closes, so Close also
                // closes tcpClient.
                sslStream = new SslStream(tcpClient.GetStream(), true, new RemoteCertificateValidationCallback(CertValidation));
                // The host name is checked against the certificate, and CertValidation rejects any
                // policy error.
                sslStream.AuthenticateAsClient(server);
                success = true;
            }
            catch (AuthenticationException)
            {
            }
            // False only for a failed handshake. Other exceptions, such as a failed connection,
            // reach the caller.
            return success;
        }

        private bool CertValidation(
          object sender,
          X509Certificate certificate,
          X509Chain chain,
          SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }

        public void Close()
        {
            if (sslStream != null) sslStream.Close();
            sslStream = null;
            if (tcpClient != null) tcpClient.Close();
            tcpClient = null;
            activeSockets.Remove(id);
        }


        //***********************************************************************************
        // use BeginReceive() to start asynchronous reading; ReceiveCallback() starts the next
        // read itself to continue reading.  This way, one ReceiveCallback() call will
        // always "block" until there is received data.  Therefore, only one ReceiveCallback()
        // should be running at a time.  When it gets the data, it will send the data back
        // to C/C++, and then start the next read to block again until more data is
        // received.
        //***********************************************************************************
        public void BeginReceive()
        {
            if (sslStream != null && buffer != null)
            {
                sslStream.BeginRead(buffer, 0, buffer.Length, new AsyncCallback(ReceiveCallback), sslStream);
            }
        }

        public void ReceiveCallback(IAsyncResult ar)
        {
            int bytesReceived = -1;
            try
            {
                SslStream stream = (SslStream)ar.AsyncState; // get the sslStream
                bytesReceived = stream.EndRead(ar);

                // For example, 5 bytes of ASCII decode to 5 chars, so the array is 6 long with
                // '\0' last for the native side.
                int charsNeeded = decoder.GetCharCount(buffer, 0, bytesReceived) + 1; // 1 extra char for NULL character
                char[] bytesToCS = new char[charsNeeded];

                decoder.GetChars(buffer, 0, bytesReceived, bytesToCS, 0);
                bytesToCS[charsNeeded - 1] = '\0';
                SSLCallback(id, bytesToCS);

                // The next read starts only after this data has been passed on, so one read is
                // pending at a time and the shared buffer is not overwritten while it is being
                // decoded. 0 bytes mean the peer has closed: the empty string above tells the host
                // once, and no further read starts.
                if (bytesReceived > 0) stream.BeginRead(buffer, 0, buffer.Length, new AsyncCallback(ReceiveCallback), stream); // block on next read
            }
            catch (Exception e)
            {
                // A failed read ends receiving. Unless Close ended it, the host hears of it through
                // the exception callback, with this socket's ID and the message NUL-terminated.
                if (sslStream != null) ExceptionCallback(id, (e.Message + "\0").ToCharArray());
            }
        }

        public unsafe void BeginSend(byte* message, int nBytes)
        {
            try
            {
                if (sslStream != null)
                {
                    // Copy into a managed array so the queued message no longer depends on the
                    // native memory after BeginSend returns.
                    byte[] buffer = new byte[nBytes];
                    for (int i = 0; i < nBytes; i++) buffer[i] = message[i];
                    lock (pendingMessages)
                    {
                        pendingMessages.Add(buffer); // add a new pending message
                        // Only the call that makes the queue length one starts a write. Later messages
                        // wait in the queue for SendCallback, so the stream never has two writes in
                        // flight.
                        if (pendingMessages.Count == 1)
                        {
                            // begin async. send
                            sslStream.BeginWrite(buffer, 0, buffer.Length, new AsyncCallback(SendCallback), sslStream);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // A write that cannot start is reported as a failed read is.
                ExceptionCallback(id, (e.Message + "\0").ToCharArray());
            }
        }

        public void SendCallback(IAsyncResult ar)
        {
            try
            {
                SslStream stream = (SslStream)ar.AsyncState;
                stream.EndWrite(ar);
                // The sent message stays at index 0 until its write ends. That non-empty queue is
                // what stops BeginSend from starting a second write.
                lock (pendingMessages)
                {
                    pendingMessages.RemoveAt(0);
                    if (pendingMessages.Count > 0)
                    {
                        // still have more messages to send, send the next one
                        byte[] buffer = pendingMessages[0];
                        stream.BeginWrite(buffer, 0, buffer.Length, new AsyncCallback(SendCallback), stream);
                    }
                }
            }
            catch (Exception e)
            {
                // A failed write drops the queued messages and is reported as a failed read is.
                if (sslStream != null) ExceptionCallback(id, (e.Message + "\0").ToCharArray());
                lock (pendingMessages) pendingMessages.Clear();
            }
        }
    }
}
