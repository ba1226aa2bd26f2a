/*
 * Wraps a TcpClient with optional SSL and runs a framed receive loop over it. Open connects,
 * either blocking or through BeginConnect with an OnConnect callback, closing any earlier socket
 * first. When the endpoint is secure, Open wraps the stream in an SslStream. Receive starts an
 * asynchronous read. Each completed read is split into whole messages, which go to the OnTransfer
 * handler one at a time; a partial tail is kept and the next read is issued. Close sets a flag
 * that makes pending receive callbacks drop their results.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;

namespace ElnoRio.Network
{
   class Connection : IDisposable
   {
      /// <summary>
      /// Passed as the async state: the object End* is called on, the callback to notify and the
      /// arguments handed to it.
      /// </summary>
      class _EventData<InvokeType,Handler,Args>
      {
         public Args EventArgs { get; private set; }
         public Handler EventHandler { get; private set; }
         public InvokeType Invoker { get; private set; }
         public _EventData(InvokeType invoker, Handler eventHandler, Args eventArgs)
         {
            EventArgs = eventArgs;
            EventHandler = eventHandler;
            Invoker = invoker;
         }
      }

      public bool IsOpen
      {
         // Turns false as soon as Close starts, even while the socket still reports connected.
         get { return !_closing && _impl.Connected; }
      }

      public EndPoint EndPoint { get; private set; }

      public Connection(EndPoint endPoint, int headerLength)
      {
         EndPoint = endPoint;
         _headerLength = headerLength;
      }

      public void Dispose()
      {
         Close();
         GC.SuppressFinalize(this);
      }

      public void Close()
      {
         lock (_implLock) { _close(); }
      }

      /// <summary>
      /// Failures while completing the connection, SSL authentication included, reach onConnect
      /// through the Exception of its Connect argument instead of being thrown.
      /// </summary>
      public void Open(OnConnect onConnect, object state)
      {
         lock (_implLock)
         {
            _initialize();
            Logger.Info(String.Format("connecting to {0} ...", EndPoint));
            var asyncCallback = new AsyncCallback(_open);
            var asyncState = new _EventData<TcpClient,OnConnect,Connect>(_impl,onConnect,new Connect(state));
            _impl.BeginConnect(EndPoint.Host, EndPoint.Port, asyncCallback, asyncState);
         }
      }

      /// <summary>
      /// Blocking variant: connection and SSL authentication errors propagate to the caller.
      /// </summary>
      public void Open()
      {
         lock (_implLock)
         {
            _initialize();
            Logger.Info(String.Format("connecting to {0} ...", EndPoint));
            _impl.Connect(EndPoint.Host, EndPoint.Port);
            Logger.Info(String.Format("connected to {0}", EndPoint)); 
            _open();
         }
      }

      private void _open(IAsyncResult asyncResult)
      {
         var eventData = asyncResult.AsyncState as _EventData<TcpClient,OnConnect,Connect>;
         if (eventData == null) return;
         var eventArgs = eventData.EventArgs;
         try
         {
            var invoker = eventData.Invoker;
            // Locks the TcpClient captured when Open ran, not the current _impl, which a later
            // Open may have replaced.
            lock (invoker)
            {
               invoker.EndConnect(asyncResult);
            }
            Logger.Info(String.Format("connected to {0}", EndPoint)); 
            _open();
         }
         catch (SocketException e) { eventArgs.Exception = e; }
         catch (Exception e) { eventArgs.Exception = e; }
         if (eventArgs.Exception != null) Logger.Error(eventArgs.Exception);
         // The handler is called after success and after failure alike; on failure Exception is
         // set.
         eventData.EventHandler(this, eventArgs);
      }

      /// <summary>
      /// Runs only after the socket has connected. On success _stream becomes the SslStream, so
      /// Send and Receive go through the encrypted stream.
      /// </summary>
      private void _open()
      {
         _stream = _impl.GetStream();
         if (EndPoint.IsSecure) _authenticate();
      }

      private void _authenticate()
      {
         try
         {
            var sslStream = new SslStream(_stream, false, _validate);
            Logger.Info("SSL authentication ...");
            sslStream.AuthenticateAsClient(EndPoint.Host);
            Logger.Info("authenticated!");
            _stream = sslStream;
         }
         catch (AuthenticationException e)
         {
            Logger.Error(e.Message);
            throw;
         }
      }

      /// <summary>
      /// Returning false makes AuthenticateAsClient throw an AuthenticationException, which
      /// _authenticate logs and rethrows.
      /// </summary>
      private bool _validate(object ignored, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, SslPolicyErrors error)
      {
         if (error == SslPolicyErrors.None) return true;
         var iceberg = Configuration.getenv("GALTETEC_ICEBERG");
         var c = StringComparison.CurrentCultureIgnoreCase;
         if (String.Equals(EndPoint.Host, iceberg, c)) return true;
         var dev = new[] { "dev1.ch1", "dev4.ch1", "dev6.ch1", "dev8.ch1" };
         if (dev.Any(h => EndPoint.Host.StartsWith(h, c))) return true;
         Logger.Error(error);
         if (error == SslPolicyErrors.RemoteCertificateChainErrors) Logger.Debug(chain);
         return false;
      }

      public void Send(OnTransfer onTransfer, object state, byte[] buffer)
      {
         lock (_stream)
         {
            var asyncCallback = new AsyncCallback(_send);
            var asyncState = new _EventData<Stream,OnTransfer,Transfer>(_stream, onTransfer, new Transfer(state, buffer));
            _stream.BeginWrite(buffer, 0, buffer.Length, asyncCallback, asyncState);
         }
      }

      /// <summary>
      /// A size of 0 means the whole buffer.
      /// </summary>
      public void Send(byte[] buffer, int size)
      {
         if (size == 0) size = buffer.Count();
         lock (_implLock)
         {
            _stream.Write(buffer, 0, size);
         }
      }

      private void _send(IAsyncResult asyncResult)
      {
         var eventData = asyncResult.AsyncState as _EventData<Stream,OnTransfer,Transfer>;
         if (eventData == null) return;
         var eventArgs = eventData.EventArgs;
         try
         {
            var invoker = eventData.Invoker;
            lock (invoker)
            {
               invoker.EndWrite(asyncResult);
            }
         }
         catch (SocketException e) { eventArgs.Exception = e; }
         catch (Exception e) { eventArgs.Exception = e; }
         // As with connect, the handler is called whether or not the write succeeded.
         eventData.EventHandler(this, eventArgs);
      }

      /// <summary>
      /// Reads up to buffer.Length bytes from offset 0. The caller issues only the first Receive;
      /// each later one is issued by the receive callback.
      /// </summary>
      public void Receive(OnTransfer onTransfer, object state, byte[] buffer)
      {
         lock (_stream)
         {
            var asyncCallback = new AsyncCallback(_receive);
            var asyncState = new _EventData<Stream,OnTransfer,Transfer>(_stream, onTransfer, new Transfer(state, buffer));
            _stream.BeginRead(buffer, 0, buffer.Length, asyncCallback, asyncState);
         }
      }

      private void _receive(IAsyncResult asyncResult)
      { 
         var eventData = asyncResult.AsyncState as _EventData<Stream,OnTransfer,Transfer>;
         if (eventData == null) return;
         var eventArgs = eventData.EventArgs;
         try
         {
            var received = 0;
            var invoker = eventData.Invoker;
            lock (invoker)
            {
               received = invoker.EndRead(asyncResult);
            }
            // Results that arrive after Close are dropped without calling the handler.
            if (_closing) return;
            // A zero-byte read means the remote side closed the stream.
            if (received == 0)
            {
               Close();
               throw new SocketException(10057);
            }
            _receive(eventData, received);
         }
         catch (Exception e)
         {
            if (_closing) return;
            eventArgs.Exception = e;
            eventData.EventHandler(this, eventArgs);
         }
      }

      /// <summary>
      /// Example, assuming expectedSize reports 6 and then 8: a 10-byte read handles one 6-byte
      /// message and saves the remaining 4 bytes. A following 7-byte read has those 4 bytes
      /// inserted, giving 11 bytes to parse.
      /// </summary>
      private void _receive(_EventData<Stream,OnTransfer,Transfer> eventData, int received)
      {
         Logger.Trace("received " + received + " bytes");
         var transfer = eventData.EventArgs;
         if (_leftover != null)
         {
            transfer.insert(_leftover, received);
            received += _leftover.Length;
            _leftover = null;
         }
         int size;
         // The handler sees transfer positioned at the current message, and advance then moves
         // past it.
         while ((size = _messageLength(transfer, received)) > 0)
         {
            Logger.Trace("handling " + transfer.TypeId);
            eventData.EventHandler(this, transfer);
            transfer.advance(size);
            received -= size;
         }
         // Once closing, no leftover is saved and no further read is issued.
         if (_closing) return;
         if (received > 0)
         {
            _leftover = new byte[received];
            Array.Copy(transfer.Buffer, transfer.Offset, _leftover, 0, _leftover.Length);
            Logger.Trace("saved " + _leftover.Length + " bytes");
         }
         Receive(eventData.EventHandler, transfer.State, transfer.Buffer);
      }

      /// <summary>
      /// Returns 0 while fewer than 2 bytes are available or while the size reported through the
      /// header exceeds what has been received.
      /// </summary>
      private int _messageLength(Transfer transfer, int received)
      {
         if (received < 2) return 0;
         var size = transfer.expectedSize(_headerLength);
         if (received >= size) return size;
         return 0;
      }

      private void _close()
      {
         // Set before the connected check, so callbacks see it even when the socket had already
         // dropped.
         _closing = true;
         if (!_impl.Connected) return;
         // The socket may already be disposed by the stream that wraps it.
         try { _impl.Client.Shutdown(SocketShutdown.Both); } catch (ObjectDisposedException) { }
         _impl.Client.Close();
         _impl.Close();
         Logger.Info(String.Format("disconnected from {0}", EndPoint));
      }

      private void _initialize()
      {
         _close();
         // A closed TcpClient cannot reconnect, so each open creates a new one. NoDelay turns off
         // Nagle batching so small messages are sent at once.
         _impl = new TcpClient();
         _impl.NoDelay = true;
         _closing = false;
      }

      private bool _closing = false;
      private TcpClient _impl = new TcpClient();
      private readonly object _implLock = new object();
      private int _headerLength;
      /// <summary>
      /// Bytes of an incomplete message carried from one read to the next; null when the last read
      /// ended on a message boundary.
      /// </summary>
      private byte[] _leftover;
      /// <summary>
      /// The network stream, or the SslStream wrapping it after authentication.
      /// </summary>
      private Stream _stream;
   }
}
