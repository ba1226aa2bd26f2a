/*
 * Records the state of one or more connection types at a moment in time, and merges and ranks such
 * records. Instances come either from a plain status or from an exception object, whose retry flag
 * chooses between a pending retry and a final disconnect. update folds another record into an
 * existing one. worstStatus picks, from a set, the record that best stands for the overall state.
 * The constructors and update are internal and the setters private, so outside the assembly
 * instances are read-only.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ElnoRio {
   /// <summary>
   /// Represents connection status.
   /// </summary>
   public class ConnectionStatus {
      /// <summary>
      /// The <see cref="ConnectionTypes">connection types</see>.
      /// </summary>
      public ConnectionTypes ConnectionTypes { get; private set; }
      /// <summary>
      /// Gets the status message.
      /// </summary>
      public string Message { get; private set; }
      /// <summary>
      /// Gets the status.
      /// </summary>
      public ConnectionStatusType StatusType { get; private set; }
      /// <summary>
      /// Gets the time this instance was created.
      /// </summary>
      public DateTime Timestamp { get; private set; }
      /// <summary>
      /// Gets a value indicating whether this instance indicates a successful connection.
      /// </summary>
      public bool IsConnected { get { return StatusType == ConnectionStatusType.Connected; } }
      /// <summary>
      /// Gets a value indicating whether this instance indicates that an error occurred and a connection retry is pending.
      /// </summary>
      public bool RetryPending { get { return StatusType == ConnectionStatusType.RetryPending; } }

      /// <summary>
      /// Returns a human-readable string.
      /// </summary>
      /// <returns>a human readable string</returns>
      public override string ToString()
      {
         // Builds, for example, "RetryPending (Connection lost)". The type list is appended only
         // for a value that is none of the four single values below, such as a combination
         // produced by update.
         StringBuilder sb = new StringBuilder(StatusType.ToString(), 64);
         if(!string.IsNullOrEmpty(Message)) { sb.Append(" (").Append(Message).Append(")"); }
         switch(ConnectionTypes) {
            case ElnoRio.ConnectionTypes.None:
            case ElnoRio.ConnectionTypes.Session:
            case ElnoRio.ConnectionTypes.MarketData:
            case ElnoRio.ConnectionTypes.Trading: break;
            default: sb.Append(": ").Append(ConnectionTypes); break;
         }
         return sb.ToString();
      }

      internal ConnectionStatus(ConnectionStatus status)
      {
         ConnectionTypes = status.ConnectionTypes;
         Message = status.Message;
         StatusType = status.StatusType;
         Timestamp = status.Timestamp;
      }

      internal ConnectionStatus(ConnectionTypes connectionTypes, ConnectionStatusType statusType)
      {
         ConnectionTypes = connectionTypes;
         // Any status other than Connected starts with this generic message, which the exception
         // constructor may replace.
         if(statusType != ConnectionStatusType.Connected) { Message = "Connection lost"; }
         StatusType = statusType;
         Timestamp = DateTime.UtcNow;
      }

      /// <summary>
      /// The status is chosen before the body runs. An object that is not an IException, or one
      /// whose CanRetry is set, gives RetryPending; only a non-retryable IException gives
      /// Disconnected.
      /// </summary>
      internal ConnectionStatus(ConnectionTypes connectionTypes, Object exception) : this(connectionTypes, _statusType(exception))
      {
         IException ex = exception as IException;
         if(ex == null) {
            return;
         }
         if(!string.IsNullOrEmpty(ex.Message)) {
            Message = ex.Message;
         }
      }

      /// <summary>
      /// The types are OR-ed together, and the status is taken over only while this record is still
      /// RetryPending, so a Connected or Disconnected status stays put. Message and timestamp
      /// follow whichever record is newer.
      /// </summary>
      internal void update(ConnectionStatus connectionStatus)
      {
         ConnectionTypes |= connectionStatus.ConnectionTypes;
         if(StatusType == ConnectionStatusType.RetryPending) {
            StatusType = connectionStatus.StatusType;
         }
         if(Timestamp < connectionStatus.Timestamp) {
            Message = connectionStatus.Message;
            Timestamp = connectionStatus.Timestamp;
         }
      }

      internal LogLevel logLevel()
      {
         return IsConnected ? LogLevel.Status : LogLevel.Error;
      }

      /// <summary>
      /// Ranks Disconnected above RetryPending above Connected and returns the newest record of the
      /// highest rank present. Nulls are skipped, and an empty or all-null input gives null. For
      /// example, from Connected at time 1, RetryPending at time 5 and RetryPending at time 3, the
      /// time-5 record is returned.
      /// </summary>
      internal static ConnectionStatus worstStatus(IEnumerable<ConnectionStatus> status)
      {
         ConnectionStatus connectionStatus = _lastStatus(status, ConnectionStatusType.Disconnected);
         if(connectionStatus == null) {
            connectionStatus = _lastStatus(status, ConnectionStatusType.RetryPending);
         }
         if(connectionStatus == null) {
            connectionStatus = _lastStatus(status, ConnectionStatusType.Connected);
         }
         return connectionStatus;
      }

      private static ConnectionStatus _lastStatus(IEnumerable<ConnectionStatus> status, ConnectionStatusType statusType)
      {
         IEnumerable<ConnectionStatus> e = status.Where(s => s != null && s.StatusType == statusType);
         // OrderBy is stable, so among equal timestamps the record enumerated last wins. The input
         // is enumerated more than once.
         return e.Count() == 0 ? null : e.OrderBy(s => s.Timestamp).Last();
      }

      private static ConnectionStatusType _statusType(Object exception)
      {
         IException ex = exception as IException;
         return ex == null || ex.CanRetry ? ConnectionStatusType.RetryPending : ConnectionStatusType.Disconnected;
      }
   }
}
