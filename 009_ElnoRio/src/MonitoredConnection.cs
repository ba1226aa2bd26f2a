/*
 * Base for a socket connection that reconnects on its own with growing waits. Subclasses supply
 * the protocol steps: close, connect, ping, receive and status reporting. This class owns the
 * network connection, the receive buffer and the current ConnectionStatus. Open closes any live
 * connection, opens the socket, starts receiving and then calls connect(). Errors from these steps
 * land in OnConnectError, which decides whether to close, wait or reopen.
 */
using System;
using ElnoRio.Network;

namespace ElnoRio
{
   abstract class MonitoredConnection : IMonitoredConnection, IDisposable
   {
      #region FIELDS
      /// <summary>
      /// Waits before a reopen, counted in OnConnectError calls; the index rises after each give-up
      /// and stops at the last entry.
      /// </summary>
      static int[] _retryDelays = { 0, 5, 10, 20, 30, 60 };

      int _retryIndex = 0;
      int _retryIterations = 0;

      Network.Connection _connection;
      ConnectionTypes _connectionType;
      byte[] _receiveBuffer;
      #endregion

      /// <summary>
      /// False until the first OnConnect or error sets a status.
      /// </summary>
      public bool IsOpen { get { return this.ConnectionStatus != null && this.ConnectionStatus.IsConnected; } }

      public int Messages { get; internal set; }
      public ConnectionStatus ConnectionStatus { get; internal set; }

      internal Session Session { get; private set; }

      internal MonitoredConnection(
         Session session,
         ConnectionTypes connectionType, 
         EndPoint endPoint, 
         int headerLength,
         int receiveBufferLength)
      {
         this.Session = session;
         _connection = new Network.Connection(endPoint, headerLength);
         _connectionType = connectionType;
         _receiveBuffer = new byte[receiveBufferLength];
      }

      public void Dispose()
      {
         this.Close();
         _connection.Dispose();
         GC.SuppressFinalize(this);
      }

      public void Close()
      {
         // Only an open socket is handled: it leaves session monitoring and the subclass close()
         // runs, with its exceptions logged, before the socket shuts.
         if (_connection.IsOpen) {
            try {
               this.Session.monitorConnection(this,false);
               close();
            }
            catch (Exception exc) {
               Logger.Debug(exc);
            }
            _connection.Close();
         }
      }

      public void Open()
      {
         Logger.Debug("Closing existing connection");
         if (_connection.IsOpen) this.Close();
         Logger.Debug("Opening new connection");
         try { this._open(); }
         catch (Exception exc) { this.OnConnectError(exc); }
      }

      public void Send(ISerializer serializer)
      {
         try {
            _connection.Send(serializer.Buffer,serializer.Offset);
         }
         catch (Exception exc) {
            this.OnConnectError(exc);
            // The error is reported through OnConnectError and then rethrown, so the caller sees
            // it as well.
            throw exc;
         }
      }

      public virtual bool Monitor(int iteration) { return true; }

      public void OnConnect()
      {
         this.ConnectionStatus = new ConnectionStatus(_connectionType, ConnectionStatusType.Connected);
         _retryIndex = _retryIterations = 0;
         this.onConnectionStatus();
      }

      public void OnConnectError(object exc)
      {
         var connectionStatus = new ConnectionStatus(_connectionType, exc);
         bool connectionCheck = connectionStatus.StatusType != ConnectionStatusType.Disconnected;
         // Gives up when there is no status yet, when an already disconnected connection gets a
         // Disconnected status, or when the count has passed the limit; the next round then waits
         // longer.
         if (this.ConnectionStatus == null 
             || (!this.ConnectionStatus.IsConnected && !connectionCheck) 
             || _maxRetryIterations() < _retryIterations) {

            this._close(connectionStatus);

            _retryIndex++;
            _retryIterations = 0;
            return;
         }
         if (this.ConnectionStatus.IsConnected) this._close(connectionStatus);
         // threshold equals the delay entry: with retry index 2 and a non-secure endpoint, the
         // limit is 10 + 5 = 15 and threshold 10, so the eleventh qualifying call reopens; once
         // the count passes 15, the next call gives up.
         int threshold = this._maxRetryIterations() - this._connectIterations();
         if (connectionCheck) {
            if (_retryIterations++ == threshold) this._open();
         }
      }

      public void Ping()
      {
         if (_connection.IsOpen) this.ping();
      }

      protected abstract void close();
      protected abstract void connect();
      protected abstract void onConnectionStatus();
      protected abstract void ping();
      protected abstract void receive(object ignored, Transfer transfer);

      void _close(ConnectionStatus connectionStatus)
      {
         _connection.Close();
         this.ConnectionStatus = connectionStatus;
         this.onConnectionStatus();
      }

      /// <summary>
      /// Secure endpoints get 10 extra calls of allowance, others 5.
      /// </summary>
      int _connectIterations() { return _connection.EndPoint.IsSecure ? 10 : 5; }

      int _maxRetryIterations()
      {
         int index = Math.Min(_retryIndex, _retryDelays.Length - 1);
         return _retryDelays[index] + this._connectIterations(); 
      }

      void _open()
      {
         try {
            _connection.Open();
            _connection.Receive(this.receive, this, _receiveBuffer);
            this.connect();
         }
         catch (Exception exc) {
            Logger.Error(exc);
            this.OnConnectError(exc);
         }
      }
   }
}
