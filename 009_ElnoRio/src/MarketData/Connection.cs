/*
 * Drives one market-data socket for a subscription through a handshake, then forwards its ticks.
 * connect() sends Init, and the server's nonce reply is stored. Once an instrument is known, an
 * Auth message goes out with a SHA-1 digest of the session UUID, the nonce and the session key. An
 * ok reply registers the connection with the session's monitor, and tick messages go to the
 * subscription. close() sends Close and detaches the subscription, so later ticks and status
 * changes are dropped until connect() runs again.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData; // Ping, Nonce, Init, Auth, Close
using ElnoRio.Network;

namespace ElnoRio.MarketData
{
   class Connection : MonitoredConnection
   {
      #region FIELDS
      ElnoRio.Transport.MarketData.Nonce _nonce;
      Subscription _subscription;
      /// <summary>
      /// _owner stays fixed for the object's life; _subscription is the reporting target that
      /// close() clears and connect() restores from _owner.
      /// </summary>
      Subscription _owner;
      #endregion

      public IInstrument Instrument { get; private set; }

      public Connection(Subscription subscription) :
         base(
            subscription.Session,
            ConnectionTypes.MarketData,
            Configuration.MarketDataEndPoint, 
            ElnoRio.Transport.MarketData.Message.Header.Length,
            Subscription.BufferLength)
      {
         _subscription = _owner = subscription;
      }

      public Connection(Subscription subscription, IInstrument instrument) : this(subscription)
      {
         this.Instrument = instrument;
      }

      /// <summary>
      /// If no nonce has arrived yet, only the instrument is stored and Auth is sent when the nonce
      /// comes in; otherwise Auth goes out at once.
      /// </summary>
      public void Open(IInstrument instrument)
      {
         this.Instrument = instrument;
         if (_nonce != null) this._open();
      }

      public override bool Monitor(int iteration)
      {
         return this.Instrument != null;
      }

      protected override void close()
      {
         if (this.Instrument != null) {
            var serializer = new Serializer();
            var closeMessage = new Close();
            closeMessage.Serialize(serializer);
            this.Send(serializer);
            _subscription = null;
         }
      }

      protected override void connect()
      {
         // A reopen after close reports to the subscription again.
         _subscription = _owner;
         var serializer = new Serializer();
         var initMessage = new Init();
         initMessage.Serialize(serializer);
         this.Send(serializer);
      }

      protected override void onConnectionStatus()
      {
         // Read into a local once, so the null check and the call see the same value; handler
         // exceptions are logged rather than passed back into the connection code.
         var subscription = _subscription;
         if (subscription != null) {
            try { subscription.onConnectionStatus(this.Instrument,this.ConnectionStatus); }
            catch (System.Exception exc) { Logger.Error(exc); }
         }
      }

      protected override void ping()
      {
         var serializer = new Serializer();
         var pingMessage = new Ping();
         pingMessage.Serialize(serializer);
         this.Send(serializer);
      }

      protected override void receive(object ignored, Transfer transfer)
      {
         var buffer = transfer.Buffer;
         int start = transfer.Offset;
         // When the transfer failed, the buffer is not parsed and a new
         // Transport.MarketData.Exception is handed on instead.
         Transport.MarketData.Message message = transfer.Exception == null ? Transport.MarketData.Message.Deserialize(buffer,start) : new Transport.MarketData.Exception();
         this._receive(message);
      }

      byte[] _digest(byte[] uuidBytes, byte[] nonceBytes)
      {
         string uuidHash = _hash(uuidBytes);
         var nonceString = Encoding.ASCII.GetString(nonceBytes);
         var keyHash = _hash(Encoding.ASCII.GetBytes(_subscription.Session.Key));
         // Plaintext is the hex SHA-1 of the UUID, a colon, the nonce as ASCII text, a colon and
         // the hex SHA-1 of the session key; it is hashed again and returned as 40 ASCII hex
         // characters.
         var plaintext = Encoding.ASCII.GetBytes(uuidHash + ":" + nonceString + ":" + keyHash);
         var ciphertext = _hash(plaintext);
         return Encoding.ASCII.GetBytes(ciphertext);
      }

      static string _hash(byte[] bytes)
      {
         string result = string.Empty;
         var sha1 = new SHA1Managed();
         // Each hash byte becomes two lowercase hex digits, so the 20-byte SHA-1 yields 40
         // characters; a byte of 10 gives 0a.
         foreach (byte @byte in sha1.ComputeHash(bytes)) {
            result += @byte.ToString("x2",Format.CultureInfo);
         }
         return result;
      }

      void _open()
      {
         var session = _subscription.Session;
         var uuidBytes = Encoding.ASCII.GetBytes(session.UUID);
         var digestBytes = this._digest(uuidBytes, _nonce.Bytes);
         var instrumentId = this.Instrument.Id;
         // The subscription's active filter is sent as raw flag bits in the Auth message.
         uint flags = (uint)_subscription.ActualFilter;
         var authMessage = new Auth(uuidBytes,digestBytes,instrumentId,flags);
         var serializer = new Serializer();
         authMessage.Serialize(serializer);
         try { this.Send(serializer); }
         catch (System.Exception exc) { this.OnConnectError(exc); }
      }

      void _receive(Transport.MarketData.Message message)
      {
         if (message == null) return;
         var subscription = _subscription;
         switch (message.TypeId) {
         case Transport.TypeId.tick_bid:
         case Transport.TypeId.tick_ask:
         case Transport.TypeId.tick_best_bid:
         case Transport.TypeId.tick_best_ask:
         case Transport.TypeId.tick_trade:
         case Transport.TypeId.tick_open:
         case Transport.TypeId.tick_high:
         case Transport.TypeId.tick_low:
         case Transport.TypeId.tick_close:
         case Transport.TypeId.tick_mode:
         case Transport.TypeId.tick_volume:
         case Transport.TypeId.tick_settlement:
            // Messages counts ticks and pings; other message types leave it unchanged.
            this.Messages++;
            var tick = message as Transport.MarketData.Tick;
            if (subscription != null) subscription.onMarketEvent(this.Instrument, tick);
            break;
         case Transport.TypeId.nonce:
            _nonce = message as Transport.MarketData.Nonce;
            // Without an instrument the connection is only registered for monitoring; a later
            // Open(instrument) sends Auth using the stored nonce.
            if (this.Instrument == null) {
               _subscription.Session.monitorConnection(this,true);
            }
            else this._open();
            break;
         case Transport.TypeId.exception:
            Logger.Error(message);
            this.OnConnectError(message);
            break;
         case Transport.TypeId.ok:
            _subscription.Session.monitorConnection(this,true);
            break;
         case Transport.TypeId.ping:
            this.Messages++;
            break;
         }
      }
   }
}
