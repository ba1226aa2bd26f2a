using System;

namespace ElnoRio
{
   /// <summary>
   /// The primary entry point for the ElnoRio API.
   /// 
   /// The client establishes a session with the ElnoRio server.
   /// Once a session is successfully established, the application can use it
   /// for market data and trading.
   /// </summary>
   public sealed class Client : IDisposable
   {
      private string _name;
      public Session Session { get; private set; }
      public bool IsConnected { get { return Session != null && Session.IsConnected; } }

      public Client()
      {
         _name = Configuration.PrimaryEndPoint.ToString();
      }

      public override string ToString()
      {
         return "Client(" + _name + ")";
      }

      public void Dispose()
      {
         if (Session != null) Session.Dispose();
         GC.SuppressFinalize(this);
      }

      public void Disconnect()
      {
         if (Session != null) Session.Disconnect();
      }

      public void Connect(OnConnectionStatus onConnectionStatus)
      {
         Logger.Debug("Connect(OnConnectionStatus onConnectionStatus) called: " + onConnectionStatus);
         Connect(onConnectionStatus, Configuration.UserName, Configuration.Password);
      }

      public void Connect(OnConnectionStatus onConnectionStatus, string userName, string password)
      {
          try
          {
              _name += ", " + userName;
              var session = new Session();
              Logger.Debug("Calling session.connect: " + onConnectionStatus + " -> " +
                           userName + " ********");
              session.connect(onConnectionStatus, userName, password);

              if (Session != null)
              {
                  Logger.Debug("Disconnecting session");
                  Session.Disconnect();
              }
              Session = session;
              _name = Configuration.PrimaryEndPoint.ToString() + ", " + session.Name;
              Logger.Debug("Session name: " + _name);
          }
          catch (Exception e)
          {
              Logger.Error("Exception on connect: " + e.Message + " : " + e.StackTrace);
            // Report the failure (for example invalid credentials) through the callback
            // instead of letting the exception escape.
            ConnectionStatus connectionStatus = new ConnectionStatus(ConnectionTypes.Session, e);
            onConnectionStatus(this.Session, connectionStatus);
          }
      }         
   }
}
