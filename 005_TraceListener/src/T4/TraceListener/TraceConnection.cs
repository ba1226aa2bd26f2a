using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using T4.Connections;

namespace T4.TraceListener
{
    /// <summary>
    /// Streams the listener's error and warning messages as MsgTraceMessage over a connection to the
    /// host that the configuration names (HostAddress, and Type, by default SocketConnection).
    /// Messages written while the line is down are not kept; a failed or dropped line is tried
    /// again every second.
    /// </summary>
    class TraceConnection : IDisposable
    {
        private Connection moConnection;
        private string msTraceFile;

        public TraceConnection(string psPath, string psInstance, TraceConfiguration poConfig)
        {
            Hashtable oSettings;

            msTraceFile = psPath + psInstance;
            oSettings = new Hashtable(poConfig.Settings);
            if (oSettings["Type"] == null)
                oSettings["Type"] = "SocketConnection";

            moConnection = Connection.CreateConnection(oSettings, false);
            if (moConnection != null)
            {
                moConnection.Name = "T4TraceListener";
                moConnection.ConnectFailed += OnConnectionLost;
                moConnection.Disconnected += OnConnectionLost;
                moConnection.Connect();
            }
        }

        private void OnConnectionLost(Connection poConnection, string psReason, ref bool pbRetry)
        {
            Thread.Sleep(1000);
            pbRetry = true;
        }

        public bool ReadyForMessages
        {
            set
            {
                if (moConnection != null)
                    moConnection.ReadyForMessages = value;
            }
        }

        public void WriteLine(List<MsgTraceMessage> poList)
        {
            if (moConnection == null || !moConnection.IsConnected)
                return;

            foreach (MsgTraceMessage oMessage in poList)
            {
                oMessage.MachineName = Environment.MachineName;
                oMessage.TraceFile = msTraceFile;
                if (!moConnection.SendMessage(oMessage))
                    break;
            }
        }

        public void Dispose()
        {
            if (moConnection != null)
            {
                moConnection.Dispose();
                moConnection = null;
            }
        }
    }
}
