/*
 * Runs the session's network link. On connect it sends an Auth request, it answers pings, and it
 * routes each incoming message by type to the owning Session. Received buffers are deserialized
 * from the transfer offset, or replaced by an exception message when the transfer failed, and are
 * then dispatched through _receive. Connection status changes are forwarded to the Session, and
 * any exception is logged.
 */
using System;
using System.Threading;

using ElnoRio.Network;
using ElnoRio.Transport;
using ElnoRio.Transport.Control;

namespace ElnoRio
{
  internal class Connection : MonitoredConnection
  {
    private Session _session;

    /// <param name="iteration"></param>
    /// <returns></returns>
    public override bool Monitor(int iteration)
    {
      // True only on every fifteenth iteration, such as 0, 15 and 30, and false for 1 through 14.
      return (iteration % 15) == 0;
    }

    protected override void close()
    {}

    protected override void connect()
    {
      MessageId messageId = default(MessageId);
      // The Auth request uses the pre-incremented default message id.
      Auth message = new Auth(_session, ++messageId);
      Serializer serializer = new Serializer();
      message.Serialize(serializer);
      Send(serializer);
    }

    protected override void onConnectionStatus()
    {
      Logger.Debug("Connection.onConnectionStatus()");

      // Exceptions thrown by the session are logged here and not rethrown to the caller.
      try
      {
        _session.onConnectionStatus();
      }
      catch (System.Exception exception)
      {
        Logger.Error(exception);
      }
    }

    protected override void ping()
    {
      Serializer serializer;
      Ping ping;

      serializer = new Serializer();
      ping = new Ping();
      ping.Serialize(serializer);
      Send(serializer);
    }

    protected override void receive(object ignored, Transfer transfer)
    {
      byte[] buffer = transfer.Buffer;
      // A failed transfer becomes an exception message, so _receive reports it through
      // OnConnectError.
      Message message = transfer.Exception == null ?
        Message.Deserialize(buffer, transfer.Offset) : new Transport.Control.Exception();

      _receive(message);
    }

    public Connection(Session session)
      : base(session, ConnectionTypes.Session,
        Configuration.PrimaryEndPoint,
        Message.Header.Length, Session.BufferLength)
    {
      _session = session;
    }

    private void _receive(Message message)
    {
      if (message == null) { return; }

      // Messages counts only account, ping and instrument messages, and unlisted type ids are
      // dropped without notice.
      switch (message.TypeId)
      {
      case TypeId.session:
        _session.initialize((object)message as Transport.Control.Session);
        break;
      case TypeId.exception:
        Logger.Error(message);
        OnConnectError(message);
        break;
      case TypeId.def_account:
        ++Messages;
        var defaccount = (object)message as DefAccount;
        _session.add(new Account(_session, defaccount));
        break;
      case TypeId.ping:
        ++Messages;
        break;
      case TypeId.def_instrument:
        ++Messages;
        var definstrument = (object)message as DefInstrument;
        _session.dispatch(definstrument);
        break;
      }
    }
  }
}
